''' <summary>
''' One template action of a work type; the combo shows ActionCode.
''' </summary>
Public Class TemplateAction
    Public Property ActionCode As String
End Class
