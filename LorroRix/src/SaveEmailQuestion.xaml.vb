' A modal WPF dialog that gathers the options for saving an email as an AssignToCaseQuestion. A
' caller may set oQ before showing it to preset the checkboxes. When ShowDialog returns True, oQ
' holds the new answers; otherwise it is Nothing.
Imports KHOutCommon
Imports System.Windows

Public Class frmSaveEmailQuestion
    Public oQ As AssignToCaseQuestion = Nothing

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' A new object replaces any preset one, so oQ after OK reflects only these checkbox
        ' states.
        oQ = New AssignToCaseQuestion With {.AssignAsCompleteAction = chkActionCompleted.IsChecked,
                     .SaveAsSingleAction = chkSingleAction.IsChecked, .StripEmailChain = chkStripEmailChain.IsChecked,
                                        .ApplyEmailDateToAllAttachments = chkUseEmailDateForAtts.IsChecked,
                                        .SetActionsGenerated = chkSetActionsGenerated.IsChecked,
                                        .ShouldDeleteEmail = chkDelEmail.IsChecked, .RetainAnswers=chkRetain.IsChecked,.DoNotAskAgain=chkDontAsk.IsChecked}
        ' Setting DialogResult closes the window and makes the base ShowDialog return True.
        Me.DialogResult = True
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Hides Window.ShowDialog's nullable result behind a plain Boolean; cancel, closing the window
    ''' or an exception all clear oQ.
    ''' </summary>
    Public Overloads Function ShowDialog() As Boolean
        Try

            If MyBase.ShowDialog = True Then
                Return True
            Else
                oQ = Nothing
                Return False
            End If
        Catch ex As Exception
            oQ = Nothing
            Return False
        End Try
    End Function

    Private Sub SaveEmailQuestion_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        If oQ IsNot Nothing Then
            chkActionCompleted.IsChecked = oQ.AssignAsCompleteAction
            chkSingleAction.IsChecked = oQ.SaveAsSingleAction
            chkStripEmailChain.IsChecked = oQ.StripEmailChain
            chkUseEmailDateForAtts.IsChecked = oQ.ApplyEmailDateToAllAttachments
            chkSetActionsGenerated.IsChecked = oQ.SetActionsGenerated
            chkDelEmail.IsChecked = oQ.ShouldDeleteEmail
        Else
            ' With no preset, these are the default answers.
            chkActionCompleted.IsChecked = True
            chkSingleAction.IsChecked = True
            chkStripEmailChain.IsChecked = False
            chkUseEmailDateForAtts.IsChecked = False
            chkSetActionsGenerated.IsChecked = True
            chkDelEmail.IsChecked = False
        End If
        ' These two are reset on every load, even when oQ carries values for them.
        chkDontAsk.IsChecked = False
        chkRetain.IsChecked = False
    End Sub
End Class
