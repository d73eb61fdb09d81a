''' <summary>
''' One work type offered for an attachment's action; the combo shows WKCODE.
''' </summary>
Public Class WorkType
    Public Property WKCODE As String
End Class
