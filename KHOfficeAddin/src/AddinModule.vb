' Adds case-store commands to Word, Excel and PowerPoint through ribbon buttons, a backstage
' button, an intercepted File Save and the hosts' before-close events. Nearly every entry point
' first calls CheckAzureAuthentication. On the first call in the process, it runs a test query
' that pulls connection details from encrypted registry values through an event handler. It then
' creates the shared moCaseDoc bound to the host, and CheckConnectionValid decides whether the
' action may go on. Saves go through moCaseDoc, and when a save returns a new track reference,
' SetNewDocAzureProps renames the file with a "_<reference>" suffix and stamps custom properties
' through SetCaseDocProps. The open commands download a chosen document into a temp folder and
' stamp the same properties, while the close handlers ask whether to save and may use timers to
' quit the host once the event has returned.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

''' <summary>
''' The Guid and ProgId are the COM identity Office uses to find this add-in through its
''' registration, so changing either makes Office see a different add-in.
''' </summary>
<System.Runtime.InteropServices.Guid("091DBB8B-54FB-458D-A6CF-34D5B57863E3"), System.Runtime.InteropServices.ProgId("KHOfficeAddin.AddinModule")>
Public Class AddinModule
	Inherits ObroVik.MSO.ADXAddinModule

	''' <summary>
	''' Cached temp folder path, filled on first read of TempFolderPath; an empty value means no
	''' folder has been created yet for this module.
	''' </summary>
	Private msTempFolder As String = String.Empty
	''' <summary>
	''' Case-document helper shared by every command; CheckAzureAuthentication creates it on first
	''' use and shutdown clears it, and each case method exits early while it is Nothing.
	''' </summary>
	Private moCaseDoc As KHCaseDocs.CaseDoc
	''' <summary>
	''' Shared, so the test query runs at most once per process whichever module instance or command
	''' triggers it.
	''' </summary>
	Private Shared mbConnectionChecked As Boolean = False

	''' <summary>
	''' Owns the ribbon controls and host-event components that InitializeComponent creates; Dispose
	''' releases them and GetContainer hands the same container to the base class.
	''' </summary>
	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerNonUserCode()>
	Public Sub New()
		MyBase.New()
		' Wires the data layer's shared AzureHandler event before any component exists; no
		' matching RemoveHandler appears in this class, so the subscription lasts for the process.
		AddHandler EvlavelData.KHData.AzureHandler, AddressOf Globals.SetAzureHandler
		' Visual styles are enabled before InitializeComponent and before any dialog is built, so
		' the add-in's forms draw with themed controls.
		System.Windows.Forms.Application.EnableVisualStyles()
		InitializeComponent()
	End Sub

	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Base disposal sits in Finally so it still runs if disposing the component container
		' throws.
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	''' <summary>
	''' Takes oCaseDoc ByRef so the caller's field, normally moCaseDoc, is the one that gets
	''' created. The connection test and the case-doc creation are independent, so a failed test
	''' still leaves a case document for the later commands to use.
	''' </summary>
	Private Shared Sub CheckAzureAuthentication(ByRef oCaseDoc As KHCaseDocs.CaseDoc, ByVal HostApplication As Object)

		' The credential handler is attached only around the test query, so the data layer can ask
		' for connection details while it connects; it is removed after the Finally block whatever
		' happened.
		AddHandler EvlavelData.KHData.AzureAuthentication, AddressOf AzureAuthentication
		Dim oData As EvlavelData.KHData = Nothing

		Try
			oData = New EvlavelData.KHData(True, True)
			oData.ApplicationName("KHFramework")
			' The flag is set before the query runs, so a query that throws (swallowed by the bare
			' Catch) is still not repeated on later clicks.
			If mbConnectionChecked = False Then
				mbConnectionChecked = True
				' The statement reads no table and only proves that a connection can be opened;
				' any failure is reported back through AzureError and AzureIP rather than thrown.
				oData.FillDataSetFromStatementWithoutTransaction("SELECT 1", True)
				If Not String.IsNullOrEmpty(oData.AzureError) Then
					Dim sError As String = oData.AzureError
					' The IP line and restart advice are added only when the data layer reports an
					' IP. The host name comes from the TypeOf checks, so an unrecognised host
					' leaves the sentence ending in "restart ".
					If Not String.IsNullOrEmpty(oData.AzureIP) Then
						sError &= vbCrLf & vbCrLf & "Your IP Address: (" & oData.AzureIP & ")"
						sError &= vbCrLf & vbCrLf & "Please ask your IT support to grant this access to you."
						sError &= vbCrLf & vbCrLf & "Once access has been granted you must restart "
						If TypeOf HostApplication Is Microsoft.Office.Interop.Word.Application Then
							sError &= "Word"
						ElseIf TypeOf HostApplication Is Microsoft.Office.Interop.Excel.Application Then
							sError &= "Excel"
						ElseIf TypeOf HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
							sError &= "PowerPoint"
						End If
					End If

					MsgBox(sError, MsgBoxStyle.Exclamation, "Cannot connect to Evlavel")

				End If
			End If

		Catch
		Finally
			If oData IsNot Nothing Then
				' Disposal failures are swallowed so they cannot stop the handler removal and
				' case-doc creation that follow.
				Try
					oData.Dispose()
				Catch
				End Try
				oData = Nothing
			End If
		End Try
		RemoveHandler EvlavelData.KHData.AzureAuthentication, AddressOf AzureAuthentication

		' The case document is created once; later calls only repeat the connection test, and that
		' test is skipped once the shared flag is set.
		If oCaseDoc IsNot Nothing Then Exit Sub

		Try
			oCaseDoc = New KHCaseDocs.CaseDoc
		Catch ex As Exception
			MsgBox(ex.ToString & " - " & ex.Message)
		End Try
		' Each host assignment has its own Try so one failure is reported without stopping the
		' others. TryCast yields Nothing for a non-matching host, so for a Word, Excel or
		' PowerPoint host exactly one of the three fields is non-Nothing.
		Try
			oCaseDoc.moWordApp = TryCast(HostApplication, Microsoft.Office.Interop.Word.Application)
		Catch ex As Exception
			MsgBox(ex.ToString & " - " & ex.Message)
		End Try
		Try
			oCaseDoc.moExcelApp = TryCast(HostApplication, Microsoft.Office.Interop.Excel.Application)
		Catch ex As Exception
			MsgBox(ex.ToString & " - " & ex.Message)
		End Try
		Try
			oCaseDoc.moPowerPointApp = TryCast(HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
		Catch ex As Exception
			MsgBox(ex.ToString & " - " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Opens or creates HKCU\Software\Evlavel\&lt;sApplicationName&gt; with read-write access.
	''' Returns Nothing if any level cannot be opened or created.
	''' </summary>
	Friend Shared Function GetAppRegistryKey(ByVal sApplicationName As String) As Microsoft.Win32.RegistryKey

		Dim oRKeySoftware As Microsoft.Win32.RegistryKey = Nothing
		Dim oRKeyEvlavel As Microsoft.Win32.RegistryKey
		Dim oRKeyApp As Microsoft.Win32.RegistryKey

		Try
			' Open failures are ignored on purpose, because the code then falls through to
			' CreateSubKey, which opens the key if it exists or creates it otherwise.
			oRKeySoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
		Catch ex As Exception
			' Don't care about error
		End Try

		If oRKeySoftware Is Nothing Then
			Try
				oRKeySoftware = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
			Catch ex As Exception
				Return Nothing
			End Try
		End If

		' Any Nothing along the chain returns Nothing, so callers must test the result, as
		' AzureAuthentication does.
		If oRKeySoftware Is Nothing Then Return Nothing

		oRKeyEvlavel = Nothing
		Try
			oRKeyEvlavel = oRKeySoftware.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
		Catch ex As Exception
			' Don't care about error
		End Try
		If oRKeyEvlavel Is Nothing Then
			Try
				oRKeyEvlavel = oRKeySoftware.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
			Catch ex As Exception
				Return Nothing
			End Try
		End If

		If oRKeyEvlavel Is Nothing Then Return Nothing
		' Each parent key is closed only after its child has been obtained. The returned key stays
		' open, and the caller owns it and must Close it.
		oRKeySoftware.Close()
		oRKeyApp = Nothing
		Try
			oRKeyApp = oRKeyEvlavel.OpenSubKey(sApplicationName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
		Catch ex As Exception
			' Don't care about error
		End Try
		If oRKeyApp Is Nothing Then
			Try
				oRKeyApp = oRKeyEvlavel.CreateSubKey(sApplicationName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
			Catch ex As Exception
				Return Nothing
			End Try
		End If

		If oRKeyApp Is Nothing Then Return Nothing
		oRKeyEvlavel.Close()
		Return oRKeyApp
	End Function

	''' <summary>
	''' Event handler that fills the ByRef server, port, database, user, password and email values
	''' from an encrypted connection string and email stored under the app's registry key. If any
	''' required value is still empty afterwards, it hands all of them to the interactive
	''' authentication routine. Registry values: RP is decrypted with a fixed phrase and becomes the
	''' key for RQ (connection string) and RR (email). Every Decrypt call also receives today's date
	''' as yyyyMMdd.
	''' </summary>
	Private Shared Sub AzureAuthentication(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)

		Dim oAppRegKey As Microsoft.Win32.RegistryKey = Nothing
		Try
			oAppRegKey = GetAppRegistryKey("KHFramework")
		Catch
		End Try

		' Both start empty, so a missing key or any failed read or decrypt leaves sRQ empty.
		' Splitting "" gives one empty part that matches no branch, and the missing-details check
		' then starts interactive authentication.
		Dim sRQ As String = String.Empty
		Dim sRP As String = String.Empty
		If oAppRegKey IsNot Nothing Then
			' We have a registry key
			Try
				Dim oValue As Object = Nothing
				oValue = oAppRegKey.GetValue("RP")
				If oValue IsNot Nothing Then
					sRP = oValue.ToString
				End If
			Catch
				sRP = String.Empty
			End Try

			If Not String.IsNullOrEmpty(sRP) Then
				Try
					sRP = Encryption.Decrypt(sRP, "<RP_PASSPHRASE>", Format(DateTime.Now, "yyyyMMdd"))
				Catch
					sRP = String.Empty
				End Try
			End If

			' RQ is read only when RP decrypted to something, because the decrypted RP is the key
			' for RQ.
			If sRP <> String.Empty Then
				Try
					Dim oValue As Object = Nothing
					oValue = oAppRegKey.GetValue("RQ")
					If oValue IsNot Nothing Then
						sRQ = oValue.ToString
					Else
						sRQ = String.Empty
					End If
				Catch
					sRQ = String.Empty
				End Try
			End If

			If Not String.IsNullOrEmpty(sRQ) Then
				Try
					sRQ = Encryption.Decrypt(sRQ, sRP, Format(DateTime.Now, "yyyyMMdd"))
				Catch
					sRQ = String.Empty
				End Try
			End If

		End If

		' Worked example: "Server=tcp:srv1,1433;Initial Catalog=db1;User ID=u1;Password=p1" gives
		' server "srv1" and port ",1433" (the Substring at the last comma keeps the comma),
		' database "db1", user "u1" and password "p1".
		Dim oParts() As String = sRQ.Split(";"c)
		Dim sPart As String
		Dim sValue As String
		For Each sPart In oParts
			sValue = String.Empty
			' Keys match only as a lowercase prefix of the untrimmed part, so a part such as "
			' Database=db1" with a leading space matches none of the prefix tests.
			If sPart.ToLower.IndexOf("server") = 0 Then
				Try
					' Takes everything after the first "=". A part with no "=" gets IndexOf -1, so
					' Substring(0) returns the whole part: "server" alone becomes the server name.
					sValue = (sPart.Substring(sPart.IndexOf("=") + 1)).Trim
				Catch
				End Try
				' Outputs are assigned only for non-empty values, so a key missing from the string
				' leaves whatever the data layer passed in. The same holds for the database, user
				' and password branches.
				If Not String.IsNullOrEmpty(sValue) Then
					If sValue.ToLower.IndexOf("tcp:") = 0 Then
						sValue = sValue.Substring(4) ' Strip off "tcp:" chars.
					End If
					' Without a comma the port is cleared; the port is not among the required
					' values checked below, so an empty port alone does not trigger interactive
					' authentication.
					If sValue.LastIndexOf(",") > -1 Then
						sAzurePort = sValue.Substring(sValue.LastIndexOf(","))
						sAzureServer = sValue.Substring(0, sValue.LastIndexOf(","))
					Else
						sAzurePort = String.Empty
						sAzureServer = sValue
					End If
				End If
			ElseIf sPart.ToLower.IndexOf("initial catalog") = 0 Or sPart.ToLower.IndexOf("database") = 0 Then
				Try
					sValue = (sPart.Substring(sPart.IndexOf("=") + 1)).Trim
				Catch
				End Try
				If Not String.IsNullOrEmpty(sValue) Then
					sAzureDatabase = sValue
				End If
			ElseIf sPart.ToLower.IndexOf("user") = 0 Then
				Try
					sValue = (sPart.Substring(sPart.IndexOf("=") + 1)).Trim
				Catch
				End Try
				If Not String.IsNullOrEmpty(sValue) Then
					sAzureUsername = sValue
				End If
			ElseIf sPart.ToLower.IndexOf("password") > -1 Or sPart.ToLower.IndexOf("pwd") > -1 Then
				Try
					sValue = (sPart.Substring(sPart.IndexOf("=") + 1)).Trim
				Catch
				End Try
				If Not String.IsNullOrEmpty(sValue) Then
					sAzurePassword = sValue
				End If
			End If
		Next
		Dim oRRValue As Object = Nothing
		' The email, unlike the other outputs, is reset first, so it comes only from RR. If
		' oAppRegKey is Nothing, the GetValue call throws and the Catch leaves it empty.
		sAzureEmailAddress = String.Empty
		Try
			oRRValue = Nothing
			oRRValue = oAppRegKey.GetValue("RR")
			If oRRValue IsNot Nothing Then
				sAzureEmailAddress = oRRValue.ToString
			Else
				sAzureEmailAddress = String.Empty
			End If
		Catch ex As Exception
			sAzureEmailAddress = String.Empty
		End Try
		If oAppRegKey IsNot Nothing Then oAppRegKey.Close()
		If Not String.IsNullOrEmpty(sAzureEmailAddress) Then
			Try
				' RR is decrypted with the decrypted RP as the key; if Decrypt throws, the empty
				' Catch leaves the value as it was read from the registry.
				sAzureEmailAddress = Encryption.Decrypt(sAzureEmailAddress, sRP, Format(DateTime.Now, "yyyyMMdd"))
			Catch
			End Try
		End If
		' Each later test runs only while nothing is yet missing. The outcome is the same as an Or
		' of the five emptiness tests: server, database, email, user and password are all
		' required.
		Dim bDetailsMissing As Boolean = False
		If String.IsNullOrEmpty(sAzureServer) Then bDetailsMissing = True
		If Not bDetailsMissing Then If String.IsNullOrEmpty(sAzureDatabase) Then bDetailsMissing = True
		If Not bDetailsMissing Then If String.IsNullOrEmpty(sAzureEmailAddress) Then bDetailsMissing = True
		If Not bDetailsMissing Then If String.IsNullOrEmpty(sAzureUsername) Then bDetailsMissing = True
		If Not bDetailsMissing Then If String.IsNullOrEmpty(sAzurePassword) Then bDetailsMissing = True

		If bDetailsMissing Then
			' The interactive routine gets every value ByRef, so whatever it fills in is what the
			' data layer receives when this handler returns.
			KHAzureAuthentication.AzureAuthentication.AzureAuthentication(sAzureMaster, sAzureProvider, sAzureServer, sAzurePort, sAzureDatabase, sAzureUsername, sAzurePassword, sAzureEmailAddress)
		End If

	End Sub

	''' <summary>
	''' Open-from-case downloads land here; the folder is created once per module by
	''' CreateATempFolder(True) and reused until the module goes away.
	''' </summary>
	Private ReadOnly Property TempFolderPath As String
		Get
			If String.IsNullOrEmpty(msTempFolder) Then
				msTempFolder = CreateATempFolder(True)
			End If
			Return msTempFolder
		End Get
	End Property

	''' <summary>
	''' Returns the container InitializeComponent filled, creating an empty one if the base class
	''' asks before any exists.
	''' </summary>
	Public Overrides Function GetContainer() As System.ComponentModel.IContainer
		If components Is Nothing Then
			components = New System.ComponentModel.Container()
		End If
		Return components

	End Function

	<System.Runtime.InteropServices.ComRegisterFunctionAttribute()>
	Public Overloads Shared Sub AddinRegister(ByVal t As System.Type)
		' COM registration and unregistration call these shared hooks with the add-in type, and
		' they delegate to the base class's register routines.
		ADXRegister(t)
	End Sub
	<System.Runtime.InteropServices.ComUnregisterFunctionAttribute()>
	Public Overloads Shared Sub AddinUnregister(ByVal t As System.Type)
		ADXUnregister(t)
	End Sub

	Public Overrides Sub UninstallControls()
		MyBase.UninstallControls()
	End Sub

	''' <summary>
	''' Returns True unless the configured database type is "AzureSQL" and the connection string
	''' contains "tcp:;", meaning the server value after "tcp:" is empty. For example,
	''' "Server=tcp:;Database=db1" fails the check, while any non-Azure type passes. On failure it
	''' shows the message and returns False.
	''' </summary>
	Public Shared Function CheckConnectionValid() As Boolean

		' Starts as not-OK, so an exception while reading the connection info also blocks the
		' action and shows the message.
		Dim bNotOK As Boolean = True

		Try
			' check the connection type.
			If EvlavelData.KHData.GetDataValue("DTValue", EvlavelData.KHData.ConnectionInfo.DBType) = "AzureSQL" Then
				If EvlavelData.KHData.GetDataValue("AllTogetherNow", EvlavelData.KHData.ConnectionInfo.ConnectionString).IndexOf("tcp:;") = -1 Then
					' connection is ok
					bNotOK = False
				End If
			Else
				bNotOK = False
			End If
		Catch ex As Exception
		End Try

		If bNotOK Then
			MsgBox("You have not authenticated yourself with Evlavel365." & vbCrLf & vbCrLf & "Please do this first by logging in to Evlavel" & vbCrLf & "then restart your Microsoft Office Applications", MsgBoxStyle.Exclamation, "Your Office application needs to close")
			Return False
		End If

		Return True

	End Function

	Public Shared Shadows ReadOnly Property CurrentInstance() As AddinModule
		Get
			' Casts the base class's current instance to this type, giving Nothing if the running
			' module is of another type.
			Return TryCast(ObroVik.MSO.ADXAddinModule.CurrentInstance, AddinModule)
		End Get
	End Property

	''' <summary>
	''' Each of these three accessors returns Nothing unless the host is that application, so
	''' callers can test the result instead of the host type.
	''' </summary>
	Public ReadOnly Property ExcelApp() As Microsoft.Office.Interop.Excel.Application
		Get
			Return TryCast(HostApplication, Microsoft.Office.Interop.Excel.Application)
		End Get
	End Property

	Public ReadOnly Property WordApp() As Microsoft.Office.Interop.Word.Application
		Get
			Return TryCast(HostApplication, Microsoft.Office.Interop.Word.Application)
		End Get
	End Property

	Public ReadOnly Property PowerPointApp() As Microsoft.Office.Interop.PowerPoint.Application
		Get
			Return TryCast(HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
		End Get
	End Property

	Private Sub AddinModule_AddinBeginShutdown(sender As Object, e As EventArgs) Handles Me.AddinBeginShutdown

		Try
			' improves speed at exit.
			moCaseDoc = Nothing
		Catch
		End Try

		Try
			GC.Collect()
		Catch
		End Try

	End Sub

	Private Sub AddinModule_AddinStartupComplete(sender As Object, e As EventArgs) Handles Me.AddinStartupComplete

	End Sub

	Public Sub About()
		' About is skipped when the database is not compatible; it needs no case document and no
		' connection check.
		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Exit Sub
		Dim oAbout As KHCaseDocs.fAbout
		oAbout = New KHCaseDocs.fAbout(HostApplication,
			My.Application.Info.ProductName,
			My.Application.Info.Version.ToString)
		oAbout.ShowDialog()
		oAbout = Nothing
	End Sub

	Public Sub InsertTrackRef()
		Dim bError As Boolean

		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Exit Sub

		' bError starts True and the Nothing test is wrapped in Try. The same guard opens each
		' case method below, so none of them runs before CheckAzureAuthentication has created
		' moCaseDoc.
		bError = True
		Try
			bError = (moCaseDoc Is Nothing)
		Catch ex As Exception
		End Try
		If bError Then Exit Sub

		' The False argument here is the only difference from InsertTrackRefAndVersion; the field
		' update afterwards makes the inserted values show at once.
		moCaseDoc.DocumentVersionInfo(False)

		moCaseDoc.UpdateDocFields()

	End Sub

	Public Sub InsertTrackRefAndVersion()
		Dim bError As Boolean

		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Exit Sub

		bError = True
		Try
			bError = (moCaseDoc Is Nothing)
		Catch ex As Exception
		End Try
		If bError Then Exit Sub

		moCaseDoc.DocumentVersionInfo(True)
		moCaseDoc.UpdateDocFields()

	End Sub

	Public Sub UpdateDocFields()
		Dim bError As Boolean

		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Exit Sub

		bError = True
		Try
			bError = (moCaseDoc Is Nothing)
		Catch ex As Exception
		End Try
		If bError Then Exit Sub

		moCaseDoc.UpdateDocFields()

	End Sub

	Public Sub ShowDocInfo()
		Dim bError As Boolean

		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Exit Sub

		bError = True
		Try
			bError = (moCaseDoc Is Nothing)
		Catch ex As Exception
		End Try
		If bError Then Exit Sub

		moCaseDoc.ShowDocInfo()
	End Sub

	Public Function SaveDocument(ByRef nNewAzureTrackReference As Integer) As Integer
		Dim nRet As Integer
		Dim bError As Boolean

		' -1 means the database is incompatible or there is no case document, which is distinct
		' from the case document's own codes and from 0 for success.
		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Return -1

		bError = True
		Try
			bError = (moCaseDoc Is Nothing)
		Catch ex As Exception
		End Try
		If bError Then Return -1

		' save normally
		nRet = moCaseDoc.SaveToCase(False, nNewAzureTrackReference)

		If nRet <> 0 Then
			' -3999 is returned without a message. Any other non-zero code is shown along with the
			' case document's error text, which is cleared after showing so it does not repeat on
			' the next failure.
			If nRet <> -3999 Then
				Dim sError As String = "Error saving document to Case. Save To Result: " + nRet.ToString

				If moCaseDoc.sKHDErrorString <> "" Then
					sError &= vbCrLf & vbCrLf & moCaseDoc.sKHDErrorString
					moCaseDoc.sKHDErrorString = ""
				End If
				MsgBox(sError)
			End If
			Return nRet
		Else
			Return 0
		End If

	End Function

	''' <summary>
	''' Same flow as SaveDocument, but the PDF flag is passed through and both -3999 and -3998 skip
	''' the message. The caller's nNewAzureTrackReference is filled ByRef by the case document.
	''' </summary>
	Public Function SaveToCase(ByVal bAsPDF As Boolean, ByRef nNewAzureTrackReference As Integer) As Integer
		Dim nRet As Integer
		Dim bError As Boolean

		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Return -1

		bError = True
		Try
			bError = (moCaseDoc Is Nothing)
		Catch ex As Exception
		End Try
		If bError Then Return -1

		' save normally
		nRet = moCaseDoc.SaveToCase(bAsPDF, nNewAzureTrackReference)

		If nRet <> 0 Then
			If nRet <> -3999 And nRet <> -3998 Then
				Dim sError As String = "Error saving document to Case. Save To Result: " + nRet.ToString

				If moCaseDoc.sKHDErrorString <> "" Then
					sError &= vbCrLf & vbCrLf & moCaseDoc.sKHDErrorString
					moCaseDoc.sKHDErrorString = ""
				End If
				MsgBox(sError)
			End If
			Return nRet
		Else
			Return 0
		End If

	End Function

	Public Sub FindInCase()
		Dim nRet As KHCaseDocs.CaseDoc.FindInCaseReturnCodes
		Dim bError As Boolean

		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Exit Sub

		bError = True
		Try
			bError = (moCaseDoc Is Nothing)
		Catch ex As Exception
		End Try
		If bError Then Exit Sub

		nRet = moCaseDoc.FindInCase()
		' Only failures reach the Select; codes without their own wording are shown by their enum
		' name through ToString.
		If nRet <> KHCaseDocs.CaseDoc.FindInCaseReturnCodes.OK Then
			Select Case nRet
				Case KHCaseDocs.CaseDoc.FindInCaseReturnCodes.DoesNotAppearToExistInCase
					MsgBox("This document does not appear to exist in Case. You can try to find this document by Searching in Case", MsgBoxStyle.Information, "Cannot find document")
				Case KHCaseDocs.CaseDoc.FindInCaseReturnCodes.NotSupportedInThisApplication
					MsgBox("This application does not support Find in Case", MsgBoxStyle.Information, "Cannot find document")
				Case Else
					MsgBox("Error: " + nRet.ToString, MsgBoxStyle.Information, "Cannot find document")
			End Select
		End If

	End Sub

	Public Sub SaveAsVersion()
		Dim nRet As Integer
		Dim bError As Boolean
		' The new track reference this save may produce stays local, so SaveAsVersion neither
		' renames the file nor stamps document properties.
		Dim nNewAzureTrackReference As Integer = 0

		If Not KHCaseDocs.CaseDoc.IsDBCompatible Then Exit Sub

		bError = True
		Try
			bError = (moCaseDoc Is Nothing)
		Catch ex As Exception
		End Try
		If bError Then Exit Sub

		' Save As version
		nRet = moCaseDoc.SaveAsVersion(nNewAzureTrackReference)

		If nRet <> 0 Then
			MsgBox("Error saving document to Case. Save To Result: " + nRet.ToString)
		End If

	End Sub

	''' <summary>
	''' Contains no Await, so the whole body runs synchronously on the calling thread and the
	''' returned task is already complete; it yields 0 whatever the outcome. Order matters:
	''' authenticate, check the connection, save, refresh fields (errors ignored), then rename and
	''' stamp properties with version 1.
	''' </summary>
	Private Async Function DoSaveToCase() As Task(Of Integer)
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		Dim nRet As Integer = 0
		Dim nNewAzureTrackReference As Integer = 0
		If CheckConnectionValid() Then
			nRet = SaveToCase(False, nNewAzureTrackReference)
			If nRet = 0 Then
				Try
					' Update document fileds.
					UpdateDocFields()
				Catch ex As Exception
				End Try
				SetNewDocAzureProps(nNewAzureTrackReference, 1)
			End If
		End If
		Return 0
	End Function

	Private Async Sub btnWordSaveToCase_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordSaveToCase.OnClick
		Await DoSaveToCase()
	End Sub

	''' <summary>
	''' Does nothing for a zero reference. Otherwise it saves the active document under a
	''' "_&lt;reference&gt;" name unless the name already ends that way, writes the three case
	''' properties, and saves again so they are stored. For example, "Letter.docx" with reference
	''' 1234 becomes "Letter_1234.docx".
	''' </summary>
	Private Sub SetNewDocAzureProps(ByVal nNewAzureTrackReference As Integer, ByVal nNewAzureVersion As Integer)
		If nNewAzureTrackReference <> 0 Then
			' We have a new track reference
			Dim oDocProps As DocumentProperties = Nothing

			' Add it to this document - get current custom properties
			If TypeOf HostApplication Is Word.Application Then
				Dim oDoc As Word.Document = DirectCast(HostApplication, Word.Application).ActiveDocument
				If oDoc IsNot Nothing Then
					Try
						Dim sNewFileName As String = String.Empty
						Dim bAlreadySetUp As Boolean = False

						sNewFileName = System.IO.Path.GetFileNameWithoutExtension(oDoc.FullName)
						' The length guard means only a name longer than the reference's digits
						' can already carry the suffix. "Letter_1234" (11 characters against 4)
						' ends with "_1234", so it is saved in place rather than renamed again.
						If sNewFileName.Length > nNewAzureTrackReference.ToString.Trim.Length Then
							If Right(sNewFileName, Len("_" + nNewAzureTrackReference.ToString.Trim)) = "_" + nNewAzureTrackReference.ToString.Trim Then
								bAlreadySetUp = True
							End If
						End If
						If Not bAlreadySetUp Then sNewFileName &= "_" + nNewAzureTrackReference.ToString.Trim
						sNewFileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oDoc.FullName), sNewFileName & System.IO.Path.GetExtension(oDoc.FullName))


						If Not bAlreadySetUp Then
							' Errors from the rename or save are swallowed so the properties are
							' still read and written below.
							oDoc.SaveAs2(sNewFileName)
						Else
							oDoc.Save()
						End If

					Catch ex As Exception
					End Try

					Try
						oDocProps = oDoc.CustomDocumentProperties
					Catch ex As Exception
					End Try
				End If
			ElseIf TypeOf HostApplication Is Excel.Application Then
				Dim oWB As Excel.Workbook = DirectCast(HostApplication, Excel.Application).ActiveWorkbook
				If oWB IsNot Nothing Then
					Try
						Dim sNewFileName As String = String.Empty
						Dim bAlreadySetUp As Boolean = False

						sNewFileName = System.IO.Path.GetFileNameWithoutExtension(oWB.FullName)
						If sNewFileName.Length > nNewAzureTrackReference.ToString.Trim.Length Then
							If Right(sNewFileName, Len("_" + nNewAzureTrackReference.ToString.Trim)) = "_" + nNewAzureTrackReference.ToString.Trim Then
								bAlreadySetUp = True
							End If
						End If
						If Not bAlreadySetUp Then sNewFileName &= "_" + nNewAzureTrackReference.ToString.Trim
						sNewFileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oWB.FullName), sNewFileName & System.IO.Path.GetExtension(oWB.FullName))

						If Not bAlreadySetUp Then
							' The skipped positional arguments keep Excel's defaults, and
							' xlNoChange leaves the workbook's access mode as it was.
							oWB.SaveAs(sNewFileName, , , , , , Excel.XlSaveAsAccessMode.xlNoChange)
						Else
							oWB.Save()
						End If

					Catch ex As Exception
					End Try

					Try
						oDocProps = oWB.CustomDocumentProperties
					Catch ex As Exception
					End Try

				End If
			ElseIf TypeOf HostApplication Is PowerPoint.Application Then
				Dim oPresentation As PowerPoint.Presentation = DirectCast(HostApplication, PowerPoint.Application).ActivePresentation
				If oPresentation IsNot Nothing Then
					Try
						Dim sNewFileName As String = String.Empty
						Dim sSuffix As String = String.Empty

						' As in Word and Excel, "_<reference>" is appended unless the name already
						' ends with it, and then the presentation is just saved in place.
						sSuffix = "_" + nNewAzureTrackReference.ToString.Trim
						sNewFileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oPresentation.FullName), System.IO.Path.GetFileNameWithoutExtension(oPresentation.FullName) & sSuffix + System.IO.Path.GetExtension(oPresentation.FullName))
						If System.IO.Path.GetFileNameWithoutExtension(oPresentation.FullName).EndsWith(sSuffix) Then
							oPresentation.Save()
						Else
							' Saves in the default format under the suffixed name; the EndsWith
							' test above stands in for the Right comparison used for Word and
							' Excel.
							oPresentation.SaveAs(sNewFileName, PowerPoint.PpSaveAsFileType.ppSaveAsDefault, MsoTriState.msoTriStateMixed)
						End If

					Catch ex As Exception
					End Try

					Try
						oDocProps = oPresentation.CustomDocumentProperties
					Catch ex As Exception
					End Try
				End If
			End If

			' Properties are written only when a collection was obtained, and the COM wrapper is
			' released right after writing so it does not keep a reference to the document's
			' property set.
			If oDocProps IsNot Nothing Then
				Try
					SetCaseDocProps(oDocProps, nNewAzureTrackReference, nNewAzureVersion)
				Catch
				End Try
				Try
					Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
				Catch
				End Try
				oDocProps = Nothing
			End If

			' The second save persists the properties just written. It fetches the active document
			' again, so it targets whichever document is active now, and unlike the first save it
			' is not wrapped in Try.
			If TypeOf HostApplication Is Word.Application Then
				Dim oDoc As Word.Document = DirectCast(HostApplication, Word.Application).ActiveDocument
				If oDoc IsNot Nothing Then
					oDoc.Save()
				End If
			ElseIf TypeOf HostApplication Is Excel.Application Then
				Dim oWB As Excel.Workbook = DirectCast(HostApplication, Excel.Application).ActiveWorkbook
				If oWB IsNot Nothing Then
					oWB.Save()
				End If
			ElseIf TypeOf HostApplication Is PowerPoint.Application Then
				Dim oPresentation As PowerPoint.Presentation = DirectCast(HostApplication, PowerPoint.Application).ActivePresentation
				If oPresentation IsNot Nothing Then
					oPresentation.Save()
				End If
			End If

		End If
	End Sub

	''' <summary>
	''' Handles both Save buttons. It calls the case document directly, so the IsDBCompatible and
	''' Nothing guards and the error message of the module's SaveDocument do not apply here.
	''' </summary>
	Private Sub btnWordSave_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordSave.OnClick, btnExcelPowerpointSave.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If CheckConnectionValid() Then
			Dim nNewAzureTrackReference As Integer = 0
			moCaseDoc.SaveDocument(nNewAzureTrackReference, String.Empty)
			SetNewDocAzureProps(nNewAzureTrackReference, 1)
		End If
	End Sub

	Private Sub btnWordSaveAsPDF_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordSaveAsPDF.OnClick, btnExcelSaveAsPDF.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		Dim nNewAzureTrackReference As Integer = 0
		If CheckConnectionValid() Then
			' Passes True for PDF; the returned code is not checked, and SetNewDocAzureProps acts
			' only if a non-zero reference came back.
			SaveToCase(True, nNewAzureTrackReference)
			SetNewDocAzureProps(nNewAzureTrackReference, 1)
		End If
	End Sub

	Private Sub btnWordAbout_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordAbout.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		' About needs no valid connection, so CheckConnectionValid is not called for it.
		About()
	End Sub

	Private Sub btnWordFindInCase_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordFindInCase.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If CheckConnectionValid() Then
			FindInCase()
		End If
	End Sub

	Private Sub btnWordInsertTrackRef_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordInsertTrackRef.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If CheckConnectionValid() Then
			InsertTrackRef()
		End If
	End Sub

	Private Sub btnWordInsertTrackRefAndVersion_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordInsertTrackRefAndVersion.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If CheckConnectionValid() Then
			InsertTrackRefAndVersion()
		End If
	End Sub

	Private Sub btnWordUpdateDocFields_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordUpdateDocFields.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If CheckConnectionValid() Then
			UpdateDocFields()
		End If
	End Sub

	Private Sub btnWordDocInfo_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordDocInfo.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If CheckConnectionValid() Then
			ShowDocInfo()
		End If
	End Sub

	Private Sub btnExcelSaveToCase_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnExcelSaveToCase.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		Dim nNewAzureTrackReference As Integer = 0
		If CheckConnectionValid() Then
			' Same as DoSaveToCase for Excel and PowerPoint, except that the document fields are
			' not refreshed after the save.
			SaveToCase(False, nNewAzureTrackReference)
			SetNewDocAzureProps(nNewAzureTrackReference, 1)
		End If
	End Sub

	Private Sub btnExcelAbout_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnExcelAbout.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		About()
	End Sub

	Private Sub btnExcelFindInCase_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnExcelFindInCase.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If CheckConnectionValid() Then
			FindInCase()
		End If
	End Sub

	Private Sub btnWordOpenFromCase_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnWordOpenFromCase.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If CheckConnectionValid() Then
			OpenWordDocumentFromCase(HostApplication)
		End If
	End Sub

	Private Sub btnOpenFromCase_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl) Handles btnOpenFromCase.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If Not CheckConnectionValid() Then Exit Sub
		' The backstage button is shared by all three hosts, so the open routine is picked by host
		' type and its errors are swallowed.
		If TypeOf HostApplication Is Word.Application Then
			Try
				OpenWordDocumentFromCase(HostApplication)
			Catch
			End Try
		ElseIf TypeOf HostApplication Is Excel.Application Then
			Try
				OpenExcelDocumentFromCase(HostApplication)
			Catch
			End Try
		ElseIf TypeOf HostApplication Is PowerPoint.Application Then
			Try
				OpenPowerpointDocumentFromCase(HostApplication)
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Makes sure the collection holds the site ID, version number and track reference as string
	''' properties. When the collection already has items, each name is looked up: a missing name
	''' makes Item throw, the empty Catch leaves Nothing, and Add creates it; an existing property
	''' has its value overwritten.
	''' </summary>
	Private Sub SetCaseDocProps(ByVal oDocProps As DocumentProperties, ByVal nTrackReference As Integer, ByVal nVersion As Integer)
		If oDocProps.Count > 0 Then
			' We have existing custom case properties
			Dim oDocProp As DocumentProperty = Nothing
			Try
				oDocProp = oDocProps.Item("EvlavelSiteID")
			Catch
			End Try
			If oDocProp Is Nothing Then
				oDocProps.Add("EvlavelSiteID", False, MsoDocProperties.msoPropertyTypeString, KHNetworkSecurity.NetworkSecurity.SiteGuid)
			Else
				oDocProp.Value = KHNetworkSecurity.NetworkSecurity.SiteGuid
			End If
			oDocProp = Nothing
			Try
				oDocProp = oDocProps.Item("EvlavelVersionNumber")
			Catch
			End Try
			If oDocProp Is Nothing Then
				oDocProps.Add("EvlavelVersionNumber", False, MsoDocProperties.msoPropertyTypeString, nVersion.ToString)
			Else
				oDocProp.Value = nVersion.ToString
			End If
			oDocProp = Nothing

			Try
				oDocProp = oDocProps.Item("EvlavelTrackReference")
			Catch
			End Try
			If oDocProp Is Nothing Then
				oDocProps.Add("EvlavelTrackReference", False, MsoDocProperties.msoPropertyTypeString, nTrackReference.ToString)
			Else
				oDocProp.Value = nTrackReference.ToString
			End If

			' Only the last property looked up is released here; the earlier lookups just drop
			' their references.
			If oDocProp IsNot Nothing Then
				Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
				oDocProp = Nothing
			End If

		Else
			' An empty collection gets all three properties added directly, with no lookups.
			oDocProps.Add("EvlavelSiteID", False, MsoDocProperties.msoPropertyTypeString, KHNetworkSecurity.NetworkSecurity.SiteGuid)
			oDocProps.Add("EvlavelTrackReference", False, MsoDocProperties.msoPropertyTypeString, nTrackReference.ToString)
			oDocProps.Add("EvlavelVersionNumber", False, MsoDocProperties.msoPropertyTypeString, nVersion.ToString)
		End If
	End Sub

	Private Sub OpenWordDocumentFromCase(ByVal HostApplication As Object)

		' The scan keeps only the entry whose Id equals this process, so nTopWindow ends up as the
		' current Word main window, used as the owner of the selection dialog.
		Dim oProcesses() As Process = Process.GetProcessesByName("winword")
		Dim nTopWindow As IntPtr = IntPtr.Zero
		For Each oProcess As Process In oProcesses
			If oProcess.SessionId = Process.GetCurrentProcess.SessionId Then
				If oProcess.Id = Process.GetCurrentProcess.Id Then
					nTopWindow = oProcess.MainWindowHandle
				End If
			End If
		Next

		Dim oListItem As DaldaNo.DSDocumentListItem = Nothing
		Try
			oListItem = DaldaNo.DocumentSelector.SelectDocument(nTopWindow, DaldaNo.DocumentSelector.DocumentType.Word)
			If oListItem IsNot Nothing Then
				' The selected item's FilePath supplies only the file name; the file itself comes
				' from FileGetForOpen, using the track reference and current version.
				If Not String.IsNullOrEmpty(oListItem.FilePath) Then
					Dim sFilePath As String = oListItem.FilePath
					Dim sDestination As String = IO.Path.Combine(TempFolderPath, IO.Path.GetFileName(sFilePath))
					Try
						' If a file of that name is already in the shared temp folder, a new
						' folder is used so an earlier download is not overwritten.
						If System.IO.File.Exists(sDestination) Then
							sDestination = IO.Path.Combine(CreateATempFolder(False), IO.Path.GetFileName(sFilePath))
						End If
					Catch ex As Exception
					End Try

					sFilePath = KHNetworkSecurity.NetworkSecurity.FileGetForOpen(oListItem.TrackReference, oListItem.CurrentVersion, sDestination)

					Dim oDocProps As DocumentProperties = Nothing

					Try
						' The parameter named HostApplication hides the module property, so
						' MyBase.HostApplication is used to reach the module's own host.
						Dim oDoc As Word.Document = TryCast(MyBase.HostApplication, Word.Application).Documents.Open(sFilePath)
						oDocProps = oDoc.CustomDocumentProperties

					Catch ex As Exception
					End Try

					If oDocProps IsNot Nothing Then
						Try
							' The opened copy is stamped with the selected item's track reference
							' and version, so later saves know which case document it belongs to.
							SetCaseDocProps(oDocProps, oListItem.TrackReference, oListItem.CurrentVersion)
						Catch
						End Try
						Try
							Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
						Catch
						End Try
						oDocProps = Nothing
					End If
				End If
			End If
		Catch ex As Exception
		End Try

	End Sub

	Private Sub OpenExcelDocumentFromCase(ByVal HostApplication As Object)

		Dim nTopWindow As IntPtr = IntPtr.Zero
		Try
			' Excel exposes its window handle directly, so no process scan is needed; if this
			' fails, nTopWindow stays zero.
			nTopWindow = New IntPtr(TryCast(HostApplication, Excel.Application).Hwnd)
		Catch ex As Exception
		End Try
		Try
			Dim oListItem As DaldaNo.DSDocumentListItem = Nothing
			Try
				oListItem = DaldaNo.DocumentSelector.SelectDocument(nTopWindow, DaldaNo.DocumentSelector.DocumentType.Excel)
				If oListItem IsNot Nothing Then
					If Not String.IsNullOrEmpty(oListItem.FilePath) Then
						Dim sFilePath As String = oListItem.FilePath
						Dim sDestination As String = IO.Path.Combine(TempFolderPath, IO.Path.GetFileName(sFilePath))
						Try
							If System.IO.File.Exists(sDestination) Then
								sDestination = IO.Path.Combine(CreateATempFolder(False), IO.Path.GetFileName(sFilePath))
							End If
						Catch ex As Exception
						End Try

						sFilePath = KHNetworkSecurity.NetworkSecurity.FileGetForOpen(oListItem.TrackReference, oListItem.CurrentVersion, sDestination)

						Dim oDocProps As DocumentProperties = Nothing
						Try
							oDocProps = (TryCast(MyBase.HostApplication, Excel.Application).Workbooks.Open(sFilePath)).CustomDocumentProperties
						Catch ex As Exception
						End Try
						If oDocProps IsNot Nothing Then
							Try
								SetCaseDocProps(oDocProps, oListItem.TrackReference, oListItem.CurrentVersion)
							Catch
							End Try
							Try
								Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
							Catch
							End Try
							oDocProps = Nothing
						End If
					End If
				End If
			Catch ex As Exception
			End Try

		Catch ex As Exception
		End Try

	End Sub

	Private Sub OpenPowerpointDocumentFromCase(ByVal HostApplication As Object)

		' Same owner-window lookup as for Word, scanning PowerPoint process names.
		Dim oProcesses() As Process = Process.GetProcessesByName("powerpnt")
		Dim nTopWindow As IntPtr = IntPtr.Zero
		For Each oProcess As Process In oProcesses
			If oProcess.SessionId = Process.GetCurrentProcess.SessionId Then
				If oProcess.Id = Process.GetCurrentProcess.Id Then
					nTopWindow = oProcess.MainWindowHandle
				End If
			End If
		Next

		Try
			Dim oListItem As DaldaNo.DSDocumentListItem = Nothing
			Try
				oListItem = DaldaNo.DocumentSelector.SelectDocument(nTopWindow, DaldaNo.DocumentSelector.DocumentType.Powerpoint)
				If oListItem IsNot Nothing Then
					If Not String.IsNullOrEmpty(oListItem.FilePath) Then
						Dim sFilePath As String = oListItem.FilePath
						Dim sDestination As String = IO.Path.Combine(TempFolderPath, IO.Path.GetFileName(sFilePath))
						Try
							If System.IO.File.Exists(sDestination) Then
								sDestination = IO.Path.Combine(CreateATempFolder(False), IO.Path.GetFileName(sFilePath))
							End If
						Catch ex As Exception
						End Try

						sFilePath = KHNetworkSecurity.NetworkSecurity.FileGetForOpen(oListItem.TrackReference, oListItem.CurrentVersion, sDestination)

						Dim oDocProps As DocumentProperties = Nothing
						Try
							' Opens the file as read-write, not untitled and with a window, then
							' reads its custom properties so they can be stamped.
							oDocProps = (TryCast(MyBase.HostApplication, PowerPoint.Application).Presentations.Open(sFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)).CustomDocumentProperties
						Catch ex As Exception
						End Try
						If oDocProps IsNot Nothing Then
							Try
								SetCaseDocProps(oDocProps, oListItem.TrackReference, oListItem.CurrentVersion)
							Catch
							End Try
							Try
								Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
							Catch
							End Try
							oDocProps = Nothing
						End If
					End If
				End If
			Catch ex As Exception
			End Try

		Catch ex As Exception
		End Try

	End Sub

	''' <summary>
	''' Unlike the other open commands, this one does not call CheckConnectionValid. It serves both
	''' Excel and PowerPoint because the button sits on their shared ribbon tab.
	''' </summary>
	Private Sub btnExcelOpenFromCase_OnClick(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean) Handles btnExcelOpenFromCase.OnClick
		CheckAzureAuthentication(moCaseDoc, HostApplication)
		If TypeOf HostApplication Is Excel.Application Then
			OpenExcelDocumentFromCase(HostApplication)
		ElseIf TypeOf HostApplication Is PowerPoint.Application Then
			OpenPowerpointDocumentFromCase(HostApplication)
		End If
	End Sub

	Private Sub AdxRibbonCommandFileSave_OnAction(sender As Object, control As ObroVik.MSO.IRibbonControl, pressed As Boolean, e As ObroVik.MSO.ADXCancelEventArgs) Handles AdxRibbonCommandFileSave.OnAction
		' Fires in place of Office's own File Save. Setting e.Cancel stops the built-in save, and
		' leaving it False lets Office save as usual after this handler returns.
		Dim bOutsideEvlavelFolders As Boolean = False
		Dim sPath As String = String.Empty
		' The host name is matched as a folder in the path test below; if reading the path throws,
		' sPath stays empty and the save is treated as inside the case folders.
		Dim sHostApp As String = String.Empty
		If TypeOf HostApplication Is Word.Application Then
			Try
				sPath = CType(HostApplication, Word.Application).ActiveDocument.FullName
				sHostApp = "WINWORD"
			Catch ex As Exception
			End Try
		ElseIf TypeOf HostApplication Is Excel.Application Then
			Try
				sPath = CType(HostApplication, Excel.Application).ActiveWorkbook.FullName
				sHostApp = "EXCEL"
			Catch ex As Exception
			End Try
		ElseIf TypeOf HostApplication Is PowerPoint.Application Then
			Try
				sPath = CType(HostApplication, PowerPoint.Application).ActivePresentation.FullName
				sHostApp = "POWERPOINT"
			Catch ex As Exception
			End Try
		End If
		' A path starting with "\\" (a network share) sets bOutsideEvlavelFolders. A local path sets it too,
		' unless it lies under LocalApplicationData and contains "\Evlavel\" plus one of the host
		' folder, "\AzurePrecedents\" or "\MoveActionTemp\". The "\Evlavel\" and subfolder tests
		' are case-sensitive; only the LocalApplicationData prefix ignores case. A path with no
		' ":\", such as an unsaved "Document1", leaves the flag False.
		If sPath.IndexOf("\\") = 0 Then
			bOutsideEvlavelFolders = True
		ElseIf sPath.IndexOf(":\") >= 0 Then
			If sPath.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, System.StringComparison.CurrentCultureIgnoreCase) = 0 Then
				If sPath.IndexOf("\Evlavel\") >= 0 Then
					If sPath.IndexOf("\" + sHostApp + "\") >= 0 Then
					ElseIf sPath.IndexOf("\AzurePrecedents\") >= 0 Then
					ElseIf sPath.IndexOf("\MoveActionTemp\") >= 0 Then
					Else
						bOutsideEvlavelFolders = True
					End If
				Else
					bOutsideEvlavelFolders = True
				End If
			Else
				bOutsideEvlavelFolders = True
			End If
		End If
		' The authentication check runs when bOutsideEvlavelFolders is False, and for every file with blob
		' storage, where the case document does the save. For example,
		' "<LocalApplicationData>\Evlavel\WINWORD\a.docx" is checked, and without blob storage a
		' file on a network share is not.
		If Not bOutsideEvlavelFolders OrElse KHCaseDocs.CaseDoc.UseAzureBlobStorage Then
			CheckAzureAuthentication(moCaseDoc, HostApplication)
			If Not CheckConnectionValid() Then
				e.Cancel = True
				Exit Sub
			End If
		End If
		' With blob storage, the case document does the save and the built-in save is cancelled;
		' otherwise Office goes on with its normal save.
		If KHCaseDocs.CaseDoc.UseAzureBlobStorage Then
			Dim nNewAzureTrackReference As Integer = 0
			moCaseDoc.SaveDocument(nNewAzureTrackReference, String.Empty)
			SetNewDocAzureProps(nNewAzureTrackReference, 1)
			e.Cancel = True
		Else
			' use existing functionality
		End If
	End Sub

	''' <summary>
	''' Only unsaved documents are handled. The built-in close prompt is replaced by a connection
	''' check and then the custom save dialog, whose answer sets e.Cancel or the document's Saved
	''' flag before Word goes on closing.
	''' </summary>
	Private Sub AdxWordAppEvents1_DocumentBeforeClose(sender As Object, e As ObroVik.MSO.ADXHostBeforeActionEventArgs) Handles AdxWordAppEvents1.DocumentBeforeClose
		Dim oHostDocument As Word.Document = Nothing
		' check it is our document close
		Try
			oHostDocument = TryCast(e.HostObject, Word.Document)
		Catch
		End Try
		Dim nNewAzureTrackReference As Integer = 0
		If Not oHostDocument.Saved Then

			' We should check with azure if we have a connection (via moCaseDoc).
			CheckAzureAuthentication(moCaseDoc, HostApplication)
			If Not CheckConnectionValid() Then
				If MsgBox("Close this document without saving?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Close anyway?") = MsgBoxResult.Yes Then
					' When the user agrees to close, the document is closed here with no save, and
					' Word itself quits if it was the last open document. The original close is
					' always cancelled because it has either been done already or been declined.
					If oHostDocument.Application.Documents.Count = 1 Then
						oHostDocument.Close(SaveChanges:=Word.WdSaveOptions.wdDoNotSaveChanges)
						Try
							DirectCast(HostApplication, Word.Application).Quit(SaveChanges:=Word.WdSaveOptions.wdDoNotSaveChanges)
						Catch
						End Try
					Else
						oHostDocument.Close(SaveChanges:=Word.WdSaveOptions.wdDoNotSaveChanges)
					End If
				End If
				e.Cancel = True
				Exit Sub
			End If


			Dim sDocName As String = "this document"
			Try
				sDocName = oHostDocument.Name
			Catch
			End Try
			Dim oWantToSave As New WantToSave
			' The dialog's title and question contain a %01 placeholder, filled with the host name
			' and the document name.
			oWantToSave.Text = oWantToSave.Text.Replace("%01", "Word")
			oWantToSave.lblQuestion.Text = oWantToSave.lblQuestion.Text.Replace("%01", sDocName)
			oWantToSave.ShowDialog()
			Dim oAnswer As WantToSave.WantToSaveResult = oWantToSave.Result
			Try
				oWantToSave.Dispose()
			Catch
			End Try
			oWantToSave = Nothing
			Select Case oAnswer
				Case WantToSave.WantToSaveResult.Cancel
					e.Cancel = True
				Case WantToSave.WantToSaveResult.DoNotSave
					Try
						' Marking the document as saved lets Word finish the close without its own
						' save prompt.
						oHostDocument.Saved = True
					Catch
						Exit Select
					End Try
				Case WantToSave.WantToSaveResult.Save
					CheckAzureAuthentication(moCaseDoc, HostApplication)
					' With blob storage, the connection is checked again and the close is
					' cancelled if it fails; otherwise a plain Save runs, and its errors are
					' swallowed so the close goes on.
					If KHCaseDocs.CaseDoc.UseAzureBlobStorage Then
						If CheckConnectionValid() Then
							moCaseDoc.SaveDocument(nNewAzureTrackReference, String.Empty)
						Else
							e.Cancel = True
						End If
					Else
						' use existing functionality
						Try
							oHostDocument.Save()
							If oHostDocument.Saved Then Exit Select
						Catch
						End Try
					End If
			End Select
		End If
	End Sub

#Region " Excel Close "

	''' <summary>
	''' Quits Excel after the last workbook has been force-closed; created in WorkbookBeforeClose so
	''' the quit runs after that event has returned.
	''' </summary>
	Private WithEvents tpExcelQuit As System.Windows.Forms.Timer

	''' <summary>
	''' The timer is stopped and disposed first so it fires only once. Quit is late-bound because
	''' HostApplication is typed Object.
	''' </summary>
	Private Sub tpExcelQuit_Tick(sender As Object, e As EventArgs) Handles tpExcelQuit.Tick
		If tpExcelQuit IsNot Nothing Then
			Try
				tpExcelQuit.Stop()
			Catch
			End Try
			Try
				tpExcelQuit.Dispose()
			Catch
			End Try
			tpExcelQuit = Nothing
		End If
		Try
			HostApplication.quit()
		Catch
		End Try

	End Sub

	''' <summary>
	''' Same flow as the Word close handler. The differences are that Saved is set before closing,
	''' and that after the last workbook Excel is quit 500 ms later through tpExcelQuit rather than
	''' directly.
	''' </summary>
	Private Sub AdxExcelAppEvents1_WorkbookBeforeClose(sender As Object, e As ObroVik.MSO.ADXHostBeforeActionEventArgs) Handles AdxExcelAppEvents1.WorkbookBeforeClose
		Dim oHostWorkbook As Excel.Workbook = Nothing
		' check it is our document close
		Try
			oHostWorkbook = TryCast(e.HostObject, Excel.Workbook)
		Catch
		End Try
		Dim nNewAzureTrackReference As Integer = 0
		If Not oHostWorkbook.Saved Then
			CheckAzureAuthentication(moCaseDoc, HostApplication)
			If Not CheckConnectionValid() Then
				If MsgBox("Close this document without saving?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Close anyway?") = MsgBoxResult.Yes Then
					If oHostWorkbook.Application.Workbooks.Count = 1 Then
						oHostWorkbook.Saved = True
						oHostWorkbook.Close(Excel.XlSaveAction.xlDoNotSaveChanges)
						tpExcelQuit = New System.Windows.Forms.Timer
						tpExcelQuit.Interval = 500
						tpExcelQuit.Start()
					Else
						oHostWorkbook.Saved = True
						oHostWorkbook.Close(Excel.XlSaveAction.xlDoNotSaveChanges)
					End If
				End If
				e.Cancel = True
				Exit Sub
			End If
			Dim sDocName As String = "this workbook"
			Try
				sDocName = oHostWorkbook.Name
			Catch
			End Try
			Dim oWantToSave As New WantToSave
			oWantToSave.Text = oWantToSave.Text.Replace("%01", "Excel")
			oWantToSave.lblQuestion.Text = oWantToSave.lblQuestion.Text.Replace("%01", sDocName)
			oWantToSave.ShowDialog()
			Dim oAnswer As WantToSave.WantToSaveResult = oWantToSave.Result
			Try
				oWantToSave.Dispose()
			Catch
			End Try
			oWantToSave = Nothing
			Select Case oAnswer
				Case WantToSave.WantToSaveResult.Cancel
					e.Cancel = True
				Case WantToSave.WantToSaveResult.DoNotSave
					Try
						oHostWorkbook.Saved = True
					Catch
						Exit Select
					End Try
				Case WantToSave.WantToSaveResult.Save
					CheckAzureAuthentication(moCaseDoc, HostApplication)
					If KHCaseDocs.CaseDoc.UseAzureBlobStorage Then
						If CheckConnectionValid() Then
							moCaseDoc.SaveDocument(nNewAzureTrackReference, String.Empty)
						Else
							e.Cancel = True
						End If
					Else
						' Use existing functionality
						Try
							oHostWorkbook.Save()
							If oHostWorkbook.Saved Then Exit Select
						Catch
						End Try
					End If
			End Select
		End If
	End Sub

#End Region

#Region " PowerPoint Close "

	''' <summary>
	''' tpPPClose runs the deferred close after a cancelled PresentationBeforeClose, and tpPPQuit
	''' runs the final quit after that close.
	''' </summary>
	Private WithEvents tpPPClose As System.Windows.Forms.Timer
	Private WithEvents tpPPQuit As System.Windows.Forms.Timer

	''' <summary>
	''' Runs once, 10 ms after the close event was cancelled. With one presentation open, it closes
	''' that presentation, releases it, collects, and starts the 500 ms quit timer; otherwise it
	''' marks the active presentation as saved and closes it.
	''' </summary>
	Private Sub tpPPClose_Tick(sender As Object, e As EventArgs) Handles tpPPClose.Tick
		If tpPPClose IsNot Nothing Then
			Try
				tpPPClose.Stop()
			Catch
			End Try
			Try
				tpPPClose.Dispose()
			Catch
			End Try
			tpPPClose = Nothing
		End If
		Try
			If (DirectCast(HostApplication, PowerPoint.Application)).Presentations.Count = 1 Then
				Dim oPresentation As PowerPoint.Presentation = Nothing
				Try
					oPresentation = (DirectCast(HostApplication, PowerPoint.Application)).Presentations.Item(1)
				Catch ex As Exception
				End Try
				Try
					oPresentation.Saved = MsoTriState.msoTrue
				Catch
				End Try
				Try
					oPresentation.Close()
				Catch
				End Try
				' Throws an error if we do final release
				Try
					System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oPresentation)
				Catch
				End Try
				oPresentation = Nothing
				GC.Collect()
				tpPPQuit = New System.Windows.Forms.Timer
				tpPPQuit.Interval = 500
				tpPPQuit.Start()
			Else
				' Doesn't like with multiple instances, has no partner - get a COM error on .Saved, and the .Presentations doesn't get closed.
				DirectCast(HostApplication, PowerPoint.Application).ActivePresentation.Saved = MsoTriState.msoTrue
				DirectCast(HostApplication, PowerPoint.Application).ActivePresentation.Close()
			End If
		Catch
		End Try

	End Sub

	''' <summary>
	''' Runs once after the last presentation has closed. It releases the Presentations collection
	''' and application wrappers, quits, collects, and then kills the current process, which is the
	''' PowerPoint process this add-in is loaded in.
	''' </summary>
	Private Sub tpPPQuit_Tick(sender As Object, e As EventArgs) Handles tpPPQuit.Tick
		If tpPPQuit IsNot Nothing Then
			Try
				tpPPQuit.Stop()
			Catch
			End Try
			Try
				tpPPQuit.Dispose()
			Catch
			End Try
			tpPPQuit = Nothing
		End If
		Try
			Dim oPowerPoint As PowerPoint.Application = Nothing
			Try
				oPowerPoint = TryCast(HostApplication, PowerPoint.Application)
			Catch
			End Try
			Try
				System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oPowerPoint.Presentations)
			Catch
			End Try
			Try
				oPowerPoint.Quit()
			Catch ex As Exception
			End Try
			Try
				System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oPowerPoint)
			Catch
			End Try
			oPowerPoint = Nothing
			GC.Collect()
			Try
				Process.GetCurrentProcess.Kill()
			Catch ex As Exception
			End Try
		Catch
		End Try

	End Sub

	''' <summary>
	''' Same flow as the Word close handler, but when the connection fails and the user agrees, the
	''' close is done from tpPPClose after this event has been cancelled rather than inside the
	''' handler.
	''' </summary>
	Private Sub AdxPowerPointAppEvents1_PresentationBeforeClose(sender As Object, e As ObroVik.MSO.ADXPowerPointPresentationBeforeCloseEventArgs) Handles AdxPowerPointAppEvents1.PresentationBeforeClose
		Dim oHostPresentation As PowerPoint.Presentation = Nothing
		' check it is our document close
		Try
			oHostPresentation = TryCast(e.Presentation, PowerPoint.Presentation)
		Catch
		End Try
		Dim nNewAzureTrackReference As Integer = 0
		If Not oHostPresentation.Saved Then
			CheckAzureAuthentication(moCaseDoc, HostApplication)
			If Not CheckConnectionValid() Then
				If MsgBox("Close this document without saving?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Close anyway?") = MsgBoxResult.Yes Then
					tpPPClose = New System.Windows.Forms.Timer
					tpPPClose.Interval = 10
					tpPPClose.Start()
				End If
				e.Cancel = True
				Exit Sub
			End If
			Dim sDocName As String = "this presentation"
			Try
				sDocName = oHostPresentation.Name
			Catch
			End Try

			Dim oWantToSave As New WantToSave
			oWantToSave.Text = oWantToSave.Text.Replace("%01", "Powerpoint")
			oWantToSave.lblQuestion.Text = oWantToSave.lblQuestion.Text.Replace("%01", sDocName)
			oWantToSave.ShowDialog()
			Dim oAnswer As WantToSave.WantToSaveResult = oWantToSave.Result
			Try
				oWantToSave.Dispose()
			Catch
			End Try
			oWantToSave = Nothing

			Select Case oAnswer
				Case WantToSave.WantToSaveResult.Cancel
					e.Cancel = True
				Case WantToSave.WantToSaveResult.DoNotSave
					Try
						oHostPresentation.Saved = MsoTriState.msoTrue
					Catch
						' If the presentation cannot be marked as saved, control jumps into the
						' Save branch, so a failed "don't save" becomes a save attempt.
						GoTo ForceSave
					End Try
				Case WantToSave.WantToSaveResult.Save
ForceSave:
					CheckAzureAuthentication(moCaseDoc, HostApplication)
					If KHCaseDocs.CaseDoc.UseAzureBlobStorage Then
						If CheckConnectionValid() Then
							moCaseDoc.SaveDocument(nNewAzureTrackReference, String.Empty)
						Else
							e.Cancel = True
						End If
					Else
						' Use existing funcitonality
						Try
							oHostPresentation.Save()
							If oHostPresentation.Saved = True Then Exit Select
						Catch
						End Try
					End If
			End Select
		End If
	End Sub

#End Region

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container

		''
		'' KHWordRibbon
		''
		Me.KHWordRibbon = New ObroVik.MSO.ADXRibbonTab(Me.components)
		Me.rgCaseWord = New ObroVik.MSO.ADXRibbonGroup(Me.components)
		Me.btnWordOpenFromCase = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnWordSaveToCase = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnWordSaveAsPDF = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnWordSave = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnWordFindInCase = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnWordAbout = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.mnuWordInsert = New ObroVik.MSO.ADXRibbonSplitButton(Me.components)
		Me.mnuInsertMenu = New ObroVik.MSO.ADXRibbonMenu(Me.components)
		Me.btnWordInsertTrackRef = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnWordInsertTrackRefAndVersion = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnWordUpdateDocFields = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnWordDocInfo = New ObroVik.MSO.ADXRibbonButton(Me.components)
		''
		'' KHExcelPowerpointRibbon
		''
		Me.KHExcelPowerpointRibbon = New ObroVik.MSO.ADXRibbonTab(Me.components)
		Me.rgCaseExcel = New ObroVik.MSO.ADXRibbonGroup(Me.components)
		Me.btnExcelOpenFromCase = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnExcelSaveToCase = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnExcelSaveAsPDF = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnExcelPowerpointSave = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnExcelFindInCase = New ObroVik.MSO.ADXRibbonButton(Me.components)
		Me.btnExcelAbout = New ObroVik.MSO.ADXRibbonButton(Me.components)
		''
		'' AdxBackstageView1
		''
		Me.AdxBackstageView1 = New ObroVik.MSO.ADXBackstageView(Me.components)
		Me.btnOpenFromCase = New ObroVik.MSO.ADXBackstageFastCommandButton(Me.components)
		''
		'' AdxRibbonCommandFileSave
		''
		Me.AdxRibbonCommandFileSave = New ObroVik.MSO.ADXRibbonCommand(Me.components)
		''
		'' AdxWordAppEvents1
		''
		Me.AdxWordAppEvents1 = New ObroVik.MSO.ADXWordAppEvents(Me.components)
		Me.AdxExcelAppEvents1 = New ObroVik.MSO.ADXExcelAppEvents(Me.components)
		Me.AdxPowerPointAppEvents1 = New ObroVik.MSO.ADXPowerPointAppEvents(Me.components)
		'
		' KHWordRibbon
		'
		Me.KHWordRibbon.Caption = "HOME"
		Me.KHWordRibbon.Controls.Add(Me.rgCaseWord)
		Me.KHWordRibbon.Id = "adxRibbonTab_e448db0947d54300b7df0c557cde0c35"
		Me.KHWordRibbon.IdMso = "TabHome"
		Me.KHWordRibbon.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		'
		' rgCaseWord
		'
		Me.rgCaseWord.Caption = "Evlavel"
		Me.rgCaseWord.Controls.Add(Me.btnWordOpenFromCase)
		Me.rgCaseWord.Controls.Add(Me.btnWordSaveToCase)
		Me.rgCaseWord.Controls.Add(Me.btnWordSaveAsPDF)
		Me.rgCaseWord.Controls.Add(Me.btnWordSave)
		Me.rgCaseWord.Controls.Add(Me.btnWordFindInCase)
		Me.rgCaseWord.Controls.Add(Me.btnWordAbout)
		Me.rgCaseWord.Controls.Add(Me.mnuWordInsert)
		Me.rgCaseWord.Controls.Add(Me.btnWordUpdateDocFields)
		Me.rgCaseWord.Controls.Add(Me.btnWordDocInfo)
		Me.rgCaseWord.Id = "adxRibbonGroup_359cb5b5829f4c5ea93ee926a02c008d"
		Me.rgCaseWord.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.rgCaseWord.InsertAfterIdMso = "GroupClipboard"
		Me.rgCaseWord.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		'
		' btnWordOpenFromCase
		'
		Me.btnWordOpenFromCase.Caption = "Open from Evlavel"
		Me.btnWordOpenFromCase.Glyph = My.Resources.Resources.Open32
		Me.btnWordOpenFromCase.Id = "adxRibbonButton_f5d0a9f0a4be47e79e185e30f9e861f8"
		Me.btnWordOpenFromCase.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordOpenFromCase.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		Me.btnWordOpenFromCase.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnWordSaveToCase
		'
		Me.btnWordSaveToCase.Caption = "Save to Evlavel"
		Me.btnWordSaveToCase.Glyph = My.Resources.Resources.EvlavelCircle32
		Me.btnWordSaveToCase.Id = "adxRibbonButton_ac5c9e4902b84b2aad7e203b4765f37a"
		Me.btnWordSaveToCase.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordSaveToCase.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		Me.btnWordSaveToCase.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnWordSaveAsPDF
		'
		Me.btnWordSaveAsPDF.Caption = "Save as PDF"
		Me.btnWordSaveAsPDF.Glyph = My.Resources.Resources.EvlavelCircle32
		Me.btnWordSaveAsPDF.Id = "adxRibbonButton_0f4c74a8bfff41dd9ea3858a41ae1186"
		Me.btnWordSaveAsPDF.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordSaveAsPDF.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		Me.btnWordSaveAsPDF.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnWordSave
		'
		Me.btnWordSave.Caption = "Save"
		Me.btnWordSave.Glyph = My.Resources.Resources.Save40
		Me.btnWordSave.Id = "adxRibbonButton_47a9dd30fb714bb7a0bf0823d0fb9e8c"
		Me.btnWordSave.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordSave.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		Me.btnWordSave.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnWordFindInCase
		'
		Me.btnWordFindInCase.Caption = "Find in Evlavel"
		Me.btnWordFindInCase.Glyph = My.Resources.Resources.Search32
		Me.btnWordFindInCase.Id = "adxRibbonButton_df6374d232a94eafa131849d393a72c2"
		Me.btnWordFindInCase.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordFindInCase.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		Me.btnWordFindInCase.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnWordAbout
		'
		Me.btnWordAbout.Caption = "About this Addin"
		Me.btnWordAbout.Glyph = My.Resources.Resources.QuestionMark32
		Me.btnWordAbout.Id = "adxRibbonButton_65a81b3597564e1b8f18a15e27dd3d03"
		Me.btnWordAbout.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordAbout.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		Me.btnWordAbout.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' mnuWordInsert
		'
		Me.mnuWordInsert.Caption = "Insert"
		Me.mnuWordInsert.Controls.Add(Me.mnuInsertMenu)
		Me.mnuWordInsert.Glyph = My.Resources.Resources.Add48
		Me.mnuWordInsert.Id = "adxRibbonSplitButton_8f52af667f914e90b3162fd80bf00ac5"
		Me.mnuWordInsert.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.mnuWordInsert.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		'
		' mnuInsertMenu
		'
		Me.mnuInsertMenu.Caption = "Insert"
		Me.mnuInsertMenu.Controls.Add(Me.btnWordInsertTrackRef)
		Me.mnuInsertMenu.Controls.Add(Me.btnWordInsertTrackRefAndVersion)
		Me.mnuInsertMenu.Id = "adxRibbonMenu_ae17e895f24a469381088815a16e04c4"
		Me.mnuInsertMenu.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.mnuInsertMenu.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		Me.mnuInsertMenu.Title = "Track Reference"
		'
		' btnWordInsertTrackRef
		'
		Me.btnWordInsertTrackRef.Caption = "Track Reference"
		Me.btnWordInsertTrackRef.Glyph = My.Resources.Resources.Document_Property
		Me.btnWordInsertTrackRef.Id = "adxRibbonButton_1d6dbffed28b4720b4b9e966e44705b3"
		Me.btnWordInsertTrackRef.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordInsertTrackRef.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		'
		' btnWordInsertTrackRefAndVersion
		'
		Me.btnWordInsertTrackRefAndVersion.Caption = "Track Reference and Version Number"
		Me.btnWordInsertTrackRefAndVersion.Glyph = My.Resources.Resources.Document_Property
		Me.btnWordInsertTrackRefAndVersion.Id = "adxRibbonButton_96608dfa4e0d43a297dbcad01c12b4dd"
		Me.btnWordInsertTrackRefAndVersion.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordInsertTrackRefAndVersion.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		'
		' btnWordUpdateDocFields
		'
		Me.btnWordUpdateDocFields.Caption = "Update Fields"
		Me.btnWordUpdateDocFields.Glyph = My.Resources.Resources.Check48
		Me.btnWordUpdateDocFields.Id = "adxRibbonButton_71d6cc3661d1444e9977c755e5545deb"
		Me.btnWordUpdateDocFields.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordUpdateDocFields.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		'
		' btnWordDocInfo
		'
		Me.btnWordDocInfo.Caption = "Document Information"
		Me.btnWordDocInfo.Glyph = My.Resources.Resources.Info48
		Me.btnWordDocInfo.Id = "adxRibbonButton_7e7ff98ccc684c259942ee1d68554ba3"
		Me.btnWordDocInfo.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnWordDocInfo.Ribbons = ObroVik.MSO.ADXRibbons.msrWordDocument
		'
		' KHExcelPowerpointRibbon
		'
		Me.KHExcelPowerpointRibbon.Caption = "HOME"
		Me.KHExcelPowerpointRibbon.Controls.Add(Me.rgCaseExcel)
		Me.KHExcelPowerpointRibbon.Id = "adxRibbonTab_5692de34343945ff859e5e2b0c2f302e"
		Me.KHExcelPowerpointRibbon.IdMso = "TabHome"
		Me.KHExcelPowerpointRibbon.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		'
		' rgCaseExcel
		'
		Me.rgCaseExcel.Caption = "Evlavel"
		Me.rgCaseExcel.Controls.Add(Me.btnExcelOpenFromCase)
		Me.rgCaseExcel.Controls.Add(Me.btnExcelSaveToCase)
		Me.rgCaseExcel.Controls.Add(Me.btnExcelSaveAsPDF)
		Me.rgCaseExcel.Controls.Add(Me.btnExcelPowerpointSave)
		Me.rgCaseExcel.Controls.Add(Me.btnExcelFindInCase)
		Me.rgCaseExcel.Controls.Add(Me.btnExcelAbout)
		Me.rgCaseExcel.Id = "adxRibbonGroup_d1b1f744d5b84579b6831ad873cc684b"
		Me.rgCaseExcel.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.rgCaseExcel.InsertAfterIdMso = "GroupClipboard"
		Me.rgCaseExcel.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		'
		' btnExcelOpenFromCase
		'
		Me.btnExcelOpenFromCase.Caption = "Open From Evlavel"
		Me.btnExcelOpenFromCase.Glyph = My.Resources.Resources.Open32
		Me.btnExcelOpenFromCase.Id = "adxRibbonButton_b4369462356048c6be466c36af9a1923"
		Me.btnExcelOpenFromCase.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnExcelOpenFromCase.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		Me.btnExcelOpenFromCase.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnExcelSaveToCase
		'
		Me.btnExcelSaveToCase.Caption = "Save to Evlavel"
		Me.btnExcelSaveToCase.Glyph = My.Resources.Resources.EvlavelCircle32
		Me.btnExcelSaveToCase.Id = "adxRibbonButton_b669670023ed490fbdc5404b6294883e"
		Me.btnExcelSaveToCase.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnExcelSaveToCase.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		Me.btnExcelSaveToCase.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnExcelSaveAsPDF
		'
		Me.btnExcelSaveAsPDF.Caption = "Save As PDF"
		Me.btnExcelSaveAsPDF.Glyph = My.Resources.Resources.EvlavelCircle32
		Me.btnExcelSaveAsPDF.Id = "adxRibbonButton_a925e66347994deebc73457e9b6232f3"
		Me.btnExcelSaveAsPDF.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnExcelSaveAsPDF.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		Me.btnExcelSaveAsPDF.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnExcelPowerpointSave
		'
		Me.btnExcelPowerpointSave.Caption = "Save"
		Me.btnExcelPowerpointSave.Glyph = My.Resources.Resources.Save40
		Me.btnExcelPowerpointSave.Id = "adxRibbonButton_d61769615d804efe9d8fc825c6c1880e"
		Me.btnExcelPowerpointSave.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnExcelPowerpointSave.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		Me.btnExcelPowerpointSave.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnExcelFindInCase
		'
		Me.btnExcelFindInCase.Caption = "Find in Evlavel"
		Me.btnExcelFindInCase.Glyph = My.Resources.Resources.Search32
		Me.btnExcelFindInCase.Id = "adxRibbonButton_20fc9d32d99e4588959bff282fddb182"
		Me.btnExcelFindInCase.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnExcelFindInCase.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		Me.btnExcelFindInCase.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' btnExcelAbout
		'
		Me.btnExcelAbout.Caption = "About this Addin"
		Me.btnExcelAbout.Glyph = My.Resources.Resources.QuestionMark32
		Me.btnExcelAbout.Id = "adxRibbonButton_2a42173f6b7c40acbaf10f47bee1d6ae"
		Me.btnExcelAbout.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnExcelAbout.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		Me.btnExcelAbout.Size = ObroVik.MSO.ADXRibbonXControlSize.Large
		'
		' AdxBackstageView1
		'
		Me.AdxBackstageView1.Controls.Add(Me.btnOpenFromCase)
		Me.AdxBackstageView1.Id = "adxBackstageView_9850154e9da84d15908a25fc93627542"
		Me.AdxBackstageView1.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrWordDocument Or ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		'
		' btnOpenFromCase
		'
		Me.btnOpenFromCase.Caption = "Open from Evlavel"
		Me.btnOpenFromCase.Glyph = My.Resources.Resources.Open32
		Me.btnOpenFromCase.Id = "adxBackstageFastCommandButton_2ef1a43f9e3e4eedab3a5415d3623872"
		Me.btnOpenFromCase.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.btnOpenFromCase.IsDefinitive = True
		Me.btnOpenFromCase.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrWordDocument Or ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		'
		' AdxRibbonCommandFileSave
		'
		Me.AdxRibbonCommandFileSave.Id = "adxRibbonCommand_6cf298cb795843d69894ba9680c808c2"
		Me.AdxRibbonCommandFileSave.IdMso = "FileSave"
		Me.AdxRibbonCommandFileSave.Ribbons = CType((ObroVik.MSO.ADXRibbons.msrWordDocument Or ObroVik.MSO.ADXRibbons.msrExcelWorkbook Or ObroVik.MSO.ADXRibbons.msrPowerPointPresentation), ObroVik.MSO.ADXRibbons)
		'
		' AddinModule
		'
		Me.AddinName = "KHOfficeAddin"
		Me.SupportedApps = CType(((ObroVik.MSO.ADXOfficeHostApp.ohaExcel Or ObroVik.MSO.ADXOfficeHostApp.ohaPowerPoint) Or ObroVik.MSO.ADXOfficeHostApp.ohaWord), ObroVik.MSO.ADXOfficeHostApp)

	End Sub

	''' <summary>
	''' Declared WithEvents so the Handles clauses above bind to them; InitializeComponent assigns
	''' each one, and that assignment attaches the handlers.
	''' </summary>
	Private WithEvents KHWordRibbon As ObroVik.MSO.ADXRibbonTab
	Friend WithEvents rgCaseWord As ObroVik.MSO.ADXRibbonGroup
	Friend WithEvents btnWordSaveToCase As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnWordFindInCase As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnWordAbout As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents mnuWordInsert As ObroVik.MSO.ADXRibbonSplitButton
	Friend WithEvents mnuInsertMenu As ObroVik.MSO.ADXRibbonMenu
	Friend WithEvents btnWordInsertTrackRef As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnWordInsertTrackRefAndVersion As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnWordUpdateDocFields As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnWordDocInfo As ObroVik.MSO.ADXRibbonButton
	Private WithEvents KHExcelPowerpointRibbon As ObroVik.MSO.ADXRibbonTab
	Friend WithEvents rgCaseExcel As ObroVik.MSO.ADXRibbonGroup
	Friend WithEvents btnExcelSaveToCase As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnExcelFindInCase As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnExcelAbout As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnWordSave As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnExcelPowerpointSave As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnWordOpenFromCase As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnExcelOpenFromCase As ObroVik.MSO.ADXRibbonButton
	Private WithEvents AdxBackstageView1 As ObroVik.MSO.ADXBackstageView
	Friend WithEvents btnOpenFromCase As ObroVik.MSO.ADXBackstageFastCommandButton
	Friend WithEvents btnWordSaveAsPDF As ObroVik.MSO.ADXRibbonButton
	Friend WithEvents btnExcelSaveAsPDF As ObroVik.MSO.ADXRibbonButton
	''' <summary>
	''' Built on the built-in FileSave command, so its OnAction handler runs before Office's own
	''' save and can cancel it through e.Cancel.
	''' </summary>
	Private WithEvents AdxRibbonCommandFileSave As ObroVik.MSO.ADXRibbonCommand
	Private WithEvents AdxWordAppEvents1 As ObroVik.MSO.ADXWordAppEvents
	Private WithEvents AdxExcelAppEvents1 As ObroVik.MSO.ADXExcelAppEvents
	Private WithEvents AdxPowerPointAppEvents1 As ObroVik.MSO.ADXPowerPointAppEvents

End Class
