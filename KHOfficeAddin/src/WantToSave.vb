''' <summary>
''' Asks whether to save a document before it closes. The title and the question (lblQuestion) carry "%01" for the caller to fill in.
''' </summary>
Public Class WantToSave
	Inherits Form

	Public Enum WantToSaveResult
		Cancel
		DoNotSave
		Save
	End Enum

	''' <summary>
	''' Cancel by default, so closing with the title-bar button also reports Cancel; Esc clicks
	''' btnCancel.
	''' </summary>
	Public Property Result As WantToSaveResult = WantToSaveResult.Cancel

	Friend WithEvents lblQuestion As Label
	Friend WithEvents btnSave As Button
	Friend WithEvents btnDoNotSave As Button
	Friend WithEvents btnCancel As Button

	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' Each button sets Result before closing, for the caller to read once the dialog returns.
	''' </summary>
	Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
		Result = WantToSaveResult.Save
		Close()
	End Sub

	Private Sub btnDoNotSave_Click(sender As Object, e As EventArgs) Handles btnDoNotSave.Click
		Result = WantToSaveResult.DoNotSave
		Close()
	End Sub

	Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
		Result = WantToSaveResult.Cancel
		Close()
	End Sub

	Private Sub InitializeComponent()
		Me.lblQuestion = New Label With {.Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(336, 40), .Text = "Do you want to save the changes you made to %01?"}
		Me.btnSave = New Button With {.Location = New Drawing.Point(84, 60), .Size = New Drawing.Size(84, 26), .Text = "Save"}
		Me.btnDoNotSave = New Button With {.Location = New Drawing.Point(174, 60), .Size = New Drawing.Size(84, 26), .Text = "Don't Save"}
		Me.btnCancel = New Button With {.Location = New Drawing.Point(264, 60), .Size = New Drawing.Size(84, 26), .Text = "Cancel"}
		Me.Controls.AddRange(New Control() {Me.lblQuestion, Me.btnSave, Me.btnDoNotSave, Me.btnCancel})
		Me.AcceptButton = Me.btnSave
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New Drawing.Size(360, 98)
		Me.FormBorderStyle = FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.StartPosition = FormStartPosition.CenterScreen
		Me.Text = "Microsoft %01"
	End Sub

End Class
