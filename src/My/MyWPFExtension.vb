' Supplies the My.Application, My.Computer, My.User, My.Log and My.Windows properties for a WPF
' project, compiled only when _MyType is not "Empty". Computer, User, Log and Windows each come
' from a ThreadSafeObjectProvider, which hands out one instance per thread through GetInstance.
' Application is a cast of the running WPF application. Each My.Windows property creates its
' window on first read with Create__Instance__ and caches it in a public field. Setting a property
' to Nothing clears that field through Dispose__Instance__, so the next read builds a fresh
' window. A thread-static table makes a window's own constructor fail if it reads its own
' My.Windows property.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider keeps a separate object per thread, so My.Computer read on two threads
        ''' yields two different instances.
        ''' </summary>
        Private s_Computer As ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer) = New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User) = New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' The window cache is per thread too, so a window cached through My.Windows on one thread
        ''' is not seen from another thread.
        ''' </summary>
        Private s_Windows As ThreadSafeObjectProvider(Of MyWindows) = New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log) = New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' CType throws InvalidCastException if the current application is not
                ' Palette.Application, and yields Nothing when Application.Current is Nothing.
                Return CType(Global.System.Windows.Application.Current, Global.Palette.Application)
            End Get
        End Property
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' GetInstance builds the Computer object on this thread's first read and returns
                ' the same one afterwards.
                Return s_Computer.GetInstance()
            End Get
        End Property
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Gives this thread's MyWindows, so every window property below is cached per
                ' thread.
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF Windows added to this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            Public m_about As about
            ''' <summary>
            ''' Reads create the about window once and then return the cached one until the property
            ''' is set to Nothing.
            ''' </summary>
            Public Property about() As about
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Get
                    m_about = Create__Instance__(m_about)
                    Return m_about
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Set(value As about)
                    ' Assigning the reference already held is a no-op, including Nothing when
                    ' nothing is cached.
                    If Object.ReferenceEquals(value, m_about) Then
                        Return
                    End If
                    ' Only Nothing is accepted: the setter drops the cached window and cannot
                    ' install a different one.
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Only the field is cleared. The window object is not closed here, so a window
                    ' already shown stays open.
                    Me.Dispose__Instance__(m_about)
                End Set
            End Property
            Public m_dialog2 As dialog2
            ''' <summary>
            ''' Same lazy-create and reset-only-to-Nothing pattern as about, applied to dialog2.
            ''' </summary>
            Public Property dialog2() As dialog2
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Get
                    m_dialog2 = Create__Instance__(m_dialog2)
                    Return m_dialog2
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Set(value As dialog2)
                    If Object.ReferenceEquals(value, m_dialog2) Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(m_dialog2)
                End Set
            End Property
            Public m_dialoger As dialoger
            ''' <summary>
            ''' Same pattern again, for dialoger.
            ''' </summary>
            Public Property dialoger() As dialoger
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Get
                    m_dialoger = Create__Instance__(m_dialoger)
                    Return m_dialoger
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Set(value As dialoger)
                    If Object.ReferenceEquals(value, m_dialoger) Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(m_dialoger)
                End Set
            End Property
            Public m_MainWindow As MainWindow
            ''' <summary>
            ''' Same pattern for MainWindow. Setting it to Nothing only forgets the reference held
            ''' here.
            ''' </summary>
            Public Property MainWindow() As MainWindow
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Get
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Set(value As MainWindow)
                    If Object.ReferenceEquals(value, m_MainWindow) Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(m_MainWindow)
                End Set
            End Property
            Public m_ImageViewer As ImageViewer
            ''' <summary>
            ''' Same pattern for ImageViewer. A read after a reset constructs a brand-new
            ''' ImageViewer.
            ''' </summary>
            Public Property ImageViewer() As ImageViewer
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Get
                    m_ImageViewer = Create__Instance__(m_ImageViewer)
                    Return m_ImageViewer
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCode()> _
                Set(value As ImageViewer)
                    If Object.ReferenceEquals(value, m_ImageViewer) Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(m_ImageViewer)
                End Set
            End Property

            ''' <summary>
            ''' Returns the instance unchanged when one exists; otherwise marks its type for this
            ''' thread while it constructs a new window.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Window})(ByVal instance As T) As T
                ' Example: the first read of MainWindow adds MainWindow's type as a key, runs New
                ' MainWindow(), then removes the key. If that constructor reads
                ' My.Windows.MainWindow, the field is still Nothing and the key is present, so it
                ' throws instead of recursing forever.
                If instance Is Nothing Then
                    ' The thread-static field starts as Nothing on every thread, so the table is
                    ' created on a thread's first construction.
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Only the key matters. Keys are per type, so constructing about may still
                    ' read dialog2, while a nested read of about's own type is refused.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' The Finally removes the key even when the constructor throws, so a
                        ' failed construction does not leave that window type blocked on this
                        ' thread.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, so a window being constructed on one
            ''' thread never blocks another thread.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                ' Does nothing beyond the base constructor. The window fields all start as
                ' Nothing.
                MyBase.New
            End Sub

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class
    End Module
End Namespace

#End If
