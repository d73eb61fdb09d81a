Imports EvlavelData
Imports ComponentLogon

''' <summary>
''' The start of the document list: the user gives a matter code and an optional search text, sees
''' that matter's documents of one type and picks one. Cancel, Escape or closing picks none.
''' </summary>
Public Class DocumentSelector

    Public Enum DocumentType
        Word = DocumentListItem.ListDocumentType.Document
        Excel = DocumentListItem.ListDocumentType.Spreadsheet
        Powerpoint = DocumentListItem.ListDocumentType.Presentation
    End Enum

    Private mnListDocumentType As DocumentListItem.ListDocumentType
    Private moSelected As DSDocumentListItem = Nothing

    ''' <summary>
    ''' The logged-on handler's privileges as the database holds them; 0 when they cannot be read.
    ''' </summary>
    Public Shared ReadOnly Property HandlerPrivileges As Integer
        Get
            Try
                Return CInt(GetFirstRow("[dbo].[ky_NETSPGetHandlerPrivileges]", LogonHandler.sHandler).Item("Privileges"))
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shows the selector over the window nOwner and returns the chosen document, or Nothing.
    ''' </summary>
    Public Shared Function SelectDocument(ByVal nOwner As IntPtr, ByVal nDocumentType As DocumentType) As DSDocumentListItem
        Dim oSelector As New DocumentSelector
        oSelector.mnListDocumentType = CType(nDocumentType, DocumentListItem.ListDocumentType)
        Dim oHelper As New Interop.WindowInteropHelper(oSelector)
        oHelper.Owner = nOwner
        oSelector.ShowDialog()
        Return oSelector.moSelected
    End Function

    ''' <summary>
    ''' The first row the procedure returns for the one text value, or Nothing.
    ''' </summary>
    Private Shared Function GetFirstRow(ByVal sProcedure As String, ByVal sValue As String) As DataRow
        Dim oParam As New OleDb.OleDbParameter("Value", OleDb.OleDbType.VarChar, 20)
        oParam.Value = sValue
        Using oData As New KHData
            Dim oTable As DataTable = oData.FillDataSet(sProcedure, New OleDb.OleDbParameter() {oParam}, True).Tables(0)
            If oTable.Rows.Count = 0 Then Return Nothing
            Return oTable.Rows(0)
        End Using
    End Function

    Private Sub btnFind_Click(sender As Object, e As RoutedEventArgs) Handles btnFind.Click
        lvDocuments.ItemsSource = Nothing
        Dim oMatter As MatterItem = Nothing
        Try
            Dim oRow As DataRow = GetFirstRow("[dbo].[ky_NETSPGetMatter]", txtMatter.Text.Trim)
            If oRow IsNot Nothing Then oMatter = New MatterItem With {.Code = oRow.Item("Code").ToString, .Name = oRow.Item("ClientName").ToString, .Description = oRow.Item("Description").ToString}
        Catch ex As Exception
            lblMatter.Text = ex.Message
            Exit Sub
        End Try
        If oMatter Is Nothing Then
            lblMatter.Text = "There is no matter " & txtMatter.Text.Trim & "."
            Exit Sub
        End If

        Dim oDocs As List(Of DocumentListItem) = Nothing
        Try
            oDocs = DocumentListItem.GetDocumentList(oMatter, 0, mnListDocumentType, txtSearch.Text.Trim)
        Catch
        End Try
        If oDocs Is Nothing Then
            lblMatter.Text = "The documents of " & oMatter.Code & " cannot be listed."
        Else
            lblMatter.Text = oMatter.Name & " - " & oMatter.Description & " (" & oDocs.Count & ")"
            lvDocuments.ItemsSource = oDocs
        End If
    End Sub

    Private Sub lvDocuments_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvDocuments.SelectionChanged
        btnOk.IsEnabled = lvDocuments.SelectedItem IsNot Nothing
    End Sub

    Private Sub lvDocuments_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvDocuments.MouseDoubleClick
        ChooseDocument()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ChooseDocument()
    End Sub

    ''' <summary>
    ''' Logs the access to the selected row and closes with it as the result.
    ''' </summary>
    Private Sub ChooseDocument()
        Dim oDoc As DocumentListItem = TryCast(lvDocuments.SelectedItem, DocumentListItem)
        If oDoc Is Nothing Then Exit Sub
        oDoc.LogAccess("Opened from the document selector")
        moSelected = New DSDocumentListItem With {.FilePath = oDoc.FilePath, .TrackReference = oDoc.TrackReference, .CurrentVersion = oDoc.CurrentVersion}
        Me.DialogResult = True
    End Sub

End Class
