''' <summary>
''' Plain holder for one case document's details: name and document text, type and extension, dates,
''' a tracking reference, three file path strings, a diary number, class code and description, who
''' entered it, and a clicked flag. Each property only reads or writes its private field, with no
''' validation, conversion or links between values. Unlike AttachmentEntry, assigning TYPE or
''' Extension picks no icon and changes nothing else.
''' </summary>
Public Class CaseAttachment

    Private _Document As String
    Property Document() As String
        Get
            Return _Document
        End Get
        Set(value As String)
            _Document = value
        End Set
    End Property

    ''' <summary>
    ''' TYPE and Extension are separate fields; nothing here keeps them consistent with each other.
    ''' </summary>
    Private _TYPE As String
    Property TYPE() As String
        Get
            Return _TYPE
        End Get
        Set(value As String)
            _TYPE = value
        End Set
    End Property

    Private _Extension As String
    Property Extension() As String
        Get
            Return _Extension
        End Get
        Set(value As String)
            _Extension = value
        End Set
    End Property

    Private _VerboseType As String
    Property VerboseType() As String
        Get
            Return _VerboseType
        End Get
        Set(value As String)
            _VerboseType = value
        End Set
    End Property

    ''' <summary>
    ''' Both dates are kept as strings, not parsed, so their format is whatever the code that fills
    ''' them supplies.
    ''' </summary>
    Private _DocumentDate As String
    Property DocumentDate() As String
        Get
            Return _DocumentDate
        End Get
        Set(value As String)
            _DocumentDate = value
        End Set
    End Property

    Private _DateEntered As String
    Property DateEntered() As String
        Get
            Return _DateEntered
        End Get
        Set(value As String)
            _DateEntered = value
        End Set
    End Property

    Private _TrackReference As String
    Property TrackReference() As String
        Get
            Return _TrackReference
        End Get
        Set(value As String)
            _TrackReference = value
        End Set
    End Property

    ''' <summary>
    ''' FilePath, UNCFilePath and TempFilePath are independent strings; setting one does not derive
    ''' or update the others.
    ''' </summary>
    Private _FilePath As String
    Property FilePath() As String
        Get
            Return _FilePath
        End Get
        Set(value As String)
            _FilePath = value
        End Set
    End Property

    Private _UNCFilePath As String
    Property UNCFilePath() As String
        Get
            Return _UNCFilePath
        End Get
        Set(value As String)
            _UNCFilePath = value
        End Set
    End Property

    Private _TempFilePath As String
    Property TempFilePath() As String
        Get
            Return _TempFilePath
        End Get
        Set(value As String)
            _TempFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' Reads 0 until assigned, as an Integer field defaults to zero.
    ''' </summary>
    Private _DiaryID As Integer
    Property DiaryID() As Integer
        Get
            Return _DiaryID
        End Get
        Set(value As Integer)
            _DiaryID = value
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

    Private _DocClass As String
    Property DocClass() As String
        Get
            Return _DocClass
        End Get
        Set(value As String)
            _DocClass = value
        End Set
    End Property

    Private _ClassDescription As String
    Property ClassDescription() As String
        Get
            Return _ClassDescription
        End Get
        Set(value As String)
            _ClassDescription = value
        End Set
    End Property

    Private _EnteredBy As String
    Property EnteredBy() As String
        Get
            Return _EnteredBy
        End Get
        Set(value As String)
            _EnteredBy = value
        End Set
    End Property

    ''' <summary>
    ''' Starts False and changes only when a caller assigns it.
    ''' </summary>
    Private _AlreadyClicked As Boolean
    Property AlreadyClicked() As Boolean
        Get
            Return _AlreadyClicked
        End Get
        Set(value As Boolean)
            _AlreadyClicked = value
        End Set
    End Property

End Class
