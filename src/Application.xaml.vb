''' <summary>
''' Declares the Application class with an empty body, adding no members or behaviour.
''' </summary>
Class Application

End Class
