' The program run as a user runs it: dotnet KHDoEvveVan.dll HANDLER, against the database stand-in.
Public Class RunRequestTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each gets its own temp folder of three files.
    ''' </summary>
    Private ReadOnly msIndex As String = Directory.CreateTempSubdirectory("evvevan").FullName

    Public Sub New()
        ' The first line becomes the title; a.txt and b.txt hold both "rent" and "tenant" (b in
        ' other case), c.txt only "tenant", so "rent tenant" matches two files.
        File.WriteAllText(Path.Combine(msIndex, "a.txt"), "Lease" & vbLf & "The tenant pays the rent.")
        File.WriteAllText(Path.Combine(msIndex, "b.txt"), "Memo" & vbLf & "Rent review with the TENANT.")
        File.WriteAllText(Path.Combine(msIndex, "c.txt"), "Other" & vbLf & "The tenant moved.")
    End Sub

    ''' <summary>
    ''' Removes the tests' requests and their index folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Using oData As New EvlavelData.KHData
            ' Deletes the row of each handler these tests use, then the index folder with its
            ' files.
            oData.ExecuteNonQuery("DELETE FROM dbo.EvveVanRequests WHERE Handler IN ($1, $2, $3, $4)", {New OleDbParameter("@A", "T5MAX"), New OleDbParameter("@B", "T5ALL"), New OleDbParameter("@C", "T5NOARG"), New OleDbParameter("@D", "T5NOREQ")}, False)
        End Using
        Directory.Delete(msIndex, True)
    End Sub

    ''' <summary>
    ''' Runs the built program from the test output folder; ArgumentList passes each argument
    ''' separately without quoting, and the exit code is returned once the process ends.
    ''' </summary>
    Private Shared Function Run(ByVal ParamArray sArgs As String()) As Integer
        Dim oStart As New Diagnostics.ProcessStartInfo("dotnet")
        oStart.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "KHDoEvveVan.dll"))
        For Each s As String In sArgs
            oStart.ArgumentList.Add(s)
        Next
        Using oProcess As Diagnostics.Process = Diagnostics.Process.Start(oStart)
            oProcess.WaitForExit()
            Return oProcess.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Deleting first leaves exactly one fresh row with no Result; the Object parameters accept
    ''' DBNull.Value for a null column.
    ''' </summary>
    Private Shared Sub Request(ByVal sHandler As String, ByVal sIndex As Object, ByVal sRequest As Object, ByVal nMax As Object)
        Using oData As New EvlavelData.KHData
            oData.ExecuteNonQuery("DELETE FROM dbo.EvveVanRequests WHERE Handler = $1", {New OleDbParameter("@H", sHandler)}, False)
            oData.ExecuteNonQuery("INSERT INTO dbo.EvveVanRequests (Handler, IndexLocation, SearchRequest, MaxResult) VALUES ($1, $2, $3, $4)",
                {New OleDbParameter("@H", sHandler), New OleDbParameter("@I", sIndex), New OleDbParameter("@S", sRequest), New OleDbParameter("@M", nMax)}, False)
        End Using
    End Sub

    ''' <summary>
    ''' Rows(0) throws if the handler has no row.
    ''' </summary>
    Private Shared Function Result(ByVal sHandler As String) As DataRow
        Using oData As New EvlavelData.KHData
            Return oData.FillDataSet("SELECT Result, MaxResultExceeded FROM dbo.EvveVanRequests WHERE Handler = $1", {New OleDbParameter("@H", sHandler)}, False).Tables(0).Rows(0)
        End Using
    End Function

    <Fact>
    Public Sub ResultHoldsTheMatchesUpToTheMaximum()
        ' Two files match and the maximum is 1, so only the first, a.txt, is written and
        ' MaxResultExceeded is 1.
        Request("T5MAX", msIndex, "rent tenant", 1)
        Assert.Equal(0, Run("T5MAX"))
        Dim oRow As DataRow = Result("T5MAX")
        Dim oXml As New Xml.XmlDocument
        oXml.LoadXml(oRow("Result").ToString)
        Assert.Single(oXml.SelectNodes("evveVanResults/Item"))
        Assert.Equal(Path.Combine(msIndex, "a.txt"), oXml.SelectSingleNode("evveVanResults/Item/Filename").InnerText)
        Assert.Equal("Lease", oXml.SelectSingleNode("evveVanResults/Item/Title").InnerText)
        Assert.Equal("a.txt", oXml.SelectSingleNode("evveVanResults/Item/ShortName").InnerText)
        Assert.Equal(1, oRow("MaxResultExceeded"))

        ' A null MaxResult means no limit: both matches are written and the flag is 0.
        Request("T5ALL", msIndex, "rent tenant", DBNull.Value)
        Assert.Equal(0, Run("T5ALL"))
        oRow = Result("T5ALL")
        oXml.LoadXml(oRow("Result").ToString)
        Assert.Equal(2, oXml.SelectNodes("evveVanResults/Item").Count)
        Assert.Equal(0, oRow("MaxResultExceeded"))
    End Sub

    <Fact>
    Public Sub NothingIsWrittenWithoutAHandlerOrARequest()
        Request("T5NOARG", msIndex, "rent", 0)
        ' Without a handler argument the program still exits 0 and the row's Result stays null.
        Assert.Equal(0, Run())
        Assert.True(IsDBNull(Result("T5NOARG")("Result")))

        ' A row with no SearchRequest is left without a Result too.
        Request("T5NOREQ", msIndex, DBNull.Value, 0)
        Assert.Equal(0, Run("T5NOREQ"))
        Assert.True(IsDBNull(Result("T5NOREQ")("Result")))
    End Sub
End Class
