''' <summary>
''' Asks for a page's file name and title: Add New Page, Edit Page and Import Page.
''' </summary>
Public Class dialoger

    'The page file that the callers create and list in pages.xml
    Public ReadOnly Property ResponseText As String
        Get
            Return ResponseTextBox.Text & ".xml"
        End Get
    End Property

    'The page's title
    Public ReadOnly Property ResponseText2 As String
        Get
            Return ResponseTitle.Text
        End Get
    End Property

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = True
    End Sub
End Class
