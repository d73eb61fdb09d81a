''' <summary>
''' The database side of the document list and the selector: the statements DaldaNo builds, run as
''' it runs them, against the functions of Evlavel.sql. WPF types are not loaded (Mono lacks them).
''' </summary>
Public Class DocumentListDataTests
    Implements IDisposable

    ''' <summary>
    ''' The single quote makes every statement that embeds the matter code double its quotes, and
    ''' the random eight hex characters from the Guid keep each run's matter apart, so Dispose
    ''' deletes only this run's rows.
    ''' </summary>
    Private ReadOnly msMatter As String = "T6'" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly msHandler As String = "T6" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' These hold the track references of the three documents the constructor adds; xUnit builds a
    ''' new instance for each test, so each test gets its own three documents.
    ''' </summary>
    Private ReadOnly mnLetter, mnBooked, mnSheet As Integer

    ''' <summary>
    ''' Each value becomes a parameter numbered by its position. MakeCommand sends them as $1, $2
    ''' and so on, untyped, so the name "p" plays no part. The result is the first table, or Nothing
    ''' when the statement returns no rows.
    ''' </summary>
    Private Shared Function Run(ByVal sSQL As String, ByVal ParamArray oValues() As Object) As DataTable
        Using oData As New KHData
            Return oData.FillDataSet(sSQL, oValues.Select(Function(o) CType(New SqlParameter("p", o), Common.DbParameter)).ToArray, False).Tables.Cast(Of DataTable).FirstOrDefault
        End Using
    End Function

    ''' <summary>
    ''' The file path is built from the name and the type: "Letter" and "DOCX" give
    ''' "/case/Letter.DOCX". The new TrackReference is read back through RETURNING.
    ''' </summary>
    Private Function AddDocument(ByVal nAction As Integer, ByVal nFolder As Integer, ByVal sIMDocID As String, ByVal sType As String, ByVal sDocument As String, ByVal sDiaryDate As String) As Integer
        Return CInt(Run("INSERT INTO dbo.Documents (Matter, ActionID, DocFolderID, DocClass, IMDocID, FilePath, DocumentSource, Type, Attachments, Document, DiaryDate) VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11) RETURNING TrackReference",
            msMatter, nAction, nFolder, "T6LET", sIMDocID, "/case/" & sDocument & "." & sType, "Case", sType, "Y", sDocument, sDiaryDate).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Seeds one matter, the document class, a handler with privileges 7, and three documents. The
    ''' letter has action 5, no folder and no store ID. The booked document has action 6, is in
    ''' folder 3 and has a quoted store ID. The sheet has action 5 and an empty store ID.
    ''' </summary>
    Public Sub New()
        Run("INSERT INTO dbo.Matters VALUES ($1, $2, $3)", msMatter, "O'Neill & Co", "Lease")
        Run("INSERT INTO dbo.DocumentClasses VALUES ($1, $2) ON CONFLICT DO NOTHING", "T6LET", "Letter")
        Run("INSERT INTO dbo.Handlers (Code, Name, Privileges) VALUES ($1, $2, $3)", msHandler, "Ann Smith", 7)
        ' Passing Nothing as the store ID reaches the database as NULL, because MakeCommand turns
        ' a missing value into DBNull.
        mnLetter = AddDocument(5, 0, Nothing, "DOCX", "Letter", "2024-01-02 10:30:00")
        mnBooked = AddDocument(6, 3, "store'1.docx", "DOCX", "Booked", "2024-02-01")
        mnSheet = AddDocument(5, 0, "", "XLSX", "Sheet", "2024-03-01")
    End Sub

    ''' <summary>
    ''' Removes the rows the test added: its matter's documents with their versions and access rows, the matter,
    ''' the handler and the document class.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' All the deletes run in one statement. The version and access rows are found through the
        ' track references that the document delete returns, and $1 serves both matter filters.
        Run("WITH d AS (DELETE FROM dbo.Documents WHERE Matter = $1 RETURNING TrackReference), " &
            "v AS (DELETE FROM dbo.DocumentVersions WHERE TrackReference IN (SELECT TrackReference FROM d)), a AS (DELETE FROM dbo.DocumentAccess WHERE TrackReference IN (SELECT TrackReference FROM d)), " &
            "m AS (DELETE FROM dbo.Matters WHERE Code = $1), h AS (DELETE FROM dbo.Handlers WHERE Code = $2) DELETE FROM dbo.DocumentClasses WHERE Code = $3", msMatter, msHandler, "T6LET")
    End Sub

    ''' <summary>
    ''' The statement as DocumentListItem.GetDocumentList(matter, …) builds it.
    ''' </summary>
    Private Function GetDocumentsIM(ByVal nAction As Integer, ByVal nFolder As Integer, ByVal sIMDocs As String) As DataTable
        ' The matter and the store list are spliced into the EXEC text, so their quotes are
        ' doubled. MakeCommand then turns that text into a function call with these literal
        ' arguments.
        Return SharedGlobals.GetDataSet("EXEC [dbo].[ky_NETSPGetDocumentsIM] '" & msMatter.Replace("'", "''") & "', '" & nAction.ToString & "', '" & nFolder.ToString & "', '" & sIMDocs.Replace("'", "''") & "'").Tables(0)
    End Function

    ''' <summary>
    ''' Checks both that each column is present and its .NET type, so a column returned as the wrong
    ''' type fails here. The column name is the failure message.
    ''' </summary>
    Private Shared Sub AssertColumns(ByVal oTable As DataTable, ByVal oType As Type, ByVal ParamArray sNames() As String)
        For Each sName As String In sNames
            Assert.True(oTable.Columns.Contains(sName), sName)
            Assert.Equal(oType, oTable.Columns(sName).DataType)
        Next
    End Sub

    <Fact>
    Public Sub MatterDocumentsComeWithTheColumnsTheListReads()
        ' Action and folder 0 with a store list that names the booked document should bring back
        ' all three rows.
        Dim oTable As DataTable = GetDocumentsIM(0, 0, "<IMDocs><Doc id=""store'1.docx""/></IMDocs>")

        ' The order of the rows is not under test, so the references are sorted before comparing.
        Assert.Equal({mnLetter, mnBooked, mnSheet}, oTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TrackReference"))).OrderBy(Function(n) n))
        AssertColumns(oTable, GetType(String), "DocClass", "IMDocID", "FilePath", "DocumentSource", "TYPE", "Attachments", "Subject", "Document", "ShortText", "DocumentClassDescription", "EMAILADDRESS", "ADDRESSTO")
        AssertColumns(oTable, GetType(Integer), "TrackReference", "ACTIONID", "CurrentVersion")
        AssertColumns(oTable, GetType(Boolean), "IsInDocFolder", "IsShared")
        AssertColumns(oTable, GetType(Date), "DiaryDate", "DocumentDate")

        Dim oLetter As DataRow = oTable.Select("TrackReference = " & mnLetter)(0)
        Assert.Equal("Letter", oLetter("DocumentClassDescription"))
        Assert.Equal("Y", oLetter("Attachments"))
        ' The time part of the diary date must survive the round trip.
        Assert.Equal(New Date(2024, 1, 2, 10, 30, 0), oLetter("DiaryDate"))
        Assert.False(CBool(oLetter("IsInDocFolder")))
        Assert.True(CBool(oTable.Select("TrackReference = " & mnBooked)(0)("IsInDocFolder")))
        ' No version rows exist for the letter in this test, yet its current version is 1.
        Assert.Equal(1, oLetter("CurrentVersion"))
    End Sub

    <Fact>
    Public Sub ActionFolderAndStoreListPickTheRows()
        Dim fnPicked = Function(oTable As DataTable) oTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TrackReference"))).OrderBy(Function(n) n).ToArray()

        ' 0 means all; a document held in the store is listed only when the store lists it.
        Assert.Equal({mnLetter, mnSheet}, fnPicked(GetDocumentsIM(0, 0, "<IMDocs/>")))
        ' Action 5 drops the booked document, which has action 6.
        Assert.Equal({mnLetter, mnSheet}, fnPicked(GetDocumentsIM(5, 0, "<IMDocs><Doc id=""store'1.docx""/></IMDocs>")))
        ' Folder 3 keeps only the booked document.
        Assert.Equal({mnBooked}, fnPicked(GetDocumentsIM(0, 3, "<IMDocs><Doc id=""store'1.docx""/></IMDocs>")))
        ' The booked document matches action 6, but the store list does not name it, so nothing is
        ' listed.
        Assert.Empty(fnPicked(GetDocumentsIM(6, 0, "<IMDocs><Doc id=""other.docx""/></IMDocs>")))
    End Sub

    <Fact>
    Public Sub TrackReferenceListPicksTheDocumentsInOrder()
        ' The Docs list and statement as GetDocumentList(XmlDocument) builds them.
        Dim sDocs As String = "<Docs><TR docno=""1"">" & mnSheet & "</TR><TR docno=""2"">999999999</TR><TR docno=""3"">" & mnLetter & "</TR></Docs>"
        Dim oTable As DataTable = SharedGlobals.GetDataSet("EXEC [dbo].[ky_NETSPGetSearchDocumentsIM] '7', '<IMDocs/>', '" & sDocs.Replace("'", "''") & "'").Tables(0)

        ' The unknown reference 999999999 is dropped. The rows follow docno order, so the sheet
        ' comes first although the letter was added earlier.
        Assert.Equal({mnSheet, mnLetter}, oTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("TrackReference"))))
        AssertColumns(oTable, GetType(String), "ClientName", "MatterDescription", "MATTER")
        ' Row 0 is the sheet, and its client name comes from its matter.
        Assert.Equal("O'Neill & Co", oTable.Rows(0)("ClientName"))
        Assert.Equal(msMatter, oTable.Rows(1)("MATTER"))
    End Sub

    <Fact>
    Public Sub VersionsComeBackForATrackReference()
        ' Two versions are added for the booked document, with a quoted store ID.
        For Each sVersion As String In {"1", "2"}
            Run("INSERT INTO dbo.DocumentVersions (TrackReference, IMDocID, Version, FilePath, Comments, Handler) VALUES ($1, $2, $3, $4, $5, $6)", mnBooked, "store'1.docx", sVersion, "/v" & sVersion, "Version " & sVersion, msHandler)
        Next
        ' A bare version for the letter checks that the procedure returns only the rows of the
        ' asked track reference.
        Run("INSERT INTO dbo.DocumentVersions (TrackReference, Version) VALUES ($1, $2)", mnLetter, 1)

        ' The statement as DocumentVersioningItem.GetDocumentHistory builds it.
        Dim oTable As DataTable = SharedGlobals.GetDataSet("EXEC [dbo].[ky_NETSPGetDocumentVersioning] '" & mnBooked.ToString & "', '" & "store'1.docx".Replace("'", "''") & "'").Tables(0)

        ' The newest version comes first.
        Assert.Equal({2, 1}, oTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Version"))))
        AssertColumns(oTable, GetType(Integer), "DAVID", "TrackReference", "Version")
        AssertColumns(oTable, GetType(String), "IMDocID", "FilePath", "ShortComments", "Comments", "Handler", "HandlerName")
        AssertColumns(oTable, GetType(Date), "Timestamp")
        ' HandlerName is looked up from the handler code of the version.
        Assert.Equal("Ann Smith", oTable.Rows(0)("HandlerName"))
        Assert.Equal("/v2", oTable.Rows(0)("FilePath"))
    End Sub

    <Fact>
    Public Sub AccessIsLoggedWithHandlerAndComment()
        ' The comment as LogAccess cuts it: its first 500 characters, trimmed.
        Dim sComment As String = (New String("x"c, 499) & " " & New String("y"c, 100)).Substring(0, 500).Trim
        Using oData As New KHData
            ' With bStoredProcedure True the parameter names are ignored, so their order must
            ' match the function's arguments.
            oData.ExecuteNonQuery("[dbo].[ky_NETSPDocumentAccess]", {New SqlParameter("TrackReference", mnLetter), New SqlParameter("Handler", msHandler), New SqlParameter("Comment", sComment)}, True)
        End Using

        Dim oRow As DataRow = Run("SELECT Handler, Comment FROM dbo.DocumentAccess WHERE TrackReference = $1", mnLetter).Rows(0)
        Assert.Equal(msHandler, oRow("Handler"))
        ' The 500-character cut ends on the space after the 499 x's, and Trim removes that space,
        ' leaving exactly 499 x's.
        Assert.Equal(New String("x"c, 499), oRow("Comment"))
    End Sub

    <Fact>
    Public Sub SelectorFindsTheMatterAndTheHandlersPrivileges()
        Using oData As New KHData
            ' This is the same single Value parameter that the selector's GetFirstRow sends.
            Dim oMatter As DataRow = oData.FillDataSet("[dbo].[ky_NETSPGetMatter]", {New SqlParameter("Value", msMatter)}, True).Tables(0).Rows(0)
            Assert.Equal({msMatter, "O'Neill & Co", "Lease"}, {oMatter("Code"), oMatter("ClientName"), oMatter("Description")})
            ' An unknown code gives zero rows, which the selector reports as no such matter.
            Assert.Equal(0, oData.FillDataSet("[dbo].[ky_NETSPGetMatter]", {New SqlParameter("Value", "T6NONE")}, True).Tables(0).Rows.Count)
            ' The privileges come back as the seeded 7.
            Assert.Equal(7, oData.FillDataSet("[dbo].[ky_NETSPGetHandlerPrivileges]", {New SqlParameter("Value", msHandler)}, True).Tables(0).Rows(0)("Privileges"))
        End Using
    End Sub

End Class
