' Builds the rows of a document list from a database stored procedure, keeping each row's icons,
' dates and subject ready for display. The main GetDocumentList overload first checks the matter
' through IManageHandler and fetches its document listing as XML. It passes that XML to a stored
' procedure, then filters the rows by search text and by the requested ListDocumentType. A second
' overload takes search-index XML, sends the items that have track references to another
' procedure, and appends the items that lack them as index-only entries. Icons are loaded on first
' use into Shared fields that every instance reuses. Copying a selection to the clipboard and
' logging document access are the other entry points.
Imports EvlavelData

Imports System.Globalization
Imports System.Xml
Imports ComponentLogon

''' <summary>
''' One instance per listed document; most properties are plain row values, while the flag, type and
''' icon properties derive images from the shared icon cache.
''' </summary>
Friend Class DocumentListItem

    ''' <summary>
    ''' GetDocumentList adds a row only when this value and the row's DocumentType string agree, so
    ''' only these three types can ever be listed through that overload.
    ''' </summary>
    Public Enum ListDocumentType
        Document = 0
        Spreadsheet = 1
        Presentation = 2
    End Enum

    ''' <summary>
    ''' The shared image takes precedence: an item that is both shared and in a doc folder shows
    ''' SharedImage, and the folder image is shown only when IsShared is not "Y".
    ''' </summary>
    Public ReadOnly Property InDocFolderImage() As Windows.Media.Imaging.BitmapImage
        Get
            If Not moIsSharedImage Is Nothing Then
                Return moIsSharedImage
            Else
                Return moInDocFolderImage
            End If
        End Get
    End Property

    Public Property InDocFolder() As String
        Get
            Return msIsInDocFolder
        End Get
        Set(ByVal Value As String)
            ' Values are normalised to "Y" or "N", and the matching image field is kept in step so
            ' InDocFolderImage never disagrees with the flag.
            If String.IsNullOrEmpty(Value) Then
                msIsInDocFolder = "N"
                moInDocFolderImage = Nothing
                Exit Property
            End If
            ' The comparison is case-insensitive but exact, so "y" becomes "Y" while "yes" becomes
            ' "YES", misses, and falls through to "N".
            If Value.ToUpper = "Y" Then
                msIsInDocFolder = "Y"
                moInDocFolderImage = DocumentListItem.IsInDocFolderImage
                Exit Property
            End If
            msIsInDocFolder = "N"
            moInDocFolderImage = Nothing
        End Set
    End Property

    Public Property IsShared() As String
        Get
            Return msIsShared
        End Get
        Set(ByVal Value As String)
            ' Same normalisation as InDocFolder; an empty string or Nothing stores "N" and clears
            ' the shared image, so the folder image shows again.
            If String.IsNullOrEmpty(Value) Then
                msIsShared = "N"
                moIsSharedImage = Nothing
                Exit Property
            End If
            If Value.ToUpper = "Y" Then
                msIsShared = "Y"
                moIsSharedImage = DocumentListItem.SharedImage
                Exit Property
            End If
            msIsShared = "N"
            moIsSharedImage = Nothing
        End Set
    End Property

    Private moAttIcon As Windows.Media.Imaging.BitmapImage = Nothing
    ''' <summary>
    ''' Nothing unless HasAttachment was last set to "Y"; the setter is the only place that changes
    ''' it.
    ''' </summary>
    Public ReadOnly Property AttachmentIcon() As Windows.Media.Imaging.BitmapImage
        Get
            Return moAttIcon
        End Get
    End Property

    Private msHasAttachment As String = "N"
    Public Property HasAttachment() As String
        Get
            Return msHasAttachment
        End Get
        Set(ByVal value As String)
            ' Nothing and empty both end as "N" with no icon; any value other than "y" or "Y" does
            ' the same.
            If value Is Nothing Then
                msHasAttachment = "N"
                moAttIcon = Nothing
                Exit Property
            End If
            If String.IsNullOrEmpty(value) Then
                msHasAttachment = "N"
                moAttIcon = Nothing
                Exit Property
            End If
            If value.ToUpper = "Y" Then
                msHasAttachment = "Y"
                moAttIcon = DocumentListItem.Attachment
                Exit Property
            End If
            msHasAttachment = "N"
            moAttIcon = Nothing
        End Set
    End Property


    Private moDocumentVersions As List(Of DocumentVersioningItem)
    ''' <summary>
    ''' Lazily loaded on first read through DocumentVersioningItem.GetDocumentHistory(Me). Assigning
    ''' Nothing forces a reload on the next read. If the history call returns Nothing, every read
    ''' calls it again.
    ''' </summary>
    Public Property DocumentVersions() As List(Of DocumentVersioningItem)
        Get
            If Not moDocumentVersions Is Nothing Then Return moDocumentVersions
            moDocumentVersions = DocumentVersioningItem.GetDocumentHistory(Me)
            Return moDocumentVersions
        End Get
        Set(ByVal value As List(Of DocumentVersioningItem))
            moDocumentVersions = value
        End Set
    End Property

    Private msDocumentType As String
    ''' <summary>
    ''' An empty or Nothing type is replaced by "Unknown" on first read and stored, so the getter
    ''' never returns an empty string.
    ''' </summary>
    Public Property DocumentType() As String
        Get
            If String.IsNullOrEmpty(msDocumentType) Then msDocumentType = "Unknown"
            Return msDocumentType
        End Get
        Set(ByVal value As String)
            msDocumentType = value
        End Set
    End Property

    Private moDocumentIcon As Windows.Media.Imaging.BitmapImage
    ''' <summary>
    ''' The icon is chosen once, from msDocumentType at the time of the first read, and then cached.
    ''' Changing DocumentType afterwards does not change the icon.
    ''' </summary>
    Public ReadOnly Property DisplayType() As Windows.Media.Imaging.BitmapImage
        Get
            If Not moDocumentIcon Is Nothing Then Return moDocumentIcon
            If String.IsNullOrEmpty(msDocumentType) Then
                moDocumentIcon = UnknownIcon
                Return moDocumentIcon
            End If

            ' The cases mirror the strings returned by GetDocumentTypeFromFileType. "Attachments"
            ' and "Unknown" have no case, so they fall to UnknownIcon.
            Select Case msDocumentType
                Case "Image"
                    moDocumentIcon = ImageIcon

                Case "Multimedia"
                    moDocumentIcon = MovieIcon

                Case "Audio"
                    moDocumentIcon = AudioIcon

                Case "Web Page"
                    moDocumentIcon = WebPageIcon

                Case "Spreadsheet"
                    moDocumentIcon = ExcelIcon

                Case "E-Mail"
                    moDocumentIcon = MailIcon

                Case "PDF"
                    moDocumentIcon = PDFIcon

                Case "Presentation"
                    moDocumentIcon = PowerpointIcon

                Case "Document"
                    moDocumentIcon = WordIcon

                Case "XPS Document"
                    moDocumentIcon = XPSIcon

                Case Else
                    moDocumentIcon = UnknownIcon

            End Select

            Return moDocumentIcon
        End Get
    End Property

    Public Property DocumentName() As String

    Public Property DiaryDate() As Date

    Public Property DocumentDate() As Date

    Public Property DocumentClass() As String

    Public Property Source() As String

    Public Property EmailFrom() As String

    Public Property EmailTo() As String

    Public Property Subject() As String

    Public Property EvveVanMatch() As String = ""

    Public Property RowDocClass() As String

    Public Property RowIMDocID() As String

    Public Property TrackReference() As Integer

    Public Property FilePath() As String

    Public Property RowFileType() As String

    Public Property RowSubject() As String

    Public Property RowDocument() As String

    Public Property RowShortText() As String

    Public Property ClientName() As String

    Public Property MatterDescription() As String

    Public Property MatterCode() As String

    Public Property ActionID() As Integer

    ''' <summary>
    ''' GetDocumentList sets this to 1 when the column is null or the item comes only from the
    ''' search index.
    ''' </summary>
    Public Property CurrentVersion() As Integer

    ''' <summary>
    ''' DiaryTime and DocumentTime hold the time part as "HH:mm:ss" text, because the loaders strip
    ''' the time from DiaryDate and DocumentDate.
    ''' </summary>
    Public Property DiaryTime() As String
    Public Property DocumentTime() As String
    ''' <summary>
    ''' Each shared icon below follows the same pattern: it is loaded from resources on its first
    ''' access, using the culture name current at that moment, and then reused by all instances for
    ''' the life of the process.
    ''' </summary>
    Private Shared moUnknownIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property UnknownIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moUnknownIcon Is Nothing Then
                moUnknownIcon = ResCode.GetPNGBitmapImage("LISTICONUnknown", CultureInfo.CurrentCulture.Name)
            End If
            Return moUnknownIcon
        End Get
    End Property

    Public Property id() As Integer


    Private Shared moWordIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property WordIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moWordIcon Is Nothing Then
                moWordIcon = ResCode.GetPNGBitmapImage("LISTICONWord", CultureInfo.CurrentCulture.Name)
            End If
            Return moWordIcon
        End Get
    End Property

    Private Shared moXPSIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property XPSIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moXPSIcon Is Nothing Then
                moXPSIcon = ResCode.GetPNGBitmapImage("LISTICONXPS", CultureInfo.CurrentCulture.Name)
            End If
            Return moXPSIcon
        End Get
    End Property

    Private Shared moImageIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property ImageIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moImageIcon Is Nothing Then
                moImageIcon = ResCode.GetPNGBitmapImage("LISTICONImage", CultureInfo.CurrentCulture.Name)
            End If
            Return moImageIcon
        End Get
    End Property

    Private Shared moAudioIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property AudioIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moAudioIcon Is Nothing Then
                moAudioIcon = ResCode.GetPNGBitmapImage("LISTICONAudio", CultureInfo.CurrentCulture.Name)
            End If
            Return moAudioIcon
        End Get
    End Property

    Private Shared moExcelIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property ExcelIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moExcelIcon Is Nothing Then
                moExcelIcon = ResCode.GetPNGBitmapImage("LISTICONExcel", CultureInfo.CurrentCulture.Name)
            End If
            Return moExcelIcon
        End Get
    End Property

    Private Shared moWebPageIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property WebPageIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moWebPageIcon Is Nothing Then
                moWebPageIcon = ResCode.GetPNGBitmapImage("LISTICONHTML", CultureInfo.CurrentCulture.Name)
            End If
            Return moWebPageIcon
        End Get
    End Property

    Private Shared moMailIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property MailIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moMailIcon Is Nothing Then
                moMailIcon = ResCode.GetPNGBitmapImage("LISTICONMail", CultureInfo.CurrentCulture.Name)
            End If
            Return moMailIcon
        End Get
    End Property

    Private Shared moMovieIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property MovieIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moMovieIcon Is Nothing Then
                moMovieIcon = ResCode.GetPNGBitmapImage("LISTICONMovie", CultureInfo.CurrentCulture.Name)
            End If
            Return moMovieIcon
        End Get
    End Property

    Private Shared moPDFIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property PDFIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moPDFIcon Is Nothing Then
                moPDFIcon = ResCode.GetPNGBitmapImage("LISTICONPDF", CultureInfo.CurrentCulture.Name)
            End If
            Return moPDFIcon
        End Get
    End Property

    Private Shared moPowerpointIcon As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property PowerpointIcon() As Windows.Media.Imaging.BitmapImage
        Get
            If moPowerpointIcon Is Nothing Then
                moPowerpointIcon = ResCode.GetPNGBitmapImage("LISTICONPowerpoint", CultureInfo.CurrentCulture.Name)
            End If
            Return moPowerpointIcon
        End Get
    End Property

    ''' <summary>
    ''' Assigned to an item's AttachmentIcon by the HasAttachment setter when the value is "Y".
    ''' </summary>
    Private Shared moAttachment As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property Attachment() As Windows.Media.Imaging.BitmapImage
        Get
            If moAttachment Is Nothing Then
                moAttachment = ResCode.GetPNGBitmapImage("Attachments", CultureInfo.CurrentCulture.Name)
            End If
            Return moAttachment
        End Get
    End Property

    ''' <summary>
    ''' Assigned per item by the InDocFolder setter, which is why InDocFolderImage needs no loading
    ''' of its own.
    ''' </summary>
    Private Shared moIsInDocFolderImage As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property IsInDocFolderImage() As Windows.Media.Imaging.BitmapImage
        Get
            If moIsInDocFolderImage Is Nothing Then
                moIsInDocFolderImage = ResCode.GetPNGBitmapImage("OpenFolder40", CultureInfo.CurrentCulture.Name)
            End If
            Return moIsInDocFolderImage
        End Get
    End Property

    ''' <summary>
    ''' Assigned per item by the IsShared setter, which is also why InDocFolderImage can test the
    ''' per-item field against Nothing.
    ''' </summary>
    Private Shared moSharedImage As Windows.Media.Imaging.BitmapImage = Nothing
    Public Shared ReadOnly Property SharedImage() As Windows.Media.Imaging.BitmapImage
        Get
            If moSharedImage Is Nothing Then
                moSharedImage = ResCode.GetPNGBitmapImage("SharedIcon16", CultureInfo.CurrentCulture.Name)
            End If
            Return moSharedImage
        End Get
    End Property


    ''' <summary>
    ''' The per-item image fields start as Nothing and the flags as "N", so a row the loader never
    ''' marks shows no folder or shared image.
    ''' </summary>
    Private moInDocFolderImage As Windows.Media.Imaging.BitmapImage = Nothing
    Private msIsInDocFolder As String = "N"

    Private moIsSharedImage As Windows.Media.Imaging.BitmapImage = Nothing
    Private msIsShared As String = "N"

    ''' <summary>
    ''' The month abbreviation follows the current culture. An item whose dates failed to parse
    ''' shows the default Date formatted this way.
    ''' </summary>
    Public ReadOnly Property DiaryDisplayDate() As String
        Get
            Return Me.DiaryDate.ToString("dd MMM yyyy")
        End Get
    End Property

    Public ReadOnly Property DocumentDisplayDate() As String
        Get
            Return Me.DocumentDate.ToString("dd MMM yyyy")
        End Get
    End Property

    ''' <summary>
    ''' Calls the main overload with a selected action and a selected track reference of 0; a track
    ''' reference of 0 turns off selection, so the throwaway oSelectedItem stays Nothing.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oMatter As MatterItem, ByVal nDocFolderID As Integer, ByVal nListDocumentType As ListDocumentType, ByVal sSearch As String) As List(Of DocumentListItem)
        Dim nSelectedActionId As Integer = 0
        Dim nSelectedTrackReference As Integer = 0
        Dim oSelectedItem As DocumentListItem = Nothing

        Return GetDocumentList(oMatter, nDocFolderID, nSelectedActionId, nSelectedTrackReference, oSelectedItem, nListDocumentType, sSearch)
    End Function

    ''' <summary>
    ''' Returns Nothing when the matter check reports False. Returns an empty list when the
    ''' document store's listing, the query or its table fails or has no rows. Callers must
    ''' handle both. oSelectedItem is only assigned when a match is added, and is otherwise left
    ''' as passed in.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oMatter As MatterItem, ByVal nDocFolderID As Integer, ByVal nSelectedActionId As Integer, ByVal nSelectedTrackReference As Integer, ByRef oSelectedItem As DocumentListItem, ByVal nListDocumentType As ListDocumentType, ByVal sSearch As String) As List(Of DocumentListItem)
        ' The same sHandler variable given to CheckImanageMatter is later passed to ListIMDocs.
        Dim oResults As System.Xml.XmlDocument = Nothing
        Dim sHandler As String = String.Empty
        Try
            ' An exception thrown by the check is swallowed and the listing still runs; only an
            ' explicit False stops it.
            If IManageHandler.CheckImanageMatter(oMatter.Code, sHandler) = False Then
                Return Nothing
            End If
        Catch
        End Try
        Try
            ' The listing XML is forwarded whole to the stored procedure below as its fourth
            ' argument.
            oResults = IManageHandler.ListIMDocs(oMatter.Code, sHandler)
        Catch ex As Exception
            Return New List(Of DocumentListItem)
        End Try

        Dim addIt As Boolean
        Dim isAdded As Boolean
        ' Each argument is sent as a quoted T-SQL literal, with single quotes doubled so the value
        ' stays inside its literal; for example the code O'NEIL is sent as 'O''NEIL'. The two
        ' numeric ids are quoted as text too.
        Dim sSQL As String = "EXEC [dbo].[ky_NETSPGetDocumentsIM] '" & oMatter.Code.Replace("'", "''") & "', '" & nSelectedActionId.ToString & "', '" & nDocFolderID.ToString & "', '" & oResults.InnerXml.Replace("'", "''") & "'"
        Dim oDataSet As DataSet = Nothing

        Try
            ' Any error from the query is swallowed, leaving oDataSet as Nothing, which the next
            ' check turns into an empty list.
            oDataSet = GetDataSet(sSQL)
        Catch

        End Try

        If oDataSet Is Nothing Then Return New List(Of DocumentListItem)

        Dim oDataTable As DataTable = Nothing
        Try
            ' Only the first result table is used.
            oDataTable = oDataSet.Tables(0)
            If Not oDataTable Is Nothing Then
                Dim oDataView As DataView = oDataTable.DefaultView
                ' ToTable copies the rows in view order, so the loop, and therefore the returned
                ' list, runs newest diary date first.
                oDataView.Sort = "DiaryDate Desc"
                oDataTable = oDataView.ToTable
            End If
        Catch
            Try
                oDataSet.Dispose()
            Catch
            End Try
            oDataSet = Nothing
            Return New List(Of DocumentListItem)
        End Try

        If oDataTable Is Nothing Then
            Try
                oDataSet.Dispose()
            Catch
            End Try
            oDataSet = Nothing
            Return New List(Of DocumentListItem)
        End If

        ' An empty table and an empty data set are both released before the empty list is
        ' returned, as on the other early exits.
        If oDataTable.Rows.Count = 0 Then
            oDataTable.Dispose()
            oDataTable = Nothing

            Try
                oDataSet.Dispose()
            Catch
            End Try
            oDataSet = Nothing

            Return New List(Of DocumentListItem)
        End If

        Dim oDocs As New List(Of DocumentListItem)
        Dim oDoc As DocumentListItem
        Dim oRow As DataRow
        ' Each row becomes an item. It is kept only if it passes the search test and its derived
        ' DocumentType matches the requested ListDocumentType.
        For Each oRow In oDataTable.Rows
            addIt = False
            oDoc = New DocumentListItem

            ' With no search text every row passes this test; otherwise addIt stays False until
            ' one of the text checks below matches.
            If String.IsNullOrEmpty(sSearch) Then
                addIt = True
            End If

            oDoc.ClientName = oMatter.Name
            oDoc.MatterDescription = oMatter.Description

            oDoc.MatterCode = oMatter.Code

            oDoc.RowDocClass = oRow.Item("DocClass").ToString
            oDoc.RowIMDocID = oRow.Item("IMDocID").ToString
            ' Null numeric columns become 0; a 0 TrackReference can never equal a non-zero
            ' selected reference.
            If Not IsDBNull(oRow.Item("TrackReference")) Then
                oDoc.TrackReference = CInt(oRow.Item("TrackReference"))
            Else
                oDoc.TrackReference = 0
            End If

            oDoc.FilePath = oRow.Item("FilePath").ToString

            oDoc.Source = oRow.Item("DocumentSource").ToString
            oDoc.RowFileType = oRow.Item("TYPE").ToString
            ' Goes through the HasAttachment setter, so the column text also sets or clears the
            ' attachment icon.
            oDoc.HasAttachment = oRow.Item("Attachments").ToString
            oDoc.RowSubject = oRow.Item("Subject").ToString
            oDoc.RowDocument = oRow.Item("Document").ToString

            ' The search is a case-insensitive substring test against the document text, the name
            ' (copied from the same column) and the short text. A match in any one keeps the row;
            ' the subject is not searched.
            If Not String.IsNullOrEmpty(sSearch) Then
                If oDoc.RowDocument.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    addIt = True
                End If
            End If
            oDoc.DocumentName = oDoc.RowDocument

            If Not String.IsNullOrEmpty(sSearch) Then
                If oDoc.DocumentName.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    addIt = True
                End If
            End If
            oDoc.RowShortText = oRow.Item("ShortText").ToString
            If Not String.IsNullOrEmpty(sSearch) Then
                If oDoc.RowShortText.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    addIt = True
                End If
            End If

            If Not IsDBNull(oRow.Item("ACTIONID")) Then
                oDoc.ActionID = CInt(oRow.Item("ACTIONID"))
            Else
                oDoc.ActionID = 0
            End If

            ' For example TYPE "xlsx" maps to "Spreadsheet", so that row can appear only when
            ' Spreadsheet was requested. A "PDF" row maps to "PDF" and is never listed by this
            ' overload.
            oDoc.DocumentType = DocumentListItem.GetDocumentTypeFromFileType(oDoc.RowFileType)

            ' Only a true value sets the flag; false leaves the default "N" and no image.
            If CBool(oRow.Item("IsInDocFolder")) = True Then oDoc.InDocFolder = "Y"
            If CBool(oRow.Item("IsShared")) = True Then oDoc.IsShared = "Y"

            Try
                ' The date is rebuilt from its yyyyMMdd text to drop the time, so a stored
                ' 14:30:05 yields DiaryDate at midnight and DiaryTime "14:30:05". Any conversion
                ' error leaves both at their defaults.
                oDoc.DiaryDate = Date.ParseExact(CDate(oRow.Item("DiaryDate")).ToString("yyyyMMdd"), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                oDoc.DiaryTime = CDate(oRow.Item("DiaryDate")).ToString("HH:mm:ss")
            Catch

            End Try

            Try
                oDoc.DocumentDate = Date.ParseExact(CDate(oRow.Item("DocumentDate")).ToString("yyyyMMdd"), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                oDoc.DocumentTime = CDate(oRow.Item("DocumentDate")).ToString("HH:mm:ss")
            Catch

            End Try

            oDoc.DocumentClass = oRow.Item("DocumentClassDescription").ToString
            oDoc.EmailFrom = oRow.Item("EMAILADDRESS").ToString
            oDoc.EmailTo = oRow.Item("ADDRESSTO").ToString


            ' A null version is treated as version 1.
            If Not IsDBNull(oRow.Item("CurrentVersion")) Then
                oDoc.CurrentVersion = CInt(oRow.Item("CurrentVersion"))
            Else
                oDoc.CurrentVersion = 1
            End If

            ' Runs after RowSubject and RowShortText are both set, because it reads them to derive
            ' Subject.
            oDoc.SetSubject()

            isAdded = False
            If addIt Then

                ' Select Case True takes the first case whose condition is True; with none true
                ' the row is built but not added.
                Select Case True
                    Case nListDocumentType = DaldaNo.DocumentListItem.ListDocumentType.Document And oDoc.DocumentType = "Document"
                        oDocs.Add(oDoc)
                        isAdded = True

                    Case nListDocumentType = DaldaNo.DocumentListItem.ListDocumentType.Spreadsheet And oDoc.DocumentType = "Spreadsheet"
                        oDocs.Add(oDoc)
                        isAdded = True

                    Case nListDocumentType = DaldaNo.DocumentListItem.ListDocumentType.Presentation And oDoc.DocumentType = "Presentation"
                        oDocs.Add(oDoc)
                        isAdded = True

                End Select
            End If

            ' The selected item is assigned only for rows that were added, and only when a
            ' non-zero reference was asked for. If several added rows share that reference, the
            ' last one wins.
            If isAdded Then
                If Not (nSelectedTrackReference = 0) Then
                    If oDoc.TrackReference = nSelectedTrackReference Then
                        oSelectedItem = oDoc
                    End If
                End If
            End If
        Next

        ' The sorted copy and the data set are both released; the returned items keep only copied
        ' values.
        Try
            oDataTable.Dispose()
        Catch
        End Try
        oDataTable = Nothing

        Try
            oDataSet.Dispose()
        Catch
        End Try
        oDataSet = Nothing

        Return oDocs
    End Function

    ''' <summary>
    ''' Items in the search results that carry a UserFields/TrackReference are gathered into a
    ''' &lt;Docs&gt; list of &lt;TR docno="n"&gt; elements and resolved through the database. Items
    ''' without one become index-only entries built from their Filename, Title, ShortName and Date.
    ''' Database rows come first in the result and index-only entries follow, in result order.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oResults As System.Xml.XmlDocument) As List(Of DocumentListItem)
        Dim oNewDoc As XmlDocument = New XmlDocument
        Dim oRoot As System.Xml.XmlElement = oNewDoc.CreateElement("Docs")
        oNewDoc.AppendChild(oRoot)

        Dim oEl As System.Xml.XmlElement
        Dim oResNode As System.Xml.XmlElement
        Dim oDocNoAttrib As System.Xml.XmlAttribute

        Dim oIndexDocs As List(Of DocumentListItem) = New List(Of DocumentListItem)
        Dim idx As Integer = 0
        Dim oDoc As DocumentListItem

        For Each oResNode In oResults.SelectNodes("evveVanResults/Item")
            ' oRoot is reused as a scratch variable for each item's TrackReference node, so the
            ' Docs element is found again by SelectSingleNode when appending.
            oRoot = Nothing
            oRoot = oResNode.SelectSingleNode("UserFields/TrackReference")
            If Not oRoot Is Nothing Then
                oEl = oNewDoc.CreateElement("TR")
                oEl.InnerText = oRoot.InnerText
                ' docno counts only items with a track reference, so the third such item gets
                ' docno "3" even if index-only items came between them.
                oNewDoc.SelectSingleNode("Docs").AppendChild(oEl)
                idx += 1
                oDocNoAttrib = oNewDoc.CreateAttribute("docno")
                oDocNoAttrib.Value = idx.ToString
                oEl.Attributes.SetNamedItem(oDocNoAttrib)
            Else
                ' Index-only items have no database row, so matter and class fields are "n/a",
                ' TrackReference and ActionID are 0, and Source is "Search Index".
                oDoc = New DocumentListItem

                oDoc.ClientName = "n/a"
                oDoc.MatterDescription = "n/a"
                oDoc.MatterCode = "n/a"
                oDoc.RowDocClass = "n/a"
                oDoc.RowIMDocID = "n/a"
                oDoc.TrackReference = 0
                Dim oField As XmlElement = oResNode.SelectSingleNode("Filename")
                Dim sFileName As String = oField.InnerText
                oDoc.FilePath = sFileName
                Dim sType As String
                ' The type is the text after the last dot, in upper case: "report.final.PDF" gives
                ' "PDF", and a name with no dot gives "" and so type "Unknown".
                If sFileName.LastIndexOf(".") < 0 Then
                    sType = ""
                Else
                    sType = sFileName.Substring(sFileName.LastIndexOf(".") + 1).ToUpper
                End If
                oDoc.Source = "Search Index"
                oDoc.RowFileType = sType
                oDoc.RowSubject = "n/a"
                oField = oResNode.SelectSingleNode("Title")
                If Not oField Is Nothing Then
                    oDoc.RowDocument = oField.InnerText
                Else
                    oDoc.RowDocument = ""
                End If
                oDoc.DocumentName = oDoc.RowDocument
                oField = oResNode.SelectSingleNode("ShortName")
                If Not oField Is Nothing Then
                    oDoc.RowShortText = oField.InnerText
                Else
                    oDoc.RowShortText = ""
                End If

                oDoc.ActionID = 0
                oDoc.DocumentType = DocumentListItem.GetDocumentTypeFromFileType(oDoc.RowFileType)

                oField = oResNode.SelectSingleNode("Date")
                If oField Is Nothing Then
                    oDoc.DiaryDate = Date.MinValue
                    oDoc.DocumentDate = Date.MinValue
                    oDoc.DiaryTime = ""
                    oDoc.DocumentTime = ""
                Else
                    ' A date text containing "0000-" is treated as having no date, giving the same
                    ' empty values as a missing Date node; any other text that fails to convert
                    ' leaves the defaults.
                    If oField.InnerText.IndexOf("0000-") < 0 Then
                        Try
                            oDoc.DiaryDate = CDate(oField.InnerText)
                            oDoc.DiaryTime = CDate(oField.InnerText).ToString("HH:mm:ss")
                        Catch
                        End Try
                        Try
                            oDoc.DocumentDate = CDate(oField.InnerText)
                            oDoc.DocumentTime = CDate(oField.InnerText).ToString("HH:mm:ss")
                        Catch
                        End Try
                    Else
                        oDoc.DiaryDate = Date.MinValue
                        oDoc.DocumentDate = Date.MinValue
                        oDoc.DiaryTime = ""
                        oDoc.DocumentTime = ""
                    End If
                End If

                oDoc.DocumentClass = ""
                oDoc.EmailFrom = ""
                oDoc.EmailTo = ""
                oDoc.CurrentVersion = 1
                oDoc.SetSubject()
                oIndexDocs.Add(oDoc)
            End If

        Next

        ' The handler privileges and the <Docs> XML are sent as quoted literals, with quotes
        ' doubled as in the main overload; the second argument is always the empty <IMDocs/>
        ' element.
        Dim sSQL As String = "EXEC [dbo].[ky_NETSPGetSearchDocumentsIM] '" & DocumentSelector.HandlerPrivileges.ToString & "', '<IMDocs/>', '" & oNewDoc.InnerXml.Replace("'", "''") & "'"
        Dim oDataSet As DataSet = Nothing

        Try
            oDataSet = GetDataSet(sSQL)
        Catch

        End Try

        Dim oDataTable As DataTable = Nothing
        ' A failed query or a missing table simply yields no database rows; the index-only entries
        ' are still returned.
        If oDataSet IsNot Nothing Then
            Try
                oDataTable = oDataSet.Tables(0)
            Catch
                oDataTable = Nothing
            End Try
        End If
        If oDataTable IsNot Nothing Then
            If oDataTable.Rows.Count = 0 Then
                oDataTable.Dispose()
                oDataTable = Nothing
            End If
        End If

        Dim oDocs As New List(Of DocumentListItem)
        Dim oRow As DataRow

        If Not oDataTable Is Nothing Then
            For Each oRow In oDataTable.Rows
                oDoc = New DocumentListItem
                oDoc.ClientName = oRow.Item("ClientName").ToString
                oDoc.MatterDescription = oRow.Item("MatterDescription").ToString
                oDoc.MatterCode = oRow.Item("MATTER").ToString
                oDoc.RowDocClass = oRow.Item("DocClass").ToString
                oDoc.RowIMDocID = oRow.Item("IMDocID").ToString
                If Not IsDBNull(oRow.Item("TrackReference")) Then
                    oDoc.TrackReference = CInt(oRow.Item("TrackReference"))
                Else
                    oDoc.TrackReference = 0
                End If

                oDoc.FilePath = oRow.Item("FilePath").ToString

                oDoc.Source = oRow.Item("DocumentSource").ToString
                oDoc.RowFileType = oRow.Item("TYPE").ToString
                oDoc.RowSubject = oRow.Item("Subject").ToString
                oDoc.RowDocument = oRow.Item("Document").ToString
                oDoc.DocumentName = oDoc.RowDocument
                oDoc.RowShortText = oRow.Item("ShortText").ToString
                If Not IsDBNull(oRow.Item("ACTIONID")) Then
                    oDoc.ActionID = CInt(oRow.Item("ACTIONID"))
                Else
                    oDoc.ActionID = 0
                End If
                oDoc.DocumentType = DocumentListItem.GetDocumentTypeFromFileType(oDoc.RowFileType)

                Try
                    ' Formatting to "dd MMM yyyy" and converting back drops the time part; the
                    ' time is kept separately in DiaryTime. Errors leave the defaults.
                    oDoc.DiaryDate = CDate(Format(oRow.Item("DiaryDate"), "dd MMM yyyy"))
                    oDoc.DiaryTime = CDate(oRow.Item("DiaryDate")).ToString("HH:mm:ss")
                Catch
                End Try

                Try
                    oDoc.DocumentDate = CDate(Format(oRow.Item("DocumentDate"), "dd MMM yyyy"))
                    oDoc.DocumentTime = CDate(oRow.Item("DocumentDate")).ToString("HH:mm:ss")
                Catch
                End Try

                oDoc.DocumentClass = oRow.Item("DocumentClassDescription").ToString
                oDoc.EmailFrom = oRow.Item("EMAILADDRESS").ToString
                oDoc.EmailTo = oRow.Item("ADDRESSTO").ToString

                If Not IsDBNull(oRow.Item("CurrentVersion")) Then
                    oDoc.CurrentVersion = CInt(oRow.Item("CurrentVersion"))
                Else
                    oDoc.CurrentVersion = 1
                End If

                oDoc.SetSubject()
                oDocs.Add(oDoc)
            Next

            Try
                oDataTable.Dispose()
            Catch
            End Try
            oDataTable = Nothing
        End If

        If Not oDataSet Is Nothing Then
            Try
                oDataSet.Dispose()
            Catch
            End Try
            oDataSet = Nothing
        End If

        ' Index-only entries are appended after all database rows, so they always end the list.
        Dim oIndexDoc As DocumentListItem
        For Each oIndexDoc In oIndexDocs
            oDocs.Add(oIndexDoc)
        Next

        Return oDocs
    End Function

    ''' <summary>
    ''' Wraps a single track reference in the results XML shape that the XML overload reads, so the
    ''' item is resolved through the database path.
    ''' </summary>
    Public Shared Function GetDocument(ByVal nTrackReference As Integer) As DocumentListItem
        ' Fudge
        Dim oResults As New XmlDocument
        Dim oItem As XmlElement
        Dim oUserFields As XmlElement
        Dim oTrackReference As XmlElement

        ' The resulting tree is
        ' <evveVanResults><Item><UserFields><TrackReference>n</TrackReference></UserFields></Item></evveVanResults>.
        Dim oRoot As XmlElement = oResults.CreateElement("evveVanResults")
        oResults.AppendChild(oRoot)
        oItem = oResults.CreateElement("Item")
        oRoot.AppendChild(oItem)
        oUserFields = oResults.CreateElement("UserFields")
        oItem.AppendChild(oUserFields)
        oTrackReference = oResults.CreateElement("TrackReference")
        oUserFields.AppendChild(oTrackReference)
        oTrackReference.InnerText = nTrackReference.ToString

        Dim oDocs As List(Of DocumentListItem) = Nothing
        Try
            oDocs = GetDocumentList(oResults)
        Catch

        End Try

        If oDocs Is Nothing Then Return Nothing
        ' Zero rows, or more than one row for the reference, both give Nothing, as does any
        ' exception in the lookup.
        If oDocs.Count <> 1 Then Return Nothing
        Return oDocs(0)
    End Function

    ''' <summary>
    ''' The type is a file extension without its dot, compared case-insensitively; "jpg" and "JPG"
    ''' both give "Image". Nothing and unlisted extensions give "Unknown".
    ''' </summary>
    Public Shared Function GetDocumentTypeFromFileType(ByVal sFileType As String) As String
        If sFileType Is Nothing Then Return "Unknown"
        Select Case sFileType.ToUpper
            Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
                Return "Image"
            Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
                Return "Multimedia"
            Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
                Return "Audio"
            Case "HTML", "HTM", "XML"
                Return "Web Page"
            Case "XLS", "XLSX", "CSV", "ODS"
                Return "Spreadsheet"
            Case "MSG", "EML", "OFT"
                Return "E-Mail"
            Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
                Return "Document"
            Case "PDF"
                Return "PDF"
            Case "PPT", "PPTX", "ODP"
                Return "Presentation"
            Case "XPS"
                Return "XPS Document"
            Case "ATTACHMENTS"
                Return "Attachments"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Uses RowSubject when it is non-empty; otherwise derives a shortened subject from
    ''' RowShortText.
    ''' </summary>
    Private Sub SetSubject()
        ' 19th Aug 05 - Stop super-long long subjects
        If Me.RowSubject = "" Then
            ' A Nothing short text makes Length throw; the Catch then leaves Subject as Nothing.
            Me.Subject = Me.RowShortText
            Try
                If Me.Subject.Length > 120 Then
                    Me.Subject = Me.Subject.Substring(0, 120)
                End If
                ' Cuts at spaces until the last space sits at index 99 or less. For example a
                ' 120-character text with spaces at 105 and 90 is cut to 105 characters and then
                ' stops, because its last space is at 90. Text with no spaces stays at up to 120
                ' characters.
                Do Until Me.Subject.LastIndexOf(" ") <= 99
                    Me.Subject = Me.Subject.Substring(0, Me.Subject.LastIndexOf(" "))
                Loop
            Catch
            End Try
        Else
            Me.Subject = Me.RowSubject
        End If
    End Sub

    ''' <summary>
    ''' oSelected is late-bound: it needs a Count and an item(index) member. If Count cannot be read
    ''' or is 0, nothing is copied and the clipboard is left alone.
    ''' </summary>
    Public Shared Sub CreateCopyList(ByVal oSelected As Object)
        If oSelected Is Nothing Then Exit Sub

        Dim nSelectedCount As Integer = 0
        Try
            nSelectedCount = oSelected.Count
        Catch
        End Try
        If nSelectedCount = 0 Then Exit Sub

        Dim oResults As New System.Xml.XmlDocument
        Dim oDocElement As Xml.XmlElement
        Dim oAttrib As Xml.XmlAttribute

        Dim oRoot As XmlElement = oResults.CreateElement("copydocs")
        oResults.AppendChild(oRoot)

        Dim oDoc As DocumentListItem
        Dim idx As Integer
        For idx = 0 To nSelectedCount - 1
            oDoc = Nothing
            Try
                ' Items that are not DocumentListItem instances give Nothing from TryCast.
                oDoc = TryCast(oSelected.item(idx), DocumentListItem)
            Catch
            End Try

            ' Each item becomes <doc imdocid="..." trackreference="..." filepath="..."/> under a
            ' <copydocs> root, in selection order.
            oDocElement = oResults.CreateElement("doc")
            oRoot.AppendChild(oDocElement)
            oAttrib = oResults.CreateAttribute("imdocid")
            oAttrib.Value = oDoc.RowIMDocID
            oDocElement.Attributes.SetNamedItem(oAttrib)
            oAttrib = oResults.CreateAttribute("trackreference")
            oAttrib.Value = oDoc.TrackReference.ToString
            oDocElement.Attributes.SetNamedItem(oAttrib)
            oAttrib = oResults.CreateAttribute("filepath")
            oAttrib.Value = oDoc.FilePath
            oDocElement.Attributes.SetNamedItem(oAttrib)
        Next

        ' The clipboard's previous content is replaced by the XML as plain text; WPF clipboard
        ' calls need to run on an STA thread.
        System.Windows.Clipboard.Clear()
        System.Windows.Clipboard.SetText(oResults.InnerXml)

    End Sub

    ''' <summary>
    ''' Records an access to this item's TrackReference with the logged-on handler and a reason; it
    ''' does the same work as the Shared overload below.
    ''' </summary>
    Public Sub LogAccess(ByVal sReason As String)
        Dim oData As KHData = Nothing
        Try
            ' If the data object cannot be created, the method returns without logging.
            oData = New KHData
        Catch
        End Try
        If oData Is Nothing Then Exit Sub

        ' The array order sets the order in which the procedure receives TrackReference, Handler
        ' and Comment; OLE DB binds parameters by position, not by name.
        Dim oParms(2) As OleDb.OleDbParameter
        Dim oParamTR As New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
        oParamTR.Value = Me.TrackReference
        Dim oParamH As New OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
        oParamH.Value = LogonHandler.sHandler
        Dim oParamC As New OleDb.OleDbParameter("Comment", OleDb.OleDbType.VarChar, 500)
        ' The reason is cut to the 500-character size of the Comment parameter and then trimmed,
        ' so a cut that ends in spaces stores fewer than 500 characters. Nothing becomes an empty
        ' string.
        If String.IsNullOrEmpty(sReason) Then
            sReason = String.Empty
        Else
            If sReason.Length > 500 Then
                sReason = sReason.Substring(0, 500).Trim
            End If
        End If
        oParamC.Value = sReason

        oParms(0) = oParamTR
        oParms(1) = oParamH
        oParms(2) = oParamC

        ' Failures in the call and in disposal are swallowed, so a failed log does not interrupt
        ' the caller.
        Try
            oData.ExecuteNonQuery("[dbo].[ky_NETSPDocumentAccess]", oParms, True)
        Catch
        End Try
        Try
            oData.Dispose()
        Catch
        End Try
        Try
            oData = Nothing
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Same logging as the instance method, for callers that have only a track reference and no
    ''' item.
    ''' </summary>
    Public Shared Sub LogAccess(ByVal nTrackReference As Integer, ByVal sReason As String)
        Dim oData As KHData = Nothing
        Try
            oData = New KHData
        Catch
        End Try
        If oData Is Nothing Then Exit Sub

        Dim oParms(2) As OleDb.OleDbParameter
        Dim oParamTR As New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
        oParamTR.Value = nTrackReference
        Dim oParamH As New OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
        oParamH.Value = LogonHandler.sHandler
        Dim oParamC As New OleDb.OleDbParameter("Comment", OleDb.OleDbType.VarChar, 500)
        If String.IsNullOrEmpty(sReason) Then
            sReason = String.Empty
        Else
            If sReason.Length > 500 Then
                sReason = sReason.Substring(0, 500).Trim
            End If
        End If
        oParamC.Value = sReason

        oParms(0) = oParamTR
        oParms(1) = oParamH
        oParms(2) = oParamC

        Try
            oData.ExecuteNonQuery("[dbo].[ky_NETSPDocumentAccess]", oParms, True)
        Catch
        End Try
        Try
            oData.Dispose()
        Catch
        End Try
        Try
            oData = Nothing
        Catch
        End Try

    End Sub

End Class
