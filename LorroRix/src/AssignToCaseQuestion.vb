''' <summary>
''' Holds the answers to an assign-to-case prompt as flags; a new instance starts with the single
''' action, complete action and actions generated flags True and every other flag False.
''' </summary>
Public Class AssignToCaseQuestion
	Public Property ApplyEmailDateToAllAttachments As Boolean
	Public Property StripEmailChain As Boolean
	Public Property SaveAsSingleAction As Boolean
	Public Property ShouldDeleteEmail As Boolean
	Public Property SetActionsGenerated As Boolean
	Public Property AssignAsCompleteAction As Boolean
	Public Property DoNotAskAgain As Boolean
	Public Property RetainAnswers As Boolean

	Public Sub New()
		SaveAsSingleAction = True
		AssignAsCompleteAction = True
		SetActionsGenerated = True
	End Sub
End Class
