' Lets the user pick case attachments from a list that can be filtered by document class, document
' type, free-text search and an email-exclusion choice, sorted by clicking column headers, and
' previewed; chosen files go back to the caller through the AttachDocument event. The form does no
' filtering or sorting itself. Each change to the criteria updates Search, EmailExclusions,
' msSorting or the Selected flags of the filter items and then raises CriteriaChanged, while the
' caller supplies the three bound lists through the col properties and UpdateContent. Previews are
' debounced by one DispatcherTimer in a WithEvents field: SubmitPreview records the paths and
' restarts a 500 ms timer, and its Tick copies the file to a temp path and points wbPreview at it.
' Nearly every user action first stops and drops that timer so that a pending preview cannot fire
' afterwards, and closing a filter popup re-evaluates which filter button to show.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports KHButtons
Imports System.IO

Public Class AddCaseAttachmentsFmw

    Private gbHeaderDoubleClicked As Boolean
    Private mnLastHeaderLeftButtonUp As Long

    Public Property Cancelled As Boolean = False
    ''' <summary>
    ''' These lists are supplied by the caller and bound by UpdateContent. colDocumentClasses and
    ''' colDocumentTypes must be set before the window loads, because Loaded and the popup handlers
    ''' enumerate them without a Nothing check.
    ''' </summary>
    Public Property colDocumentClasses As List(Of DocumentClass)
    Public Property colDocumentTypes As List(Of CaseDocumentType)
    Public Property colAttachments As List(Of CaseAttachment)
    Public Property CaseRef As String = ""
    Public Property CaseDesc As String = ""
    ''' <summary>
    ''' Set from cbEmails. Index 1 gives "O" and index 2 gives "A". Index 0, no selection or any
    ''' other index gives an empty string.
    ''' </summary>
    Public Property EmailExclusions As String = ""
    ''' <summary>
    ''' Search changes only on Enter, the go button, Escape, the clear button, or Delete when the
    ''' box is already empty. Typing alone leaves it unchanged.
    ''' </summary>
    Public Property Search As String = ""
    Public Property oMailItem As Object
    ''' <summary>
    ''' The setter refreshes the header arrows. The click handlers write msSorting directly and then
    ''' call SetSortButtonVisibility themselves, so both routes keep the arrows in step with the
    ''' code.
    ''' </summary>
    Public Property Sorting As String
        Get
            Return Me.msSorting
        End Get
        Set(value As String)
            msSorting = value
            SetSortButtonVisibility()
        End Set
    End Property
    ''' <summary>
    ''' The sort code is a string. "0" means unsorted, and "1" to "10" pair up as ascending and
    ''' descending for type, class, document, date and entered date, matching the cases in
    ''' SetSortButtonVisibility.
    ''' </summary>
    Dim msSorting As String = "0"
    Public Property ConvertToPDF As Boolean
    Public Property IncludeTrackChanges As Boolean
    ''' <summary>
    ''' CriteriaChanged carries no arguments. The form updates Search, EmailExclusions, msSorting or
    ''' the Selected flags before raising it.
    ''' </summary>
    Public Event CriteriaChanged()
    ''' <summary>
    ''' AttachDocuments raises this once per selected attachment, passing the four checkbox states
    ''' as they stand at that moment.
    ''' </summary>
    Public Event AttachDocument(strFilePath As String, strUNCFilePath As String, strDocument As String, strExtension As String, bConvertToPDF As Boolean, bIncludeTrackChanges As Boolean, bLinkToFile As Boolean, bRemoveTrackReference As Boolean)

    ''' <summary>
    ''' These hold the last preview request for tmrSelectionChanged_Tick, which runs about 500 ms
    ''' after SubmitPreview stored them.
    ''' </summary>
    Dim msPreviewDoc As String = ""
    Dim msPreviewUNC As String = ""
    Dim msPreviewTemp As String
    ''' <summary>
    ''' The field is WithEvents and Tick has a Handles clause. Assigning a new DispatcherTimer wires
    ''' its Tick to tmrSelectionChanged_Tick, and setting the field to Nothing unwires it, so a
    ''' discarded timer cannot call back.
    ''' </summary>
    Dim WithEvents tmrSelectionChanged As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' This is bound to cbEmails only in Loaded, so selection changes made before the window loads
    ''' raise no CriteriaChanged.
    ''' </summary>
    Dim WithEvents oEmailExclusions As ComboBox

    Private Sub AddCaseAttachmentsFmw_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim oKHOUTLKey As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()

        ' The checkbox defaults come from properties the caller sets. Setting cbConvertToPDF to
        ' True here already fires its Checked handler, which clears and disables cbLinkToFile.
        cbConvertToPDF.IsChecked = ConvertToPDF
        cbIncludeTrackChanges.IsChecked = IncludeTrackChanges

        ' Restores the maximized state written by SaveWindowState. A missing value defaults to
        ' "no", which leaves the window state declared in XAML.
        If oKHOUTLKey.GetValue("AddCaseAttachments_maximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If
        oKHOUTLKey.Close()
        Me.lblCaseCode.Text = Me.CaseRef
        Me.lblCaseDesc.Text = Me.CaseDesc

        ' ProcessTypeFilter picks the type filter button from any preselected types and raises
        ' CriteriaChanged once during load. The class button keeps its declared state.
        UpdateContent()

        ProcessTypeFilter()

        Me.oEmailExclusions = Me.cbEmails

    End Sub
    ''' <summary>
    ''' Writes "yes" or "no" under the same value name that Loaded reads, so the next opening
    ''' restores a maximized window. A minimized window is stored as "no".
    ''' </summary>
    Private Sub SaveWindowState()

        Dim oKHOUTLKey As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()

        If Me.WindowState = Windows.WindowState.Maximized Then
            oKHOUTLKey.SetValue("AddCaseAttachments_maximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oKHOUTLKey.SetValue("AddCaseAttachments_maximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
        oKHOUTLKey.Close()

    End Sub
    ''' <summary>
    ''' Rebinds the three lists to whatever the col properties hold now. A caller that replaces a
    ''' collection calls this to show it.
    ''' </summary>
    Public Sub UpdateContent()
        Me.lvClassFilter.ItemsSource = colDocumentClasses
        Me.lvTypeFilter.ItemsSource = colDocumentTypes
        Me.lvCaseDocuments.ItemsSource = colAttachments
    End Sub

    ''' <summary>
    ''' Mouse presses, resizes and moves of the window all close any open filter popup through
    ''' LeavePopups.
    ''' </summary>
    Private Sub AddCaseAttachmentsFmw_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        LeavePopups()
    End Sub

    Private Sub AddCaseAttachmentsFmw_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        LeavePopups()
    End Sub

    Private Sub AddCaseAttachmentsFmw_LocationChanged(sender As Object, e As System.EventArgs) Handles Me.LocationChanged
        LeavePopups()
    End Sub
    ''' <summary>
    ''' Cancels any pending preview, then closes each open popup and re-runs its Process method,
    ''' which sets the filter button and raises CriteriaChanged. A popup that is already closed
    ''' raises nothing here.
    ''' </summary>
    Sub LeavePopups()

        Try
            ' Stops, disables and drops the preview timer. This block recurs in nearly every
            ' handler so that a preview queued by an earlier selection never lands after the user
            ' has moved on.
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If poClass.IsOpen Then
            poClass.IsOpen = False
            ProcessClassFilter()
        End If
        If poType.IsOpen Then
            poType.IsOpen = False
            ProcessTypeFilter()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Shows the filtered button when at least one class is Selected and the plain button
    ''' otherwise. An empty list counts as no filter. CriteriaChanged is raised even when nothing
    ''' changed.
    ''' </summary>
    Private Sub ProcessClassFilter()
        Dim bActiveFilter As Boolean = False
        For Each oDocumentClass As DocumentClass In colDocumentClasses
            If oDocumentClass.Selected = True Then
                bActiveFilter = True
            End If
        Next
        If bActiveFilter = True Then
            'Show destructive button
            btnFilterClass.Visibility = Windows.Visibility.Collapsed
            btnFilteredClass.Visibility = Windows.Visibility.Visible
        Else
            'Show constructive button
            btnFilteredClass.Visibility = Windows.Visibility.Collapsed
            btnFilterClass.Visibility = Windows.Visibility.Visible
        End If

        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Applies the same rule as ProcessClassFilter to colDocumentTypes. For example, with two types
    ''' of which one is Selected, btnFilteredType is shown.
    ''' </summary>
    Private Sub ProcessTypeFilter()
        Dim bActiveFilter As Boolean = False
        For Each oDocumentType As CaseDocumentType In colDocumentTypes
            If oDocumentType.Selected = True Then
                bActiveFilter = True
            End If
        Next
        If bActiveFilter = True Then
            'Show destructive button
            btnFilterType.Visibility = Windows.Visibility.Collapsed
            btnFilteredType.Visibility = Windows.Visibility.Visible
        Else
            'Show constructive button
            btnFilteredType.Visibility = Windows.Visibility.Collapsed
            btnFilterType.Visibility = Windows.Visibility.Visible
        End If

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Both class buttons toggle the class popup. An open type popup is closed and processed first,
    ''' so only one popup is open at a time. Closing through this click applies the class filter,
    ''' while opening raises nothing.
    ''' </summary>
    Private Sub btnFilterClass_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnFilterClass.Click, btnFilteredClass.Click
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If poType.IsOpen Then
            poType.IsOpen = False
            ProcessTypeFilter()
        End If

        If poClass.IsOpen = True Then
            poClass.IsOpen = False
            ProcessClassFilter()
        Else
            poClass.IsOpen = True
        End If

        ' Marked handled so the click goes no further up the element tree.
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Mirrors btnFilterClass_Click with the roles of the two popups swapped.
    ''' </summary>
    Private Sub btnFilterType_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnFilterType.Click, btnFilteredType.Click
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If poClass.IsOpen Then
            poClass.IsOpen = False
            ProcessClassFilter()
        End If

        If Me.poType.IsOpen = True Then
            Me.poType.IsOpen = False
            ProcessTypeFilter()
        Else
            Me.poType.IsOpen = True
        End If

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Copies the box text into Search and raises CriteriaChanged. An empty box therefore clears
    ''' the search.
    ''' </summary>
    Private Sub btnGoSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGoSearch.Click
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        Me.Search = Me.txtSearch.Text

        RaiseEvent CriteriaChanged()

    End Sub

    ''' <summary>
    ''' Resets the search and every class and type selection, so all filters end up inactive.
    ''' </summary>
    Private Sub btnClearSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClearSearch.Click
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        Me.txtSearch.Text = ""
        Me.Search = ""

        For Each oDocumentClass As DocumentClass In Me.colDocumentClasses
            oDocumentClass.Selected = False
        Next
        For Each oDocumentType As CaseDocumentType In Me.colDocumentTypes
            oDocumentType.Selected = False
        Next

        ' Setting ItemsSource to Nothing and back makes each list regenerate its rows, so they
        ' show the cleared Selected values.
        Me.lvTypeFilter.ItemsSource = Nothing
        Me.lvTypeFilter.ItemsSource = Me.colDocumentTypes
        ' ProcessTypeFilter raises CriteriaChanged here as well, so listeners receive the event
        ' twice for one clear. The class side is set directly below without a second Process call.
        ProcessTypeFilter()

        Me.lvClassFilter.ItemsSource = Nothing
        Me.lvClassFilter.ItemsSource = Me.colDocumentClasses

        ' The buttons are set explicitly. After the loops every flag is False, so this matches
        ' what the Process methods would choose.
        Me.btnFilteredType.Visibility = Windows.Visibility.Collapsed
        Me.btnFilterType.Visibility = Windows.Visibility.Visible

        Me.btnFilteredClass.Visibility = Windows.Visibility.Collapsed
        Me.btnFilterClass.Visibility = Windows.Visibility.Visible

        RaiseEvent CriteriaChanged()

    End Sub

    ''' <summary>
    ''' Enter commits the box text to Search. Escape empties both the box and Search. Delete commits
    ''' only once the box is empty: pressing Delete on a one-character box clears Search, while
    ''' Delete inside "abc" leaves Search unchanged. Other keys, including Back, do nothing here.
    ''' </summary>
    Private Sub txtSearch_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyUp
        If e.Key = Key.Enter Then
            Try
                If Not tmrSelectionChanged Is Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As Exception

                    End Try
                    Try
                        tmrSelectionChanged.IsEnabled = False
                    Catch ex As Exception

                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            Me.Search = Me.txtSearch.Text

            RaiseEvent CriteriaChanged()

        ElseIf e.Key = Key.Escape Then
            Try
                If Not tmrSelectionChanged Is Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As Exception

                    End Try
                    Try
                        tmrSelectionChanged.IsEnabled = False
                    Catch ex As Exception

                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            Me.txtSearch.Text = ""

            Me.Search = ""

            RaiseEvent CriteriaChanged()
        ElseIf e.Key = Key.Delete Then
            Try
                If Not tmrSelectionChanged Is Nothing Then
                    Try
                        Me.tmrSelectionChanged.Stop()
                    Catch ex As Exception

                    End Try
                    Try
                        tmrSelectionChanged.IsEnabled = False
                    Catch ex As Exception

                    End Try
                End If
                Me.tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            If Me.txtSearch.Text = "" Then
                Me.Search = ""

                RaiseEvent CriteriaChanged()
            End If
        End If
    End Sub

    Private Sub btnAttach_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAttach.Click
        AttachDocuments()
    End Sub
    ''' <summary>
    ''' Raises AttachDocument for each selected attachment in SelectedItems order, passing its
    ''' paths, name and extension with the current state of the four checkboxes. It then empties the
    ''' list and closes the window.
    ''' </summary>
    Private Sub AttachDocuments()

        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' An exception from any AttachDocument handler ends the loop. The rest of the selection is
        ' not raised, but the window still closes.
        Try
            For Each oCaseAttachment As CaseAttachment In Me.lvCaseDocuments.SelectedItems
                RaiseEvent AttachDocument(oCaseAttachment.FilePath, oCaseAttachment.UNCFilePath, oCaseAttachment.Document, oCaseAttachment.Extension, cbConvertToPDF.IsChecked, cbIncludeTrackChanges.IsChecked, cbLinkToFile.IsChecked, cbRemoveTrackreference.IsChecked)
            Next
        Catch ex As Exception

        End Try

        ' Each clear is guarded separately so that one failing does not stop the close below.
        Try
            Me.lvCaseDocuments.SelectedItems.Clear()
        Catch ex As Exception

        End Try
        Try
            Me.lvCaseDocuments.Items.Clear()
        Catch ex As Exception

        End Try
        Me.Cancelled = True
        Me.Close()

    End Sub


    ''' <summary>
    ''' Cancels any pending preview and closes the window with Cancelled set to True.
    ''' </summary>
    Private Sub btnDone_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDone.Click
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        Me.Cancelled = True

        Me.Close()
    End Sub
    ''' <summary>
    ''' Debounces previews by storing the three paths, discarding any running timer and starting a
    ''' fresh 500 ms one. Rapid selection changes therefore reach tmrSelectionChanged_Tick only for
    ''' the last one: selections at 0, 200 and 400 ms give a single tick near 900 ms, which previews
    ''' the third.
    ''' </summary>
    Private Sub SubmitPreview(sPreviewdoc As String, sPreviewUNC As String, sPreviewTemp As String)
        Try
            ' Each field always ends up equal to its argument. The comparisons only skip redundant
            ' writes.
            If Not msPreviewDoc = sPreviewdoc Then
                msPreviewDoc = sPreviewdoc
            End If
            If Not msPreviewUNC = sPreviewUNC Then
                msPreviewUNC = sPreviewUNC
            End If
            If Not msPreviewTemp = sPreviewTemp Then
                msPreviewTemp = sPreviewTemp
            End If

            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
                Try
                    Me.tmrSelectionChanged = Nothing
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            Exit Sub
        End Try
        ' Assigning the new timer to the WithEvents field hooks its Tick. If creating or starting
        ' the timer fails, the preview is blanked instead.
        Try
            Me.tmrSelectionChanged = New Windows.Threading.DispatcherTimer
            Me.tmrSelectionChanged.Interval = TimeSpan.FromMilliseconds(500)
            Me.tmrSelectionChanged.IsEnabled = True
            Me.tmrSelectionChanged.Start()
        Catch ex As Exception
            Try
                Me.tmrSelectionChanged.Stop()
            Catch ex1 As Exception
            End Try
            Try
                Me.tmrSelectionChanged.IsEnabled = False
            Catch ex1 As Exception
            End Try
            Try
                Me.tmrSelectionChanged = Nothing
            Catch ex1 As Exception
            End Try
            Try
                Me.wbPreview.Source = New Uri("about:blank")
                Exit Try
            Catch ex1 As Exception

            End Try
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' The timer fires once: it is stopped and dropped first, so each SubmitPreview yields at most
    ''' one preview. If the field is already Nothing, the exception ends the handler with nothing
    ''' shown.
    ''' </summary>
    Private Sub tmrSelectionChanged_Tick(sender As Object, e As System.EventArgs) Handles tmrSelectionChanged.Tick
        Try
            Me.tmrSelectionChanged.Stop()
            Me.tmrSelectionChanged.IsEnabled = False
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception
            Exit Sub
        End Try

        Try
            ' The "about:blank" value sent for an empty selection skips copying. Otherwise the
            ' temp file is filled only when it is absent, preferring the UNC path and falling back
            ' to the plain file path. An existing temp file is reused unchanged.
            If Not msPreviewTemp = "about:blank" Then
                If Not File.Exists(msPreviewTemp) Then
                    If File.Exists(msPreviewUNC) Then
                        File.Copy(msPreviewUNC, msPreviewTemp)
                    Else
                        If IO.File.Exists(msPreviewDoc) Then
                            File.Copy(msPreviewDoc, msPreviewTemp)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failed copy, for example from a locked or unreachable source, blanks the preview
            ' and ends the handler here.
            Try
                Me.wbPreview.Source = New Uri("about:blank")
                Exit Sub
            Catch ex1 As Exception

            End Try
        End Try

        ' An empty or Nothing temp path blanks the view. Otherwise the Uri that GetPreviewDoc
        ' returns for the temp, file and UNC paths and the current Source becomes the new Source.
        ' Any exception falls back to about:blank.
        If String.IsNullOrEmpty(Me.msPreviewTemp) Then
            Me.wbPreview.Source = New Uri("about:blank")
        Else
            Try
                Me.wbPreview.Source = GetPreviewDoc(msPreviewTemp, msPreviewDoc, msPreviewUNC, wbPreview.Source)
            Catch ex As Exception
                Try
                    Me.wbPreview.Source = New Uri("about:blank")
                    Exit Try
                Catch ex1 As Exception
                End Try
            End Try

        End If
    End Sub


    ''' <summary>
    ''' Attaches on a double-click whose original source is a TextBlock, or whose late-bound
    ''' TemplatedParent converts to a non-Nothing ListViewItem. A double-click anywhere else fails
    ''' that read or conversion and is ignored.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvCaseDocuments.MouseDoubleClick
        Dim oTextBlock As TextBlock = Nothing
        Try
            oTextBlock = TryCast(e.OriginalSource, TextBlock)
        Catch ex As Exception

        End Try

        Dim lvi As ListViewItem
        If oTextBlock Is Nothing Then
            lvi = Nothing
            Try
                lvi = e.OriginalSource.TemplatedParent
            Catch ex As Exception

            End Try
            If lvi Is Nothing Then
                Exit Sub
            End If
        End If


        AttachDocuments()

    End Sub



    ''' <summary>
    ''' Releasing the mouse over the list closes any open filter popup and applies its selection.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvCaseDocuments.MouseUp
        If Me.poClass.IsOpen Then
            Me.poClass.IsOpen = False
            ProcessClassFilter()
        End If
        If Me.poType.IsOpen Then
            Me.poType.IsOpen = False
            ProcessTypeFilter()
        End If
    End Sub

    ''' <summary>
    ''' Decides which item to preview using AlreadyClicked, which marks the items that were selected
    ''' before this change.
    ''' </summary>
    Private Sub lvCaseDocuments_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvCaseDocuments.SelectionChanged
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' With nothing selected, all marks are cleared and "about:blank" is passed for all three
        ' paths, which the tick passes through without copying.
        If Me.lvCaseDocuments.SelectedItems.Count = 0 Then
            For Each oAttachment As CaseAttachment In Me.lvCaseDocuments.Items
                oAttachment.AlreadyClicked = False
            Next
            SubmitPreview("about:blank", "about:blank", "about:blank")


        Else
            Try
                Dim bNewSelection As Boolean = False
                ' Each selected item without a mark was newly added and is submitted. Because each
                ' submit restarts the timer, the last new item in SelectedItems order wins.
                ' Example: with A selected, Ctrl-clicking B finds A marked and B unmarked, so B is
                ' previewed.
                For Each oCaseAttachment As CaseAttachment In lvCaseDocuments.SelectedItems
                    If oCaseAttachment.AlreadyClicked Then
                    Else
                        bNewSelection = True
                        SubmitPreview(oCaseAttachment.FilePath, oCaseAttachment.UNCFilePath, oCaseAttachment.TempFilePath)
                    End If
                    oCaseAttachment.AlreadyClicked = True
                Next
                ' No new item means the change only removed items, so the first remaining
                ' selection is previewed. Removing B from a selection of A and B previews A again.
                If Not bNewSelection Then
                    Dim oCaseAttachment As CaseAttachment = lvCaseDocuments.SelectedItems(0)
                    SubmitPreview(oCaseAttachment.FilePath, oCaseAttachment.UNCFilePath, oCaseAttachment.TempFilePath)
                End If


                ' The marks are rebuilt to match the current selection exactly. Deselected items
                ' lose their mark and count as new if they are picked again.
                For Each oAttachment As CaseAttachment In Me.lvCaseDocuments.Items
                    oAttachment.AlreadyClicked = False
                Next

                For Each oCaseAttachment As CaseAttachment In lvCaseDocuments.SelectedItems
                    oCaseAttachment.AlreadyClicked = True
                Next

            Catch ex As Exception

            End Try

        End If
    End Sub


    ''' <summary>
    ''' Collapses all ten arrow buttons so that SetSortButtonVisibility can show at most one.
    ''' </summary>
    Private Sub HideAllSortButtons()
        Me.btnSortTypeDown.Visibility = Windows.Visibility.Collapsed
        Me.btnSortTypeUp.Visibility = Windows.Visibility.Collapsed
        Me.btnSortDocumentDown.Visibility = Windows.Visibility.Collapsed
        Me.btnSortDocumentUp.Visibility = Windows.Visibility.Collapsed

        Me.btnSortClassDown.Visibility = Windows.Visibility.Collapsed
        Me.btnSortClassUp.Visibility = Windows.Visibility.Collapsed
        Me.btnSortDateDown.Visibility = Windows.Visibility.Collapsed
        Me.btnSortDateUp.Visibility = Windows.Visibility.Collapsed
        Me.btnSortEnteredDown.Visibility = Windows.Visibility.Collapsed
        Me.btnSortEnteredUp.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Shows the single arrow for the current code. "0" or any code outside "1" to "10" leaves
    ''' every arrow hidden.
    ''' </summary>
    Private Sub SetSortButtonVisibility()
        HideAllSortButtons()
        Select Case Me.msSorting

            Case "0"    'Nothing

            Case "1"    'Type up
                Me.btnSortTypeUp.Visibility = Windows.Visibility.Visible
            Case "2"    'Type down
                Me.btnSortTypeDown.Visibility = Windows.Visibility.Visible

            Case "3"    'Class up
                Me.btnSortClassUp.Visibility = Windows.Visibility.Visible
            Case "4"    'Class down
                Me.btnSortClassDown.Visibility = Windows.Visibility.Visible

            Case "5"    'Doc up
                Me.btnSortDocumentUp.Visibility = Windows.Visibility.Visible
            Case "6"    'Doc down
                Me.btnSortDocumentDown.Visibility = Windows.Visibility.Visible

            Case "7"    'Date up
                Me.btnSortDateUp.Visibility = Windows.Visibility.Visible
            Case "8"    'Date down
                Me.btnSortDateDown.Visibility = Windows.Visibility.Visible

            Case "9"    'Entered date up
                Me.btnSortEnteredUp.Visibility = Windows.Visibility.Visible
            Case "10"    'Entered date down
                Me.btnSortEnteredDown.Visibility = Windows.Visibility.Visible

        End Select
    End Sub
    ''' <summary>
    ''' Cycles type sorting through ascending, descending and off: "1" becomes "2", "2" becomes "0",
    ''' and any other code, for example "7", becomes "1".
    ''' </summary>
    Private Sub SortTypeClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' While the type popup is open, the header click leaves the sort unchanged, although
        ' CriteriaChanged is still raised below.
        If Not Me.poType.IsOpen Then

            Select Case Me.msSorting
                Case "1"    'Type up
                    Me.msSorting = "2"
                Case "2"    'Type down
                    Me.msSorting = "0"
                Case Else
                    Me.msSorting = "1"
            End Select
            SetSortButtonVisibility()
        End If

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Uses the same three-step cycle over "5" and "6". This header has no popup check, so the sort
    ''' always changes.
    ''' </summary>
    Private Sub SortDocumentClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        Select Case Me.msSorting
            Case "5"    'doc up
                Me.msSorting = "6"
            Case "6"    'doc down
                Me.msSorting = "0"
            Case Else
                Me.msSorting = "5"
        End Select
        SetSortButtonVisibility()

        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Cycles class sorting through "3", "4" and "0", and skips the change while the class popup is
    ''' open.
    ''' </summary>
    Private Sub SortClassClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If Not Me.poClass.IsOpen Then
            Select Case Me.msSorting
                Case "3"    'Class up
                    Me.msSorting = "4"
                Case "4"    'Class down
                    Me.msSorting = "0"
                Case Else
                    Me.msSorting = "3"
            End Select
            SetSortButtonVisibility()
        End If

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Cycles through "7", "8" and "0". Starting from any other code, for example "2", sets date
    ''' ascending.
    ''' </summary>
    Private Sub SortDateClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' This header holds no popup, so its click always changes the sort.
        Select Case Me.msSorting
            Case "7"    'Date up
                Me.msSorting = "8"
            Case "8"    'Date down
                Me.msSorting = "0"
            Case Else
                Me.msSorting = "7"
        End Select
        SetSortButtonVisibility()

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Cycles through "9", "10" and "0", replacing any other sort with entered date ascending.
    ''' </summary>
    Private Sub SortEnteredClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' This header holds no popup, so its click always changes the sort.
        Select Case Me.msSorting
            Case "9"    'Entered up
                Me.msSorting = "10"
            Case "10"    'Entered down
                Me.msSorting = "0"
            Case Else
                Me.msSorting = "9"
        End Select
        SetSortButtonVisibility()

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Maps the combo index to the EmailExclusions code and raises CriteriaChanged on every
    ''' selection change, including one that yields the same code.
    ''' </summary>
    Private Sub oEmailExclusions_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles oEmailExclusions.SelectionChanged
        Try
            If Not tmrSelectionChanged Is Nothing Then
                Try
                    Me.tmrSelectionChanged.Stop()
                Catch ex As Exception

                End Try
                Try
                    tmrSelectionChanged.IsEnabled = False
                Catch ex As Exception

                End Try
            End If
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' Select Case True takes the first matching index. An index of -1, with nothing selected,
        ' falls into Case Else.
        Select Case True
            Case Me.cbEmails.SelectedIndex = 0
                EmailExclusions = ""
            Case Me.cbEmails.SelectedIndex = 1
                EmailExclusions = "O"
            Case Me.cbEmails.SelectedIndex = 2
                EmailExclusions = "A"
            Case Else
                EmailExclusions = ""
        End Select

        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Marking MouseDown handled keeps it from bubbling to the window's MouseDown handler and its
    ''' LeavePopups call.
    ''' </summary>
    Private Sub btnFilterType_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnFilterType.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilteredType_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnFilteredType.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilterClass_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnFilterClass.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilteredClass_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnFilteredClass.MouseDown
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Moving the mouse out of the type filter area closes its popup and applies the selection.
    ''' CriteriaChanged is raised each time, even if the popup was already closed.
    ''' </summary>
    Private Sub TypeFilter_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles TypeFilter.MouseLeave
        poType.IsOpen = False
        ProcessTypeFilter()
    End Sub

    ''' <summary>
    ''' Applies the same mouse-leave rule to the class filter area and its popup.
    ''' </summary>
    Private Sub ClassFilter_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ClassFilter.MouseLeave
        poClass.IsOpen = False
        ProcessClassFilter()
    End Sub

    ''' <summary>
    ''' Convert to PDF and link to file exclude each other. Checking one clears and disables the
    ''' other, and unchecking re-enables it.
    ''' </summary>
    Private Sub cbConvertToPDF_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbConvertToPDF.Checked
        Me.cbLinkToFile.IsChecked = False
        Me.cbLinkToFile.IsEnabled = False
    End Sub
    Private Sub cbConvertToPDF_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbConvertToPDF.Unchecked
        Me.cbLinkToFile.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Mirrors the PDF rule. Because checking either box clears the other, at most one of the two
    ''' stays checked.
    ''' </summary>
    Private Sub cbLinkToFile_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbLinkToFile.Checked
        Me.cbConvertToPDF.IsChecked = False
        Me.cbConvertToPDF.IsEnabled = False
    End Sub

    Private Sub cbLinkToFile_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbLinkToFile.Unchecked
        Me.cbConvertToPDF.IsEnabled = True
    End Sub

End Class
