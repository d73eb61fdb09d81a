' Stand-in for the iManage document store that DaldaNo asks about a matter's documents: the store
' is the folder <ApplicationData>/Evlavel/iManage, a matter's workspace is its sub-folder named
' after the matter code, and each file there is one of the matter's documents, its id the file name.
Imports System.Xml

Public Class IManageHandler

	Private Shared ReadOnly Property StoreFolder As String
		Get
			Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Evlavel", "iManage")
		End Get
	End Property

	''' <summary>
	''' False when the store cannot be reached (its folder can be neither found nor made); else True,
	''' with sHandler set to the store's user.
	''' </summary>
	Public Shared Function CheckImanageMatter(ByVal sMatterCode As String, ByRef sHandler As String) As Boolean
		Try
			Directory.CreateDirectory(StoreFolder)
		Catch ex As Exception
			Return False
		End Try
		sHandler = Environment.UserName
		Return True
	End Function

	''' <summary>
	''' The documents in the matter's workspace as &lt;IMDocs&gt;&lt;Doc id="file name"/&gt;…&lt;/IMDocs&gt;,
	''' empty when the matter has no workspace. Every document is open to every store user.
	''' </summary>
	Public Shared Function ListIMDocs(ByVal sMatterCode As String, ByVal sHandler As String) As XmlDocument
		Dim oList As New XmlDocument
		oList.AppendChild(oList.CreateElement("IMDocs"))
		Dim sFolder As String = Path.Combine(StoreFolder, sMatterCode)
		If Not Directory.Exists(sFolder) Then Return oList
		For Each sFile As String In Directory.GetFiles(sFolder).OrderBy(Function(s) s, StringComparer.Ordinal)
			Dim oDoc As XmlElement = oList.CreateElement("Doc")
			oDoc.SetAttribute("id", Path.GetFileName(sFile))
			oList.DocumentElement.AppendChild(oDoc)
		Next
		Return oList
	End Function

End Class
