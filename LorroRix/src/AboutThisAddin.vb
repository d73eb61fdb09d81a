' Shows the add-in's about-and-settings window as a dialog that copies caller-supplied option
' values into its controls and copies the controls back out only on OK. The caller constructs it
' with a version string, sets the public properties (and optionally AllowOverride), then shows it,
' and Loaded pushes those properties into the checkboxes, radio buttons and text boxes.
' btnOk_Click reads the controls back into the properties and clears Cancelled. Cancel, the
' title-bar close box and Uninstall can each close it, and a private flag tells Closing whether a
' button started the close. Afterwards the caller reads Cancelled, Uninstall and the option
' properties.
Imports System.ComponentModel
Imports System.Windows

Public Class AboutThisAddin

    ''' <summary>
    ''' Set just before a button calls Close, so the Closing handler can tell a button close from
    ''' any other close, such as the title-bar X.
    ''' </summary>
    Private bButtonCloseClick As Boolean
    ''' <summary>
    ''' Starts True in the constructor and is cleared only by OK or a successful Uninstall, so any
    ''' other way out reports a cancel.
    ''' </summary>
    Property Cancelled As Boolean
    Property RestoreQuestionPrompt As Boolean
    Property AutoSaveSent As Boolean
    Property AutoSaveToCase As Boolean
    Property AutoSaveWithAttToCase As Boolean
    Property AutoSaveWithOptions As Boolean
    Property AutoSaveUnassignedSent As Boolean
    Property StripEmailChain As Boolean
    Property ApplyEmailDateToAllAttachments As Boolean
    Property GroupEmailToAction As Boolean
    Property IgnoreImages As Boolean
    ''' <summary>
    ''' Minimum image width and height in whole pixels, shown in and read back from the two pixel
    ''' text boxes; OK sets them to 0 when the text can't be converted.
    ''' </summary>
    Property IIMinWidth As Integer
    Property IIMinHeight As Integer
    Property IgnoreEmbeddedImagesOnly As Boolean
    Property IgnoreLocalAddresses As Boolean
    Property IgnoreAllAddresses As Boolean
    Property ConvertToPDF As Boolean
    Property IncludeTrackChanges As Boolean
    Property Uninstall As Boolean
    Property SaveCaseCode As Boolean
    Property SaveClientName As Boolean
    Property SaveCaseDescription As Boolean
    Property ApplySaveCaseChanges As Boolean
    Property SetSubjectLine As Boolean
    Property AppendToExistingSubjectLine As Boolean
    Property SubjectPrefix As String
    Property SubjectLine As String
    Property AutoNavigateCaseDiary As Boolean

    ''' <summary>
    ''' Enables or disables the three case-detail checkboxes together by touching the controls
    ''' directly, so it can be set any time after construction; nothing reads it back.
    ''' </summary>
    Public WriteOnly Property AllowOverride As Boolean
        Set(value As Boolean)
            If value Then
                cbCaseCode.IsEnabled = True
                cbClientname.IsEnabled = True
                cbCaseDescription.IsEnabled = True
            Else
                cbCaseCode.IsEnabled = False
                cbClientname.IsEnabled = False
                cbCaseDescription.IsEnabled = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaulting Cancelled to True means a dialog closed without pressing OK is treated as
    ''' cancelled by the caller.
    ''' </summary>
    Public Sub New(sVersion As String)
        InitializeComponent()
        lblVersionContent.Content = sVersion
        Me.Cancelled = True
        Me.RestoreQuestionPrompt = False
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.Cancelled = False
        If cbRestoreQuestionPrompt.IsChecked = True Then
            Me.RestoreQuestionPrompt = True
        Else
            Me.RestoreQuestionPrompt = False
        End If
        If cbAutoSaveSent.IsChecked = True Then
            Me.AutoSaveSent = True
        Else
            Me.AutoSaveSent = False
        End If
        If cbStripEmailChain.IsChecked = True Then
            Me.StripEmailChain = True
        Else
            Me.StripEmailChain = False
        End If
        If cbUseEmailDateForAttachments.IsChecked = True Then
            Me.ApplyEmailDateToAllAttachments = True
        Else
            Me.ApplyEmailDateToAllAttachments = False
        End If
        If cbGroupEmailsToAction.IsChecked = True Then
            Me.GroupEmailToAction = True
        Else
            Me.GroupEmailToAction = False
        End If
        ' Ignoring all addresses implies ignoring local ones, so both come out True whatever the
        ' locked local checkbox shows; otherwise the local checkbox decides alone.
        If cbIgnoreAllAddresses.IsChecked = True Then
            Me.IgnoreLocalAddresses = True
            Me.IgnoreAllAddresses = True
        Else
            Me.IgnoreAllAddresses = False
            If cbIgnoreLocalAddresses.IsChecked = True Then
                Me.IgnoreLocalAddresses = True
            Else
                Me.IgnoreLocalAddresses = False
            End If
        End If
        If cbNavigateToDiary.IsChecked = True Then
            Me.AutoNavigateCaseDiary = True
        Else
            Me.AutoNavigateCaseDiary = False
        End If
        If cbConvertToPDF.IsChecked = True Then
            Me.ConvertToPDF = True
        Else
            Me.ConvertToPDF = False
        End If
        If cbIncludeTrackChanges.IsChecked = True Then
            Me.IncludeTrackChanges = True
        Else
            Me.IncludeTrackChanges = False
        End If

        If cbSaveUnassigned.IsChecked = True Then
            Me.AutoSaveUnassignedSent = True
        Else
            Me.AutoSaveUnassignedSent = False
        End If

        If cbIgnoreImages.IsChecked = True Then
            Me.IgnoreImages = True
        Else
            Me.IgnoreImages = False
        End If
        If cbIgnoreEmbedded.IsChecked = True Then
            Me.IgnoreEmbeddedImagesOnly = True
        Else
            Me.IgnoreEmbeddedImagesOnly = False
        End If

        If cbCaseCode.IsChecked = True Then
            Me.SaveCaseCode = True
        Else
            Me.SaveCaseCode = False
        End If
        If cbClientname.IsChecked = True Then
            Me.SaveClientName = True
        Else
            Me.SaveClientName = False
        End If
        If cbCaseDescription.IsChecked = True Then
            Me.SaveCaseDescription = True
        Else
            Me.SaveCaseDescription = False
        End If
        If cbApplyCaseInformationChanges.IsChecked = True Then
            Me.ApplySaveCaseChanges = True
        Else
            Me.ApplySaveCaseChanges = False
        End If

        ' Each dimension is reset to 0 first so that a conversion failure caught below leaves 0
        ' rather than the previous value.
        Me.IIMinWidth = 0
        Dim dRoundedPixels As Double
        Try
            ' Val reads the leading number and yields 0 for non-numeric text; e.g. "12.5px" gives
            ' 12.5, rounded away from zero to 13, while "abc" gives 0. A value outside Integer
            ' range throws on assignment and is swallowed, leaving 0.
            dRoundedPixels = Math.Round(Val(txtMinPixelsWidth.Text), 0, MidpointRounding.AwayFromZero)
            Me.IIMinWidth = dRoundedPixels
        Catch ex As Exception

        End Try
        Me.IIMinHeight = 0
        Try
            dRoundedPixels = Math.Round(Val(txtMinPixelsHeight.Text), 0, MidpointRounding.AwayFromZero)
            Me.IIMinHeight = dRoundedPixels
        Catch ex As Exception

        End Try

        ' The three radio buttons map to three separate flags; Loaded restores them with
        ' AutoSaveToCase taking priority.
        AutoSaveWithOptions = radSaveWithOptions.IsChecked
        AutoSaveToCase = radSaveToCase.IsChecked
        AutoSaveWithAttToCase = radSaveAttToCase.IsChecked
        SetSubjectLine = cbSetSubjectLine.IsChecked
        AppendToExistingSubjectLine = cbAppendSubjectLine.IsChecked
        SubjectPrefix = tbPrefix.Text
        SubjectLine = tbSubject.Text
        ' The flag must be set before Close, because Close raises Closing synchronously and
        ' Closing would otherwise overwrite Cancelled with True.
        bButtonCloseClick = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Also clears RestoreQuestionPrompt so a cancelled dialog never asks the caller to restore
        ' the prompt.
        Me.Cancelled = True
        Me.RestoreQuestionPrompt = False
        bButtonCloseClick = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on every close; only when no button set the flag does it force the cancelled result, so
    ''' values set by OK or Uninstall survive.
    ''' </summary>
    Private Sub AboutThisAddin_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If bButtonCloseClick = False Then
            'they probably just clicked the X. Close with no saving
            Me.Cancelled = True
            RestoreQuestionPrompt = False
        End If

    End Sub

    ''' <summary>
    ''' Copies the caller's property values into the controls, so the properties must be set before
    ''' the window is shown. Setting cbIgnoreAllAddresses here fires its Checked handler, which also
    ''' locks the local checkbox.
    ''' </summary>
    Private Sub AboutThisAddin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.IgnoreAllAddresses Then
            Me.IgnoreLocalAddresses = True
            cbIgnoreLocalAddresses.IsChecked = True
            cbIgnoreAllAddresses.IsChecked = True
        Else
            cbIgnoreAllAddresses.IsChecked = False
            cbIgnoreLocalAddresses.IsChecked = Me.IgnoreLocalAddresses
        End If
        cbConvertToPDF.IsChecked = Me.ConvertToPDF
        cbIncludeTrackChanges.IsChecked = Me.IncludeTrackChanges
        cbStripEmailChain.IsChecked = Me.StripEmailChain
        cbUseEmailDateForAttachments.IsChecked = Me.ApplyEmailDateToAllAttachments
        cbGroupEmailsToAction.IsChecked = Me.GroupEmailToAction
        cbAutoSaveSent.IsChecked = Me.AutoSaveSent
        cbNavigateToDiary.IsChecked = Me.AutoNavigateCaseDiary
        ' Exactly one radio button ends up checked: AutoSaveToCase wins over
        ' AutoSaveWithAttToCase, and save-with-options is the fallback when neither is set.
        If AutoSaveToCase Then
            radSaveWithOptions.IsChecked = False
            radSaveAttToCase.IsChecked = False
            radSaveToCase.IsChecked = True
        ElseIf AutoSaveWithAttToCase Then
            radSaveWithOptions.IsChecked = False
            radSaveToCase.IsChecked = False
            radSaveAttToCase.IsChecked = True
        Else
            radSaveToCase.IsChecked = False
            radSaveAttToCase.IsChecked = False
            radSaveWithOptions.IsChecked = True
        End If
        cbSaveUnassigned.IsChecked = Me.AutoSaveUnassignedSent

        cbIgnoreImages.IsChecked = Me.IgnoreImages
        cbIgnoreEmbedded.IsChecked = Me.IgnoreEmbeddedImagesOnly

        txtMinPixelsWidth.Text = Me.IIMinWidth.ToString
        txtMinPixelsHeight.Text = Me.IIMinHeight.ToString

        cbCaseCode.IsChecked = Me.SaveCaseCode
        cbClientname.IsChecked = Me.SaveClientName
        cbCaseDescription.IsChecked = Me.SaveCaseDescription
        ' Apply-changes always starts unchecked regardless of the property, so it must be ticked
        ' again on each opening.
        cbApplyCaseInformationChanges.IsChecked = False
        cbSetSubjectLine.IsChecked = Me.SetSubjectLine
        cbAppendSubjectLine.IsChecked = Me.AppendToExistingSubjectLine
        tbPrefix.Text = SubjectPrefix
        tbSubject.Text = SubjectLine
    End Sub

    ''' <summary>
    ''' Confirms with the user (No is the default button), then looks for UninstallUAC.bat; it only
    ''' flags Uninstall and closes, leaving the actual uninstall to whoever reads the property.
    ''' </summary>
    Private Sub btnUninstall_Click(sender As Object, e As RoutedEventArgs) Handles btnUninstall.Click
        If MsgBox("PLEASE NOTE: Outlook must be closed for this process to proceed." & vbCrLf & _
                "If you choose ""Yes"", Outlook will be closed forcibly and you" & vbCrLf & _
                "will lose any work that you have not saved." & vbCrLf & vbCrLf & _
                "Are you sure you want to uninstall this product right now?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Uninstalling Evlavel Outlook Integration") <> MsgBoxResult.Yes Then Exit Sub

        Dim sAssemblyName As String
        Dim pos As Integer
        Dim uri As System.Uri
        Dim sDirectory As String = ""
        sAssemblyName = ""

        Try
            sAssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
            If String.IsNullOrEmpty(sAssemblyName) Then sAssemblyName = ""
            If sAssemblyName.IndexOf(",") >= 0 Then
                sAssemblyName = sAssemblyName.Substring(0, sAssemblyName.IndexOf(","))
            End If
            uri = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            sDirectory = uri.LocalPath
            pos = sDirectory.LastIndexOf("\")
            If pos >= 0 Then sDirectory = sDirectory.Substring(0, pos)
        Catch ex As Exception

        End Try
        ' Fallbacks in order: the add-in's folder, then the process's current directory, then the
        ' 32-bit system folder; each failure is swallowed so the next can run.
        If sDirectory = "" Then
            'if not found, try CurrentDirectory
            Try
                sDirectory = IO.Directory.GetCurrentDirectory()
            Catch ex As Exception

            End Try
        End If
        If sDirectory = "" Then
            Try
                sDirectory = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
            Catch ex As Exception
                sDirectory = ""
            End Try
        End If
        ' When the batch file is missing the dialog stays open and Uninstall is not set.
        If Not IO.File.Exists(sDirectory & "\UninstallUAC.bat") Then
            MsgBox("Could not find the Uninstaller. Uninstall cannot proceed. You can still uninstall this product through your Control Panel.", MsgBoxStyle.Exclamation, "Cannot uninstall")
            Exit Sub
        End If
        If sDirectory <> "" Then
            Try
                Me.Cancelled = False
                Me.Uninstall = True
                bButtonCloseClick = True
                Me.Close()
            Catch ex As Exception
                GoTo CannotUninstall
            End Try
            Exit Sub
        End If
CannotUninstall:
        MsgBox("Could not find the Uninstaller. Uninstall cannot proceed. You can still uninstall this product through your Control Panel.", MsgBoxStyle.Exclamation, "Cannot uninstall")
    End Sub

    ''' <summary>
    ''' Ticking all-addresses forces the local option on and locks it, keeping the checkboxes
    ''' consistent with the rule OK applies.
    ''' </summary>
    Private Sub cbIgnoreAllAddresses_Checked(sender As Object, e As RoutedEventArgs) Handles cbIgnoreAllAddresses.Checked

        cbIgnoreLocalAddresses.IsChecked = True
        cbIgnoreLocalAddresses.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Unticking only unlocks the local checkbox; its ticked state stays as it was.
    ''' </summary>
    Private Sub cbIgnoreAllAddresses_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbIgnoreAllAddresses.Unchecked
        cbIgnoreLocalAddresses.IsEnabled = True
    End Sub

End Class
