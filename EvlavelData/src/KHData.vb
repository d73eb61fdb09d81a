Namespace EvlavelData
	''' <summary>
	''' Evlavel's database access. A procedure is called by name with its parameters in order; on
	''' PostgreSQL each procedure is a function of the same name in schema dbo.
	''' </summary>
	Public Class KHData
		Implements IDisposable

		Public Enum ConnectionInfo
			DBType
			ConnectionString
		End Enum

		Public Shared Event AzureHandler(ByVal sHandler As String)
		Public Shared Event AzureAuthentication(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)

		' The connection string put together from the last sign-in, for every later connection.
		Private Shared msAzureConnectionString As String = Nothing

		Private moConnection As NpgsqlConnection = Nothing
		Private msApplicationName As String = "KHFramework"
		Private ReadOnly mbAuthenticate As Boolean
		Private ReadOnly mbIdentifyHandler As Boolean
		Private msAzureError As String = String.Empty
		Private msAzureIP As String = String.Empty

		Public Sub New()
			Me.New(False, False)
		End Sub

		''' <summary>
		''' With bAuthenticate an AzureSQL connection asks for its details through AzureAuthentication;
		''' with bIdentifyHandler the handler of the signed-in e-mail address is raised through AzureHandler.
		''' </summary>
		Public Sub New(ByVal bAuthenticate As Boolean, ByVal bIdentifyHandler As Boolean)
			mbAuthenticate = bAuthenticate
			mbIdentifyHandler = bIdentifyHandler
		End Sub

		Public ReadOnly Property AzureError As String
			Get
				Return msAzureError
			End Get
		End Property

		Public ReadOnly Property AzureIP As String
			Get
				Return msAzureIP
			End Get
		End Property

		Public Sub ApplicationName(ByVal sName As String)
			msApplicationName = sName
		End Sub

		''' <summary>
		''' A value of the connection setting, the Key=Value file Evlavel\KHFramework\KHData.ini in the
		''' user's application-data folder. Once signed in, the connection string is the one put together.
		''' </summary>
		Public Shared Function GetDataValue(ByVal sName As String, ByVal nInfo As ConnectionInfo) As String
			If nInfo = ConnectionInfo.ConnectionString AndAlso msAzureConnectionString IsNot Nothing Then Return msAzureConnectionString
			Return ReadSetting(sName)
		End Function

		Private Shared Function ReadSetting(ByVal sName As String) As String
			Dim sFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Evlavel", "KHFramework", "KHData.ini")
			For Each sLine As String In File.ReadAllLines(sFile)
				If sLine.StartsWith(sName & "=") Then Return sLine.Substring(sName.Length + 1).Trim
			Next
			Return String.Empty
		End Function

		Private Function Connection() As NpgsqlConnection
			If moConnection IsNot Nothing Then Return moConnection
			Dim oConnection As NpgsqlConnection = Nothing
			Dim sEmailAddress As String = String.Empty
			Try
				Dim sConnection As String
				If ReadSetting("DTValue") = "AzureSQL" Then
					If mbAuthenticate Then
						Dim sServer As String = String.Empty, sPort As String = String.Empty, sDatabase As String = String.Empty
						Dim sUsername As String = String.Empty, sPassword As String = String.Empty
						RaiseEvent AzureAuthentication(ReadSetting("Master"), ReadSetting("Provider"), sServer, sPort, sDatabase, sUsername, sPassword, sEmailAddress)
						msAzureConnectionString = "Server=tcp:" & sServer & sPort & ";Initial Catalog=" & sDatabase & ";User ID=" & sUsername & ";Password=" & sPassword & ";"
					End If
					sConnection = FromServerForm(GetDataValue("AllTogetherNow", ConnectionInfo.ConnectionString))
				Else
					sConnection = ReadSetting("AllTogetherNow")
				End If
				Dim oBuilder As New NpgsqlConnectionStringBuilder(sConnection) With {.ApplicationName = msApplicationName}
				oConnection = New NpgsqlConnection(oBuilder.ConnectionString)
				oConnection.Open()
			Catch ex As Exception
				msAzureError = ex.Message
				' The server names the caller's address when it turns the connection away.
				Dim oMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(ex.Message, "(?:host ""|IP address ')([0-9A-Fa-f:.]+)")
				If oMatch.Success Then msAzureIP = oMatch.Groups(1).Value
				If oConnection IsNot Nothing Then oConnection.Dispose()
				Throw
			End Try
			moConnection = oConnection
			If mbIdentifyHandler AndAlso Not String.IsNullOrEmpty(sEmailAddress) Then
				Using oCommand As New NpgsqlCommand("SELECT Code FROM dbo.Handlers WHERE lower(EmailAddress) = lower($1)", moConnection)
					oCommand.Parameters.Add(New NpgsqlParameter With {.Value = sEmailAddress})
					Dim oHandler As Object = oCommand.ExecuteScalar()
					If oHandler IsNot Nothing Then RaiseEvent AzureHandler(oHandler.ToString)
				End Using
			End If
			Return moConnection
		End Function

		''' <summary>
		''' "Server=tcp:host,port;Initial Catalog=db;User ID=user;Password=pw" as the database's own form.
		''' </summary>
		Private Shared Function FromServerForm(ByVal sConnection As String) As String
			Dim oParts As New DbConnectionStringBuilder With {.ConnectionString = sConnection}
			Dim sServer As String = oParts("Server").ToString
			If sServer.ToLower.StartsWith("tcp:") Then sServer = sServer.Substring(4)
			Dim oBuilder As New NpgsqlConnectionStringBuilder With {.Host = sServer.Split(","c)(0), .Database = oParts("Initial Catalog").ToString, .Username = oParts("User ID").ToString, .Password = oParts("Password").ToString}
			If sServer.Contains(",") Then oBuilder.Port = CInt(sServer.Split(","c)(1))
			Return oBuilder.ConnectionString
		End Function

		''' <summary>
		''' A procedure name becomes the call of its function with the parameters' values in order, sent
		''' untyped so that the function's arguments decide. "EXEC [dbo].[name] 'a', '1'" becomes the call
		''' of that function with those values; any other statement runs as it is.
		''' </summary>
		Private Function MakeCommand(ByVal sText As String, ByVal oParameters As DbParameter(), ByVal bStoredProcedure As Boolean) As NpgsqlCommand
			Dim oCommand As New NpgsqlCommand(Nothing, Connection())
			Dim sArguments As New List(Of String)
			For Each oParameter As DbParameter In If(oParameters, New DbParameter() {})
				sArguments.Add("$" & (sArguments.Count + 1).ToString)
				Dim oValue As Object = If(oParameter.Value, DBNull.Value)
				If TypeOf oValue Is Date Then
					oValue = CDate(oValue).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
				ElseIf Not IsDBNull(oValue) AndAlso Not TypeOf oValue Is Byte() Then
					oValue = Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
				End If
				Dim oNpgsqlParameter As New NpgsqlParameter With {.Value = oValue}
				If Not TypeOf oValue Is Byte() Then oNpgsqlParameter.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
				oCommand.Parameters.Add(oNpgsqlParameter)
			Next
			If bStoredProcedure Then
				oCommand.CommandText = "SELECT * FROM " & sText.Replace("[", "").Replace("]", "") & "(" & String.Join(", ", sArguments) & ")"
				Return oCommand
			End If
			Dim oExec As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sText, "^\s*EXEC(?:UTE)?\s+((?:\[?\w+\]?\.)?\[?\w+\]?)(.*)$", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
			If oExec.Success Then
				oCommand.CommandText = "SELECT * FROM " & oExec.Groups(1).Value.Replace("[", "").Replace("]", "") & "(" & oExec.Groups(2).Value & ")"
			Else
				oCommand.CommandText = sText
			End If
			Return oCommand
		End Function

		Private Shared Function Fill(ByVal oCommand As NpgsqlCommand) As DataSet
			Dim oDataSet As New DataSet
			Using oCommand
				Using oAdapter As New NpgsqlDataAdapter(oCommand)
					oAdapter.Fill(oDataSet)
				End Using
			End Using
			Return oDataSet
		End Function

		Public Function FillDataSet(ByVal sProcedure As String, ByVal oParameters As DbParameter(), ByVal bStoredProcedure As Boolean) As DataSet
			Using oTransaction As NpgsqlTransaction = Connection().BeginTransaction()
				Dim oCommand As NpgsqlCommand = MakeCommand(sProcedure, oParameters, bStoredProcedure)
				oCommand.Transaction = oTransaction
				Dim oDataSet As DataSet = Fill(oCommand)
				oTransaction.Commit()
				Return oDataSet
			End Using
		End Function

		Public Function ExecuteNonQuery(ByVal sProcedure As String, ByVal oParameters As DbParameter(), ByVal bStoredProcedure As Boolean) As Integer
			Using oTransaction As NpgsqlTransaction = Connection().BeginTransaction()
				Using oCommand As NpgsqlCommand = MakeCommand(sProcedure, oParameters, bStoredProcedure)
					oCommand.Transaction = oTransaction
					ExecuteNonQuery = oCommand.ExecuteNonQuery()
				End Using
				oTransaction.Commit()
			End Using
		End Function

		''' <summary>
		''' With bCatchErrors a failure gives Nothing and its message in AzureError.
		''' </summary>
		Public Function FillDataSetFromStatementWithoutTransaction(ByVal sSQL As String, ByVal bCatchErrors As Boolean) As DataSet
			Try
				Return Fill(MakeCommand(sSQL, Nothing, False))
			Catch ex As Exception When bCatchErrors
				If String.IsNullOrEmpty(msAzureError) Then msAzureError = ex.Message
				Return Nothing
			End Try
		End Function

		Public Sub CloseConnection()
			If moConnection Is Nothing Then Exit Sub
			moConnection.Dispose()
			moConnection = Nothing
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			CloseConnection()
		End Sub
	End Class
End Namespace
