' Holds the data for one attachment row: a selection flag, case and file details, classification
' and action choices, and the icon shown for it. The constructor starts ListImage at the unknown
' icon, and assigning Type then replaces it with an icon from a fixed table of file extensions, so
' the icon follows the last recognised type set. The document class, work type and template action
' lists are only held here; they stay Nothing until assigned and refer to the same list objects
' the caller passes in.
Imports System.Collections.Generic

Public Class AttachmentEntry

    Public Sub New()
        ' Sets the default icon before any Type is assigned, so an entry whose Type is never set,
        ' or is only ever set to empty or unrecognised text, still shows the unknown icon.
        ListImage = Globals.UnknownIcon
    End Sub

    Private _Selected As Boolean
    Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(value As Boolean)
            _Selected = value
        End Set
    End Property

    Private _CaseCode As String
    Property CaseCode() As String
        Get
            Return _CaseCode
        End Get
        Set(value As String)
            _CaseCode = value
        End Set
    End Property

    Private _SaveName As String
    Property SaveName() As String
        Get
            Return _SaveName
        End Get
        Set(value As String)
            _SaveName = value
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

    Private _FileDate As String
    Property FileDate() As String
        Get
            Return _FileDate
        End Get
        Set(value As String)
            _FileDate = value
        End Set
    End Property

    Private _FileDisplayDate As String
    Property FileDisplayDate() As String
        Get
            Return _FileDisplayDate
        End Get
        Set(value As String)
            _FileDisplayDate = value
        End Set
    End Property

    ''' <summary>
    ''' Raw type text exactly as assigned; the icon lookup below works on an uppercased copy and
    ''' does not alter it.
    ''' </summary>
    Private msType As String
    Property Type() As String
        Get
            Return msType
        End Get
        Set(ByVal value As String)
            ' Stored before any check, so Type reads back whatever was assigned, including Nothing
            ' or an empty string.
            msType = value

            ' Any exception while choosing an icon is swallowed by the empty Catch, so assigning
            ' Type does not fail and the raw value is already stored.
            Try
                ' An empty or Nothing type leaves ListImage as it was, whether that is the
                ' constructor's unknown icon or an icon picked by an earlier assignment.
                If String.IsNullOrEmpty(value) Then Return
                ' Matching ignores case through uppercasing and compares the whole value with no
                ' dot: "Jpeg" becomes "JPEG" and picks the image icon, while ".pdf" becomes
                ' ".PDF", matches no case and leaves the icon unchanged. An extension missing from
                ' every list also keeps the current icon rather than resetting it to the unknown
                ' one.
                Select Case value.ToUpper()
                    Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
                        ListImage = Globals.ImageIcon
                        Exit Select

                    Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
                        ListImage = Globals.MovieIcon
                        Exit Select

                    Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
                        ListImage = Globals.AudioIcon
                        Exit Select

                    Case "HTML", "HTM", "XML"
                        ListImage = Globals.WebPageIcon
                        Exit Select

                    Case "XLS", "XLSX", "CSV", "ODS"
                        ListImage = Globals.ExcelIcon
                        Exit Select

                    Case "MSG", "EML"
                        ListImage = Globals.MailIcon
                        Exit Select

                    ' Plain text and INI files share the word-processor icon here.
                    Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
                        ListImage = Globals.WordIcon
                        Exit Select

                    Case "PDF"
                        ListImage = Globals.PDFIcon
                        Exit Select

                    Case "PPT", "PPTX", "ODP"
                        ListImage = Globals.PowerpointIcon
                        Exit Select

                End Select
            Catch

            End Try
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

    Private _ClassCode As String
    Property ClassCode() As String
        Get
            Return _ClassCode
        End Get
        Set(value As String)
            _ClassCode = value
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

    Private _FilePath As String
    Property FilePath() As String
        Get
            Return _FilePath
        End Get
        Set(value As String)
            _FilePath = value
        End Set
    End Property

    ''' <summary>
    ''' DocumentClass items, each carrying its own Selected flag.
    ''' </summary>
    Private _colDocumentClasses As List(Of DocumentClass)
    Property colDocumentClasses() As List(Of DocumentClass)
        Get
            Return _colDocumentClasses
        End Get
        Set(value As List(Of DocumentClass))
            _colDocumentClasses = value
        End Set
    End Property

    Private _ActionCode As String
    Property ActionCode() As String
        Get
            Return _ActionCode
        End Get
        Set(value As String)
            _ActionCode = value
        End Set
    End Property

    Private _ActionWorkType As String
    Property ActionWorkType() As String
        Get
            Return _ActionWorkType
        End Get
        Set(value As String)
            _ActionWorkType = value
        End Set
    End Property

    Private _colWorkTypes As List(Of WorkType)
    Property colWorkTypes() As List(Of WorkType)
        Get
            Return _colWorkTypes
        End Get
        Set(value As List(Of WorkType))
            _colWorkTypes = value
        End Set
    End Property

    Private _colTemplateActions As List(Of TemplateAction)
    Property colTemplateActions() As List(Of TemplateAction)
        Get
            Return _colTemplateActions
        End Get
        Set(value As List(Of TemplateAction))
            _colTemplateActions = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer, unlike the string ActionCode above; nothing in this class links the two values.
    ''' </summary>
    Private _SelectedActionCode As Integer
    Property SelectedActionCode() As Integer
        Get
            Return _SelectedActionCode
        End Get
        Set(value As Integer)
            _SelectedActionCode = value
        End Set
    End Property

    Private _IsMainMailFile As Boolean
    Property IsMainMailFile() As Boolean
        Get
            Return _IsMainMailFile
        End Get
        Set(value As Boolean)
            _IsMainMailFile = value
        End Set
    End Property

    ''' <summary>
    ''' WPF image for the row, set by the constructor and by the Type setter; a value assigned
    ''' directly here is overwritten by any later recognised Type.
    ''' </summary>
    Private _ListImage As System.Windows.Media.Imaging.BitmapImage
    Public Property ListImage() As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _ListImage
        End Get
        Set(ByVal value As System.Windows.Media.Imaging.BitmapImage)
            _ListImage = value
        End Set
    End Property

End Class
