''' <summary>
''' Holds a Code and Description with a Selected flag, the item type kept in
''' AttachmentEntry.colDocumentClasses. Setters only store values, so Selected starts False and both
''' strings start as Nothing.
''' </summary>
Public Class DocumentClass

    Private _Selected As Boolean
    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal value As Boolean)
            _Selected = value
        End Set
    End Property

    Private _Code As String
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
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
