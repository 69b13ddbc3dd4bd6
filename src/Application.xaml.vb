''' <summary>
''' Declares the application class, which adds no members or handlers.
''' </summary>
Class Application

End Class
