''' <summary>
''' One row of AssociateNameListview. The list's columns are set by its user through MyView.
''' </summary>
Public Class AssociateName
End Class
