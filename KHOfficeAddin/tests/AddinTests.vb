<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each job as Office runs it: OfficeHost starts the stand-in Word, Excel or PowerPoint on a file, loads the add-in
''' registered beside these tests, fires ribbon controls or a close, and answers each dialog through its own controls.
''' </summary>
Public Class AddinTests
	Implements IClassFixture(Of AddinTests.Installed), IDisposable

	''' <summary>
	''' xUnit builds this fixture once before the first test of the class and disposes it after the
	''' last, so the add-in stays registered and the matter exists for every test.
	''' </summary>
	Public Class Installed
		Implements IDisposable

		Public Sub New()
			Host("register", Path.Combine(msBin, "KHOfficeAddin.dll"))
			' ON CONFLICT DO NOTHING lets the insert pass when a T004 row is left over from an
			' interrupted run.
			Query("INSERT INTO dbo.Matters (Code, ClientName, Description) VALUES ($1, $2, $3) ON CONFLICT DO NOTHING", "T004", "Test client", "Add-in tests")
		End Sub

		''' <summary>
		''' Unregisters the add-in and removes what the tests filed: T004's documents, their versions, stored files and
		''' access rows, the matter and the signed-in handler.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			Host("unregister", Path.Combine(msBin, "KHOfficeAddin.dll"))
			' Read before the delete, because each filed document's stored files sit in a folder
			' under this store that is named after its track reference.
			Dim sStore As String = Query("SELECT Value FROM dbo.AddinSettings WHERE Name = $1", "DocumentStore").Rows(0)(0).ToString
			' PostgreSQL runs every data-modifying CTE even when only d is selected, so versions,
			' access rows, the matter and the handler go with the documents in one statement. The
			' returned track references name the folders to remove.
			For Each oRow As DataRow In Query("WITH d AS (DELETE FROM dbo.Documents WHERE Matter = $1 RETURNING TrackReference), " &
				"v AS (DELETE FROM dbo.DocumentVersions WHERE TrackReference IN (SELECT TrackReference FROM d)), a AS (DELETE FROM dbo.DocumentAccess WHERE TrackReference IN (SELECT TrackReference FROM d)), " &
				"m AS (DELETE FROM dbo.Matters WHERE Code = $1), h AS (DELETE FROM dbo.Handlers WHERE Code = $2) SELECT TrackReference FROM d", "T004", "T4H").Rows
				Dim sStored As String = Path.Combine(sStore, oRow(0).ToString)
				' A track reference without a folder is skipped instead of throwing.
				If Directory.Exists(sStored) Then Directory.Delete(sStored, True)
			Next
		End Sub
	End Class

	Private Shared ReadOnly msBin As String = AppDomain.CurrentDomain.BaseDirectory
	''' <summary>
	''' xUnit creates a new instance of the test class for each test, so each test gets its own
	''' empty folder, removed again in Dispose.
	''' </summary>
	Private ReadOnly msFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "KHOfficeAddinTests", Guid.NewGuid.ToString("N"))).FullName

	Public Sub Dispose() Implements IDisposable.Dispose
		Directory.Delete(msFolder, True)
	End Sub

	''' <summary>
	''' Runs with the default application-data folder.
	''' </summary>
	Private Shared Function Host(ByVal ParamArray sArgs() As String) As String
		Return HostWith(Nothing, sArgs)
	End Function

	''' <summary>
	''' Runs OfficeHost (with sConfig as the application-data folder when given) and returns what it printed. A Windows
	''' path (one with a backslash) reaches the add-in as it is only without MONO_IOMAP.
	''' </summary>
	Private Shared Function HostWith(ByVal sConfig As String, ByVal ParamArray sArgs() As String) As String
		' Runs OfficeHost.exe under mono. The executable path and each argument are wrapped in
		' double quotes, so a path containing spaces stays one argument.
		Dim oStart As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(msBin, "OfficeHost.exe")}.Concat(sArgs).Select(Function(s) """" & s & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
		If sConfig IsNot Nothing Then oStart.EnvironmentVariables("XDG_CONFIG_HOME") = sConfig
		If sArgs.Any(Function(s) s.Contains("\")) Then oStart.EnvironmentVariables.Remove("MONO_IOMAP")
		Using oProcess As Process = Process.Start(oStart)
			' Both pipes are drained asynchronously before waiting, because a child that fills an
			' unread pipe blocks and WaitForExit would then stall until the timeout.
			Dim oOutput As Task(Of String) = oProcess.StandardOutput.ReadToEndAsync, oError As Task(Of String) = oProcess.StandardError.ReadToEndAsync
			' After 60 seconds the host is killed. The second WaitForExit lets it finish exiting,
			' so ExitCode and both outputs are complete before they are read.
			If Not oProcess.WaitForExit(60000) Then oProcess.Kill()
			oProcess.WaitForExit()
			' On failure the message carries both stdout and stderr.
			Assert.True(oProcess.ExitCode = 0, oOutput.Result & oError.Result)
			Return oOutput.Result
		End Using
	End Function

	''' <summary>
	''' Each parameter is named "p" while the SQL refers to $1, $2 and so on, so binding follows the
	''' order of oValues. FirstOrDefault returns Nothing when the statement yields no table, and
	''' callers of UPDATE or INSERT ignore the result.
	''' </summary>
	Private Shared Function Query(ByVal sSQL As String, ByVal ParamArray oValues() As Object) As DataTable
		Using oData As New EvlavelData.KHData
			Return oData.FillDataSet(sSQL, oValues.Select(Function(o) CType(New SqlParameter("p", o), Common.DbParameter)).ToArray, False).Tables.Cast(Of DataTable).FirstOrDefault
		End Using
	End Function

	''' <summary>
	''' Overwrites any file of that name in the test's folder and returns the full path.
	''' </summary>
	Private Function NewFile(ByVal sName As String, ByVal sText As String) As String
		File.WriteAllText(Path.Combine(msFolder, sName), sText)
		Return Path.Combine(msFolder, sName)
	End Function

	Private Shared Function TrackReference(ByVal sOutput As String) As Integer
		' Takes the last match, so after several steps it is the most recent reference printed.
		' For example, "property EvlavelTrackReference=42" gives 42. Last throws when no such line
		' was printed.
		Return CInt(Regex.Matches(sOutput, "property EvlavelTrackReference=(\d+)").Cast(Of Match).Last.Groups(1).Value)
	End Function

	''' <summary>
	''' What OfficeHost printed after the last run of that step.
	''' </summary>
	Private Shared Function After(ByVal sOutput As String, ByVal sStep As String) As String
		' The capture runs line by line until the next line starting with "after " or "dialog: ".
		' For example, "after close:\npath: x\nsaved: False\n" gives "path: x\nsaved: False\n".
		Return Regex.Matches(sOutput, "after " & Regex.Escape(sStep) & ":\n((?:(?!after |dialog: ).*\n)*)").Cast(Of Match).Last.Groups(1).Value
	End Function

	Private Shared Function Version(ByVal nTrackReference As Integer, ByVal nVersion As Integer) As DataRow
		' Rows(0) throws when that version of that document does not exist.
		Return Query("SELECT d.Matter, d.Type, d.CurrentVersion, v.FilePath, v.Handler FROM dbo.Documents d JOIN dbo.DocumentVersions v ON v.TrackReference = d.TrackReference WHERE d.TrackReference = $1 AND v.Version = $2", nTrackReference, nVersion).Rows(0)
	End Function

	''' <summary>
	''' The document was filed in T004 as a new case document: renamed NAME_REF.ext, stamped and saved, its version 1
	''' stored with sStored in it. Returns its track reference.
	''' </summary>
	Private Function AssertFiled(ByVal sOutput As String, ByVal sName As String, ByVal sType As String, ByVal sStored As String) As Integer
		Dim nTrackReference As Integer = TrackReference(sOutput)
		' The renamed path must be followed directly by "saved: True". For example, letter.docx
		' with reference 42 must appear as letter_42.docx in the test folder.
		Assert.Contains("path: " & Path.Combine(msFolder, Path.GetFileNameWithoutExtension(sName) & "_" & nTrackReference & Path.GetExtension(sName)) & vbLf & "saved: True", sOutput)
		Assert.Contains("property EvlavelVersionNumber=1", sOutput)
		' The site ID stamped on the document must equal this database's SiteGuid setting.
		Assert.Contains("property EvlavelSiteID=" & Query("SELECT Value FROM dbo.AddinSettings WHERE Name = $1", "SiteGuid").Rows(0)(0).ToString, sOutput)
		Dim oVersion As DataRow = Version(nTrackReference, 1)
		Assert.Equal({"T004", sType}, {oVersion("Matter").ToString, oVersion("Type").ToString})
		Assert.Contains(sStored, File.ReadAllText(oVersion("FilePath").ToString))
		Return nTrackReference
	End Function

	<Fact>
	Public Sub RegisterAndUnregister()
		Dim sAddin As String = Path.Combine(msBin, "KHOfficeAddin.dll")
		' The fixture has already registered the add-in, so unregistering prints its path and the
		' next run loads nothing.
		Assert.Equal("unregistered " & sAddin & vbLf, Host("unregister", sAddin))
		Assert.StartsWith("loaded: " & vbLf, Host("word", NewFile("a.docx", "")))
		' Registered again so the remaining tests and the fixture's Dispose still find it.
		Host("register", sAddin)
		For Each sApp As String In {"word", "excel", "powerpoint"}
			' The extensions are just the application names, since only a path is passed for each
			' host.
			Assert.StartsWith("loaded: KHOfficeAddin" & vbLf, Host(sApp, NewFile("a." & sApp, "")))
		Next
	End Sub

	<Fact>
	Public Sub SaveToCaseInWord()
		' A side file of properties carrying a different site ID. Filing must replace it with this
		' site's SiteGuid, which AssertFiled checks.
		File.WriteAllText(NewFile("letter.docx", "Dear Sir") & ".props", "EvlavelSiteID=another site")
		Dim sOutput As String = Host("word", Path.Combine(msFolder, "letter.docx"), "answer:T004", "btnWordSaveToCase")
		Assert.Contains("dialog: Save to Evlavel: File this document in matter: -> T004", sOutput)
		AssertFiled(sOutput, "letter.docx", "DOCX", "Dear Sir")
	End Sub

	<Fact>
	Public Sub SaveToCaseInExcel()
		AssertFiled(Host("excel", NewFile("book.xlsx", "1;2"), "answer:T004", "btnExcelSaveToCase"), "book.xlsx", "XLSX", "1;2")
	End Sub

	<Fact>
	Public Sub SaveToCaseCancelledOrWithAnUnknownMatterFilesNothing()
		' Cancel at the matter prompt, then an unknown matter whose error dialog is answered OK.
		Dim sOutput As String = Host("excel", NewFile("book.xlsx", ""), "answer:Cancel", "btnExcelSaveToCase", "answer:NOMATTER", "answer:OK", "btnExcelSaveToCase")
		' Every printed path still has the original name, so the workbook was never renamed.
		Assert.Equal(3, Regex.Matches(sOutput, "path: " & Regex.Escape(Path.Combine(msFolder, "book.xlsx"))).Count)
		Assert.Contains("dialog: KHOfficeAddin: Error saving document to Case. Save To Result: -2 |  | There is no matter NOMATTER in Evlavel. -> OK", sOutput)
		' The first prompt, the second prompt and the error make three dialogs, so nothing else
		' asked the user.
		Assert.Equal(3, Regex.Matches(sOutput, "dialog: ").Count)
	End Sub

	''' <summary>
	''' The PDF filed last under that name: in T004, its version 1 a PDF of the document's text.
	''' </summary>
	Private Shared Sub AssertPdfFiled(ByVal sName As String, ByVal sText As String)
		' max(TrackReference) picks the newest document filed under that name.
		Dim oVersion As DataRow = Version(CInt(Query("SELECT max(TrackReference) FROM dbo.Documents WHERE Document = $1", sName).Rows(0)(0)), 1)
		Assert.Equal({"T004", "PDF"}, {oVersion("Matter").ToString, oVersion("Type").ToString})
		' (.|\n)* is needed because . does not match a newline. "(text) '" is the PDF operator
		' that shows the string on a new line.
		Assert.Matches("^%PDF-1\.4(.|\n)*" & Regex.Escape("(" & sText & ") '"), File.ReadAllText(oVersion("FilePath").ToString))
	End Sub

	<Fact>
	Public Sub SaveAsPDFFilesAPdfAndLeavesTheDocumentAsItIs()
		Dim sFile As String = NewFile("opinion.docx", "Note")
		' The Word document keeps its name, its saved state and its text after the PDF is filed.
		Assert.Equal("path: " & sFile & vbLf & "saved: True" & vbLf & "text: Note" & vbLf, After(Host("word", sFile, "answer:T004", "btnWordSaveAsPDF"), "btnWordSaveAsPDF"))
		AssertPdfFiled("opinion.pdf", "Note")
		Dim sOutput As String = Host("word", NewFile("letter.docx", "Dear Sir"), "answer:T004", "btnWordSaveToCase", "answer:T004", "btnWordSaveAsPDF")
		Dim nTrackReference As Integer = TrackReference(sOutput)
		' Filing the PDF of an already filed document leaves its state exactly as the earlier save
		' did. The PDF is named after the renamed document.
		Assert.Equal(After(sOutput, "btnWordSaveToCase"), After(sOutput, "btnWordSaveAsPDF"))
		AssertPdfFiled("letter_" & nTrackReference & ".pdf", "Dear Sir")
	End Sub

	<Fact>
	Public Sub SaveStoresACaseDocumentAndFilesAnyOther()
		' In Word, typed text goes in front, so the text becomes "Re: Dear Sir".
		Dim sOutput As String = Host("word", NewFile("letter.docx", "Dear Sir"), "answer:T004", "btnWordSaveToCase", "type:Re: ", "btnWordSave")
		Dim oVersion As DataRow = Version(TrackReference(sOutput), 1)
		Assert.Equal("Re: Dear Sir", File.ReadAllText(oVersion("FilePath").ToString))
		' Saving a filed document overwrites version 1 in place and does not add a version.
		Assert.Equal(1, CInt(oVersion("CurrentVersion")))
		Assert.Contains("saved: True", After(sOutput, "btnWordSave"))
		' A save of an unfiled PowerPoint document asks for a matter and files it like Save to
		' Case.
		AssertFiled(Host("powerpoint", NewFile("slides.pptx", "S1"), "answer:T004", "btnExcelPowerpointSave"), "slides.pptx", "PPTX", "S1")
	End Sub

	<Fact>
	Public Sub FindInCaseLogsTheAccess()
		Dim sOutput As String = Host("excel", NewFile("book.xlsx", ""), "answer:T004", "btnExcelSaveToCase", "btnExcelFindInCase")
		' Only the matter prompt appears, so Find in Case on a filed workbook shows no dialog of
		' its own.
		Assert.Equal(1, Regex.Matches(sOutput, "dialog: ").Count)
		Assert.Equal("Find in Case", Query("SELECT Comment FROM dbo.DocumentAccess WHERE TrackReference = $1", TrackReference(sOutput)).Rows(0)(0).ToString)
	End Sub

	<Fact>
	Public Sub FindInCaseOfAnUnfiledDocumentOrInPowerPointSaysWhy()
		Assert.Contains("dialog: Cannot find document: This document does not appear to exist in Case.", Host("word", NewFile("a.docx", ""), "answer:OK", "btnWordFindInCase"))
		' PowerPoint is driven through the Excel button ids.
		Assert.Contains("dialog: Cannot find document: This application does not support Find in Case -> OK", Host("powerpoint", NewFile("a.pptx", ""), "answer:OK", "btnExcelFindInCase"))
	End Sub

	<Fact>
	Public Sub About()
		' Dialog lines print joined by " | ". The version 1 comes from the test database's
		' DatabaseVersion setting.
		Assert.Contains("dialog: About KHOfficeAddin: KHOfficeAddin 1.0.0.0 | Running in Microsoft Excel | Evlavel database version 1 -> OK", Host("excel", NewFile("a.xlsx", ""), "answer:OK", "btnExcelAbout"))
	End Sub

	<Fact>
	Public Sub InsertTrackReferenceAndWithVersion()
		Dim sOutput As String = Host("word", NewFile("letter.docx", "Dear Sir"), "answer:T004", "btnWordSaveToCase", "btnWordInsertTrackRef", "btnWordInsertTrackRefAndVersion")
		Dim nTrackReference As Integer = TrackReference(sOutput)
		' Splitting at the first "=" keeps the text up to the site property, which must directly
		' follow "saved: False". Inserting therefore leaves the document unsaved.
		Assert.EndsWith("saved: False" & vbLf & "property EvlavelSiteID", After(sOutput, "btnWordInsertTrackRef").Split({"="c})(0))
		Assert.EndsWith("text: " & nTrackReference & "Dear Sir" & vbLf, After(sOutput, "btnWordInsertTrackRef"))
		' Each insertion lands where the previous one ended. With reference 42 the text goes from
		' "42Dear Sir" to "4242/1Dear Sir".
		Assert.EndsWith("text: " & nTrackReference & nTrackReference & "/1Dear Sir" & vbLf, After(sOutput, "btnWordInsertTrackRefAndVersion"))
	End Sub

	<Fact>
	Public Sub UpdateFieldsShowsTheNewVersion()
		Dim sOutput As String = Host("word", NewFile("letter.docx", "Dear Sir"), "answer:T004", "btnWordSaveToCase", "btnWordInsertTrackRefAndVersion", "call:SaveAsVersion", "btnWordUpdateDocFields")
		Dim nTrackReference As Integer = TrackReference(sOutput)
		' Version 2 is stored, but the inserted field still shows /1 until the fields are updated.
		Assert.Contains("property EvlavelVersionNumber=2" & vbLf & "text: " & nTrackReference & "/1Dear Sir" & vbLf, After(sOutput, "call:SaveAsVersion"))
		Assert.EndsWith("text: " & nTrackReference & "/2Dear Sir" & vbLf, After(sOutput, "btnWordUpdateDocFields"))
	End Sub

	<Fact>
	Public Sub SaveAsVersionStoresTheNextVersion()
		' In Excel, typed text is appended, so "v1" becomes "v1+v2".
		Dim sOutput As String = Host("excel", NewFile("book.xlsx", "v1"), "answer:T004", "btnExcelSaveToCase", "type:+v2", "call:SaveAsVersion")
		Dim oVersion As DataRow = Version(TrackReference(sOutput), 2)
		Assert.Equal({"v1+v2", "2"}, {File.ReadAllText(oVersion("FilePath").ToString), oVersion("CurrentVersion").ToString})
		Assert.Matches("^path: .+\nsaved: True\nproperty EvlavelSiteID=.+\nproperty EvlavelTrackReference=\d+\nproperty EvlavelVersionNumber=2\n$", After(sOutput, "call:SaveAsVersion"))
		' SaveAsVersion on a workbook that was never filed reports result -1, whereas an unknown
		' matter gives -2.
		Assert.Contains("dialog: KHOfficeAddin: Error saving document to Case. Save To Result: -1 -> OK", Host("excel", NewFile("a.xlsx", ""), "answer:OK", "btnExcelFindInCase", "answer:OK", "call:SaveAsVersion"))
	End Sub

	<Fact>
	Public Sub DocumentInformation()
		Dim sOutput As String = Host("word", NewFile("letter.docx", ""), "answer:OK", "btnWordDocInfo", "answer:T004", "btnWordSaveToCase", "answer:OK", "btnWordDocInfo")
		Dim nTrackReference As Integer = TrackReference(sOutput)
		Assert.Contains("dialog: Document Information: This document is not saved in Evlavel. -> OK", sOutput)
		' The matter line joins the matter code and its description.
		Assert.Contains("dialog: Document Information: Track Reference: " & nTrackReference & " | Version: 1 | Matter: T004 Add-in tests | File: " & Version(nTrackReference, 1)("FilePath").ToString & " -> OK", sOutput)
	End Sub

	<Fact>
	Public Sub FileSaveWithAndWithoutBlobStorage()
		Dim sOutput As String = Host("word", NewFile("plain.docx", "A"), "type:B", "FileSave")
		' With blob storage off, FileSave writes the file in place, with no prompt and no
		' renaming.
		Assert.Equal("path: " & Path.Combine(msFolder, "plain.docx") & vbLf & "saved: True" & vbLf & "text: BA" & vbLf, After(sOutput, "FileSave"))
		Assert.Equal("BA", File.ReadAllText(Path.Combine(msFolder, "plain.docx")))
		' Restored to N in the Finally so that later tests run without blob storage.
		Query("UPDATE dbo.AddinSettings SET Value = $1 WHERE Name = $2", "Y", "UseAzureBlobStorage")
		' A file outside the add-in's folders (here a drive path) is saved through the case document as well.
		Dim sOutside As String = Path.Combine(msFolder, "Q:\outside.docx")
		Try
			AssertFiled(Host("word", NewFile("blob.docx", "A"), "type:B", "answer:T004", "FileSave"), "blob.docx", "DOCX", "BA")
			' This file is never written by the test. Its backslash makes HostWith remove
			' MONO_IOMAP.
			Assert.Contains("dialog: Save to Evlavel: File this document in matter: -> Cancel", Host("word", sOutside, "answer:Cancel", "FileSave"))
		Finally
			Query("UPDATE dbo.AddinSettings SET Value = $1 WHERE Name = $2", "N", "UseAzureBlobStorage")
			' -f keeps rm quiet when the host never created the file.
			Process.Start("rm", "-f """ & sOutside & """").WaitForExit()
		End Try
	End Sub

	<Fact>
	Public Sub BeforeCloseInWordAsksAndCancelsOrDoesNotSave()
		Dim sFile As String = NewFile("letter.docx", "A")
		' Cancel keeps the document open and unsaved, and Don't Save then closes it.
		Dim sOutput As String = Host("word", sFile, "type:B", "answer:Cancel", "close", "answer:Don't Save", "close")
		Assert.Contains("dialog: Microsoft Word: Do you want to save the changes you made to letter.docx? -> Cancel" & vbLf & "after close:" & vbLf & "path: " & sFile & vbLf & "saved: False", sOutput)
		Assert.EndsWith("-> Don't Save" & vbLf & "after close:" & vbLf & "closed: " & sFile & vbLf & "saved: True" & vbLf, sOutput)
		' Neither answer wrote the typed text to disk.
		Assert.Equal("A", File.ReadAllText(sFile))
	End Sub

	<Fact>
	Public Sub BeforeCloseInExcelSavesWhenAsked()
		Dim sFile As String = NewFile("book.xlsx", "A")
		Dim sOutput As String = Host("excel", sFile, "type:B", "answer:Save", "close")
		Assert.Contains("dialog: Microsoft Excel: Do you want to save the changes you made to book.xlsx? -> Save", sOutput)
		Assert.EndsWith("closed: " & sFile & vbLf & "saved: True" & vbLf, sOutput)
		' Save wrote the appended text.
		Assert.Equal("AB", File.ReadAllText(sFile))
		' An unchanged workbook closes without any prompt.
		Assert.EndsWith("after close:" & vbLf & "closed: " & sFile & vbLf & "saved: True" & vbLf, Host("excel", sFile, "close"))
	End Sub

	<Fact>
	Public Sub BeforeCloseInPowerPointDoesNotSaveWhenAsked()
		Dim sFile As String = NewFile("slides.pptx", "A")
		Assert.Contains("dialog: Microsoft Powerpoint: Do you want to save the changes you made to slides.pptx? -> Don't Save" & vbLf & "after close:" & vbLf & "closed: " & sFile, Host("powerpoint", sFile, "type:B", "answer:Don't Save", "close"))
		Assert.Equal("A", File.ReadAllText(sFile))
	End Sub

	''' <summary>
	''' An application-data folder whose connection setting is AzureSQL, so that KHData signs in through the add-in.
	''' </summary>
	Private Function AzureConfig() As String
		' KHData.ini goes under Evlavel/KHFramework below the returned root, which HostWith passes
		' as XDG_CONFIG_HOME.
		Dim sConfig As String = Directory.CreateDirectory(Path.Combine(msFolder, "config", "Evlavel", "KHFramework")).FullName
		File.WriteAllLines(Path.Combine(sConfig, "KHData.ini"), {"DTValue=AzureSQL", "AllTogetherNow=Server=tcp:;Initial Catalog=;User ID=;Password="})
		Return Path.Combine(msFolder, "config")
	End Function

	<Fact>
	Public Sub BeforeCloseWithoutAConnectionOffersToCloseAnyway()
		Dim sFile As String = NewFile("letter.docx", "A")
		' The three answers go, in order, to the connection error, the sign-in notice and the
		' close-anyway question.
		Dim sOutput As String = HostWith(AzureConfig, "word", sFile, "type:B", "answer:OK", "answer:OK", "answer:Yes", "close")
		Assert.Matches("dialog: Cannot connect to Evlavel: .+ -> OK", sOutput)
		Assert.Contains("dialog: Your Office application needs to close: You have not authenticated yourself with Evlavel365.", sOutput)
		' Yes closes the document unsaved and then quits the application.
		Assert.Contains("dialog: Close anyway?: Close this document without saving? -> Yes" & vbLf & "after close:" & vbLf & "closed: " & sFile & vbLf & "saved: False" & vbLf & "quit" & vbLf, sOutput)
		Assert.Equal("A", File.ReadAllText(sFile))
		sFile = NewFile("slides.pptx", "A")
		' In PowerPoint, No leaves the document open and unsaved.
		Assert.EndsWith("-> No" & vbLf & "after close:" & vbLf & "path: " & sFile & vbLf & "saved: False" & vbLf, HostWith(AzureConfig, "powerpoint", sFile, "type:B", "answer:OK", "answer:OK", "answer:No", "close"))
	End Sub

	''' <summary>
	''' The test's own encryption: AES with key and IV from PBKDF2 of the passphrase and today's yyyyMMdd.
	''' </summary>
	Private Shared Function Encrypt(ByVal sText As String, ByVal sPassphrase As String) As String
		' The key (32 bytes) and then the IV (16 bytes) are drawn in turn from one PBKDF2 stream
		' of 1000 iterations. With the date as salt, the same text encrypts differently on
		' different days.
		Using oKey As New Security.Cryptography.Rfc2898DeriveBytes(sPassphrase, Text.Encoding.UTF8.GetBytes(Date.Now.ToString("yyyyMMdd")), 1000), oAes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
			Dim oData() As Byte = Text.Encoding.UTF8.GetBytes(sText)
			Return Convert.ToBase64String(oAes.CreateEncryptor(oKey.GetBytes(32), oKey.GetBytes(16)).TransformFinalBlock(oData, 0, oData.Length))
		End Using
	End Function

	<Fact>
	Public Sub StoredCredentialsSignInToTheDatabase()
		' The local connection is parsed for the host, port, database, user and password that are
		' rebuilt into RQ.
		Dim oLocal As New Npgsql.NpgsqlConnectionStringBuilder(EvlavelData.KHData.GetDataValue("AllTogetherNow", EvlavelData.KHData.ConnectionInfo.ConnectionString))
		' The handler whose address RR holds. The fixture's Dispose removes it.
		Query("INSERT INTO dbo.Handlers (Code, Name, EmailAddress) VALUES ($1, $2, $3) ON CONFLICT DO NOTHING", "T4H", "Add-in tester", "addin.tester@example.com")
		' A fresh GUID serves as the passphrase for RQ and RR and is itself stored in RP.
		Dim sRP As String = Guid.NewGuid.ToString
		Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Evlavel\KHFramework")
			oKey.SetValue("RP", Encrypt(sRP, "<RP_PASSPHRASE>"))
			oKey.SetValue("RQ", Encrypt("Server=tcp:" & oLocal.Host & "," & oLocal.Port & ";Initial Catalog=" & oLocal.Database & ";User ID=" & oLocal.Username & ";Password=" & oLocal.Password, sRP))
			oKey.SetValue("RR", Encrypt("addin.tester@example.com", sRP))
			' Flushed before the host starts, so it reads the new values.
			oKey.Flush()
		End Using
		Dim sOutput As String
		Try
			' Assigned inside Try. If HostWith throws, the registry values are still removed and
			' the exception skips the asserts below.
			sOutput = HostWith(AzureConfig, "word", NewFile("letter.docx", "A"), "answer:T004", "btnWordSaveToCase")
		Finally
			Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Evlavel\KHFramework", True)
				For Each sName As String In {"RP", "RQ", "RR"}
					oKey.DeleteValue(sName)
				Next
				oKey.Flush()
			End Using
		End Try
		' Only the matter prompt appears, so no sign-in prompt was needed.
		Assert.Equal(1, Regex.Matches(sOutput, "dialog: ").Count)
		' The version is recorded under T4H, the handler whose address was stored.
		Assert.Equal("T4H", Version(AssertFiled(sOutput, "letter.docx", "DOCX", "A"), 1)("Handler").ToString)
	End Sub

End Class
