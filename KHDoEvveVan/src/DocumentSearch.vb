Namespace KHEvveVan
    ''' <summary>
    ''' Searches the added indexes and gives the matches as
    ''' &lt;evveVanResults&gt;&lt;Item&gt;&lt;Filename/&gt;&lt;Title/&gt;&lt;ShortName/&gt;&lt;Date/&gt;&lt;/Item&gt;…&lt;/evveVanResults&gt;.
    ''' </summary>
    Public Class DocumentSearch
        ''' <summary>
        ''' Searched in the order added; their hits are joined in that order.
        ''' </summary>
        Private ReadOnly moIndexes As New List(Of SearchEngine.SearchIndex)

        ''' <summary>
        ''' True when the last search matched more documents than it returned.
        ''' </summary>
        Public Property MaxResultsExceeded As Boolean

        Public Sub AddIndex(ByVal sIndexLocation As String)
            moIndexes.Add(New SearchEngine.SearchIndex(sIndexLocation))
        End Sub

        ''' <summary>
        ''' A maximum of 0 means no limit.
        ''' </summary>
        Public Function Search(ByVal sRequest As String, ByVal nMaxResults As Integer) As String
            ' All hits are gathered before any are written, so their count can be compared with
            ' the maximum.
            Dim oHits As List(Of SearchEngine.SearchHit) = moIndexes.SelectMany(Function(o) o.Search(sRequest)).ToList
            ' Only a positive maximum can be exceeded: 3 hits with a maximum of 1 set it and write
            ' 1 item, while 3 hits with a maximum of 3 or 0 clear it and write all 3.
            MaxResultsExceeded = nMaxResults > 0 AndAlso oHits.Count > nMaxResults
            Dim oResults As New XmlDocument
            Dim oRoot As XmlElement = oResults.CreateElement("evveVanResults")
            oResults.AppendChild(oRoot)
            For Each oHit As SearchEngine.SearchHit In oHits.Take(If(MaxResultsExceeded, nMaxResults, oHits.Count))
                Dim oItem As XmlElement = oResults.CreateElement("Item")
                oRoot.AppendChild(oItem)
                oItem.AppendChild(oResults.CreateElement("Filename")).InnerText = oHit.FilePath
                oItem.AppendChild(oResults.CreateElement("Title")).InnerText = oHit.Title
                ' ShortName is only the file-name part of Filename; Date below uses a 24-hour
                ' clock and no time zone.
                oItem.AppendChild(oResults.CreateElement("ShortName")).InnerText = IO.Path.GetFileName(oHit.FilePath)
                oItem.AppendChild(oResults.CreateElement("Date")).InnerText = oHit.Modified.ToString("yyyy-MM-dd HH:mm:ss")
            Next
            ' OuterXml gives the element text with no XML declaration.
            Return oResults.OuterXml
        End Function
    End Class
End Namespace
