''' <summary>
''' The FAQ window (Help > FAQ).
''' </summary>
Public Class dialog2

End Class
