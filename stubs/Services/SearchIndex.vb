' Stand-in for the full-text search engine behind KHEvveVan.DocumentSearch: an index location
' is a folder of documents, and a document matches when each word of the request occurs in
' it, ignoring case.
Namespace SearchEngine
	Public Class SearchHit
		Public Property FilePath As String
		Public Property Title As String
		Public Property Modified As Date
	End Class

	Public Class SearchIndex
		Private ReadOnly msFolder As String

		Public Sub New(ByVal sFolder As String)
			msFolder = sFolder
		End Sub

		''' <summary>
		''' The matching documents in file name order. A document's title is its first non-blank line.
		''' </summary>
		Public Function Search(ByVal sRequest As String) As List(Of SearchHit)
			Dim sWords As String() = sRequest.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
			Dim oHits As New List(Of SearchHit)
			For Each sFile As String In Directory.GetFiles(msFolder, "*", SearchOption.AllDirectories).OrderBy(Function(s) s, StringComparer.Ordinal)
				Dim sText As String = File.ReadAllText(sFile)
				If sWords.All(Function(w) sText.IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0) Then
					Dim sTitle As String = sText.Split(ControlChars.Lf).Select(Function(l) l.Trim).FirstOrDefault(Function(l) l <> "")
					oHits.Add(New SearchHit With {.FilePath = sFile, .Title = If(sTitle, ""), .Modified = File.GetLastWriteTime(sFile)})
				End If
			Next
			Return oHits
		End Function
	End Class
End Namespace
