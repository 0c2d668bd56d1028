''' <summary>
''' Declared by the script for handling its objects; nothing of it is used yet.
''' </summary>
Public Class ObjectsHandler
End Class
