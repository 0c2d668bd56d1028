''' <summary>
''' Created at load for the controls; nothing of it is used yet.
''' </summary>
Public Class XControls
End Class
