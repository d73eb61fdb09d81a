''' <summary>
''' Pairs a Description string with a Selected flag; Selected starts False, Description starts
''' Nothing, and neither setter checks anything.
''' </summary>
Public Class CaseDocumentType

    Private _Selected As Boolean
    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal value As Boolean)
            _Selected = value
        End Set
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

End Class
