''' <summary>
''' Holds one stored version of a document and builds a document's version history from a database
''' query. GetDocumentHistory runs a stored procedure with the list item's track reference and
''' document ID. It reads the first table of the returned DataSet and creates one instance per row
''' that has a DAVID value, each linked back to the same list item. A failed query, a missing table
''' or an empty table each give an empty list instead of an error.
''' </summary>
Class DocumentVersioningItem
    Property oDLI As DocumentListItem
    Property ID As Integer
    Property Trackreference As Integer
    Property IMDocID As String
    Property Version As Integer
    Property FilePath As String
    Property ShortComments As String
    Property Comments As String
    Property Timestamp As Date
    Property Handler As String
    Property HandlerName As String

    Public Shared Function GetDocumentHistory(oDLI As DocumentListItem) As List(Of DocumentVersioningItem)
        Dim oVersions As New List(Of DocumentVersioningItem)
        Dim oDS As DataSet = Nothing
        Dim oDT_Versions As DataTable

        ' Single quotes in the document ID are doubled so the value stays inside its quoted SQL
        ' literal.
        Dim sProcedureCall As String = "EXEC [dbo].[ky_NETSPGetDocumentVersioning] '" & oDLI.TrackReference.ToString & "', '" & oDLI.RowIMDocID.Replace("'", "''") & "'"

        Try
            ' Any query failure is swallowed and leaves oDS as Nothing, which the checks below
            ' turn into an empty result.
            oDS = SharedGlobals.GetDataSet(sProcedureCall)
        Catch
        End Try

        oDT_Versions = Nothing

        If Not oDS Is Nothing Then
            Try
                oDT_Versions = oDS.Tables(0)
            Catch ex As Exception
                Try
                    oDS.Dispose()
                Catch
                End Try

                Return oVersions
            End Try
        End If

        If oDT_Versions Is Nothing Then
            Try
                If Not oDS Is Nothing Then oDS.Dispose()
            Catch
            End Try

            Return oVersions
        End If


        If oDT_Versions.Rows.Count = 0 Then
            oDT_Versions.Dispose()
            oDT_Versions = Nothing
            Try
                oDS.Dispose()
            Catch
            End Try

            Return oVersions
        End If



        For Each oRow As DataRow In oDT_Versions.Rows
            Dim oDVI As New DocumentVersioningItem

            ' Rows with a null DAVID are skipped, so the list can be shorter than the table.
            If Not IsDBNull(oRow("DAVID")) Then
                oDVI.ID = CInt(oRow("DAVID"))
                If Not IsDBNull(oRow("TrackReference")) Then
                    oDVI.Trackreference = CInt(oRow("TrackReference"))
                Else
                    oDVI.Trackreference = 0
                End If
                ' Text columns use ToString, so a null becomes an empty string instead of raising
                ' an error.
                oDVI.IMDocID = oRow("IMDocID").ToString
                If Not IsDBNull(oRow("Version")) Then
                    oDVI.Version = CInt(oRow("Version"))
                Else
                    oDVI.Version = 0
                End If
                oDVI.FilePath = oRow("FilePath").ToString
                oDVI.ShortComments = oRow("ShortComments").ToString
                oDVI.Comments = oRow("Comments").ToString
                If Not IsDBNull(oRow("Timestamp")) Then
                    oDVI.Timestamp = CDate(oRow("Timestamp"))
                Else
                    ' Assigning Nothing gives the default Date value, so callers cannot tell a
                    ' null timestamp from that date.
                    oDVI.Timestamp = Nothing
                End If
                oDVI.Handler = oRow("Handler").ToString
                oDVI.HandlerName = oRow("HandlerName").ToString
                ' Every item points back at the list item whose history was requested.
                oDVI.oDLI = oDLI

                oVersions.Add(oDVI)
            End If

        Next

        Try
            oDT_Versions.Dispose()
        Catch
        End Try

        oDT_Versions = Nothing

        Try
            oDS.Dispose()
        Catch
        End Try

        Return oVersions

    End Function
End Class
