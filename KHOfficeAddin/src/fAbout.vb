Namespace KHCaseDocs

	''' <summary>
	''' The About box: product, version, the Office application it runs in and the database version.
	''' </summary>
	Public Class fAbout
		Inherits Form

		Friend WithEvents lblAbout As Label
		Friend WithEvents btnOK As Button

		''' <summary>
		''' The label's last line calls CaseDoc.GetSetting("DatabaseVersion"), so the database is
		''' read when the form is constructed, not when it is shown.
		''' </summary>
		Public Sub New(ByVal oHostApplication As Object, ByVal sProductName As String, ByVal sVersion As String)
			' Any host that is neither a Word nor an Excel Application object, Nothing included,
			' is reported as PowerPoint.
			Dim sHost As String = "Microsoft PowerPoint"
			If TypeOf oHostApplication Is Microsoft.Office.Interop.Word.Application Then
				sHost = "Microsoft Word"
			ElseIf TypeOf oHostApplication Is Microsoft.Office.Interop.Excel.Application Then
				sHost = "Microsoft Excel"
			End If
			Me.lblAbout = New Label With {.Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(296, 64),
				.Text = sProductName & " " & sVersion & vbCrLf & "Running in " & sHost & vbCrLf & "Evlavel database version " & CaseDoc.GetSetting("DatabaseVersion")}
			' DialogResult OK makes a click close a modal ShowDialog with that result, and
			' AcceptButton below makes Enter do the same.
			Me.btnOK = New Button With {.Location = New Drawing.Point(224, 84), .Size = New Drawing.Size(84, 26), .Text = "OK", .DialogResult = DialogResult.OK}
			Me.Controls.AddRange(New Control() {Me.lblAbout, Me.btnOK})
			Me.AcceptButton = Me.btnOK
			Me.ClientSize = New Drawing.Size(320, 122)
			Me.FormBorderStyle = FormBorderStyle.FixedDialog
			Me.MaximizeBox = False
			Me.MinimizeBox = False
			Me.StartPosition = FormStartPosition.CenterScreen
			Me.Text = "About " & sProductName
		End Sub

	End Class

End Namespace
