''' <summary>
''' The progress window that StatusForm shows: a message and a bar that StatusForm sets and steps
''' one at a time.
''' </summary>
Public Class frmStatus

End Class
