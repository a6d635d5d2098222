''' <summary>Only the type of a field that FlappyBird does not use yet.</summary>
Public Class ObjectsHandler
End Class
