''' <summary>
''' Adds no members or behaviour of its own to the application class.
''' </summary>
Class Application

End Class
