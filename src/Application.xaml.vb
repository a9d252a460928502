''' <summary>
''' Declares the application class with no members, fields or handlers of its own.
''' </summary>
Class Application

End Class
