Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Namespace KHCaseDocs

	''' <summary>
	''' The host's active document as an Evlavel case document. Its custom properties EvlavelTrackReference,
	''' EvlavelVersionNumber and EvlavelSiteID say which case document and version it is; the database records each
	''' case document and version, and each version's file is kept in the store folder (setting DocumentStore).
	''' </summary>
	Public Class CaseDoc

		Public Enum FindInCaseReturnCodes
			OK
			DoesNotAppearToExistInCase
			NotSupportedInThisApplication
		End Enum

		' The database versions (setting DatabaseVersion) this add-in works with.
		Private Shared ReadOnly msKnownDBVersions() As String = {"1"}

		Public moWordApp As Word.Application
		Public moExcelApp As Excel.Application
		Public moPowerPointApp As PowerPoint.Application
		Public sKHDErrorString As String = String.Empty

		Public Shared ReadOnly Property IsDBCompatible As Boolean
			Get
				Try
					Return msKnownDBVersions.Contains(GetSetting("DatabaseVersion"))
				Catch
					Return False
				End Try
			End Get
		End Property

		Public Shared ReadOnly Property UseAzureBlobStorage As Boolean
			Get
				Try
					Return GetSetting("UseAzureBlobStorage") = "Y"
				Catch
					Return False
				End Try
			End Get
		End Property

		Friend Shared Function GetSetting(ByVal sName As String) As String
			Dim oTable As DataTable = Fill("[dbo].[ky_NETSPGetAddinSetting]", sName)
			If oTable.Rows.Count = 0 Then Return String.Empty
			Return oTable.Rows(0)("Value").ToString
		End Function

		''' <summary>
		''' Runs a procedure with these values as its parameters, in order (SqlParameters: Mono has no OleDb).
		''' </summary>
		Friend Shared Function Fill(ByVal sProcedure As String, ByVal ParamArray oValues() As Object) As DataTable
			Using oData As New EvlavelData.KHData
				oData.ApplicationName("KHFramework")
				Return oData.FillDataSet(sProcedure, oValues.Select(Function(o, i) CType(New SqlClient.SqlParameter("p" & i, o), Common.DbParameter)).ToArray, True).Tables(0)
			End Using
		End Function

		Private Function ActiveDocument() As Object
			If moWordApp IsNot Nothing Then Return moWordApp.ActiveDocument
			If moExcelApp IsNot Nothing Then Return moExcelApp.ActiveWorkbook
			If moPowerPointApp IsNot Nothing Then Return moPowerPointApp.ActivePresentation
			Return Nothing
		End Function

		Private Shared Function DocProperty(ByVal oDoc As Object, ByVal sName As String) As String
			Try
				Return CType(oDoc.CustomDocumentProperties, DocumentProperties).Item(sName).Value.ToString
			Catch
				Return String.Empty
			End Try
		End Function

		''' <summary>
		''' The document's track reference; 0 when it is not a case document of this site.
		''' </summary>
		Private Shared Function TrackReference(ByVal oDoc As Object) As Integer
			Dim nTrackReference As Integer = 0
			If oDoc IsNot Nothing AndAlso DocProperty(oDoc, "EvlavelSiteID") = KHNetworkSecurity.NetworkSecurity.SiteGuid Then
				Integer.TryParse(DocProperty(oDoc, "EvlavelTrackReference"), nTrackReference)
			End If
			Return nTrackReference
		End Function

		Private Shared Function CaseDocument(ByVal nTrackReference As Integer) As DataRow
			If nTrackReference = 0 Then Return Nothing
			Dim oTable As DataTable = Fill("[dbo].[ky_NETSPGetCaseDocument]", nTrackReference)
			If oTable.Rows.Count = 0 Then Return Nothing
			Return oTable.Rows(0)
		End Function

		''' <summary>
		''' Copies the file into the store as that version of the case document and records it.
		''' </summary>
		Private Shared Sub StoreVersion(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sFile As String, ByVal sComment As String)
			Dim sStored As String = IO.Path.Combine(GetSetting("DocumentStore"), nTrackReference.ToString, nVersion.ToString, IO.Path.GetFileName(sFile))
			IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sStored))
			IO.File.Copy(sFile, sStored, True)
			Fill("[dbo].[ky_NETSPSaveDocumentVersion]", nTrackReference, nVersion, sStored, ComponentLogon.LogonHandler.sHandler, sComment)
		End Sub

		''' <summary>
		''' Files the active document (or, with bAsPDF, a PDF of it) as a new case document of the matter the user
		''' gives: 0 and its track reference (none for a PDF, which is not the active document), -3999 when the user
		''' cancels, else a negative code and sKHDErrorString.
		''' </summary>
		Public Function SaveToCase(ByVal bAsPDF As Boolean, ByRef nNewTrackReference As Integer) As Integer
			Dim oDoc As Object = ActiveDocument()
			If oDoc Is Nothing Then
				sKHDErrorString = "There is no document to save."
				Return -1
			End If
			Dim sMatter As String = InputBox("File this document in matter:", "Save to Evlavel").Trim
			If sMatter = String.Empty Then Return -3999
			Try
				oDoc.Save()
				Dim sFile As String = oDoc.FullName
				If bAsPDF Then
					sFile = IO.Path.Combine(CreateATempFolder(False), IO.Path.GetFileNameWithoutExtension(sFile) & ".pdf")
					If moWordApp IsNot Nothing Then
						oDoc.ExportAsFixedFormat(sFile, Word.WdExportFormat.wdExportFormatPDF)
					ElseIf moExcelApp IsNot Nothing Then
						oDoc.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, sFile)
					Else
						oDoc.ExportAsFixedFormat(sFile, PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF)
					End If
				End If
				Dim oTable As DataTable = Fill("[dbo].[ky_NETSPAddCaseDocument]", sMatter, IO.Path.GetFileName(sFile), IO.Path.GetExtension(sFile).TrimStart("."c).ToUpper)
				If oTable.Rows.Count = 0 Then
					sKHDErrorString = "There is no matter " & sMatter & " in Evlavel."
					Return -2
				End If
				StoreVersion(CInt(oTable.Rows(0)("TrackReference")), 1, sFile, String.Empty)
				nNewTrackReference = If(bAsPDF, 0, CInt(oTable.Rows(0)("TrackReference")))
				Return 0
			Catch ex As Exception
				sKHDErrorString = ex.Message
				Return -3
			End Try
		End Function

		''' <summary>
		''' Saves a case document and stores its file as its current version; any other document is filed through
		''' SaveToCase.
		''' </summary>
		Public Function SaveDocument(ByRef nNewTrackReference As Integer, ByVal sComment As String) As Integer
			Try
				Dim oDoc As Object = ActiveDocument()
				Dim oRow As DataRow = CaseDocument(TrackReference(oDoc))
				If oRow Is Nothing Then Return SaveToCase(False, nNewTrackReference)
				oDoc.Save()
				StoreVersion(CInt(oRow("TrackReference")), CInt(oRow("CurrentVersion")), oDoc.FullName, sComment)
				Return 0
			Catch ex As Exception
				sKHDErrorString = ex.Message
				Return -3
			End Try
		End Function

		''' <summary>
		''' Gives a case document its next version: stamped in EvlavelVersionNumber, saved and stored.
		''' </summary>
		Public Function SaveAsVersion(ByRef nNewTrackReference As Integer) As Integer
			Try
				Dim oDoc As Object = ActiveDocument()
				Dim oRow As DataRow = CaseDocument(TrackReference(oDoc))
				If oRow Is Nothing Then
					sKHDErrorString = "This document is not saved in Evlavel."
					Return -1
				End If
				Dim nVersion As Integer = CInt(oRow("CurrentVersion")) + 1
				Dim oDocProps As DocumentProperties = oDoc.CustomDocumentProperties
				Try
					oDocProps.Item("EvlavelVersionNumber").Value = nVersion.ToString
				Catch
					oDocProps.Add("EvlavelVersionNumber", False, MsoDocProperties.msoPropertyTypeString, nVersion.ToString)
				End Try
				oDoc.Save()
				StoreVersion(CInt(oRow("TrackReference")), nVersion, oDoc.FullName, String.Empty)
				Return 0
			Catch ex As Exception
				sKHDErrorString = ex.Message
				Return -3
			End Try
		End Function

		''' <summary>
		''' Finds the active document in Evlavel (Word and Excel) and logs the access.
		''' </summary>
		Public Function FindInCase() As FindInCaseReturnCodes
			If moWordApp Is Nothing AndAlso moExcelApp Is Nothing Then Return FindInCaseReturnCodes.NotSupportedInThisApplication
			Dim oRow As DataRow = CaseDocument(TrackReference(ActiveDocument()))
			If oRow Is Nothing Then Return FindInCaseReturnCodes.DoesNotAppearToExistInCase
			Using oData As New EvlavelData.KHData
				oData.ExecuteNonQuery("[dbo].[ky_NETSPDocumentAccess]", {New SqlClient.SqlParameter("TrackReference", oRow("TrackReference")), New SqlClient.SqlParameter("Handler", ComponentLogon.LogonHandler.sHandler), New SqlClient.SqlParameter("Comment", "Find in Case")}, True)
			End Using
			Return FindInCaseReturnCodes.OK
		End Function

		''' <summary>
		''' Puts the track reference (and with bWithVersion the version) at the Word selection as document-property fields.
		''' </summary>
		Public Sub DocumentVersionInfo(ByVal bWithVersion As Boolean)
			If moWordApp Is Nothing Then Exit Sub
			Dim oDoc As Word.Document = moWordApp.ActiveDocument
			oDoc.Fields.Add(moWordApp.Selection.Range, Word.WdFieldType.wdFieldDocProperty, "EvlavelTrackReference", True)
			If bWithVersion Then
				moWordApp.Selection.TypeText("/")
				oDoc.Fields.Add(moWordApp.Selection.Range, Word.WdFieldType.wdFieldDocProperty, "EvlavelVersionNumber", True)
			End If
		End Sub

		Public Sub UpdateDocFields()
			If moWordApp IsNot Nothing Then moWordApp.ActiveDocument.Fields.Update()
		End Sub

		Public Sub ShowDocInfo()
			Dim oDoc As Object = ActiveDocument()
			Dim oRow As DataRow = CaseDocument(TrackReference(oDoc))
			If oRow Is Nothing Then
				MsgBox("This document is not saved in Evlavel.", MsgBoxStyle.Information, "Document Information")
			Else
				MsgBox("Track Reference: " & oRow("TrackReference").ToString & vbCrLf & "Version: " & DocProperty(oDoc, "EvlavelVersionNumber") & vbCrLf &
					"Matter: " & oRow("MATTER").ToString & " " & oRow("MatterDescription").ToString & vbCrLf & "File: " & oRow("FilePath").ToString, MsgBoxStyle.Information, "Document Information")
			End If
		End Sub

	End Class

End Namespace
