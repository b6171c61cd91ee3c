' Option Compare Text makes every = and <> string comparison below case-insensitive, including the
' "Access Denied" check and the schedule row matching. The handlers fill the S3 bucket list from a
' security file and test an SFTP profile. They turn release, index-file, FTP and service controls
' on or off, and share one folder dialog for the path boxes. The service schedule is kept twice:
' as list view rows and as a pipe-separated text field. ServiceSchedule2Field rewrites the text
' from the rows after each add or remove, and ServiceSchedule2Table rebuilds the rows from the
' text. Other handlers start and stop workset processing, set the blank-page deletion threshold
' and jump to a failing script line.
Option Compare Text

Imports DraviVo
Imports MelnoRo
Imports MelnoRo.Functions

Partial Public Class ObdeRo
    Inherits Form

    ''' <summary>
    ''' Builds an S3 client from the security file named in cmbOutputAmazonSecFile and lists its
    ''' buckets into the bucket combo. A failure to list is split in two. The exact text "Access
    ''' Denied" gets a message that the user was validated but has no bucket access. Any other error
    ''' text is shown with its prefix. Exceptions from client creation or listing end in the
    ''' connection error message.
    ''' </summary>
    Private Sub LoadAmazonBuckets(sender As Object, e As EventArgs) Handles btnOutputAmazonCheck.Click
        Try
            Dim sErrMsg = ""
            ' Cleared before connecting, so a failed check leaves the combo empty instead of
            ' showing buckets from an earlier security file.
            cmbOutputAmazonBucket.Items.Clear()
            Dim s3Client = Functions.ckAWS.S3CreateClient(cmbOutputAmazonSecFile.Text)
            Dim bucketNames = New List(Of String)
            If Not Functions.ckAWS.GetBucketListStringsSync(s3Client, bucketNames, sErrMsg) Then
                If sErrMsg <> "Access Denied" Then
                    ShowMsg("ckGetBucketList:" & sErrMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                Else
                    ShowMsg("Usuario validado sin acceso a buckets S3", MessageBoxButtons.OK, "Dralanex Software", 0)
                End If
                Exit Sub
            End If
            For Each bucketName In bucketNames
                cmbOutputAmazonBucket.Items.Add(bucketName)
            Next
        Catch Ex As Exception
            ShowMsg("Error conecting to AWS: " & Ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
        End Try
    End Sub


    Private Sub OnReleaseFileSystemToggled(sender As Object, e As EventArgs) Handles cb_ReleaseFileSystem.CheckedChanged
        EnableDisableParentControls(cb_ReleaseFileSystem)
    End Sub

    Private Sub OnReleaseBatchCompleteToggled(sender As Object, e As EventArgs) Handles chk_ReleaseBatchComplete.CheckedChanged
        EnableDisableParentControls(chk_ReleaseBatchComplete)
    End Sub

    Private Sub BrowseReleasePath(sender As Object, e As EventArgs) Handles btn_ReleasePathSelect.Click
        DirectorySelect(txt_RealeasePath)
    End Sub

    ''' <summary>
    ''' One dialog serves every path box. An empty box does not reset it, so the dialog opens at the
    ''' last folder picked for any box. Its SelectedPath is written back only when the dialog is
    ''' confirmed.
    ''' </summary>
    Public Function DirectorySelect(oTargetTextbox As TextBox) As Object
        If oTargetTextbox.Text <> "" Then
            FolderBrowserDialog1.SelectedPath = oTargetTextbox.Text
        End If
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            oTargetTextbox.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Function

    ''' <summary>
    ''' Only warns when a non-empty path is not an existing folder. The text is kept and focus is
    ''' not forced back, so an invalid path stays in the box. An empty box passes without a message.
    ''' </summary>
    Private Sub ValidateReleasePath(sender As Object, e As EventArgs) Handles txt_RealeasePath.LostFocus
        If txt_RealeasePath.Text <> "" Then
            If Not My.Computer.FileSystem.DirectoryExists(txt_RealeasePath.Text) Then
                ShowMsg(Localizations.ckLocalizations.ValidationText01, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If
        End If

    End Sub

    Private Sub ToggleReleaseIndexFileControls(sender As Object, e As EventArgs) Handles chk_ReleaseIndexFile.CheckedChanged
        If chk_ReleaseIndexFile.Checked Then
            txt_ReleaseIndexFile.Enabled = True
            cmbReleaseIndexFileFormat.Enabled = True
            chk_ReleaseIndexFileName.Enabled = True
            txt_ReleaseIndexFilePath.Enabled = chk_ReleaseIndexFileName.Checked
        Else
            txt_ReleaseIndexFile.Enabled = False
            cmbReleaseIndexFileFormat.Enabled = False
            chk_ReleaseIndexFileName.Enabled = False
            txt_ReleaseIndexFilePath.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Enables the path box only when the name checkbox is ticked and the index-file checkbox is
    ''' enabled. It tests that checkbox's Enabled state, not its Checked state.
    ''' </summary>
    Private Sub ToggleReleaseIndexFilePathControl(sender As Object, e As EventArgs) Handles chk_ReleaseIndexFileName.CheckedChanged
        If chk_ReleaseIndexFileName.Checked Then
            If chk_ReleaseIndexFile.Enabled Then
                txt_ReleaseIndexFilePath.Enabled = True
            Else
                txt_ReleaseIndexFilePath.Enabled = False
            End If
        Else
            txt_ReleaseIndexFilePath.Enabled = False
        End If
    End Sub

    Private Sub BrowseReleaseBatchCompletePath(sender As Object, e As EventArgs) Handles btnReleaseBatchCompletePath.Click
        DirectorySelect(txtReleaseBatchCompletePath)
    End Sub

    Private Sub OnReleaseFtpServerToggled(sender As Object, e As EventArgs) Handles cb_ReleaseFTPServer.CheckedChanged
        EnableDisableParentControls(cb_ReleaseFTPServer)
    End Sub

    Private Sub PickFtpSecFile(sender As Object, e As EventArgs) Handles btnExportToFTPSecFile.Click
        Functions.Security.UI.SecFileCombo.PickInto(cmbExportToFTPSecFile, "SFTP", Me)
    End Sub

    Private Sub TestFtpConnection(sender As Object, e As EventArgs) Handles btnxportToFTPSecFileTest.Click
        Dim sErrMsg As String = ""
        Dim oFtpSession As IFtpSession = Nothing
        ' The combo text is the SFTP profile name. On failure the returned error text is shown and
        ' the success message is skipped.
        If Not ckSftp.CheckFtpServer(cmbExportToFTPSecFile.Text, oFtpSession, sErrMsg) Then
            ShowMsg("Error: " & sErrMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
            Exit Sub
        End If
        ShowMsg(Localizations.ckLocalizations.FTPConnectionOK, MessageBoxButtons.OK, "Dralanex Software", 0)
    End Sub

    ''' <summary>
    ''' The index-file box is enabled only while its checkbox is both ticked and enabled.
    ''' </summary>
    Private Sub ToggleFtpIndexFileControls(sender As Object, e As EventArgs) Handles chk_FTPIndexFile.CheckedChanged
        If chk_FTPIndexFile.Checked Then
            If chk_FTPIndexFile.Enabled Then
                txt_FTPIndexFile.Enabled = True
            Else
                txt_FTPIndexFile.Enabled = False
            End If
        Else
            txt_FTPIndexFile.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The query button is hidden while service mode is ticked and shown again when it is cleared.
    ''' </summary>
    Private Sub OnServiceToggled(sender As Object, e As EventArgs) Handles chkService.CheckedChanged
        EnableDisableParentControls(chkService)
        If chkService.Checked Then
            btnSharepointInputQuery.Visible = False
        Else
            btnSharepointInputQuery.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Runs on every change of the radio button, ticking or unticking, and reapplies the ranges
    ''' each time. From allows 0 to 24 while To allows 1 to 24, so To can never be 0.
    ''' </summary>
    Private Sub InitServiceScheduleControls(sender As Object, e As EventArgs) Handles rbServiceScheduleOn.CheckedChanged
        Try
            Dim bEnabled As Boolean = rbServiceScheduleOn.Checked
            btnServiceScheduleAdd.Enabled = bEnabled
            btnServiceScheduleRemove.Enabled = bEnabled
            gbServiceShedule.Visible = bEnabled
            cmbServiceScheduleTo.Minimum = 1
            cmbServiceScheduleFrom.Minimum = 0
            cmbServiceScheduleTo.Maximum = 24
            cmbServiceScheduleFrom.Maximum = 24
            cmbServiceScheduleNoItems.Minimum = 1
            cmbServiceScheduleNoItems.Maximum = 50000
            cmbServiceScheduleEachMin.Minimum = 1
            cmbServiceScheduleEachMin.Maximum = 86400
        Catch ex As Exception
            ShowMsg("CkDesktop.ServiceScheduleInit: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    Private Sub AddServiceScheduleEntry(sender As Object, e As EventArgs) Handles btnServiceScheduleAdd.Click
        Try
            ' Numeric values are compared, not text. From must be strictly below To: From 8 with
            ' To 8 is rejected, and From 8 with To 18 passes.
            If cmbServiceScheduleFrom.Value >= cmbServiceScheduleTo.Value Then
                ShowMsg(Localizations.ckLocalizations.ObdeRoServiceValidateAgendaHours, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If
            If cmbServiceScheduleDay.Text = "" Then
                ShowMsg(Localizations.ckLocalizations.ObdeRoServiceValidateAgendaDaySelected, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If
            Dim lvItem As ListViewItem = Nothing
            ' A row is keyed by day, from and to, compared as text. If a row with the same key
            ' exists, only its interval and item count are overwritten, so no duplicate row is
            ' added. The interval taken is cmbServiceScheduleEachSec.
            For Each item In lvServiceSchedule.Items
                If item.Text = cmbServiceScheduleDay.Text AndAlso item.SubItems(1).text = cmbServiceScheduleFrom.Text AndAlso item.SubItems(2).text = cmbServiceScheduleTo.Text Then
                    lvItem = item
                    lvItem.SubItems(3).Text = cmbServiceScheduleEachSec.Text
                    lvItem.SubItems(4).Text = cmbServiceScheduleNoItems.Text
                    Exit For
                End If
            Next
            If lvItem Is Nothing Then
                lvItem = lvServiceSchedule.Items.Add(cmbServiceScheduleDay.Text)
                lvItem.SubItems.Add(cmbServiceScheduleFrom.Text)
                lvItem.SubItems.Add(cmbServiceScheduleTo.Text)
                lvItem.SubItems.Add(cmbServiceScheduleEachSec.Text)
                lvItem.SubItems.Add(cmbServiceScheduleNoItems.Text)
            End If
            ' Rewrites the text field so it keeps matching the rows just changed.
            ServiceSchedule2Field()
        Catch ex As Exception
            ShowMsg("CkDesktop.ServiceScheduleRemove: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    Private Sub RemoveServiceScheduleEntry(sender As Object, e As EventArgs) Handles btnServiceScheduleRemove.Click
        Try
            ' The target is chosen from the editor values, not from the list selection. Every row
            ' whose day, from and to match is removed.
            For Each item In lvServiceSchedule.Items
                If item.Text = cmbServiceScheduleDay.Text AndAlso item.SubItems(1).text = cmbServiceScheduleFrom.Text AndAlso item.SubItems(2).text = cmbServiceScheduleTo.Text Then
                    lvServiceSchedule.Items.Remove(item)
                End If
            Next
            ServiceSchedule2Field()
        Catch ex As Exception
            ShowMsg("CkDesktop.ServiceScheduleRemove: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the single selected row into the editors, so a following Add updates that row and a
    ''' Remove deletes it. With zero or several rows selected, the editors are left unchanged.
    ''' </summary>
    Private Sub SelectServiceScheduleEntry(sender As Object, e As EventArgs) Handles lvServiceSchedule.SelectedIndexChanged
        Try
            lvServiceSchedule.FullRowSelect = True
            If lvServiceSchedule.SelectedItems.Count = 1 Then
                cmbServiceScheduleDay.Text = lvServiceSchedule.SelectedItems(0).Text
                cmbServiceScheduleFrom.Text = lvServiceSchedule.SelectedItems(0).SubItems(1).Text
                cmbServiceScheduleTo.Text = lvServiceSchedule.SelectedItems(0).SubItems(2).Text
                cmbServiceScheduleEachSec.Text = lvServiceSchedule.SelectedItems(0).SubItems(3).Text
                cmbServiceScheduleNoItems.Text = lvServiceSchedule.SelectedItems(0).SubItems(4).Text
            End If
        Catch ex As Exception
            ShowMsg("CkDesktop.ServiceScheduleSelect: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the rows from txtServiceScheduleComplete, the inverse of ServiceSchedule2Field. The
    ''' text is split on "|" and each segment is queried for Day, From, To, EachSec and NoItems in
    ''' that order. A segment becomes a row only if all five lookups succeed; otherwise it is
    ''' skipped without a message. Example: "Day=(Mon) From=(8) To=(18) EachSec=(60) NoItems=(100)|
    ''' Day=(Tue) ..." gives a Mon row and a Tue row.
    ''' </summary>
    Public Function ServiceSchedule2Table()
        Try
            lvServiceSchedule.Items.Clear()
            Dim scheduleItems = Split(txtServiceScheduleComplete.Text, "|")
            For Each scheduleItem In scheduleItems
                Dim sDay As String = ""
                If ThImgOps.ThGdip.DataExtractConfig(scheduleItem, "Day", sDay) Then
                    Dim sFrom As String = ""
                    Dim sTo As String = ""
                    Dim sEachSec As String = ""
                    Dim sNoItems As String = ""
                    If ThImgOps.ThGdip.DataExtractConfig(scheduleItem, "From", sFrom) Then
                        If ThImgOps.ThGdip.DataExtractConfig(scheduleItem, "To", sTo) Then
                            If ThImgOps.ThGdip.DataExtractConfig(scheduleItem, "EachSec", sEachSec) Then
                                If ThImgOps.ThGdip.DataExtractConfig(scheduleItem, "NoItems", sNoItems) Then
                                    Dim lvItem As ListViewItem
                                    lvItem = lvServiceSchedule.Items.Add(sDay)
                                    lvItem.SubItems.Add(sFrom)
                                    lvItem.SubItems.Add(sTo)
                                    lvItem.SubItems.Add(sEachSec)
                                    lvItem.SubItems.Add(sNoItems)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ShowMsg("CkDesktop.ServiceSchedule2Table: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

    ''' <summary>
    ''' Serialises every row as key=(value) pairs, putting "| " before each row after the first.
    ''' Example: rows Mon/8/18/60/100 and Tue/9/17/30/50 give "Day=(Mon)  From=(8)  To=(18)
    ''' EachSec=(60)  NoItems=(100) | Day=(Tue)  From=(9) ...". An empty list writes an empty
    ''' string.
    ''' </summary>
    Public Function ServiceSchedule2Field()
        Try
            Dim sFieldText = ""
            For Each item In lvServiceSchedule.Items
                If sFieldText <> "" Then
                    sFieldText &= "| Day=(" & item.text & ") "
                Else
                    sFieldText = "Day=(" & item.text & ") "
                End If
                sFieldText &= " From=(" & item.SubItems(1).text & ") "
                sFieldText &= " To=(" & item.SubItems(2).text & ") "
                sFieldText &= " EachSec=(" & item.SubItems(3).text & ") "
                sFieldText &= " NoItems=(" & item.SubItems(4).text & ") "
            Next
            txtServiceScheduleComplete.Text = sFieldText
        Catch ex As Exception
            ShowMsg("CkDesktop.ServiceSchedule2Field: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

    ''' <summary>
    ''' Empties the schedule editors. The interval box cleared here is cmbServiceScheduleEachMin.
    ''' </summary>
    Public Function ServicescheduleFieldsClear()
        Try
            cmbServiceScheduleDay.Text = ""
            cmbServiceScheduleFrom.Text = ""
            cmbServiceScheduleTo.Text = ""
            cmbServiceScheduleEachMin.Text = ""
            cmbServiceScheduleNoItems.Text = ""
        Catch ex As Exception
            ShowMsg("CkDesktop.ServicescheduleFieldsClear: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

    ''' <summary>
    ''' Refuses to start while a process named PrilaBex is running. If the process query throws, the
    ''' exception is swallowed and the start still goes ahead.
    ''' </summary>
    Private Sub OnStartWorksetClick(sender As Object, e As EventArgs) Handles btnServiceStart.Click
        Try
            If Process.GetProcessesByName("PrilaBex").Length > 0 Then
                ShowMsg("Detenga el servicio de Windows de Dralanex antes de ejecutarlo en el aplicativo cliente", MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        AsyncWorksetProcessingStart()
    End Sub

    Private Sub OnStopWorksetClick(sender As Object, e As EventArgs) Handles btnServiceStop.Click
        Dim bScheduling As Boolean = False
        AsyncWorksetProcessingStop(bScheduling)
    End Sub

    ''' <summary>
    ''' Reads Checked late-bound from sender, which works because only this checkbox raises the
    ''' event. The numeric box and its label are shown or hidden together.
    ''' </summary>
    Private Sub ToggleServiceMultithreadingVisibility(sender As Object, e As EventArgs) Handles chkServiceMultithreading.CheckedChanged
        Me.nupServiceMultithreading.Visible = sender.checked
        Me.lblServiceMultithreading.Visible = sender.checked
    End Sub

    Private Sub BrowseInputFsErrorDir(sender As Object, e As EventArgs) Handles btnInputFSErrorDir.Click
        DirectorySelect(txtInputFSErrorDir)
    End Sub

    ''' <summary>
    ''' The track bar holds the threshold times 10000, so Value 2500 becomes 0.25. Writing the text
    ''' raises TextChanged, which stores it through SaveUserDeleteBlankPagesCriteria. The value is
    ''' copied to txt_DeleteBlankPagesCriteria only when both blank-page checkboxes are ticked.
    ''' </summary>
    Private Sub UpdateDeleteBlankPagesCriteria(sender As Object, e As EventArgs) Handles tbDeleteBlankPagesCriteria.Scroll
        txt_UserDeleteBlankPagesCriteria.Text = tbDeleteBlankPagesCriteria.Value / 10000
        If chk_DeleteBlankPages.Checked AndAlso chkAllowCustomDeleteBlankPagesCriteria.Checked Then
            txt_DeleteBlankPagesCriteria.Value = (tbDeleteBlankPagesCriteria.Value / 10000)
        End If
    End Sub

    ''' <summary>
    ''' Ticking reuses the save handler, which stores and applies the current text. Unticking sets
    ''' the threshold to 0 and redraws the viewer. A CurrentDocument above 0 redraws that document;
    ''' otherwise only the frame is prepared.
    ''' </summary>
    Private Sub OnDeleteBlankPagesCriteriaToggled(sender As Object, e As EventArgs) Handles chkUserDeleteBlankPagesCriteria.CheckedChanged
        tbDeleteBlankPagesCriteria.Enabled = chkUserDeleteBlankPagesCriteria.Checked
        If chkUserDeleteBlankPagesCriteria.Checked Then
            SaveUserDeleteBlankPagesCriteria(sender, e)
        Else
            Me.oThThumbs.dDeleteBlankPagesBytesPerPixel = 0
            If Me.oThThumbs.CurrentDocument > 0 Then
                Me.oThThumbs.ShowDoc(Me.oThThumbs.CurrentDocument, True, 1, 0)
            Else
                Me.oThThumbs.FramePrepare(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the threshold as a preference under the current workset name, then reads it back. The
    ''' viewer therefore uses the value as stored, and an open batch's release instructions receive
    ''' the same value. Nothing happens without oThStats or a workset name, and any exception is
    ''' swallowed.
    ''' </summary>
    Private Sub SaveUserDeleteBlankPagesCriteria(sender As Object, e As EventArgs) Handles txt_UserDeleteBlankPagesCriteria.TextChanged
        Try
            If Me.oThStats IsNot Nothing AndAlso cmbWorkSet.Text <> "" Then
                Me.oThStats.UserPreferenceAdd(cmbWorkSet.Text, "UserDeleteBlankPagesCriteria", txt_UserDeleteBlankPagesCriteria.Text)
                Me.oThThumbs.dDeleteBlankPagesBytesPerPixel = Me.oThStats.UserPreferenceGet(cmbWorkSet.Text, "UserDeleteBlankPagesCriteria")
                If Me.oThThumbs.oThBatch IsNot Nothing Then
                    Me.oThThumbs.oThBatch.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel = Me.oThThumbs.dDeleteBlankPagesBytesPerPixel
                End If
                If Me.oThThumbs.CurrentDocument > 0 Then
                    Me.oThThumbs.ShowDoc(Me.oThThumbs.CurrentDocument, True, 1, 0)
                Else
                    Me.oThThumbs.FramePrepare(False)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Function ThWebZoomPlus()
        Try
        Catch Ex As Exception
        End Try
    End Function

    Function ThWebZoomMinus()
        Try
        Catch Ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Non-admins only see the message and get False, with no navigation or halting. Admins are
    ''' taken to the scripting tab, where the failing line is selected. If haltScripting is set,
    ''' scripting is unticked and the configuration reapplied, and the message is prefixed with
    ''' "Scripting Disabled!". Returns True after the message.
    ''' </summary>
    Public Function ScriptingShowLineError(lineNumber As String, errDescription As String, haltScripting As Boolean) As Boolean
        Try
            If Not ThImgOps.ThGdip.oUserCredential.bIsAdmin Then
                ShowMsg(errDescription, MessageBoxButtons.OK, "Dralanex Software", 0) : Return False
            End If
            If Not Me.PanelWorkSetConfig.Visible Then
                PanelShowHide(Me.PanelWorkSetConfig)
            End If
            Me.TabConfigWorksetConfig.SelectedTab = Me.WorksetScripting
            ' The panel's visibility is tested again after the toggle. lineNumber is a 1-based
            ' string converted for comparison: "3" selects Lines(2), from its first character
            ' through its length. A line outside the text adds a note instead. A non-numeric value
            ' throws, so the catch shows the plain description and returns False.
            If Me.PanelWorkSetConfig.Visible AndAlso lineNumber > 0 AndAlso lineNumber <= Me.txtCodeScript.Lines.Count Then
                ' Keeps the highlight visible while the message box holds focus.
                Me.txtCodeScript.HideSelection = False
                Dim startIndex As Integer = Me.txtCodeScript.GetFirstCharIndexFromLine(lineNumber - 1)
                Dim length As Integer = Me.txtCodeScript.Lines(lineNumber - 1).Length
                Me.txtCodeScript.SelectionStart = startIndex
                Me.txtCodeScript.SelectionLength = length
                Me.txtCodeScript.Refresh()
            Else
                errDescription &= Environment.NewLine & String.Format("Scripting codeLine: {0} could not be displayed!", lineNumber)
            End If

            If haltScripting Then
                chkActivateCodeScript.Checked = False
                Dim args As String = ""
                WorksetConfigurationApply(args)
                errDescription = "Scripting Disabled!" & Environment.NewLine & errDescription
            End If
            ShowMsg(errDescription, MessageBoxButtons.OK, "Dralanex Software", 0)
            Return True
        Catch Ex As Exception
            ShowMsg(errDescription, MessageBoxButtons.OK, "Dralanex Software", 1)
            Return False
        End Try
    End Function

End Class
