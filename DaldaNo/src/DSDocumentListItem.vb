''' <summary>
''' The document chosen in the DocumentSelector, as handed back to its caller.
''' </summary>
Public Class DSDocumentListItem
    Public Property FilePath As String
    Public Property TrackReference As Integer
    Public Property CurrentVersion As Integer
End Class
