' Option Compare Text makes every string comparison here case-insensitive, so "scan" matches
' "Scan" and "compressionccitt4" matches "CompressionCCITT4". The form code below has four jobs:
' menu handlers that copy fields from templates, deletion of list rows, a mail connection test and
' compression settings that are pushed to the loaded batch. The main logic is a bracket around
' long actions. DisableControlsForAction runs before an action and RestoreControlsAfterAction runs
' after it. Between them, either a cancel window on its own STA thread or an inline cancel button
' lets the user stop the work. That work goes through cancelTokenSource, cancelAction, cancelForm,
' cancelMsg and cancelWatch, and ForceStopOperationCore waits on cancelAction before restoring the
' form.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Threading
Imports MelnoRo.Localizations
Imports DraviVo

Partial Public Class ObdeRo
    Inherits Form



    ''' <summary>
    ''' Only a Yes answer starts the copy; No and Cancel do nothing. The three template handlers
    ''' differ only in the level string they pass, and any error text left in sError is not shown
    ''' here.
    ''' </summary>
    Private Sub AddDocumentFieldsFromTemplate(sender As Object, e As EventArgs) Handles DocumentToolStripMenuItem.Click
        Dim sError As String = ""
        If ShowMsg(ckLocalizations.ObdeRoAddFieldsFromRecoTemplates, MessageBoxButtons.YesNoCancel, "") = MsgBoxResult.Yes Then
            WorksetConfigurationFieldsGetFromTemplate("Document", "Write", sError)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the document handler, but for the "Page Temp" level.
    ''' </summary>
    Private Sub AddPageTempFieldsFromTemplate(sender As Object, e As EventArgs) Handles PageTempToolStripMenuItem.Click
        Dim sError As String = ""
        If ShowMsg(ckLocalizations.ObdeRoAddFieldsFromRecoTemplates, MessageBoxButtons.YesNoCancel, "") = MsgBoxResult.Yes Then
            WorksetConfigurationFieldsGetFromTemplate("Page Temp", "Write", sError)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the document handler, but for the "Batch" level.
    ''' </summary>
    Private Sub AddBatchFieldsFromTemplate(sender As Object, e As EventArgs) Handles BatchToolStripMenuItem.Click
        Dim sError As String = ""
        If ShowMsg(ckLocalizations.ObdeRoAddFieldsFromRecoTemplates, MessageBoxButtons.YesNoCancel, "") = MsgBoxResult.Yes Then
            WorksetConfigurationFieldsGetFromTemplate("Batch", "Write", sError)
        End If
    End Sub

    Private Sub DeleteSelectedDataFields(sender As Object, e As EventArgs) Handles btnFieldDeleteSelection.Click
        If ShowMsg(ckLocalizations.ObdeRoDeleteFields, MessageBoxButtons.YesNoCancel, "") = MsgBoxResult.Yes Then
            ' Selected rows are collected first and removed in a second loop, because removing
            ' from lv_DataFields.Items while enumerating it would break the enumeration.
            Dim oItemsToDelete As New List(Of ListViewItem)
            For Each oItem As Object In lv_DataFields.Items
                If oItem.Selected Then
                    oItemsToDelete.Add(oItem)
                End If
            Next
            For Each oDeleteItem As ListViewItem In oItemsToDelete
                lv_DataFields.Items.Remove(oDeleteItem)
            Next
        End If
    End Sub

#Disable Warning IDE1006 ' Estilos de nombres: Los elementos de definición deben tener mayúsculas.
    Private Sub PickAzureSecFile(sender As Object, e As EventArgs) Handles btnOutputEmailSecFile.Click
#Enable Warning IDE1006 ' Estilos de nombres: Los elementos de definición deben tener mayúsculas.
        ' Passes the target combo, the kind string "Azure" and this form as owner, and the chosen
        ' file ends up in cmbOutputEmailSecFile.
        Functions.Security.UI.SecFileCombo.PickInto(cmbOutputEmailSecFile, "Azure", Me)
    End Sub

    Private Sub TestEmailConnection(sender As Object, e As EventArgs) Handles btnOutputEmailCheck.Click
        Try
            ' The form is disabled so the user cannot start a second test while the call blocks,
            ' and Finally enables it again even when an exception is thrown.
            Me.Enabled = False
            Dim sError As String = ""
            Dim oMailboxDict As New Dictionary(Of String, String)
            ' A successful folder listing with the chosen security file and mailbox counts as a
            ' working connection. The returned folder dictionary is thrown away.
            If Functions.ckAzure.MailGetFolders(cmbOutputEmailSecFile.Text, txtOutputEmailMailbox.Text, oMailboxDict, sError) Then
                ShowMsg("Successful conection!", MessageBoxButtons.OK, "Dralanex Software")
            Else
                ShowMsg(sError, MessageBoxButtons.OK, "Dralanex Software")
            End If

        Catch ex As Exception
            ShowMsg("ObdeRo.EmailInputVerify: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software")
        Finally
            Me.Enabled = True
        End Try

    End Sub

    Private Sub ToggleReleaseEmailControls(sender As Object, e As EventArgs) Handles cbReleaseEmail.CheckedChanged
        EnableDisableParentControls(cbReleaseEmail)
    End Sub
    ''' <summary>
    ''' The result is a MsgBoxResult, so callers compare it with MsgBoxResult.Yes. Every message is
    ''' tagged with the source "ckDesktop", and the log level defaults to 0.
    ''' </summary>
    Public Function ShowMsg(ByVal msg As String, Optional ByVal button As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal title As String = "Dralanex Software", Optional ByVal logLvl As Integer = 0) As MsgBoxResult
        Return Functions.ckConfig.UiShowMsg(Me, "ckDesktop", msg, button, title, logLvl)
    End Function
    ''' <summary>
    ''' The same logLvl is passed as both level arguments of DralanexTrackLog.
    ''' </summary>
    Public Function TrackLog(ByVal msg As String, ByVal logLvl As Integer)
        ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop", logLvl, logLvl, msg)
    End Function

    Private Sub UpdateInputResolutionVisibility(sender As Object, e As EventArgs) Handles cmb_InputCompressionType.SelectedIndexChanged

        ' Nothing happens without a loaded batch. The new format and the current X/Y resolution
        ' reach the batch before the visibility is updated.
        If oThThumbs.oThBatch IsNot Nothing Then
            DirectCast(oThThumbs.oThBatch, talvaTia.ckBatch).PageSetImagesFormat(cmb_InputCompressionType.Text, Convert.ToInt32(nup_InputResolutionX.Value), Convert.ToInt32(nup_InputResolutionY.Value))
            ' The resolution label and input pairs are visible only for CCITT4. For example,
            ' choosing "CompressionLZW" hides all four controls.
            lblInputResolutionX.Visible = cmb_InputCompressionType.Text = "CompressionCCITT4"
            nup_InputResolutionX.Visible = cmb_InputCompressionType.Text = "CompressionCCITT4"
            lblInputResolutionY.Visible = cmb_InputCompressionType.Text = "CompressionCCITT4"
            nup_InputResolutionY.Visible = cmb_InputCompressionType.Text = "CompressionCCITT4"
        End If
    End Sub

    ''' <summary>
    ''' Undoes DisableControlsForAction. An empty sourceModule only re-enables the whole form.
    ''' Otherwise it closes the cancel window in window mode, or it re-enables the panels and hides
    ''' the module's cancel button in panel mode.
    ''' </summary>
    Private Function RestoreControlsAfterAction(ByVal sourceModule As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(sourceModule) Then
                If _cancelFormActive Then
                    CancelWindowStop()
                Else
                    tsScanDocuments.Enabled = True
                    PanelWorkSetConfig.Enabled = True
                    PanelQA.Enabled = True
                    PanelDocumentSearch.Enabled = True
                    PanelThubanWorkflow.Enabled = True
                    oThThumbs.Enabled = True
                    StatusStrip.Enabled = True
                    Select Case sourceModule
                        Case "Scan"
                            btnScanCancel.Visible = False
                        Case "Import"
                            btnBatchInputFilesystemCancel.Visible = False
                        Case Else
                            btnScanCancel.Visible = False
                            btnBatchInputFilesystemCancel.Visible = False
                    End Select
                End If
            Else
                Me.Enabled = True
            End If
            ' A pending cancel message is shown once and then cleared, so the next action does not
            ' show it again.
            If Not String.IsNullOrWhiteSpace(cancelMsg) Then
                ShowMsg(cancelMsg)
                cancelMsg = ""
            End If
        Catch ex As Exception
            TrackLog(String.Format("FormEnable.Err: {0}", ex.Message), 1)
        Finally

            If Not String.IsNullOrEmpty(sourceModule) Then
                ' ElapsedMilliseconds / 1000 uses floating division, so 2500 ms is logged as 2.5
                ' seconds. Logging happens only at level 5 or higher, the same condition under
                ' which DisableControlsForAction restarts the watch.
                If Functions.ckConfig.GetLogLevel >= 5 AndAlso cancelWatch IsNot Nothing Then
                    TrackLog(String.Format("Action {0} Time: {1}", sourceModule, cancelWatch.ElapsedMilliseconds / 1000), 5)
                End If
            End If
            ' The licence form opens after every action except Scan and Import, including calls
            ' with an empty source.
            If bLicenseLimitReached AndAlso sourceModule <> "Scan" AndAlso sourceModule <> "Import" Then
                ThCrypto.ShowLicencesForm(sLicenseRestriction, False)
            End If
            ' Clearing cancelAction makes IsOperationActive false, which ends the wait loops in
            ' ForceStopOperationCore. Re-enabling the form here covers every path, including
            ' exceptions.
            cancelAction = ""
            Me.Enabled = True
        End Try
    End Function
    Private Function DisableControlsForAction(ByVal sourceModule As String) As Boolean
        Try

            ' Each action gets a fresh token source and an empty cancel message, so an earlier
            ' cancellation does not leak into this action.
            cancelTokenSource = New CancellationTokenSource
            cancelMsg = ""
            'define select cases with enable disabled parts
            If Not String.IsNullOrEmpty(sourceModule) Then
                ' In window mode, cancelAction records the running module, which is what
                ' IsOperationActive reads. The whole form is then disabled while the cancel
                ' window, on its own thread, stays usable.
                If _cancelFormActive Then
                    cancelAction = sourceModule
                    CancelWindowStart(sourceModule)
                    Me.Enabled = False
                Else
                    tsScanDocuments.Enabled = False
                    PanelWorkSetConfig.Enabled = False
                    PanelQA.Enabled = False
                    PanelDocumentSearch.Enabled = False
                    PanelThubanWorkflow.Enabled = False
                    oThThumbs.Enabled = False
                    StatusStrip.Enabled = False
                    ' Only Scan and Import have an inline cancel button. Other modules just have
                    ' the panels disabled.
                    Dim oCancelButton As Button = Nothing
                    Select Case sourceModule
                        Case "Scan"
                            oCancelButton = btnScanCancel
                        Case "Import"
                            oCancelButton = btnBatchInputFilesystemCancel
                    End Select
                    If oCancelButton IsNot Nothing Then
                        ' Puts the button 20 pixels in from the right edge, just below the
                        ' toolbar. With a form width of 800 and a button width of 100, Left
                        ' becomes 680, and Math.Abs keeps the value positive on narrow forms.
                        oCancelButton.Left = Math.Abs(Me.Width - oCancelButton.Width - 20)
                        oCancelButton.Top = Math.Abs(tsScanDocuments.Height)
                        oCancelButton.BringToFront()
                        oCancelButton.Visible = True
                        oCancelButton.Refresh()
                    End If
                End If
            Else
                Me.Enabled = False
            End If
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop", 1, 1, String.Format("FormDisable.Err: {0}", ex.Message))
        Finally
            If Not String.IsNullOrEmpty(sourceModule) Then
                If Functions.ckConfig.GetLogLevel >= 5 AndAlso cancelWatch IsNot Nothing Then
                    cancelWatch.Reset()
                    cancelWatch.Start()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Exceptions, such as CInt failing on non-numeric text, are logged rather than thrown.
    ''' </summary>
    Public Function ShowCurrentDocument()
        Try
            ' Refreshes only when the box is empty or shows a different number than the
            ' thumbnails' current document. OrElse skips CInt when the text is empty.
            If Me.txtDocCurrent.Text = "" OrElse CInt(Me.txtDocCurrent.Text) <> oThThumbs.CurrentDocument Then
                If DirectCast(oThThumbs.oThBatch, talvaTia.ckBatch).DocumentGet(oThThumbs.CurrentDocument) Is Nothing Then
                    ' If the current document does not exist, the counters show the total with
                    ' zero for both the document and the page count.
                    Me.UpdateDocumentCounters(oThThumbs.oThBatch.DocumentsCount, 0, 0)
                Else
                    Me.txtDocCurrent.Text = oThThumbs.CurrentDocument
                    ' The page count takes the blank-page setting from the release instructions as
                    ' its argument.
                    Me.UpdateDocumentCounters(oThThumbs.oThBatch.DocumentsCount, CInt(Val(Me.txtDocCurrent.Text)), DirectCast(oThThumbs.oThBatch, talvaTia.ckBatch).DocumentGet(oThThumbs.CurrentDocument).PagesCount(DirectCast(oThThumbs.oThBatch, talvaTia.ckBatch).oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel))
                End If
            End If
        Catch ex As Exception
            TrackLog(String.Format("ShowCurrentDocument: {0}", ex.Message), 1)
        End Try
    End Function

    Public Sub CancelWindowStart(ByVal actionSource As String)
        Try
            Dim oOwnerRect As New WindowRect
            ' Replaces the token source that DisableControlsForAction created. oCts keeps this
            ' exact instance, so the Shown check looks at the same source even if the field is
            ' replaced later.
            cancelTokenSource = New CancellationTokenSource()
            Dim oCts As CancellationTokenSource = cancelTokenSource
            ' The owner's screen rectangle is read on the UI thread before the new thread starts.
            GetWindowRect(Me.Handle, oOwnerRect)
            cancelFormThread = New Thread(Sub()
                                              Try

                                                  Dim oCancelForm As frmCancelacion = New frmCancelacion(cancelTokenSource, Me, actionSource)
                                                  cancelForm = oCancelForm
                                                  oCancelForm.StartPosition = FormStartPosition.Manual

                                                  Dim ancho = oOwnerRect.Right - oOwnerRect.Left
                                                  ' Right-aligns the cancel window with the owner's
                                                  ' top right corner. With owner Left 100, Right 900
                                                  ' and a window width of 300, Left is 600.
                                                  oCancelForm.Left = (oOwnerRect.Left + ancho) - oCancelForm.Width
                                                  oCancelForm.Top = oOwnerRect.Top
                                                  oCancelForm.TopMost = True
                                                  oCancelForm.Refresh()

                                                  AddHandler oCancelForm.FormClosed, Sub()
                                                                                         ' The field is cleared only if it still points to
                                                                                         ' this instance, so an older window closing late
                                                                                         ' cannot erase a newer one.
                                                                                         If ReferenceEquals(Me.cancelForm, oCancelForm) Then Me.cancelForm = Nothing
                                                                                     End Sub
                                                  ' The action may already have ended before this
                                                  ' window was shown. In that case it closes at once.
                                                  AddHandler oCancelForm.Shown, Sub()
                                                                                    If oCts.IsCancellationRequested Then oCancelForm.Close()
                                                                                End Sub
                                                  ' ShowDialog runs this thread's own message loop,
                                                  ' and the thread ends when the window closes.
                                                  oCancelForm.ShowDialog()
                                              Catch ex As Exception
                                                  Functions.ckConfig.TrackLog("ckDesktop", 1, String.Format("ScanActionWindows.Start: {0}", ex.Message))
                                              End Try
                                          End Sub)

            ' WinForms windows need an STA thread. As a background thread, it does not keep the
            ' process alive on exit.
            cancelFormThread.SetApartmentState(ApartmentState.STA)
            cancelFormThread.IsBackground = True
            cancelFormThread.Start()
            ' Lets the main form handle pending messages while the cancel thread starts.
            Application.DoEvents()
        Catch ex As Exception
            Functions.ckConfig.TrackLog("ckDesktop", 1, String.Format("ScanActionWindows.StartErr: {0}", ex.Message))
        End Try

    End Sub
    Public Sub CancelWindowStop()
        ' Both fields are copied to locals first, because cancelForm is cleared below and the
        ' window thread may change it.
        Dim thisForm As frmCancelacion = cancelForm
        Dim cts As CancellationTokenSource = cancelTokenSource

        Try
            ' Cancelling before closing means a window that is not yet shown closes itself in its
            ' Shown handler.
            cts?.Cancel()
        Catch ex As Exception
            Functions.ckConfig.TrackLog("ckDesktop", 1, String.Format("ScanActionWindows.Cts: {0}", ex.Message))
        End Try

        cancelForm = Nothing

        Try
            ' Close must run on the window's own thread, so it is posted with BeginInvoke, which
            ' needs a created handle. A window without one is left to the Shown check.
            If thisForm IsNot Nothing AndAlso Not thisForm.IsDisposed AndAlso thisForm.IsHandleCreated Then
                thisForm.BeginInvoke(
                    Sub()
                        thisForm.Close()
                    End Sub)
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackLog("ckDesktop", 1, String.Format("ScanActionWindows.CloseErr: {0}", ex.Message))
        End Try

    End Sub

    Public ReadOnly Property IsOperationActive As Boolean
        Get
            ' Volatile.Read makes a value written on another thread visible here.
            Return Not String.IsNullOrEmpty(Volatile.Read(cancelAction))
        End Get
    End Property

    Public Sub ForceStopOperation(ByVal actionSource As String)
        ' Can be called from any thread. The call is posted to the form's UI thread and this call
        ' returns at once.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() ForceStopOperation(actionSource))
            Return
        End If

        ForceStopOperationCore(actionSource)
    End Sub

    ''' <summary>
    ''' As an Async Sub, it returns to its caller at the first Await, and the rest runs later on the
    ''' UI thread.
    ''' </summary>
    Public Async Sub ForceStopOperationCore(ByVal actionSource As String)
        Try
            Try
                ' Any failure to cancel is ignored so that the stop still proceeds.
                cancelTokenSource?.Cancel()
            Catch
            End Try

            Select Case actionSource
                Case "Scan"
                    ' Asks scanning to cancel, then polls every 250 ms for up to 10 seconds until
                    ' cancelAction is cleared. Scanning_End runs whether or not the scan stopped
                    ' in time.
                    Scanning_RequestCancel(ckLocalizations.CancelButtonMsgReason)

                    'Wait for Scan to completely stop
                    Dim oWaitUntil = DateTime.UtcNow.AddSeconds(10)
                    While DateTime.UtcNow < oWaitUntil AndAlso IsOperationActive
                        Await Task.Delay(250)
                    End While
                    Scanning_End()
                    Functions.ckConfig.TrackLog("ckDesktop", 1, "ScanActionWindows.Forced Scanning Stop")

                Case "Import"
                    ' Import only waits, with the same 10-second limit. Any other source skips
                    ' waiting and goes straight to restoring.
                    Functions.ckConfig.TrackLog("ckDesktop", 1, "ScanActionWindows.Forced Import stop")

                    'Wait for import to completely stop
                    Dim oWaitUntil = DateTime.UtcNow.AddSeconds(10)
                    While DateTime.UtcNow < oWaitUntil AndAlso IsOperationActive
                        Await Task.Delay(250)
                    End While

            End Select
        Catch ex As Exception
            Functions.ckConfig.TrackLog("ckDesktop", 1, String.Format("ScanActionWindows.ForceStop: {0}", ex.Message))
        Finally
            ' The controls are restored even after a timeout or an exception.
            RestoreControlsAfterAction(actionSource)
        End Try
    End Sub

    Private Sub ToggleReleaseWebServiceControls(sender As Object, e As EventArgs) Handles cbReleaseWebService.CheckedChanged
        EnableDisableParentControls(cbReleaseWebService)
    End Sub

    ''' <summary>
    ''' Pairs a scanned bitmap with a dual-stream flag. No disposal of the bitmap is handled here.
    ''' </summary>
    Private Class ScannedImage
        Public Property Image As Bitmap
        Public Property IsDualStream As Boolean
    End Class
End Class
