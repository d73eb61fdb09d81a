' Console entry point that takes a handler value from the first command-line argument and loads a
' search request for it through one stored procedure. It then searches the index location that the
' request names and writes the result back through a second stored procedure. One KHData instance
' serves both database calls and is closed and disposed at the end. A missing argument, index
' location or request ends the run without a search.
Imports System.Data.OleDb
Imports EvlavelData
Module KHDoEvveVan

    <STAThread()>
    Sub Main()
        ' GetCommandLineArgs puts the program path first, so a count below two means no handler
        ' was passed.
        If Environment.GetCommandLineArgs().Count() < 2 Then Exit Sub

        Dim kData As EvlavelData.KHData = New EvlavelData.KHData()

        Dim strHandler As String = Environment.GetCommandLineArgs()(1)
        Dim dataSet As DataSet = Nothing

        Dim parameters As OleDbParameter() = New OleDbParameter() {New OleDbParameter("@Handler", strHandler)}

        Try
            ' A failed fetch leaves dataSet as Nothing; its error is reported and the run ends with exit code 1.
            dataSet = kData.FillDataSet("[dbo].[ky_NETSPGetEvveVanRequest]", parameters, True)
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Environment.ExitCode = 1
        End Try

        Dim strIndexLocation As String = ""
        Dim searchRequest As String = ""
        Dim MaxResult As Integer
        Try
            If dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0 Then
                ' Only the first row of the first table is read; if that table is empty this
                ' throws, the catch leaves both strings empty, and the checks below end the run.
                strIndexLocation = dataSet.Tables(0).Rows(0)("IndexLocation")
                searchRequest = dataSet.Tables(0).Rows(0)("SearchRequest")
                ' When MaxResult is null, the variable keeps its default of 0, and that 0 is
                ' passed to Search.
                If Not IsDBNull(dataSet.Tables(0).Rows(0)("MaxResult")) Then
                    MaxResult = dataSet.Tables(0).Rows(0)("MaxResult")
                End If
            End If
        Catch ex As Exception

        End Try
        If dataSet IsNot Nothing Then
            dataSet.Dispose()
        End If
        dataSet = Nothing
        If String.IsNullOrEmpty(strIndexLocation) Then Exit Sub
        If String.IsNullOrEmpty(searchRequest) Then Exit Sub

        Dim evveVan As KHEvveVan.DocumentSearch = New KHEvveVan.DocumentSearch()
        evveVan.AddIndex(strIndexLocation)
        Dim result As String = evveVan.Search(searchRequest, MaxResult)

        If evveVan.MaxResultsExceeded = True Then
            ' The same handler and result are sent either way; only the exceeded flag differs, as
            ' 1 or 0.
            parameters = New OleDbParameter() {New OleDbParameter("@Handler", strHandler), New OleDbParameter("@Result", result), New OleDbParameter("@MaxResultExceeded", 1)}
        Else
            parameters = New OleDbParameter() {New OleDbParameter("@Handler", strHandler), New OleDbParameter("@Result", result), New OleDbParameter("@MaxResultExceeded", 0)}
        End If

        kData.ExecuteNonQuery("[dbo].[ky_NETSPSetEvveVanRequestResult]", parameters, True)
        kData.CloseConnection()
        kData.Dispose()
        kData = Nothing
    End Sub

End Module
