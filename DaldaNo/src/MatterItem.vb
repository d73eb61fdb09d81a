''' <summary>
''' A matter (case) whose documents are listed: its code, its client's name and its description.
''' </summary>
Public Class MatterItem
    Public Property Code As String
    Public Property Name As String
    Public Property Description As String
End Class
