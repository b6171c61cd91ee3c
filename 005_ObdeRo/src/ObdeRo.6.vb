' Runs scanning sessions for the form and shows a modal-style processing overlay. Scanning_Start
' checks the workset and batch, runs the "Desktop_ScanningStart" script hook, prepares the batch
' pages and starts the one engine named by Scanning_Engine. Scanning_End is guarded by _scanEnded,
' so its main work runs once per session: it drains the ordered page queue, stops the engine,
' post-processes pages, saves the batch and runs the end hook. Scanning_RequestCancel sends a
' cancel either to an engine-specific stop request or straight to Scanning_End. The Dyna engine is
' loaded by reflection from a DLL and driven through late-bound calls. Option Compare Text makes
' string "=" case-insensitive, so "append" matches "Append".
Option Compare Text

Imports System.IO
Imports System.Threading
Imports DraviVo
Imports Functions.ckConfig


Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form

    Private Sub OpenFeedbackLink(sender As Object, e As System.EventArgs) Handles btnFeedback.Click
        ' The stored feedback address is passed through the address book's DecodeConfig before it
        ' is opened externally.
        ShellShowExternalURL(oUserCredentials.oAddressBook.DecodeConfig(oUserCredentials.oAddressBook.sURLDralanexFeedback))
    End Sub

    Private Sub OnScanToolbarResized(sender As Object, e As EventArgs) Handles tsScanDocuments.SizeChanged
        ' Relayout happens only when the toolbar height differs from itsToolbarHeight, so a
        ' width-only change does nothing.
        If tsScanDocuments.Height <> itsToolbarHeight Then ResizeControls()
    End Sub

    Private Sub ClearDailyStatusText(sender As Object, e As EventArgs)
        ' The text is cleared only after its colour has been set to Transparent, so text that is
        ' still visible is kept.
        If StatusDailyStatics.ForeColor = Color.Transparent Then StatusDailyStatics.Text = ""
    End Sub

    '##################################################################################################################
    '##################################################################################################################
    '##################################################################################################################
    '##################################################################################################################
    '##################################################################################################################
    '##################################################################################################################
    Public Function ProcessingShow(oForm As Form, Title As String, Action As String,
                                   Optional ProgressBarValue As Integer = 0, Optional ProgressBarMax As Integer = 0)
        ' Disabling the whole form blocks input while the overlay shows; only ProcessingEnd turns
        ' it back on, so every call needs a matching ProcessingEnd.
        oForm.Enabled = False
        gbProcessing.BringToFront()
        ' Centres the overlay in the form, e.g. form 800 wide and box 300 wide gives Left = 400 -
        ' 150 = 250; the Double result is converted to Integer implicitly.
        gbProcessing.Left = (oForm.Width / 2) - (gbProcessing.Width / 2)
        gbProcessing.Top = (oForm.Height / 2) - (gbProcessing.Height / 2)
        lblAction.Text = Title
        lblProcesing.Text = Action
        gbProcessing.Visible = True
        ' Repaints now rather than waiting for the message loop, so the overlay appears even if
        ' the caller keeps working on the UI thread.
        gbProcessing.Refresh()
        ' The bar shows only when both numbers are nonzero: (0,10) hides it and (3,10) shows 3 of
        ' 10. Maximum is set before Value because a Value above the current Maximum throws
        ' ArgumentOutOfRangeException.
        If ProgressBarValue = 0 OrElse ProgressBarMax = 0 Then
            pbProcessing.Visible = False
        Else
            pbProcessing.Visible = True
            pbProcessing.Maximum = ProgressBarMax
            pbProcessing.Value = ProgressBarValue
        End If
    End Function

    Public Function ProcessingEnd(oForm As Form)
        oForm.Enabled = True
        gbProcessing.Visible = False
    End Function

    '##################################################################################################################
    '##################################################################################################################
    '##################
    Private Sub OnBatchCancelClicked(sender As Object, e As EventArgs) Handles btnBatchInputFilesystemCancel.Click
        ' Hiding the button first keeps a second click from reaching the token source.
        btnBatchInputFilesystemCancel.Visible = False
        cancelTokenSource.Cancel()
    End Sub

    Public Function EnableDisableParentControls(oCheckbox As CheckBox)
        ' The checkbox acts as a master switch: every sibling in the same parent takes its Checked
        ' state. The checkbox itself is skipped so it stays clickable. Enabled is set late-bound
        ' on Object.
        Dim bEnable As Boolean = oCheckbox.Checked

        For Each oControl As Object In oCheckbox.Parent.Controls
            If Not oControl Is oCheckbox Then oControl.Enabled = bEnable
        Next
    End Function

    Public Function Scanning_ToBatch() As Boolean
        Dim errMsg As String
        Dim dDefault As New Dictionary(Of String, String)
        Dim th As ThBatch
        Dim Fields As List(Of ThField)
        Dim oBarcodeConfig As ckBarcodeConfig
        Dim DefaultDefinitionForGlobal As String = ""

        Try
            If rbInputScanNative.Checked Or rbInputScanMemory.Checked Then
                'ok
            ElseIf rbInputScanMemFile.Checked Then

            End If

            ' With no batch selected, a new batch is created in RootPath\Batches\<workset>\<next
            ' dir name>, with its fields read from lv_DataFields.
            If cmbBatches.Text = "" Then
                th = New ThBatch
                th.WorkingPath = RootPath & "\Batches\" & cmbWorkSet.Text
                Dim newBatchName = th.BatchGetNextDirName()

                DraviVo.ThImgOps.ThGdip.DralanexGetFieldsListFromListview(lv_DataFields, Fields, DefaultDefinitionForGlobal)
                oBarcodeConfig = New ckBarcodeConfig
                th.BatchStartup(cmbWorkSet.Text, newBatchName,
                                RootPath & "\Batches\" & cmbWorkSet.Text & "\" & newBatchName,
                                Fields, WorksetConfigurationGetReleaseInstructions, oBarcodeConfig, "", txtCodeScript.Text, errMsg)
            Else
                ' Otherwise the batch loaded in the thumbnail view is reused and detached from the
                ' view (ShowNothing, BatchName cleared) before it goes to the releaser.
                th = oThThumbs.oThBatch
                oThThumbs.ShowNothing()
                oThThumbs.BatchName = ""
            End If

            ' The SCANNING state is saved before BatchAdd, so the releaser sees the batch on disk
            ' in that state.
            th.BatchState = "SCANNING"
            th.BatchSave(False)

            ' Only a refused BatchAdd makes this return False; the result of BatchProcessStart
            ' does not change the return value.
            If oThBatchReleaser.BatchAdd(th, errMsg) Then
                oThBatchReleaser.BatchProcessStart(errMsg)
            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            errMsg = "Scanning_ToBatch: " & ex.Message
            TrackLog(errMsg, 1)
            Return False
        End Try
    End Function
    Public Function Scanning_Start(scanAction As String) As Boolean
        Dim errMsg As String = ""
        Dim errEvent As String = ""
        Dim ScanInit As Integer
        Dim checkAddContent As Boolean = False

        Try
            ' Resetting the guard lets Scanning_End do its full work once for this new session.
            _scanEnded = False
            If Not CheckPageAvailability(False) Then Return False
            If cmbWorkSet.Text = "" Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText10, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False 'le falta sel Workset
            End If
            If cmbBatches.Text = "" AndAlso Not BatchCheckSelected(errMsg) Then
                ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If
            Dim _eventNames As New List(Of String) From {"ObdeRo", "ScanAction"}
            Dim _paramList As New List(Of Object) From {Me, scanAction}
            ' A False result from the start script aborts before any batch preprocessing, so no
            ' cleanup is needed on this path.
            If Not Scripting_Execute(txtCodeScript.Text, "Desktop_ScanningStart", True, _eventNames, _paramList, False, errMsg, 0, 0) Then
                ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If

            errEvent = "Twain-Int. Configuring Cap"
            ' Sets the transfer mode from the input radio buttons: Native 0, Memory 2, MemFile 3.
            ' It stays 999 when none is checked. The value is passed to the engine start calls.
            ScanInit = 999
            If rbInputScanNative.Checked Then
                ScanInit = 0
            ElseIf rbInputScanMemory.Checked Then
                ScanInit = 2
            ElseIf rbInputScanMemFile.Checked Then
                ScanInit = 3
            End If

            If scanAction = "Append" Then
                ' Append needs exactly one selected page as its starting point. Every other action
                ' preprocesses with Nothing.
                If oThThumbs.GetSelectedPagesCount <> 1 Then
                    RestoreControlsAfterAction("Scan")
                    ShowMsg("Select a page from where you want to start appending pages!", MessageBoxButtons.OK, "Dralanex Software", 0)
                    Return False
                End If
                If Not oThThumbs.BatchAddContentAllPagesPreprocessing(oThThumbs.GetSelectedPage, errMsg) Then
                    RestoreControlsAfterAction("Scan")
                    ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                    Return False
                End If
            Else
                If Not oThThumbs.BatchAddContentAllPagesPreprocessing(Nothing, errMsg) Then
                    RestoreControlsAfterAction("Scan")
                    ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                    Return False
                End If
            End If
            ' Marks that preprocessing ran, so each failure path below calls
            ' BatchAddContentAllPagesPostprocessing to balance it.
            checkAddContent = True

            sScanAction = scanAction
            oLastScannedPage = Nothing
            oThThumbs.oThBatch.PageSetImagesFormat(cmb_InputCompressionType.Text,
                                         nup_InputResolutionX.Value, nup_InputResolutionY.Value)
            ' "|ScanSync|" turns on forced invoke. The ordered page queue is on unless
            ' "|ScanQueueDisable|" is set. The queue gets a temp "Scan" directory, the format and
            ' resolution, the form, and the page and cancel callbacks.
            _scanForceInvoke = ConfigGeneralSettingsExists("|ScanSync|")
            _scanQueueActive = Not ConfigGeneralSettingsExists("|ScanQueueDisable|")
            If _scanQueueActive Then _scanQueue = New Functions.Scanning.TwainOrderedPageReceiver(RootPathTempCreateDir("Scan"),
                                                                           cmb_InputCompressionType.Text, nup_InputResolutionX.Value, nup_InputResolutionY.Value,
                                                                           Me, AddressOf Scanning_FileScanned, AddressOf Scanning_RequestCancel)
            _scanEngine = Scanning_Engine()
            errEvent = "ScanStart"
            ' The selector shows only when both checkboxes are checked. A forced device name is
            ' used only when its checkbox is checked. TargetHeight is 1 for "Rescan" and -1
            ' otherwise, and is passed to the engines as the page count (iPagesToScan for Dyna).
            Dim ShowScannerSelector = IIf(chkInputScanShowScannerSelector.Checked AndAlso btnScannerShowGUI.Checked, True, False)
            Dim ScanForceName = IIf(chkInputScanForceScanDevice.Checked, cmbInputScanDevice.Text, "")
            Dim ShowUI = chkInputScanShowUI.Checked
            Dim TargetHeight = IIf(sScanAction = "Rescan", 1, -1)
            ' With "|ScanHideCancelButton|", controls are disabled without the "Scan" set and the
            ' viewer document stays open. Otherwise the document is closed first.
            If ConfigGeneralSettingsExists("|ScanHideCancelButton|") Then
                DisableControlsForAction("")
            Else
                oThThumbs.oThDocumentViewer.DocumentClose(errMsg)
                DisableControlsForAction("Scan")
            End If
            bScannningCanceledByUser = False
            Try
                TrackLog($"Scanning started with {_scanEngine}", 5)
                ' Each clause tests the engine name first and short-circuits, so at most one Start
                ' call runs. An unmatched name makes the whole condition False and the function
                ' returns True without starting an engine.
                If (_scanEngine = "Native" AndAlso Not Scanning_NativeStart(errEvent, ScanInit, sScanAction, errMsg)) OrElse
                   (_scanEngine = "CkTwain" AndAlso Not Scanning_CkTwainStart(ShowScannerSelector, ShowUI, ScanForceName, ScanInit, TargetHeight, errMsg)) OrElse
                   (_scanEngine = "NTwain" AndAlso Not Scanning_NTwainStart(ShowScannerSelector, ShowUI, ScanForceName, ScanInit, TargetHeight, errMsg)) OrElse
                   (_scanEngine = "Worker" AndAlso Not Scanning_WorkerStart(ShowScannerSelector, ShowUI, ScanForceName, ScanInit, TargetHeight, errMsg)) OrElse
                   (_scanEngine = "Dyna" AndAlso Not Scanning_DynaStart(ShowScannerSelector, ShowUI, ScanForceName, ScanInit, TargetHeight, errMsg)) OrElse
                   (_scanEngine = "Naps2" AndAlso Not Scanning_Naps2Start(ShowScannerSelector, ShowUI, ScanForceName, ScanInit, TargetHeight, errMsg)) OrElse
                   (_scanEngine = "Simulate" AndAlso Not Scanning_SimulateStart()) Then
                    ' Failure cleanup runs in order: balance preprocessing, end the session,
                    ' restore controls, then DoEvents so the form repaints before the modal
                    ' message.
                    If checkAddContent Then oThThumbs.BatchAddContentAllPagesPostprocessing("")
                    Scanning_End()
                    RestoreControlsAfterAction("Scan")
                    Application.DoEvents()
                    ShowMsg($"{errEvent}-{_scanEngine}-{errMsg}", MessageBoxButtons.OK, "Dralanex Software", 1)
                    Return False
                End If
            Catch ex As Exception
                ' Exceptions thrown by an engine start are reported with the "ErrFallback" tag and
                ' get the same cleanup.
                ShowMsg($"{errEvent}-{_scanEngine}-ErrFallback: {ex.Message}", MessageBoxButtons.OK, "Dralanex Software", 1)
                If checkAddContent Then oThThumbs.BatchAddContentAllPagesPostprocessing("")
                Scanning_End()
                RestoreControlsAfterAction("Scan")
                Return False
            End Try

            Return True
        Catch ex As Exception
            ' This outer handler has no Return, so the function ends with its default value,
            ' False.
            If checkAddContent Then oThThumbs.BatchAddContentAllPagesPostprocessing("")
            Scanning_End()
            RestoreControlsAfterAction("Scan")
            Application.DoEvents()
            ShowMsg($"{MelnoRo.Localizations.ckLocalizations.Scanning_Error}{vbCrLf}{vbCrLf}Scanning_Start: ({errEvent}){ex.Message}", MessageBoxButtons.OK, "Dralanex Software", 1)
        End Try
    End Function

    Public Sub Scanning_End()
        Try
            ' Scanning_End can be reached from the engine close event, cmbWorkSet focus, cancel
            ' and the failure paths, but only the first call per session does the work. Return
            ' inside Try still runs Finally, so later calls still restore controls and re-enable
            ' the form.
            If _scanEnded Then Return
            _scanEnded = True
            Dim errMsg As String
            If _scanQueueActive Then
                ' Complete signals that no more pages will arrive. The wait polls every 10 ms with
                ' DoEvents instead of blocking, so the UI thread keeps processing messages until
                ' the queue finishes; only then is it disposed.
                _scanQueue.Complete()
                Dim taskWait As Task = _scanQueue.WaitUntilFinishedAsync()
                Do While Not taskWait.IsCompleted
                    Application.DoEvents()
                    Thread.Sleep(10)
                Loop
                _scanQueue.Dispose()
                _scanQueueActive = False
            End If

            Try
                ' Stop errors are only logged, so post-processing and saving still happen.
                ' "Worker" has no branch here.
                If _scanEngine = "Native" AndAlso oThTwain IsNot Nothing Then
                    oThTwain.CloseScanner()
                    oThTwain = Nothing
                ElseIf _scanEngine = "NTwain" AndAlso oNTwain IsNot Nothing Then
                    Scanning_NTwainStop()
                ElseIf _scanEngine = "CkTwain" AndAlso ckTwain IsNot Nothing Then
                    Scanning_CkTwainStop()
                ElseIf _scanEngine = "Dyna" AndAlso DynamoForm IsNot Nothing Then
                    Scanning_DynaStop()
                ElseIf _scanEngine = "Naps2" Then
                    Scanning_Naps2Stop()
                ElseIf _scanEngine = "Simulate" Then
                    Scanning_SimulateStop()
                End If
            Catch ex As Exception
                TrackLog($"ScanEnd: Engine {_scanEngine}-ErrCloseing {ex.Message}", 1)
            End Try
            ' Append refreshes the view and then post-processes; Rescan or Rescaned post-processes
            ' and then refreshes the scrollbar. sScanAction is cleared afterwards so the next
            ' session starts with no action.
            If sScanAction = "Append" Then
                oThThumbs.ShowRefresh("")
                oThThumbs.BatchAddContentAllPagesPostprocessing("")
            ElseIf sScanAction = "Rescan" OrElse sScanAction = "Rescaned" Then
                oThThumbs.BatchAddContentAllPagesPostprocessing("")
                oThThumbs.ScrollBarRefresh()
            End If
            sScanAction = ""

            If Not oThThumbs.oThBatch Is Nothing Then
                ' A leftover bPreventSaving flag is cleared and logged, so the batch is saved at
                ' every scan end that reaches this point.
                If oThThumbs.oThBatch.bPreventSaving Then
                    oThThumbs.oThBatch.bPreventSaving = False
                    TrackLog("ScanningEnd: Batch with PreventSave Flag changed!", 1)
                End If
                oThThumbs.oThBatch.BatchSave(False)
            End If
            Dim _eventNames As New List(Of String) From {"ObdeRo", "oDralanexBatch"}
            Dim _paramList As New List(Of Object) From {Me, oThThumbs.oThBatch}
            ' A failing end script is only shown to the user; it does not undo the save.
            If Not Scripting_Execute(txtCodeScript.Text, "Desktop_ScanningEnd", True, _eventNames, _paramList, False, errMsg, 0, 0) Then
                ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 1)
            End If
        Catch ex As Exception
            ShowMsg("CKDekstop.Scanning_End: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
        Finally
            ' These steps run on every path, including the early return from the guard.
            RestoreControlsAfterAction("Scan")
            ShowCurrentDocument()
            Activate()
            Enabled = True
        End Try
    End Sub

    Public Sub Scanning_RequestCancel(msgbox As String)
        Try
            ' The user-cancel flag is set before any stop call, so the code reached from here can
            ' see it.
            bScannningCanceledByUser = True
            btnScanCancel.Visible = False
            If cancelTokenSource IsNot Nothing Then
                cancelTokenSource.Cancel()
            End If
            ' NTwain, Dyna and Naps2 only get a stop request here and Scanning_End is not called;
            ' Simulate is stopped directly, and every other engine ends the session at once.
            If _scanEngine = "NTwain" Then
                Scanning_NTwainStopRequest()
            ElseIf _scanEngine = "Dyna" Then
                Scanning_DynaStopRequest()
            ElseIf _scanEngine = "Naps2" Then
                Scanning_Naps2StopRequest()
            ElseIf _scanEngine = "Simulate" Then
                Scanning_SimulateStop()
            Else
                Scanning_End()
            End If
            ' cancelMsg is stored after the stop request, so anything the stop call runs right
            ' away does not yet see it.
            cancelMsg = msgbox
        Catch ex As Exception
            ShowMsg("ObdeRo.Scanning_Cancel: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
        End Try
    End Sub

    Public Function Scanning_GetScannerList(ByRef errMsg As String) As Boolean
        Try
            Dim sources As New List(Of String)
            Dim DefaultScannerName = ""
            Dim _selectedScanner = cmbInputScanDevice.Text
            ' This local copy hides the _scanEngine field, so listing scanners does not change the
            ' engine recorded for the session.
            Dim _scanEngine = Scanning_Engine()
            ' Only NTwain, Dyna and Naps2 fill the list. For other engine names the combo is
            ' cleared and stays empty, and the function still returns True.
            If _scanEngine = "NTwain" AndAlso (Not Scanning_NTwainInit(errMsg) OrElse Not Scanning_NTwainGetSourceList(sources, DefaultScannerName, errMsg)) Then
                TrackLog($"ScannerListNTwain: {errMsg}", 1)
                Return False
            ElseIf _scanEngine = "Dyna" Then
                If Not Scanning_DynaInit(errMsg) OrElse Not DynamoForm.DynaGetSourceList(sources, errMsg) Then
                    TrackLog($"ScannerListDynamo: {errMsg}", 1)
                    Return False
                End If
            ElseIf _scanEngine = "Naps2" AndAlso (Not Scanning_Naps2Init(errMsg) OrElse Not Scanning_Naps2GetSourceList(sources, DefaultScannerName, errMsg)) Then
                TrackLog($"ScannerListDynamo: {errMsg}", 1)
                Return False
            End If

            cmbInputScanDevice.Items.Clear()
            For Each theSource In sources
                cmbInputScanDevice.Items.Add(theSource)
            Next
            ' The earlier choice is restored only if it is still listed. Items.Contains uses
            ' Equals, so this match is case-sensitive despite Option Compare Text.
            If cmbInputScanDevice.Items.Contains(_selectedScanner) Then
                cmbInputScanDevice.Text = _selectedScanner
            End If

            Return True
        Catch ex As Exception
            errMsg = "ScanningGetScannerList: " & ex.Message
            TrackLog(errMsg, 1)
        End Try
    End Function

    Private Sub EndScanning() Handles cmbWorkSet.GotFocus, oThTwain.TwainScannerClosed
        ' Runs on workset focus as well as when the Twain scanner closes. The guard in
        ' Scanning_End keeps repeat calls limited to its Finally steps.
        Scanning_End()
    End Sub

    Public Function Scanning_DynaInit(ByRef errMsg As String) As Boolean
        Try
            Dim dynamoPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DralanexDynaScan.dll")
            ' The DLL must sit in the application base directory; without it, Init fails before
            ' any reflection.
            If Not File.Exists(dynamoPath) Then
                errMsg = "DralanexDynaScan.dll not found in application path: " & dynamoPath
                Return False
            End If

            ' An existing instance has its handlers removed first so it stops calling into this
            ' form. It is then disposed, so each Init builds a fresh DynaForm. Each step logs its
            ' own failure so the later step is still tried.
            If DynamoForm IsNot Nothing Then
                Try
                    RemoveDynamoHandler("Twain_PageScanned", "DispatchScannedPage")
                    RemoveDynamoHandler("Twain_ScannerClosed", "RequestScanEnd")
                Catch ex As Exception
                    DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DynaScan", 1, 1, $"Init.RemoveHandlers: {ex.Message}")
                End Try
                Try
                    InvokeDynaMethod(DynamoForm, "DisposeControl", "DralanexDesk")
                    InvokeDynaMethod(DynamoForm, "Dispose")
                    DynamoForm = Nothing
                Catch ex As Exception
                    DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DynaScan", 1, 1, $"Init.Dispose: {ex.Message}")
                End Try
            End If

            DynamoAssembly = Reflection.Assembly.LoadFrom(dynamoPath)
            ' Passing True makes GetType throw when the type is missing; the outer handler turns
            ' that into False with errMsg set.
            Dim t = DynamoAssembly.GetType("DralanexDynaScan.DynaForm", True)
            DynamoForm = Activator.CreateInstance(t)

            ' The page and close handlers are wired before the properties are set, so pages raised
            ' by the new instance reach DispatchScannedPage.
            Me.AddDynamoHandler("Twain_PageScanned", "DispatchScannedPage")
            Me.AddDynamoHandler("Twain_ScannerClosed", "RequestScanEnd")

            ' DetectDualPages is on only with "|ScanEnableDualPages|". Every other property here
            ' is on unless its disabling flag is present, e.g. "|ScanDynaLegacy|" turns
            ' UseTwainDMS off.
            Me.SetDynaProperty("DetectDualPages", ConfigGeneralSettingsExists("|ScanEnableDualPages|"))
            Me.SetDynaProperty("UseTwainDMS", Not ConfigGeneralSettingsExists("|ScanDynaLegacy|"))
            Me.SetDynaProperty("ShowSourceGUIDOnTop", Not ConfigGeneralSettingsExists("|ScanDynaNotOnTop|"))
            Me.SetDynaProperty("ShowSourceGUIDOnModal", Not ConfigGeneralSettingsExists("|ScanDynaNotModal|"))
            Me.SetDynaProperty("ShowSourceIndicators", Not ConfigGeneralSettingsExists("|ScanDynaNotIndicators|"))
            Me.SetDynaProperty("ScanInNewProcess", Not ConfigGeneralSettingsExists("|ScanDynaNoNewProcess|"))

            Return True

        Catch ex As Exception
            errMsg = ex.Message
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DynaScan", 1, 1, $"Init: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a scan through the DralanexDynaScan module (loaded by Scanning_DynaInit); its pages
    ''' and close arrive through the Twain_PageScanned/Twain_ScannerClosed handlers.
    ''' </summary>
    Public Function Scanning_DynaStart(bShowSourceSelector As Boolean, bShowSourceGuid As Boolean, sSourceName As String, iTransferMode As Integer, iPagesToScan As Integer, ByRef errMsg As String) As Boolean
        Try
            ' Re-initialising on every start gives each scan a new DynaForm. The late-bound call
            ' passes the form handle, and its argument order puts sSourceName before
            ' bShowSourceGuid, unlike this method's parameters.
            If Not Scanning_DynaInit(errMsg) Then Return False
            Return DynamoForm.DynaScanStart(Me.Handle, bShowSourceSelector, sSourceName, bShowSourceGuid, iTransferMode, iPagesToScan, errMsg)
        Catch ex As Exception
            errMsg = ex.Message
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DynaScan", 1, 1, $"Start: {ex.Message}")
            Return False
        End Try
    End Function

    Private Sub SetDynaProperty(propertyName As String, value As Object)
        ' The property is looked up by name at run time; a missing property is skipped silently,
        ' and a value of the wrong type makes SetValue throw.
        Dim prop = DynamoForm.GetType().GetProperty(propertyName)
        If prop IsNot Nothing Then prop.SetValue(DynamoForm, value)
    End Sub
    Private Sub InvokeDynaMethod(target As Object, methodName As String, ParamArray args As Object())
        ' GetMethod by name returns Nothing for a missing method, which is skipped. It throws
        ' AmbiguousMatchException for an overloaded name. The ParamArray values are passed as the
        ' argument list, e.g. one string for "DisposeControl".
        Dim method = target.GetType().GetMethod(methodName)
        If method IsNot Nothing Then method.Invoke(target, args)
    End Sub
End Class
