Namespace KHNetworkSecurity

	''' <summary>
	''' This site's identity and the fetching of stored case-document files.
	''' </summary>
	Public Class NetworkSecurity

		Public Shared ReadOnly Property SiteGuid As String
			Get
				Return KHCaseDocs.CaseDoc.GetSetting("SiteGuid")
			End Get
		End Property

		''' <summary>
		''' Copies the stored file of that version of the case document to sDestination and returns the path written.
		''' </summary>
		Public Shared Function FileGetForOpen(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sDestination As String) As String
			For Each oRow As DataRow In KHCaseDocs.CaseDoc.Fill("[dbo].[ky_NETSPGetDocumentVersioning]", nTrackReference.ToString, String.Empty).Rows
				If CInt(oRow("Version")) = nVersion Then
					IO.File.Copy(oRow("FilePath").ToString, sDestination, True)
					Return sDestination
				End If
			Next
			Throw New IO.FileNotFoundException("Version " & nVersion & " of document " & nTrackReference & " is not stored in Evlavel.")
		End Function

	End Class

End Namespace
