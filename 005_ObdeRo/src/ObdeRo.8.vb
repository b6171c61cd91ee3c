' Scanning and background batch work for the main form. Option Compare Text makes every string
' comparison here case-insensitive, including the scan-action and releaser-state Select Cases.
' Pages from TWAIN or from files are moved onto the UI thread and handled by the sScanAction
' field, which moves from Rescan to Rescaned to Append across successive pages. A monitor loop
' polls the batch releaser and posts its state to the status strip through BeginInvoke, and the
' same update rebuilds the batch-recovery submenu. A separate background thread runs workset
' processing until its state is "Stopped", then clears oAsyncWorksetProcessing; the start and stop
' methods rely on that field.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ApplicationServices
Imports MelnoRo.ArrayList
Imports MelnoRo.Imaging
Imports MelnoRo.Imaging.FasterFields
Imports MelnoRo.Localizations
Imports MelnoRo.PathTraversal
Imports MelnoRo.System
Imports MelnoRo.SystemWinForms
Imports MelnoRo.WinForms
Imports DraviVo.TwainLib.TwainConstants
Imports System.Drawing.Imaging

Imports CkTwain = DraviVo.TwainLib


Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form




    ' <<== Scanning
#Region "Scanning"

    ''' <summary>
    ''' Builds a new TWAIN wrapper on every call and opens the forced device by name, or the default
    ''' one. It can show the source selector, then acquires. The ByRef stage holds the last step
    ''' reached, so the caller can tell where a failure happened; the result is Acquire's return
    ''' value, or False if the selector fails.
    ''' </summary>
    Public Function Scanning_NativeStart(ByRef stage As String, iTransfMechanism As Integer, sScanAction As String, ByRef errMsg As String) As Boolean
        Dim bEnableDuplex As Boolean = False
        Dim iPageSide As Integer = 1    'Both
        Dim ioriginalOrient As Integer = 0

        Dim xImageDetails As New Dictionary(Of String, String)
        Dim bRet As Boolean

        stage = "ScanNative.Initialize"

        oThTwain = New DraviVo.TwainLib.ThTwain()
        RestoreControlsAfterAction("Scan")

        ' The named device is used only when forcing is checked and a name is present; otherwise
        ' Init picks the default source.
        If chkInputScanForceScanDevice.Checked AndAlso cmbInputScanDevice.Text <> "" Then
            oThTwain.InitByName(cmbInputScanDevice.Text, Handle)
        Else
            oThTwain.Init(Handle)
        End If

        stage = "ScanNative.Selected"
        ' The selector dialog needs both the selector option and the GUI toggle; a failed or
        ' cancelled selection ends the scan before Acquire.
        If chkInputScanShowScannerSelector.Checked AndAlso btnScannerShowGUI.Checked Then
            If Not oThTwain.SelectTwain() Then
                RestoreControlsAfterAction("Scan")
                ShowMsg(stage & " TWAIN Selection interface failed!", MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If
        End If
        stage = "ScanNative.Start"
        ' The show-UI flag is CShort of a Boolean: -1 when both the GUI toggle and show-UI are
        ' checked, otherwise 0. The seventh argument is 1 for a "Rescan" action (any case) and -1
        ' for all others.
        bRet = oThTwain.Acquire(CShort(IIf(btnScannerShowGUI.Checked, chkInputScanShowUI.Checked, False)),
                        bEnableDuplex,
                        iTransfMechanism,
                        ioriginalOrient,
                        iPageSide,
                        xImageDetails,
                        IIf(sScanAction = "Rescan", 1, -1),
                        errMsg)

        Return bRet
    End Function

    ''' <summary>
    ''' Copies every subfolder of a named profile under the app root's KodakProfiles folder into the
    ''' scanner's configuration folder. Files that sit directly in the profile folder are not
    ''' copied. Example: "" becomes "Default", and the ByRef parameter returns RootPathGet &amp;
    ''' "KodakProfiles\Default". No separator is inserted, so the root path must already end with
    ''' one.
    ''' </summary>
    Public Function Scanning_KodakConfigSyncronize(Optional ByRef sSoureDirectory As String = "Default", Optional sKodakDirectory As String = "", Optional ByRef errMsg As String = "") As Boolean
        Try

            If sSoureDirectory = "" Then sSoureDirectory = "Default"
            sSoureDirectory = ckConfig.RootPathGet & "KodakProfiles\" & sSoureDirectory
            If Not My.Computer.FileSystem.DirectoryExists(sSoureDirectory) Then
                errMsg = "KodakConfigSyncronize: No existe la carpeta de configuracion de origen: " & sSoureDirectory
                Return False
            End If

            ' With no destination given, the default is the kds_kodak folder under
            ' CommonApplicationData; it must already exist, because nothing creates it.
            If sKodakDirectory = "" Then sKodakDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\kds_kodak"
            If Not My.Computer.FileSystem.DirectoryExists(sKodakDirectory) Then
                errMsg = "KodakConfigSyncronize: No existe la carpeta de configuracion destino: " & sKodakDirectory
                Return False
            End If

            For Each foldername As String In My.Computer.FileSystem.GetDirectories(sSoureDirectory)
                ' Overwrite is True, so files with the same names are replaced. Folders already in
                ' the destination that the source lacks are left alone.
                My.Computer.FileSystem.CopyDirectory(foldername, sKodakDirectory & "\" & My.Computer.FileSystem.GetDirectoryInfo(foldername).Name, True)
            Next

            Return True
        Catch e As Exception
            errMsg = "KodakConfigSyncronize: " & e.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Toggles the GUI button; Scanning_NativeStart reads its state to decide on the selector and
    ''' the driver UI.
    ''' </summary>
    Public Sub Scanning_ShowGUI()
        If btnScannerShowGUI.Checked Then
            btnScannerShowGUI.Checked = False
        Else
            btnScannerShowGUI.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Loads a page from a saved file. If called off the UI thread, it re-queues itself with
    ''' BeginInvoke and returns at once.
    ''' </summary>
    Public Sub Scanning_FileScanned(filePath As String)
        ' The whole handler runs on the UI thread, so the stream below outlives the page handler.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() Scanning_FileScanned(filePath))
            Exit Sub
        End If
        Dim msTwain As MemoryStream = Nothing
        Dim imgTwain As Bitmap = Nothing

        Try
            ' Reading every byte first means the stream never holds the file open.
            msTwain = New MemoryStream(System.IO.File.ReadAllBytes(filePath))
            imgTwain = Image.FromStream(msTwain)
            ' Runs synchronously here, because we are already on the UI thread, so the Finally
            ' below disposes the stream only after the page handler has used the bitmap.
            Scanning_PageScanned(imgTwain, False, filePath)
        Catch ex As Exception
            ckConfig.TrackLog("ckDesktop", 1, String.Format("FileScannedReceived: {0}", ex.Message))
            ' The image is disposed here only on failure; on success Scanning_PageScanned disposes
            ' it itself.
            Try
                imgTwain?.Dispose()
            Catch
            End Try
        Finally
            Try
                msTwain?.Dispose()
            Catch
            End Try
        End Try

    End Sub

    ' Event handling
    Public Sub Scanning_PageScanned(image As Bitmap, bIsDualStream As Boolean, Optional preSavedImagePath As String = "")
        ' Receives one scanned bitmap and takes ownership of it: whatever branch runs, the Finally
        ' disposes it, so callers must not touch it afterwards. Calls from other threads are
        ' re-queued onto the UI thread with the same arguments.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() Scanning_PageScanned(image, bIsDualStream, preSavedImagePath))

            Exit Sub
        End If

        Dim bNewAdded As Boolean
        Dim sResult As String = ""

        Try
            If ckConfig.GetLogLevel() >= 5 Then
                TrackLog($"PageScannedReceived: PixelFormat={image.PixelFormat} Size={image.Width}x{image.Height} " &
                        $"MemSize={ckConfig.GetMemoryReadable(image)} HorizRes={image.HorizontalResolution}", 5)
                ckConfig.LogMemoryStatus("ckDesktop")
            End If

            ' "New" and "Append" add pages. "Rescan" replaces the selected page and points
            ' oLastScannedPage at the following page. "Rescaned" inserts each later page at that
            ' position and then switches to "Append". Example: page 3 of 5 selected, three sheets
            ' scanned. Sheet 1 replaces page 3, sheet 2 is inserted at order 4 before the old page
            ' 4, and sheet 3 goes through Append.
            Select Case sScanAction
                Case "New", "Append"
                    ' A dual-stream image is the second image of the last page added. It is
                    ' attached to that page, and the thumbnail whose Tag is that same page object
                    ' (reference equality) is redrawn.
                    If bIsDualStream Then
                        oLastScannedPage.DualStreamPageSet(image, "")
                        ' find thumbnail
                        For i = 0 To oThThumbs.FramesGet.Count - 1
                            If oThThumbs.FramesGet.Item(i).Tag IsNot Nothing AndAlso oThThumbs.FramesGet.Item(i).Tag Is oLastScannedPage Then
                                oThThumbs.FrameRefreshImage(i)
                                Exit For
                            End If
                        Next
                    Else
                        ' If the add fails, the error is logged and the whole scan run is
                        ' cancelled. The guard avoids requesting a cancel that is already pending.
                        If Not oThThumbs.BatchAddContent("ORIGINAL", CType(image, Bitmap), preSavedImagePath, Nothing, True, True, bNewAdded, False, oLastScannedPage, sResult) Then
                            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop", 1, 1, String.Format("ScanningPageScanned-AddContent: {0}", sResult))
                            If cancelTokenSource IsNot Nothing AndAlso Not cancelTokenSource.IsCancellationRequested Then Scanning_RequestCancel("Scanning_PageScanned (New): " & sResult)
                        End If
                    End If

                Case "Rescaned"
                    ' Falls back to the selection when the previous Rescan found no following
                    ' page, and then inserts after it.
                    Dim bAfterSelected As Boolean = False
                    ' No following page was found by the Rescan (for example, the last page was
                    ' rescanned), so the insert goes after the selected page instead.
                    If oLastScannedPage Is Nothing Then
                        oLastScannedPage = oThThumbs.GetSelectedPage
                        bAfterSelected = True
                    End If
                    Dim oImgList As New List(Of Bitmap)
                    oImgList.Add(image)
                    ' Example: a Rescan of page 2 set the target to page 3, so this page goes in
                    ' at order 3. With the fallback on selected page 5, it goes in at 6.
                    If Not oThThumbs.oThCurrentDocument.PagesInsertFromImages(oImgList, If(bAfterSelected, oLastScannedPage.PageOrder + 1, oLastScannedPage.PageOrder), sResult, True) Then
                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop", 1, 1, String.Format(".ScanningPageScanned-Insert: {0}", sResult))
                        If cancelTokenSource IsNot Nothing AndAlso Not cancelTokenSource.IsCancellationRequested Then Scanning_RequestCancel("Scanning_PageScanned (Append): " & sResult)
                    End If
                    ' After one inserted page, the rest of the run goes through the Append branch.
                    sScanAction = "Append"

                Case "Rescan"
                    oLastScannedPage = oThThumbs.GetSelectedPage
                    ' With no selected page, the image is dropped; Exit Sub still runs the
                    ' Finally, so it is disposed.
                    If oLastScannedPage Is Nothing Then Exit Sub
                    If bIsDualStream Then
                        oLastScannedPage.DualStreamPageSet(image, "")
                    Else
                        oLastScannedPage.PageImageSet(image, "", False)
                        ' Rotation is reset because the new image replaces whatever the old page
                        ' was turned to.
                        oLastScannedPage.PageRotateSet(0, "")
                    End If
                    sScanAction = "Rescaned"
                    ' Next page by order; as the Rescaned branch shows, this can be Nothing when
                    ' the rescanned page was the last.
                    oLastScannedPage = oThThumbs.oThCurrentDocument.PageGet(oLastScannedPage.PageOrder + 1)
            End Select
        Catch ex As Exception
            TrackLog(String.Format(".ScanningPageScanned-Err: {0}", ex.Message), 1)
            ' Any unexpected error also cancels the run, using the same guard as the add and
            ' insert failures.
            If cancelTokenSource IsNot Nothing AndAlso Not cancelTokenSource.IsCancellationRequested Then Scanning_RequestCancel(String.Format("Scanning_PageScanned(Err): {0}", sResult))
        Finally
            Try
                image.Dispose()
            Catch
            End Try
        End Try
    End Sub

    ' Event handling
    Public Sub Scanning_PageScannedEnd(twainCommand As Object)
        ' End-of-scan notification: the command object is ignored and only Scanning_End runs.
        Scanning_End()
    End Sub

    ''' <summary>
    ''' Each later flag check overwrites the earlier result, so priority runs from the bottom up.
    ''' With both |ScanNative| and |ScanDyna| set, the result is "Dyna"; |ScanSimulate| beats all.
    ''' With no flag set, the result is "NTwain".
    ''' </summary>
    Public Function Scanning_Engine() As String
        Scanning_Engine = "NTwain"
        If ckConfig.ConfigGeneralSettingsExists("|ScanNative|") Then Scanning_Engine = "Native"
        If ckConfig.ConfigGeneralSettingsExists("|ScanCkTwain|") Then Scanning_Engine = "CkTwain"
        If ckConfig.ConfigGeneralSettingsExists("|ScanWorker|") Then Scanning_Engine = "Worker"
        If ckConfig.ConfigGeneralSettingsExists("|ScanNTwain|") Then Scanning_Engine = "NTwain"
        If ckConfig.ConfigGeneralSettingsExists("|ScanNaps2|") Then Scanning_Engine = "Naps2"
        If ckConfig.ConfigGeneralSettingsExists("|ScanDyna|") Then Scanning_Engine = "Dyna"
        If ckConfig.ConfigGeneralSettingsExists("|ScanSimulate|") Then Scanning_Engine = "Simulate"
    End Function
#End Region
    ' Scanning ==>>

    ' <<== AsyncBatchRecover
#Region "AsyncBatchRecover"
    ''' <summary>
    ''' Start-up worker: queues on the background releaser the batches an earlier run left half
    ''' published (AsyncProcessing.xml with a publishing state). Runs off the UI thread, so the view
    ''' is not touched; a failure is only logged.
    ''' </summary>
    Private Sub ReleasePendingBatches()
        Dim errMsg As String = ""
        If Not oThThumbs.BatchReleasePendingBatchesAsync(False, errMsg) Then TrackLog("ReleasePendingBatches: " & errMsg, 1)
    End Sub

    ''' <summary>
    ''' Adds a batch name to the combo only when its workset is the one shown and the name is not
    ''' already listed; errors are ignored.
    ''' </summary>
    Private Sub AddBatchToList(worksetName As String, batchName As String)
        Try
            If cmbWorkSet.Text = worksetName AndAlso Not cmbBatches.Items.Contains(batchName) Then
                cmbBatches.Items.Add(batchName)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the releaser state to the status label. It rebuilds the recovery submenu from a
    ''' snapshot of the releaser's batches only while that item is not visible, so the list is never
    ''' swapped while on screen. Each entry's Tag holds its batch for RecoverBatchClick.
    ''' </summary>
    Private Sub UpdateReleaserStatus(state As String, currentStateMsg As String, stateColor As Color, stateImage As Image)
        Dim xSecMenuItem As ToolStripItem
        Dim oBatch As DraviVo.ThBatch

        Try
            StatusReleaserState.Text = state & " " & currentStateMsg
            StatusReleaserState.BackColor = stateColor
            StatusReleaserState.Image = stateImage

            If Not ToolStripMenuItem_RecoverBatch.Visible Then
                ToolStripMenuItem_RecoverBatch.DropDownItems.Clear()
                For Each oBatch In oThThumbs.oThBatchReleaser.BatchesSnapshot()
                    xSecMenuItem = ToolStripMenuItem_RecoverBatch.DropDownItems.Add("[" & oBatch.WorksetName & "]: " & oBatch.BatchName, My.Resources.Resources.Boton_nuevo_lote)
                    xSecMenuItem.Tag = oBatch
                    AddHandler xSecMenuItem.Click, AddressOf RecoverBatchClick
                Next
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Queues UpdateReleaserStatus onto the UI thread so non-UI threads can call it. A BeginInvoke
    ''' failure, for example before the form's handle exists, is ignored.
    ''' </summary>
    Private Sub UpdateReleaserStatusAsync(state As String, currentStateMsg As String, stateColor As Color, stateImage As Image)
        Try
            Dim d As New SetStateCallback(AddressOf UpdateReleaserStatus)

            Me.BeginInvoke(d, New Object() {state, currentStateMsg, stateColor, stateImage})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Recovers the clicked batch and opens it. If the releaser refuses, it halts the releaser,
    ''' waits for it to stop, and tries once more. Afterwards it selects the batch's workset and
    ''' batch, then restarts the releaser if this method halted it. The form stays disabled
    ''' throughout so nothing else runs while it waits.
    ''' </summary>
    Private Sub RecoverBatchClick(sender As Object, e As EventArgs)
        Dim sResult As String = ""
        Dim oBatch As DraviVo.ThBatch = Nothing
        Dim userBreak As Boolean = False

        Try
            Me.Enabled = False
            oBatch = sender.tag
            UpdateReleaserStatusAsync("Recovering " & sender.text, "", Color.Transparent, My.Resources.Resources.Boton_nuevo_lote)
            If Not oThThumbs.oThBatchReleaser.BatchRecoverBatch(oBatch.WorksetName, oBatch.BatchName) Then

                oThThumbs.oThBatchReleaser.BatchProcessHalt()
                userBreak = True
                Dim dtWaitStart As Date = Now()
                ' Polls every 2 seconds while the state is not "Stopped", for at most about 50
                ' seconds, roughly 25 passes. DoEvents keeps the window painting during the wait.
                Do While oThThumbs.oThBatchReleaser.CurrentState <> "Stopped" AndAlso DateDiff(DateInterval.Second, dtWaitStart, Now()) < 50
                    Application.DoEvents()
                    Threading.Thread.Sleep(2000)
                Loop
                If Not oThThumbs.oThBatchReleaser.BatchRecoverBatch(oBatch.WorksetName, oBatch.BatchName) Then
                    ShowMsg("Se ha solicitado el detenimiento del procesamiento asincrónico. Recupere el batch solicitado una vez que el mismo se detenga!", MessageBoxButtons.OK, "Dralanex Software", 0)
                    ' Exit Sub still runs the Finally, which restarts the releaser only if it
                    ' stopped by then.
                    Exit Sub
                End If
            End If


            ' On a different workset, the view and the WorkSet value are cleared before the combo
            ' text changes, so the old workset's batches are not shown under the new one.
            If oBatch.WorksetName <> cmbWorkSet.Text Then
                WorkSetRefreshList()
                cmbBatches.Items.Clear()
                oThThumbs.ShowNothing()
                oThThumbs.WorkSet = ""
                cmbWorkSet.Text = oBatch.WorksetName
            End If
            RefreshBatchList(True)

            If Not cmbBatches.Items.Contains(oBatch.BatchName) Then
                ShowMsg(ckLocalizations.ThBatchManager_RecoveryTheBatch & " " & sender.text & " " & ckLocalizations.ThBatchManager_RecoveryNotFound, MessageBoxButtons.OK, "Dralanex Software", 0)
            Else
                ' Same value as oBatch.BatchName, read through late binding on the menu item's
                ' Tag.
                cmbBatches.Text = sender.tag.batchname
                ShowMsg(ckLocalizations.ThBatchManager_RecoveryTheBatch & " " & sender.text & " " & ckLocalizations.ThBatchManager_RecoveryFound, MessageBoxButtons.OK, "Dralanex Software", 0)

                If userBreak Then
                    oThThumbs.oThBatchReleaser.BatchProcessStart(sResult)
                End If
            End If

        Catch ex As Exception
            ShowMsg("ThreadTask_AsyncBatchRecoverClick: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        Finally
            ' Restarts the releaser only if this method halted it and it actually reached
            ' "Stopped"; otherwise processing stays halted.
            If userBreak AndAlso oThThumbs.oThBatchReleaser.CurrentState = "Stopped" Then
                oThThumbs.oThBatchReleaser.BatchProcessStart(sResult)
            End If
            Me.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Status poll loop: every 5 seconds it maps the releaser state to localized text, a color, and
    ''' an icon, then posts them. While the state is Nothing it waits 20 seconds instead. The Until
    ''' condition is never true, so only an exception, which is caught and ignored, ends the loop.
    ''' </summary>
    Private Sub RunStatusMonitor()
        Dim sState As String
        Dim stateColor As Color
        Dim stateImage As Image
        Dim stateMsg As String

        Try
            Do
                System.Windows.Forms.Application.DoEvents()
                If oThThumbs.oThBatchReleaser.CurrentState IsNot Nothing Then
                    sState = oThThumbs.oThBatchReleaser.CurrentState
                    Select Case sState
                        Case "Idle"
                            sState = ckLocalizations.ThBatchManager_StateIdle
                            stateColor = Color.Transparent
                            stateImage = My.Resources.Resources.Boton_publicar_lote
                            stateMsg = ""
                        Case "Prefetching"
                            sState = ckLocalizations.ThBatchManager_StatePrefetch
                            stateColor = Color.Transparent
                            stateImage = My.Resources.Resources.Boton_importar_filesystem
                            stateMsg = ""
                        Case "Recognizing", "RECOGNIZING_ONBACKGROUND", "RECOGNIZING_ONPUBLISH"
                            sState = ckLocalizations.ThBatchManager_StateRecognizing
                            stateColor = Color.Transparent
                            stateImage = My.Resources.Resources.Boton_buscar_documento
                            stateMsg = oThThumbs.oThBatchReleaser.CurrentStateMsg
                        Case "Releasing", "SENDING", "PUBLISHING"
                            sState = ckLocalizations.ThBatchManager_StateReleasing
                            stateColor = Color.Transparent
                            stateImage = My.Resources.Resources.Boton_publicar_lote
                            stateMsg = oThThumbs.oThBatchReleaser.CurrentStateMsg
                        Case "Error"
                            sState = ckLocalizations.ThBatchManager_StateError
                            stateColor = Color.Red
                            stateImage = My.Resources.Resources.botonCancel
                            stateMsg = oThThumbs.oThBatchReleaser.CurrentStateMsg
                        Case "Stopped"
                            sState = ckLocalizations.ThBatchManager_StateStopped
                            stateColor = Color.Red
                            stateImage = My.Resources.Resources.Boton_eliminar_documento
                            stateMsg = ""
                        ' For an unknown state the raw name is shown, and the color and message
                        ' stay as set on the previous pass, since these locals persist across
                        ' iterations.
                        Case Else
                            stateImage = My.Resources.Resources.Boton_ayuda
                    End Select
                    UpdateReleaserStatusAsync(sState, stateMsg, stateColor, stateImage)

                    System.Threading.Thread.Sleep(5000)
                Else
                    System.Threading.Thread.Sleep(20000)
                End If
            Loop Until 1 = 0

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Asks the releaser to halt; RunStatusMonitor later shows the resulting state.
    ''' </summary>
    Private Sub HaltBatchProcessClick(sender As Object, e As EventArgs) Handles ToolStripMenuItem_StopProcessing.Click
        oThThumbs.oThBatchReleaser.BatchProcessHalt()
    End Sub

    Private Sub StartBatchProcessClick(sender As Object, e As EventArgs) Handles ToolStripMenuItem_ResumeProcessing.Click
        Try
            oThThumbs.oThBatchReleaser.BatchProcessStart("")
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ' AsyncBatchRecover ==>>

    ' <<== AsyncWorksetProcessing
#Region "AsyncWorksetProcessing"

    ''' <summary>
    ''' Body of the workset thread. It returns at once unless the state is "Stopped" or empty, so a
    ''' second loop does not run on the same object. While the state is not "Stopped", it calls
    ''' WorksetProcessAll every 2 seconds in the states Idle, empty, and Stopping. On exit it clears
    ''' the shared field.
    ''' </summary>
    Private Sub RunAsyncWorksetLoop()
        Dim sResult As String = ""
        Dim bPrilaBexRunning As Boolean = False

        Try
            System.Windows.Forms.Application.DoEvents()
            If oAsyncWorksetProcessing Is Nothing Then
                Exit Sub
            End If
            Select Case oAsyncWorksetProcessing.WorksetProcessingState
                Case "Stopped", ""
                Case Else
                    Exit Sub
            End Select

            Do While oAsyncWorksetProcessing.WorksetProcessingState <> "Stopped"
                Try
                    ' When a PrilaBex process is running, desktop processing is stopped. The flag
                    ' ensures the message and the stop request happen only once per loop.
                    If Not bPrilaBexRunning AndAlso Process.GetProcessesByName("PrilaBex").Count > 0 Then
                        ShowMsg("La ejecución del Servicio en modo escritorio se ha detenido por detectar un servicio de Windows de Dralanex ejecutando", MessageBoxButtons.OK, "Dralanex Software", 0)
                        AsyncWorksetProcessingStop()
                        bPrilaBexRunning = True
                    End If
                Catch
                End Try
                Select Case oAsyncWorksetProcessing.WorksetProcessingState
                    Case "Idle", "", "Stopping"
                        oAsyncWorksetProcessing.WorksetProcessAll(sResult)
                End Select
                Threading.Thread.Sleep(2000)
            Loop
            ' Clearing the field releases AsyncWorksetProcessingStop's wait and lets
            ' AsyncWorksetProcessingStart create a new processor.
            oAsyncWorksetProcessing = Nothing

        Catch ex As Exception
            oAsyncWorksetProcessing = Nothing
            ShowMsg("DralanexDekstop.AsyncWorksetProcessing: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the processor, subscribes PostWorksetStatus to its state changes, and starts the
    ''' loop on a background thread. It does nothing while a processor exists, so repeated calls
    ''' start only one loop.
    ''' </summary>
    Public Function AsyncWorksetProcessingStart()
        Try
            If oAsyncWorksetProcessing Is Nothing Then

                oAsyncWorksetProcessing = New DraviVo.ThUserCredentials
                AddHandler oAsyncWorksetProcessing.WorksetProcessingStateChanged, AddressOf PostWorksetStatus
                trdAsyncWorksetProcessing = New Threading.Thread(AddressOf RunAsyncWorksetLoop)

                ' Indicate that the thread should run invisibly in the background,
                ' so it will halt automatically when the application closes:
                trdAsyncWorksetProcessing.IsBackground = True

                trdAsyncWorksetProcessing.Start()
            End If

        Catch ex As Exception
            ShowMsg("DralanexDekstop.AsyncWorksetProcessingStart: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

    ''' <summary>
    ''' Requests a stop from the current processor. With waitFinish, it polls every second until
    ''' RunAsyncWorksetLoop sets the field to Nothing; if no processor exists, it returns at once.
    ''' </summary>
    Public Function AsyncWorksetProcessingStop(Optional ByRef waitFinish As Boolean = False)
        Try
            If oAsyncWorksetProcessing IsNot Nothing Then
                oAsyncWorksetProcessing.WorksetProcessStop("Stop requested by user")
            End If
            If waitFinish Then
                Do While oAsyncWorksetProcessing IsNot Nothing
                    Threading.Thread.Sleep(1000)
                Loop
            End If

        Catch ex As Exception
            ShowMsg("DralanexDekstop.AsyncWorksetProcessingStop: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function
#End Region

End Class
