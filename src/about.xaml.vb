''' <summary>
''' The About window (Help > About).
''' </summary>
Public Class about

End Class
