Friend Module Globals

	''' <summary>
	''' Handles KHData's AzureHandler event: the handler found for the signed-in user becomes the logged-on handler.
	''' </summary>
	Public Sub SetAzureHandler(ByVal sHandler As String)
		ComponentLogon.LogonHandler.sHandler = sHandler
	End Sub

	''' <summary>
	''' A folder under the user's temp folder: the add-in's own folder when bReuse is set, else a new one inside it.
	''' </summary>
	Public Function CreateATempFolder(ByVal bReuse As Boolean) As String
		Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath, "Evlavel", "KHOfficeAddin")
		If Not bReuse Then sFolder = IO.Path.Combine(sFolder, Guid.NewGuid.ToString("N"))
		IO.Directory.CreateDirectory(sFolder)
		Return sFolder
	End Function

End Module
