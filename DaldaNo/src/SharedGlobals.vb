Imports EvlavelData

Public Module SharedGlobals

    ''' <summary>
    ''' Runs one statement, such as "EXEC [dbo].[ky_X] 'a', '1'", on a connection of its own and
    ''' returns its rows. Failures reach the caller.
    ''' </summary>
    Public Function GetDataSet(ByVal sSQL As String) As DataSet
        Using oData As New KHData
            Return oData.FillDataSetFromStatementWithoutTransaction(sSQL, False)
        End Using
    End Function

End Module
