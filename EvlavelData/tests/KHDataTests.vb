<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests share one database, KHData's shared events and the XDG_CONFIG_HOME variable, so the
''' assembly attribute above runs them one at a time.
''' </summary>
Public Class KHDataTests
	Implements IDisposable

	''' <summary>
	''' Removes the rows the tests add.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		' xUnit disposes the class after each test, so the rows any test adds are deleted here
		' whether it passed or not.
		Using oData As New KHData
			' The data-modifying WITH lets both deletes run as one statement; $1 to $3 take the
			' parameters in array order.
			oData.ExecuteNonQuery("WITH r AS (DELETE FROM dbo.EvveVanRequests WHERE Handler IN ($1, $2)) DELETE FROM dbo.Handlers WHERE Code = $3", {New OleDbParameter("@A", "T2ORDER"), New OleDbParameter("@B", "O'Hare"), New OleDbParameter("@C", "T2AZ")}, False)
		End Using
	End Sub

	<Fact>
	Public Sub ParametersReachTheFunctionInOrder()
		Using oData As New KHData
			oData.ExecuteNonQuery("INSERT INTO dbo.EvveVanRequests (Handler) VALUES ($1) ON CONFLICT DO NOTHING", {New OleDbParameter("@H", "T2ORDER")}, False)
			' Passing True runs the name as a procedure; the assertions below pass only if
			' Handler, Result and MaxResultExceeded arrive in the order given.
			oData.ExecuteNonQuery("[dbo].[ky_NETSPSetEvveVanRequestResult]", {New OleDbParameter("@Handler", "T2ORDER"), New OleDbParameter("@Result", "<r/>"), New OleDbParameter("@MaxResultExceeded", 1)}, True)
			Dim oRow As DataRow = oData.FillDataSet("SELECT Result, MaxResultExceeded FROM dbo.EvveVanRequests WHERE Handler = $1", {New OleDbParameter("@H", "T2ORDER")}, False).Tables(0).Rows(0)
			Assert.Equal("<r/>", oRow("Result").ToString)
			Assert.Equal(1, CInt(oRow("MaxResultExceeded")))
		End Using
	End Sub

	<Fact>
	Public Sub GivenExecStatementRunsWithItsLiterals()
		Using oData As New KHData
			oData.ExecuteNonQuery("INSERT INTO dbo.EvveVanRequests (Handler, IndexLocation, SearchRequest) VALUES ($1, $2, $3) ON CONFLICT DO NOTHING", {New OleDbParameter("@H", "O'Hare"), New OleDbParameter("@I", "/x"), New OleDbParameter("@S", "a")}, False)
			' The doubled quote in 'O''Hare' must reach the procedure as O'Hare, the handler
			' inserted just above, and the columns must come back in the asserted order.
			Dim oTable As DataTable = oData.FillDataSetFromStatementWithoutTransaction("EXEC [dbo].[ky_NETSPGetEvveVanRequest] 'O''Hare'", False).Tables(0)
			Assert.Equal("/x", oTable.Rows(0)("IndexLocation").ToString)
			Assert.Equal({"IndexLocation", "SearchRequest", "MaxResult"}, oTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
		End Using
	End Sub

	<Fact>
	Public Sub FailedCallsSurface()
		Using oData As New KHData
			' A failing procedure call throws from FillDataSet, while
			' FillDataSetFromStatementWithoutTransaction returns Nothing and leaves the message,
			' name lower-cased, in AzureError.
			Assert.ThrowsAny(Of Exception)(Function() oData.FillDataSet("[dbo].[ky_NoSuchProcedure]", {New OleDbParameter("@A", "1")}, True))
			Assert.Null(oData.FillDataSetFromStatementWithoutTransaction("EXEC [dbo].[ky_NoSuchProcedure] '1'", True))
			Assert.Contains("ky_nosuchprocedure", oData.AzureError)
		End Using
	End Sub

	''' <summary>
	''' Shared because SignIn handles a shared event; each step sets it before opening a connection.
	''' </summary>
	Private Shared msServer As String

	''' <summary>
	''' The port carries its leading comma and is empty when the server is.
	''' </summary>
	Private Shared Sub SignIn(ByVal sMaster As String, ByVal sProvider As String, ByRef sServer As String, ByRef sPort As String, ByRef sDatabase As String, ByRef sUsername As String, ByRef sPassword As String, ByRef sEmailAddress As String)
		sServer = msServer
		sPort = If(msServer = "", "", ",5432")
		sDatabase = "evlavel"
		sUsername = "evlavel"
		sPassword = "evlavel"
		sEmailAddress = "Signed.In@example.com"
	End Sub

	Private Shared msHandler As String

	Private Shared Sub Identified(ByVal sHandler As String)
		msHandler = sHandler
	End Sub

	<Fact>
	Public Sub AzureSqlSignsInBeforeConnecting()
		Using oData As New KHData
			oData.ExecuteNonQuery("INSERT INTO dbo.Handlers (Code, EmailAddress) VALUES ($1, $2) ON CONFLICT DO NOTHING", {New OleDbParameter("@C", "T2AZ"), New OleDbParameter("@E", "signed.in@example.com")}, False)
		End Using
		' XDG_CONFIG_HOME is pointed at this folder below, so KHData reads this KHData.ini with
		' DTValue=AzureSQL.
		Dim sConfig As String = Directory.CreateTempSubdirectory("khdata").FullName
		Directory.CreateDirectory(Path.Combine(sConfig, "Evlavel", "KHFramework"))
		File.WriteAllText(Path.Combine(sConfig, "Evlavel", "KHFramework", "KHData.ini"), "DTValue=AzureSQL" & vbLf & "AllTogetherNow=" & vbLf)
		Dim sHome As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
		Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", sConfig)
		AddHandler KHData.AzureAuthentication, AddressOf SignIn
		AddHandler KHData.AzureHandler, AddressOf Identified
		Try
			' With server and port both empty the connection fails, AzureError is set, and the
			' connection string holds "tcp:;".
			msServer = ""
			Using oData As New KHData(True, True)
				Assert.Null(oData.FillDataSetFromStatementWithoutTransaction("SELECT 1", True))
				Assert.NotEqual("", oData.AzureError)
			End Using
			Assert.Contains("tcp:;", KHData.GetDataValue("AllTogetherNow", KHData.ConnectionInfo.ConnectionString))

			msServer = "127.0.0.1"
			Using oData As New KHData(True, True)
				Assert.Equal(1, CInt(oData.FillDataSetFromStatementWithoutTransaction("SELECT 1", True).Tables(0).Rows(0)(0)))
				Assert.Equal("", oData.AzureError)
			End Using
			' The handler row holds a lower-case email while SignIn gives a mixed-case one, so
			' this check shows the lookup ignored case.
			Assert.Equal("T2AZ", msHandler)
			Assert.Equal("AzureSQL", KHData.GetDataValue("DTValue", KHData.ConnectionInfo.DBType))
		Finally
			' Restoring the handlers and the variable gives later tests their earlier
			' configuration even after a failed assertion.
			RemoveHandler KHData.AzureAuthentication, AddressOf SignIn
			RemoveHandler KHData.AzureHandler, AddressOf Identified
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", sHome)
		End Try
	End Sub
End Class
