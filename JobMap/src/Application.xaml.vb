''' <summary>
''' Declares the application class, which adds no members or event handlers of its own.
''' </summary>
Public Class Application

End Class
