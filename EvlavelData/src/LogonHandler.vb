Namespace ComponentLogon
	''' <summary>
	''' The handler (user code) that is logged on.
	''' </summary>
	Public Class LogonHandler
		Public Shared sHandler As String = String.Empty
	End Class
End Namespace
