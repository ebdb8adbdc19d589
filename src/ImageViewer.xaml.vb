''' <summary>
''' Window class whose code-behind declares no members of its own.
''' </summary>
Public Class ImageViewer

End Class
