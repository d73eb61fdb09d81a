''' <summary>
''' Plain holder of five string values: Type, Name, FullName, Email and Code. Each property only
''' reads or writes its private field with no checks, so every value starts as Nothing and accepts
''' any string, empty or null included.
''' </summary>
Public Class CaseAssociate

    Private _Type As String
    Property Type() As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    Private _Name As String
    Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _Email As String
    Property Email() As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property

    Private _Code As String
    Property Code() As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    Private _FullName As String
    Property FullName() As String
        Get
            Return _FullName
        End Get
        Set(value As String)
            _FullName = value
        End Set
    End Property

End Class
