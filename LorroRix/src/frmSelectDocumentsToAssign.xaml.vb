' A WPF dialog that lists a case's attachments for the user to pick from and lets them set each
' attachment's document class, work type and action through combo boxes, along with diary options.
' The caller sets the public properties before showing the window. Loaded copies them into the
' controls and fills the list. OK copies the controls back and replaces colAttachments with the
' ticked entries, while Cancel and the X button reset the options, empty the list and set
' Cancelled. Preview requests go through SubmitPreview, which restarts a 500 ms DispatcherTimer,
' so only the last request in a burst reaches wbPreview. The maximized state is kept in a registry
' value that is read on load and written on every size toggle.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class frmSelectDocumentsToAssign
    Inherits Window

    ''' <summary>
    ''' Holds the tick time of the last left press on the header or window.
    ''' </summary>
    Private mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Set by a mouse-down that lands within the double-click span and cleared by every other
    ''' mouse-down; FormHeader_MouseUp reads it to decide whether to toggle maximize on release.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    Public Property CaseCode As String
    Public Property CaseDesc As String

    Public Property Cancelled As Boolean
    ''' <summary>
    ''' This list is both input and output: the caller fills it, OK refills it with only the
    ''' selected entries, and Cancel or X leaves it empty.
    ''' </summary>
    Public Property colAttachments As List(Of AttachmentEntry)
    Public Property UseFileDate As Boolean
    Public Property SelectedDate As Date
    Public Property DiaryDescription As String
    Public Property SingleAction As Boolean
    Public Property SetComplete As Boolean
    Public Property SetGenerated As Boolean
    Public Property DeleteMailAfterSaving As Boolean
    Public Property RetainSelection As Boolean
    Public Property StripEmailChain As Boolean
    Public Property ApplyEmailDateToAllAttachments As Boolean
    Public Property oQ As AssignToCaseQuestion


    ''' <summary>
    ''' Raised by ChangedWorktype before the action combo is reset, so handlers can rebuild
    ''' colTemplateActions before the combo's binding is refreshed.
    ''' </summary>
    Public Event WorkTypeChanged(ByVal oAttachmentEntry As AttachmentEntry)
    Private WithEvents tmrSelectionChanged As DispatcherTimer

    ''' <summary>
    ''' Ticks are 100 ns units, so 2000000 ticks is 0.2 s. For example, a second press 1500000 ticks
    ''' after the first counts as a double-click: no DragMove, the flag is set, and MouseUp toggles
    ''' the window size.
    ''' </summary>
    Private Sub FormHeader_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown

        Me.gbHeaderDoubleClicked = False

        If e.LeftButton = MouseButtonState.Pressed Then

            Dim nNow As Long = Now().Ticks

            ' The clock moved backwards, for instance after a system time change, so the baseline
            ' is reset and this press is ignored.
            If nNow < Me.mnLastHeaderLeftButtonDown Then
                Me.mnLastHeaderLeftButtonDown = nNow
                Exit Sub
            End If

            Dim bIsDoubleClick As Boolean

            If nNow - Me.mnLastHeaderLeftButtonDown < 2000000 Then
                bIsDoubleClick = True
            Else
                bIsDoubleClick = False
            End If

            Me.mnLastHeaderLeftButtonDown = nNow

            If bIsDoubleClick = False Then
                ' Only a single press starts a drag, so the second press of a double-click is left
                ' for MouseUp to act on.
                Me.DragMove()
            Else
                Me.gbHeaderDoubleClicked = True
            End If

        End If

    End Sub
    Private Sub FormTopLeft_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown

        If e.LeftButton = MouseButtonState.Pressed Then

            Me.DragMove()

        End If

    End Sub
    ''' <summary>
    ''' Toggles only when the preceding MouseDown flagged a double-click, then persists the new
    ''' state.
    ''' </summary>
    Private Sub FormHeader_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp

        If Me.gbHeaderDoubleClicked = True Then
            If Me.WindowState = WindowState.Maximized Then
                Me.WindowState = WindowState.Normal
            Else
                Me.WindowState = WindowState.Maximized
            End If

            SaveWindowState()

        End If

    End Sub
    ''' <summary>
    ''' Stores "yes" or "no" as a string under the key from GetKHOUTLRegistryKey; Loaded reads the
    ''' same value name back.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim oKHOUTLKey As Microsoft.Win32.RegistryKey
        oKHOUTLKey = GetKHOUTLRegistryKey()

        If Me.WindowState = Windows.WindowState.Maximized Then
            oKHOUTLKey.SetValue("frmSelectDocumentsToAssign_maximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oKHOUTLKey.SetValue("frmSelectDocumentsToAssign_maximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
        oKHOUTLKey.Close()

    End Sub

    Private Sub frmSelectDocumentsToAssign_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim oKHOUTLKey As Microsoft.Win32.RegistryKey

        oKHOUTLKey = GetKHOUTLRegistryKey()
        ' A missing value defaults to "no", so the first run opens at normal size.
        If oKHOUTLKey.GetValue("frmSelectDocumentsToAssign_maximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If
        oKHOUTLKey.Close()

        Me.lblCaseCode.Text = Me.CaseCode
        Me.lblCaseDesc.Text = Me.CaseDesc

        ' The value passed through CheckString is written back to the property as well as shown,
        ' so OK and Cancel start from that value.
        Me.DiaryDescription = CheckString(Me.DiaryDescription)
        txtDiaryDescription.Text = Me.DiaryDescription
        dpDiaryDate.SelectedDate = Me.SelectedDate
        chkUseFileDate.IsChecked = Me.UseFileDate
        chkSingleAction.IsChecked = Me.SingleAction
        chkStripEmailChain.IsChecked = Me.StripEmailChain
        chkComplete.IsChecked = Me.SetComplete
        chkGenerated.IsChecked = Me.SetGenerated
        chkDelemail.IsChecked = Me.DeleteMailAfterSaving
        ' Always starts unchecked, whatever RetainSelection holds, so retaining must be chosen
        ' again each time the dialog opens.
        chkRetain.IsChecked = False
        chkUseEmailDateForAttachments.IsChecked = Me.ApplyEmailDateToAllAttachments
        lvDocuments.Items.Clear()

        Dim oEntry As AttachmentEntry

        ' If colAttachments is Nothing, the exception is swallowed. If it is empty, Item(0) throws
        ' after the loop, so the list is empty and no preview is requested.
        Try
            For Each oEntry In Me.colAttachments
                lvDocuments.Items.Add(oEntry)
            Next

            SubmitPreview(Me.colAttachments.Item(0).FilePath)
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Same double-click logic as the header, but for presses anywhere on the window. It shares the
    ''' timestamp field, so a header press followed quickly by a window press also counts as a
    ''' double-click.
    ''' </summary>
    Private Sub frmSelectDocumentsToAssign_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown

        Me.gbHeaderDoubleClicked = False

        If e.LeftButton = MouseButtonState.Pressed Then

            Dim nNow As Long = Now().Ticks

            If nNow < Me.mnLastHeaderLeftButtonDown Then
                Me.mnLastHeaderLeftButtonDown = nNow
                Exit Sub
            End If

            Dim bIsDoubleClick As Boolean

            If nNow - Me.mnLastHeaderLeftButtonDown < 2000000 Then
                bIsDoubleClick = True
            Else
                bIsDoubleClick = False
            End If

            Me.mnLastHeaderLeftButtonDown = nNow

            If bIsDoubleClick = False Then
                Me.DragMove()
            Else
                Me.gbHeaderDoubleClicked = True
            End If

        End If
    End Sub
    ''' <summary>
    ''' Resets the diary options to their defaults; DeleteMailAfterSaving and RetainSelection are
    ''' not touched here.
    ''' </summary>
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.DiaryDescription = ""
        Me.UseFileDate = True
        Me.SelectedDate = Date.Today
        Me.SingleAction = False
        Me.StripEmailChain = False
        Me.SetComplete = False
        Me.SetGenerated = False
        Me.ApplyEmailDateToAllAttachments = False
        Me.Cancelled = True
        Me.colAttachments.Clear()
        Me.Close()
    End Sub
    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Me.DiaryDescription = Me.txtDiaryDescription.Text
        Me.UseFileDate = Me.chkUseFileDate.IsChecked
        ' A cleared date picker gives today, as Cancel does.
        Me.SelectedDate = If(Me.dpDiaryDate.SelectedDate, Date.Today)
        Me.SingleAction = Me.chkSingleAction.IsChecked
        Me.StripEmailChain = Me.chkStripEmailChain.IsChecked
        Me.SetComplete = Me.chkComplete.IsChecked
        Me.SetGenerated = Me.chkGenerated.IsChecked
        Me.DeleteMailAfterSaving = Me.chkDelemail.IsChecked
        Me.ApplyEmailDateToAllAttachments = Me.chkUseEmailDateForAttachments.IsChecked
        Me.RetainSelection = Me.chkRetain.IsChecked
        Me.Cancelled = False
        ' The same List instance is cleared and refilled in list order with entries whose Selected
        ' flag is True, so a caller holding the reference sees the result.
        Me.colAttachments.Clear()

        Dim oItem As AttachmentEntry

        For Each oItem In Me.lvDocuments.Items
            If oItem.Selected = True Then
                Me.colAttachments.Add(oItem)
            End If
        Next

        Me.Close()

    End Sub
    ''' <summary>
    ''' Same effect as btnCancel_Click.
    ''' </summary>
    Private Sub xButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles XButton.Click
        DiaryDescription = ""
        Me.UseFileDate = True
        Me.SelectedDate = Date.Today
        Me.SingleAction = False
        Me.StripEmailChain = False
        Me.SetComplete = False
        Me.SetGenerated = False
        Me.ApplyEmailDateToAllAttachments = False
        Me.Cancelled = True
        Me.colAttachments.Clear()
        Me.Close()
    End Sub
    Private Sub SizeButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        If Me.WindowState = WindowState.Maximized Then
            Me.WindowState = WindowState.Normal
        Else
            Me.WindowState = WindowState.Maximized
        End If

        SaveWindowState()


    End Sub
    Private Sub MinButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MinButton.Click

        Me.WindowState = WindowState.Minimized

    End Sub

    Private Sub lblHeader_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick

        If Me.WindowState = WindowState.Maximized Then
            Me.WindowState = WindowState.Normal
        Else
            Me.WindowState = WindowState.Maximized
        End If

        SaveWindowState()

    End Sub

    ''' <summary>
    ''' Copies the code and description of the entry at the combo's SelectedIndex in the row's
    ''' colDocumentClasses. oSender.SelectedIndex is late-bound on Object.
    ''' </summary>
    Private Sub ChangedClass(ByVal oSender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If oSender Is Nothing Then Exit Sub

        If Not TypeOf oSender Is ComboBox Then Exit Sub

        If TryCast(oSender, ComboBox).DataContext Is Nothing Then Exit Sub

        Dim oAttachmentEntry As AttachmentEntry

        oAttachmentEntry = TryCast(oSender.DataContext, AttachmentEntry)

        If oAttachmentEntry IsNot Nothing Then
            oAttachmentEntry.ClassCode = oAttachmentEntry.colDocumentClasses(oSender.SelectedIndex).Code
            oAttachmentEntry.ClassDescription = oAttachmentEntry.colDocumentClasses(oSender.SelectedIndex).Description
        End If

    End Sub

    ''' <summary>
    ''' Order matters. The work type is stored, then WorkTypeChanged lets handlers rebuild the
    ''' entry's actions. SelectedActionCode is set to 0 if actions exist, otherwise -1. The sibling
    ''' action combo is cleared, its ItemsSource binding is refreshed, its first item is selected,
    ''' and the preview is reloaded.
    ''' </summary>
    Private Sub ChangedWorktype(ByVal oSender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If oSender Is Nothing Then Exit Sub

        If Not TypeOf oSender Is ComboBox Then Exit Sub

        If TryCast(oSender, ComboBox).DataContext Is Nothing Then Exit Sub

        Dim oAttachmentEntry As AttachmentEntry = TryCast(TryCast(oSender, ComboBox).DataContext, AttachmentEntry)

        If oAttachmentEntry Is Nothing Then Exit Sub

        oAttachmentEntry.ActionWorkType = oAttachmentEntry.colWorkTypes(oSender.SelectedIndex).WKCODE

        'let's raise an event to update the preview and template list
        RaiseEvent WorkTypeChanged(oAttachmentEntry)

        Dim oBinding As System.Windows.Data.BindingExpression = Nothing

        If oAttachmentEntry.colTemplateActions.Count = 0 Then
            oAttachmentEntry.SelectedActionCode = -1
        Else
            oAttachmentEntry.SelectedActionCode = 0
        End If

        ' The action combo is taken as the second child of the panel holding this work-type combo,
        ' so reordering that template's children would pick up the wrong control.
        Dim oCB As ComboBox = oSender.parent.children.item(1)

        Try
            oCB.SelectedItem = Nothing
        Catch ex As Exception

        End Try

        Try
            oCB.SelectedIndex = -1
        Catch ex As Exception

        End Try

        'if we found the binding, assign it to the actions combo box
        Try
            oBinding = Nothing
            ' UpdateTarget re-reads the bound source, so the combo shows the colTemplateActions
            ' list rebuilt by WorkTypeChanged handlers.
            oBinding = oCB.GetBindingExpression(ComboBox.ItemsSourceProperty)
            If oBinding IsNot Nothing Then oBinding.UpdateTarget()
        Catch ex As Exception

        End Try

        Try
            If oCB.Items.Count > 0 Then oCB.SelectedIndex = 0
        Catch ex As Exception

        End Try

        'reload preview
        SubmitPreview(oAttachmentEntry.FilePath)

    End Sub
    ''' <summary>
    ''' Copies ActionCode from the template action at the combo's SelectedIndex, again through late
    ''' binding on oSender.
    ''' </summary>
    Private Sub ChangedAction(ByVal oSender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If oSender Is Nothing Then Exit Sub

        If Not TypeOf oSender Is ComboBox Then Exit Sub

        If TryCast(oSender, ComboBox).DataContext Is Nothing Then Exit Sub

        Dim oAttachmentEntry As AttachmentEntry = TryCast(TryCast(oSender, ComboBox).DataContext, AttachmentEntry)

        If oAttachmentEntry Is Nothing Then Exit Sub

        oAttachmentEntry.ActionCode = oAttachmentEntry.colTemplateActions(oSender.SelectedIndex).ActionCode

    End Sub
    ''' <summary>
    ''' Path of the latest preview request; read only when the debounce timer fires.
    ''' </summary>
    Private msPreviewDoc As String = ""
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Handles a preview button in a list row, using the row's AttachmentEntry from the sender's
    ''' DataContext; any failure is ignored.
    ''' </summary>
    Private Sub PreviewClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim oAE As AttachmentEntry = sender.DataContext
            SubmitPreview(oAE.FilePath)
        Catch ex As Exception

        End Try

    End Sub
    Private Sub lvDocuments_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvDocuments.SelectionChanged
        Dim oAE As AttachmentEntry

        Try
            ' Item(0) throws when nothing is selected, for example after deselection, which ends
            ' the handler without changing the preview.
            oAE = lvDocuments.SelectedItems.Item(0)
        Catch ex As Exception
            Exit Sub
        End Try


        Try
            SubmitPreview(oAE.FilePath)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Debounce. If A is selected and then B 300 ms later, A's timer is disabled and dropped, and a
    ''' new timer fires 500 ms after B, so only B is loaded.
    ''' </summary>
    Private Sub SubmitPreview(ByVal sPreviewdoc As String)

        If msPreviewDoc <> sPreviewdoc Then msPreviewDoc = sPreviewdoc

        If tmrSelectionChanged IsNot Nothing Then
            ' Disabling the old timer keeps it from ticking; because the field is WithEvents,
            ' assigning the new timer moves the Tick handler to it.
            tmrSelectionChanged.IsEnabled = False
            tmrSelectionChanged = Nothing
        End If

        tmrSelectionChanged = New DispatcherTimer()
        tmrSelectionChanged.Interval = TimeSpan.FromMilliseconds(500)
        tmrSelectionChanged.IsEnabled = True
        tmrSelectionChanged.Start()

    End Sub
    ''' <summary>
    ''' The timer is stopped and released first, so each request loads the preview once;
    ''' GetPreviewDoc receives the path three times along with the current source.
    ''' </summary>
    Private Sub tmrSelectionChanged_Tick(sender As Object, e As System.EventArgs) Handles tmrSelectionChanged.Tick
        tmrSelectionChanged.Stop()
        tmrSelectionChanged.IsEnabled = False
        tmrSelectionChanged = Nothing

        wbPreview.Source = GetPreviewDoc(msPreviewDoc, msPreviewDoc, msPreviewDoc, wbPreview.Source)
    End Sub
    ''' <summary>
    ''' Shows or hides the options grid each time it is clicked.
    ''' </summary>
    Private Sub btnExpand_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnExpand.Click
        If grdOptions.Visibility = Visibility.Collapsed Then
            grdOptions.Visibility = Visibility.Visible
        Else
            grdOptions.Visibility = Visibility.Collapsed
        End If
    End Sub
End Class
