' Stand-in for Telerik UI for WPF, which no registry here serves. It holds only the members that
' Palette calls: a menu whose items raise Telerik's Click event, a theme setter that restyles
' nothing, and the ZipPackage type that MainWindow declares a field of.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>

Namespace Telerik.Windows
    Public Delegate Sub RadRoutedEventHandler(ByVal sender As Object, ByVal e As RadRoutedEventArgs)

    Public Class RadRoutedEventArgs
        Inherits RoutedEventArgs

        Public Sub New(ByVal routedEvent As RoutedEvent, ByVal source As Object)
            MyBase.New(routedEvent, source)
        End Sub
    End Class
End Namespace

Namespace Telerik.Windows.Controls
    Public Class RadMenu
        Inherits Menu
    End Class

    Public Class RadMenuItem
        Inherits MenuItem

        Public Shadows Event Click As Telerik.Windows.RadRoutedEventHandler

        'MenuItem's own handling comes first, so a checkable item is toggled before Click is raised
        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseEvent Click(Me, New Telerik.Windows.RadRoutedEventArgs(MenuItem.ClickEvent, Me))
        End Sub
    End Class

    'The vendor's themes are not had here: the theme is recorded on the element and nothing is restyled
    Public Class Theme
    End Class

    Public Class Expression_DarkTheme
        Inherits Theme
    End Class

    Public NotInheritable Class StyleManager
        Public Shared ReadOnly ThemeProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Theme", GetType(Theme), GetType(StyleManager))

        Public Shared Sub SetTheme(ByVal element As DependencyObject, ByVal value As Theme)
            element.SetValue(ThemeProperty, value)
        End Sub
    End Class
End Namespace

Namespace Telerik.Windows.Zip
    Public Class ZipPackage
    End Class
End Namespace
