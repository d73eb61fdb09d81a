''' <summary>
''' A dialog that shows a case code and description above a list of matters, and reports through
''' Cancelled whether the user confirmed. The caller sets sCaseCode, sCaseDesc and oAssigned before
''' the window loads and reads Cancelled after it closes; only the OK button leaves it False.
''' </summary>
Public Class AlreadyAssigned

	Public Property Cancelled As Boolean
	Public Property sCaseCode As String
	Public Property sCaseDesc As String
	Public Property oAssigned As List(Of AssignedMatter)

	''' <summary>
	''' Cancelled starts True on load, so closing the window any way other than OK reads as a
	''' cancel.
	''' </summary>
	Private Sub AlreadyAssigned_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		'Set properties
		Cancelled = True
		lblCaseCode.Content = sCaseCode
		lblCaseDesc.Content = sCaseDesc
		lvMatters.ItemsSource = oAssigned
	End Sub

	Private Sub btnXButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnXButton.Click
		Cancelled = True
		Me.Close()
	End Sub

	Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
		Cancelled = True
		Me.Close()
	End Sub

	Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
		Cancelled = False
		Me.Close()
	End Sub
End Class

''' <summary>
''' One row of the matter list handed to AlreadyAssigned through oAssigned.
''' </summary>
Public Class AssignedMatter
	Public Property MatterCode As String
	Public Property ClientCode As String
	Public Property MatterDescription As String
	Public Property ClientName As String
	Public Property ActionID As Integer
	Public Property Subject As String
End Class
