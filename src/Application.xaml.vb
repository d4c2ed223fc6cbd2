''' <summary>
''' Adds no members, event handlers or startup logic to the application class.
''' </summary>
Class Application

End Class
