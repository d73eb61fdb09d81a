' Stand-in for KHAzureAuthentication, the interactive Azure sign-in that fills in the connection details an
' add-in could not find. The "directory" it signs in against is the Key=Value file
' <ApplicationData>/Evlavel/KHFramework/AzureSignIn.ini (Server, Port, Database, Username, Password,
' EmailAddress); only details still empty are filled in. Without that file the sign-in gives nothing.
Namespace KHAzureAuthentication
	Public Class AzureAuthentication
		Public Shared Sub AzureAuthentication(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)
			Dim sFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Evlavel", "KHFramework", "AzureSignIn.ini")
			If Not File.Exists(sFile) Then Exit Sub
			Dim oValues As Dictionary(Of String, String) = File.ReadAllLines(sFile).Where(Function(s) s.Contains("=")).ToDictionary(Function(s) s.Substring(0, s.IndexOf("=")).Trim, Function(s) s.Substring(s.IndexOf("=") + 1).Trim)
			If String.IsNullOrEmpty(sAzureServer) AndAlso oValues.ContainsKey("Server") Then sAzureServer = oValues("Server")
			If String.IsNullOrEmpty(sAzurePort) AndAlso oValues.ContainsKey("Port") Then sAzurePort = oValues("Port")
			If String.IsNullOrEmpty(sAzureDatabase) AndAlso oValues.ContainsKey("Database") Then sAzureDatabase = oValues("Database")
			If String.IsNullOrEmpty(sAzureUsername) AndAlso oValues.ContainsKey("Username") Then sAzureUsername = oValues("Username")
			If String.IsNullOrEmpty(sAzurePassword) AndAlso oValues.ContainsKey("Password") Then sAzurePassword = oValues("Password")
			If String.IsNullOrEmpty(sAzureEmailAddress) AndAlso oValues.ContainsKey("EmailAddress") Then sAzureEmailAddress = oValues("EmailAddress")
		End Sub
	End Class
End Namespace
