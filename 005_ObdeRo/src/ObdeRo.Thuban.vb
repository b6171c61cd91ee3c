' Moves items from a Thuban work list into capture batches and publishes finished batches. Items
' can be taken one at a time, pre-loaded in the background by a per-workset robot, or listed in a
' panel for manual choice. SharePoint documents can also be pulled into the current batch. A
' background pool loop starts one load task per item under a bounded scheduler and hands each
' saved batch back to the UI thread through BeginInvoke. BatchPublish runs a fixed chain of
' checks, QA stops, validation and script hooks, and with auto-capture on it calls BatchGetNext,
' which publishes again. Option Compare Text makes every = and <> string comparison below
' case-insensitive, including the QA stage names and the error codes.
Option Compare Text

Imports System.Threading
Imports System.Runtime.InteropServices
Imports DraviVo
Imports DraviVo.ThImgOps
Imports MelnoRo.Localizations

Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs as the cache robot's background loop and returns only on failure, on an exception or
    ''' when re-read instructions turn auto-open off. errMsg is only filled by the work-list call,
    ''' so the GetInstructions failure posts an empty message.
    ''' </summary>
    Public Function BatchImportFromThubanPoolCacheAsyncStart(worksetName As String, itemsToCache As Integer, threadsToCache As Integer)
        Dim errMsg As String = ""

        Try
            Dim oCaptureInstructionsThuban As New CaptureThubanSettings

            If Not oCaptureInstructionsThuban.GetInstructions(worksetName) Then
                PostWorksetStatus(worksetName, "GetInstructions", errMsg)
                Return False
            End If
            ' Keyed by item id, this holds the load tasks still queued or running, so the same
            ' item is never started twice while its task is alive.
            Dim taskDic As New Dictionary(Of String, Task)

            ' A scheduler needs at least one thread, so 0 is raised to 1. With threadsToCache = 3,
            ' at most three loads run at once and the rest wait in the scheduler's queue.
            If threadsToCache = 0 Then
                threadsToCache = 1
            End If

            Dim concurrencyTaskScheduler As New Functions.LimitedConcurrencyLevelTaskScheduler(threadsToCache)
            Dim taskFactory As New TaskFactory(concurrencyTaskScheduler)

            ' Both settings are re-read at the end of every pass, so clearing auto-open or
            ' lowering the cache size to 1 or less ends the loop after the current pass.
            While oCaptureInstructionsThuban.DesktopAutoOpen AndAlso oCaptureInstructionsThuban.DesktopAutoOpenCacheItems > 1

                Dim batchesActivesList As New List(Of String)
                ' Ids in the False list are skipped as already loaded. The True list counts toward
                ' the cache target alongside the running tasks.
                batchesActivesList = oUserCredentials.BatchGetLists(worksetName, False)
                Dim batchesCompletedList As New List(Of String)
                batchesCompletedList = oUserCredentials.BatchGetLists(worksetName, True)

                ' New work is fetched only while running plus finished batches are below the
                ' target. For example, itemsToCache = 5 with 2 running tasks and 1 finished batch
                ' gives 3 < 5, so a fetch is made.
                If taskDic.Count + batchesCompletedList.Count < itemsToCache Then

                    Dim threadDataset As New DataSet
                    If Not oUserCredentials.WorksetProcessAsyncElvenixGetList(worksetName, threadDataset, itemsToCache, errMsg) Then
                        PostWorksetStatus(worksetName, "GetWork", errMsg)
                        Return False
                    Else

                        If threadDataset.Tables.Count > 0 Then

                            For Each oTabRow In threadDataset.Tables(0).Rows

                                Dim iduThuban As String = ""

                                ' A missing ITEM_ID column throws, and the exception is swallowed
                                ' so the column scan below can take over.
                                Try : iduThuban = oTabRow("ITEM_ID") : Catch ex As Exception : End Try

                                If iduThuban = "" Then
                                    '//GET ANY ROW WITH VALID IDENTIFICATION
                                    For y As Integer = 0 To threadDataset.Tables(0).Columns.Count - 1
                                        If Not oTabRow(y) Is Nothing Then
                                            If Not oTabRow(y).GetType.ToString = "DBNull" Then
                                                ' Takes the first non-null column whose text is at
                                                ' least 16 characters long. A row holding a
                                                ' 10-character code and then a 20-character key
                                                ' yields the key.
                                                If oTabRow(y).ToString.Length >= 16 Then
                                                    iduThuban = oTabRow(y)
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                                ' Skips empty ids, items already queued here and items already
                                ' present in the False list. The lambda captures this loop's own
                                ' iduThuban, so each task loads its own item.
                                If iduThuban <> "" AndAlso Not taskDic.ContainsKey(iduThuban) AndAlso Not batchesActivesList.Contains(iduThuban) Then
                                    Dim t As Task = taskFactory.StartNew(Sub() BatchImportFromThubanPoolCacheAsyncLoad(worksetName, iduThuban))
                                    taskDic.Add(iduThuban, t)
                                End If

                                ' Stops starting tasks once the target is met. With 2 running, 1
                                ' finished and a target of 5, two more tasks are started and then
                                ' the loop exits.
                                If taskDic.Count + batchesCompletedList.Count >= itemsToCache Then Exit For
                            Next
                        End If
                        ' Each pass waits 2 s, plus 1 s more after a fetch, which paces calls to
                        ' the work list and to BatchGetLists.
                        Thread.Sleep(1000)
                    End If

                End If

                Thread.Sleep(2000)

LoadMonitor:

                ' A Dictionary cannot be changed while it is enumerated. After each removal the
                ' scan restarts from the top, so all completed or canceled tasks are dropped
                ' before the next pass.
                For Each keyValueItem In taskDic

                    If keyValueItem.Value.IsCompleted OrElse keyValueItem.Value.IsCanceled Then
                        taskDic.Remove(keyValueItem.Key)
                        GoTo LoadMonitor
                    End If
                Next

                If Not oCaptureInstructionsThuban.GetInstructions(worksetName) Then Return False
                ' The target for the next pass is taken from DesktopAutoOpenThreads as it stands
                ' in the re-read settings.
                itemsToCache = oCaptureInstructionsThuban.DesktopAutoOpenThreads
                Dim maximumConcurrencyLevel As Integer = concurrencyTaskScheduler.MaximumConcurrencyLevel
            End While


        Catch ex As Exception
            ' Any exception ends the loop after being logged. The robot's task then completes, and
            ' BatchImportFromThubanPoolCacheRobot starts a new one on its next call.
            ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop.ThImportPool", 2, 2, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Runs on a scheduler thread for one item: it builds a batch for that item, saves it and
    ''' announces it to the UI. A failed step removes the partly built batch.
    ''' </summary>
    Public Function BatchImportFromThubanPoolCacheAsyncLoad(worksetName As String, sIduPreload As String)

        Dim errMsg As String = ""
        Dim oDralanexBatch As ThBatch
        Try

            Dim oCaptureInstructionsThuban As New CaptureThubanSettings
            If Not oCaptureInstructionsThuban.GetInstructions(worksetName) Then Return False

            oDralanexBatch = New ThBatch

            ' Set before BatchStartup. The only save in this method is the explicit
            ' BatchSave(True) after the document has been added.
            oDralanexBatch.bPreventSaving = True

            If Not oDralanexBatch.BatchStartup(worksetName, "", sIduPreload, errMsg) Then Return False


            ' Fetches the item by its id with the workset's field list, id field and secure-file
            ' name. If this fails, the batch is logged and deleted so no empty batch is left
            ' behind.
            If Not oDralanexBatch.AddDocumentFromThubanByIdu("", sIduPreload,
                                                        oCaptureInstructionsThuban.FieldsBringThis,
                                                        oCaptureInstructionsThuban.FieldIDU,
                                                        "", "", SQL_SECFILE_PREFIX & oCaptureInstructionsThuban.SecFile, "", "", 0, 1, errMsg) Then
                oDralanexBatch.TrackLog("DRALANEX", "ckBatch.AddDocFromTh", 1, 1, errMsg)
                oDralanexBatch.BatchDelete(True, "")
                Return False
            End If
            oDralanexBatch.BatchSave(True)

            Dim batchNamePrepared As String = oDralanexBatch.BatchName
            ' This code runs off the UI thread, so the list update is posted to the form's thread
            ' with BeginInvoke instead of touching the controls here.
            Dim oDelegate As New UI_UpdateBatchesCallBack(AddressOf AddBatchToList)
            BeginInvoke(oDelegate,
                    New Object() {
                         worksetName,
                         batchNamePrepared})
            Return True


        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop.ImportThPoolAsync.Err", 2, 2, ex.Message)
            ' oDralanexBatch is still Nothing if the failure came before it was created.
            If Not oDralanexBatch Is Nothing Then oDralanexBatch.BatchDelete(True, "")
        End Try


    End Function
    ''' <summary>
    ''' Does the same work as BatchImportFromThubanPoolCacheAsyncLoad, but synchronously and for the
    ''' caller's thread. It reports failure through errMsg and does not update the batch list
    ''' itself.
    ''' </summary>
    Public Function BatchImportFromThuban2NewBatch(worksetName As String, sIduPreload As String, ByRef errMsg As String) As Boolean

        Dim oDralanexBatch As ThBatch
        Try

            Dim oCaptureInstructionsThuban As New CaptureThubanSettings
            If Not oCaptureInstructionsThuban.GetInstructions(worksetName) Then Return False

            oDralanexBatch = New ThBatch

            oDralanexBatch.bPreventSaving = True

            If Not oDralanexBatch.BatchStartup(worksetName, "", sIduPreload, errMsg) Then Return False


            If Not oDralanexBatch.AddDocumentFromThubanByIdu("", sIduPreload,
                                                        oCaptureInstructionsThuban.FieldsBringThis,
                                                        oCaptureInstructionsThuban.FieldIDU,
                                                        "", "", SQL_SECFILE_PREFIX & oCaptureInstructionsThuban.SecFile, "", "", 0, 1, errMsg) Then
                oDralanexBatch.BatchDelete(True, "")
                Return False
            End If
            oDralanexBatch.BatchSave(True)

            Return True


        Catch ex As Exception
            ' errMsg is prefixed with the method name so callers that show it can tell where it
            ' came from.
            ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop.ImportTh2Batch.Err", 2, 2, ex.Message)
            errMsg = "BatchImportFromThuban2NewBatch: " & ex.Message
            If Not oDralanexBatch Is Nothing Then oDralanexBatch.BatchDelete(True, "")
        End Try


    End Function
    ''' <summary>
    ''' Auto-open without a cache: takes the next item of the workset's Thuban list into a new
    ''' batch named after it and selects that batch.
    ''' </summary>
    Public Function BatchImportFromThubanOpenNext(ByRef errMsg As String) As Boolean
        Dim ws As String = cmbWorkSet.Text
        Dim oData As DataSet = Nothing
        ' Asks for a single item. An empty result is turned into the localized no-item message
        ' instead of a failure text.
        If Not oUserCredentials.WorksetProcessAsyncElvenixGetList(ws, oData, 1, errMsg) Then Return False
        If oData Is Nothing OrElse oData.Tables.Count = 0 OrElse oData.Tables(0).Rows.Count = 0 Then
            errMsg = ckLocalizations.NoItemToProcess
            Return False
        End If
        Dim oTable As DataTable = oData.Tables(0)
        ' The id comes from ITEM_ID when that column exists, otherwise from the first column. The
        ' same id is used as the batch name added and selected below.
        Dim sIdu As String = CStr(oTable.Rows(0)(If(oTable.Columns.Contains("ITEM_ID"), "ITEM_ID", oTable.Columns(0).ColumnName)))
        If Not BatchImportFromThuban2NewBatch(ws, sIdu, errMsg) Then Return False
        AddBatchToList(ws, sIdu)
        cmbBatches.Text = sIdu
        Return True
    End Function

    ''' <summary>
    ''' Auto-open with a cache: keeps one pool robot per workset filling batches in the background
    ''' (BatchImportFromThubanPoolCacheAsyncStart) and opens the first batch it has ready other than
    ''' the current one.
    ''' </summary>
    Public Function BatchImportFromThubanPoolCacheRobot(ByRef errMsg As String) As Boolean
        Dim ws As String = cmbWorkSet.Text
        Dim oRobot As Task = Nothing
        ' A new robot starts only when this workset has none or its previous one has finished,
        ' whether by exit or by exception. This keeps at most one robot per workset.
        If Not oElvenixWorksetCacheRobot.TryGetValue(ws, oRobot) OrElse oRobot.IsCompleted Then
            ' Control values are read here, on the UI thread, and passed in as plain integers,
            ' because the background task must not read WinForms controls.
            Dim iItems As Integer = nupThubanInputAutoOpenCacheItems.Value, iThreads As Integer = nupThubanInputAutoOpenThreads.Value
            oElvenixWorksetCacheRobot(ws) = Task.Run(Sub() BatchImportFromThubanPoolCacheAsyncStart(ws, iItems, iThreads))
        End If
        ' Opens the first ready batch whose name differs from the selected one (case-insensitive).
        ' Until the robot has finished a batch, the no-item message is returned.
        For Each sBatch As String In oUserCredentials.BatchGetLists(ws, True)
            If sBatch <> cmbBatches.Text Then
                AddBatchToList(ws, sBatch)
                cmbBatches.Text = sBatch
                Return True
            End If
        Next
        errMsg = ckLocalizations.NoItemToProcess
        Return False
    End Function

    ''' <summary>
    ''' Lists the workset's Thuban items in the workflow panel (oThubanWorkflow), from where
    ''' btnThubanWorkflowAddSelected adds the selected ones to the batch.
    ''' </summary>
    Public Function BatchImportFromThubanShowResults(ByRef errMsg As String) As Boolean
        Dim oData As DataSet = Nothing
        If Not oUserCredentials.WorksetProcessAsyncElvenixGetList(cmbWorkSet.Text, oData, 0, errMsg) Then Return False
        If oThubanWorkflow Is Nothing Then
            ' The panel is built on first use only. It sits 6 px below the refresh button with a 6
            ' px margin on each side and is then reused on later calls.
            oThubanWorkflow = New ThMonitorStep With {.Top = btnThubanWorkflowRefresh.Bottom + 6, .Left = 6, .Size = New Size(PanelThubanWorkflow.Width - 12, 400)}
            PanelThubanWorkflow.Controls.Add(oThubanWorkflow)
        End If
        oThubanWorkflow.UIUpdateInterface(oData)
        If Not PanelThubanWorkflow.Visible Then PanelShowHide(PanelThubanWorkflow)
        Return True
    End Function

    Public Function BatchImportFromTh(ByRef errMsg As String, Optional sThubanInputCriteria As String = "") As Boolean
        Try

            ' ProcessingEnd in Finally closes this overlay on every return path, including the
            ' early ones below.
            ProcessingShow(Me, "Thuban capture", ckLocalizations.ObdeRoCapturingFromThuban, 0, 0)

            If Not chkThubanImport.Checked Then
                errMsg = ckLocalizations.BatchImportFromThubanDisabled
                Return False
            End If


            If Me.chkThubanInputAutoOpen.Checked Then
                ' Below 2 cache items, items are opened one at a time. At 2 or more, the pool
                ' robot is used, which matches the robot loop's own condition that the cache size
                ' be greater than 1.
                If Me.nupThubanInputAutoOpenCacheItems.Value < 2 Then
                    Return BatchImportFromThubanOpenNext(errMsg)
                Else
                    Return BatchImportFromThubanPoolCacheRobot(errMsg)
                End If
            End If


            If Not BatchImportFromThubanShowResults(errMsg) Then
                ' Both forms of the 10-MSG code from the Thuban engine are shown to the user as
                ' the localized no-item message. Any other error text is passed through unchanged.
                If errMsg = "10-MSG" OrElse errMsg = "ThubanJSonEngine.executeTray: CODE: 10-MSG: " Then
                    errMsg = ckLocalizations.NoItemToProcess
                End If
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' After an exception the function falls through to its default return value of False,
            ' and errMsg carries the reason.
            errMsg = "BatchImportFromTh: " & ex.Message
        Finally
            ProcessingEnd(Me)
        End Try
    End Function
    Public Function BatchImportFromSharepoint() As Boolean

        Dim errMsg As String
        Dim oClientContext As Microsoft.SharePoint.Client.ClientContext
        Try
            If Not Me.chkSharepointInput.Checked Then
                ShowMsg(ckLocalizations.BatchImportFromSharepointDisabled, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If

            ' The form is disabled while SharePoint is queried, and Finally re-enables it on every
            ' path.
            Me.Enabled = False


            Dim oCkSharepoint As New Functions.ckSharepoint
            Dim secFileSelected As String = cmbSharepointInputSecFile.Text
            If oCkSharepoint.Connect(secFileSelected, oClientContext, 1, errMsg, 0, Nothing) Then

                '//TO CALCULATE CriteriaPreScript
                Dim TxtCriteria As String = Me.rtSharepointInputCriteria.Text
                DraviVo.ThImgOps.ThGdip.UiCommonDecipherStringInteract(TxtCriteria)

                ' A batch must be selected before documents are added, because they go into
                ' oThThumbs.oThBatch.
                If Not BatchCheckSelected(errMsg) Then
                    ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                    Return False
                End If
                ' Loads up to nupSharepointInputMaxDocs documents from the named library that
                ' match the criteria text, directly into the current batch.
                If Not DllLibSharepoint.DocumentsGet(oClientContext,
                                                         Me.txtSharepointInputLibrary.Text,
                                                         TxtCriteria,
                                                         nupSharepointInputMaxDocs.Value,
                                                         Me.oThThumbs.oThBatch, Nothing, "", errMsg) Then
                    ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                    Return False
                End If
                ' Moves to the last document, since the document number equals the count. A count
                ' of 0 shows an empty viewer instead.
                oThThumbs.CurrentDocument = oThThumbs.BatchDocumentsCount
                If oThThumbs.CurrentDocument = 0 Then
                    oThThumbs.ShowNothing()
                Else
                    oThThumbs.ShowDoc(oThThumbs.CurrentDocument, True, oThThumbs.FrameGetFirstPageOrder, 0)
                End If

                Return True
            Else
                ' After a failed connection the function falls through to its default return value
                ' of False.
                ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & errMsg & vbNewLine & vbNewLine & "SecFile: " & cmbSharepointInputSecFile.Text, MessageBoxButtons.OK, "Dralanex Software", 0)
            End If

        Catch ex As Exception
            ShowMsg(ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
            Return False
        Finally
            Me.Enabled = True

        End Try
    End Function

    Private Function CheckPageAvailability(Optional forceCheck As Boolean = False) As Boolean
        Dim errMsg As String = ""
        Try
            ' forceCheck is passed through. When pages are not available, the licences form is
            ' shown with the reason instead of a plain message.
            If Not oThThumbs.oThBatch.AddPageCheckAvailability(errMsg, forceCheck) Then
                ThCrypto.ShowLicencesForm(errMsg, False)
                Return False
            End If
            Return True
        Catch ex As Exception
            ShowMsg(String.Format("CheckImageAvailility: {0}", errMsg), MessageBoxButtons.OK, "Dralanex Software", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Steps run in a fixed order, and any step can stop the release with False. The order is:
    ''' selection, page availability, the PublishRequested script, document and page counts, the
    ''' blank-page prompt, destinations, QA before indexing, field validation, QA after indexing,
    ''' publish, stats, and the PublishCompleted script.
    ''' </summary>
    Public Function BatchPublish(performQACheck As Boolean, forceReviewAfterValidation As Boolean) As Boolean
        Dim bPublished As Boolean
        Dim errMsg As String = ""
        Dim pagesCount As String
        Dim scriptParamNames As New List(Of String)
        Dim scriptParamValues As New List(Of Object)
        Try
            If cmbWorkSet.Text = "" OrElse cmbBatches.Text = "" Then
                ShowMsg(ckLocalizations.PleaseSelectABatch, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If

            If Not CheckPageAvailability(True) Then Return False

            tsScanDocuments.Enabled = False

            Dim batchName As String = oThThumbs.oThBatch.BatchName

            ' The script sees the batch and the form under these names. The same lists are reused
            ' for the completion script.
            scriptParamNames.Add("oDralanexBatch")
            scriptParamValues.Add(oThThumbs.oThBatch)
            scriptParamNames.Add("oObdeRo")
            scriptParamValues.Add(Me)

            If Not Scripting_Execute(txtCodeScript.Text, "Desktop_PublishRequested", True, scriptParamNames, scriptParamValues, False, errMsg, 0, 0) Then
                ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If

            pagesCount = oThThumbs.BatchDocumentPagesCount
            ' AndAlso binds tighter than OrElse. A batch with no documents is always refused,
            ' while one with 0 pages is refused only when documents without pages are not allowed.
            If oThThumbs.BatchDocumentsCount = 0 OrElse pagesCount = 0 AndAlso Not chk_OutputAllowDocsWithoutPages.Checked Then
                ShowMsg(ckLocalizations.BatchRelease_BatchNotReleased & vbNewLine & ckLocalizations.TelmerenScanDesktopText18, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If

            ' The question is asked only when blank-page deletion is on, custom criteria are
            ' allowed and the user has not picked criteria. Any answer other than Yes, including
            ' Cancel, stops the release.
            If chk_DeleteBlankPages.Checked AndAlso chkAllowCustomDeleteBlankPagesCriteria.Checked AndAlso Not chkUserDeleteBlankPagesCriteria.Checked AndAlso ShowMsg(ckLocalizations.BlankPagesControl_Alert, MessageBoxButtons.YesNoCancel, "Dralanex Software", 0) <> MsgBoxResult.Yes Then
                Return False
            End If

            ' Release instructions are loaded from the workset configuration before the
            ' destinations are checked and before the QA stage is read from them.
            oThThumbs.oThBatch.oThBatchReleaseInstructions = WorksetConfigurationGetReleaseInstructions()
            If Not oThThumbs.oThBatch.CheckPublishDestinations("Unknow", errMsg) Then
                ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                Return False
            End If

            If performQACheck Then
                Dim qaStage As String = oThThumbs.oThBatch.oThBatchReleaseInstructions.ValidateQAStage
                ' A QA stage opens the QA panel on the relevant pages, shows the QA OK button and
                ' stops the release here instead of publishing.
                If qaStage = "BeforeIndexingAlways" Then
                    If Not PanelQA.Visible Then PanelShowHide(PanelQA)
                    ShowBlankPagesClick(Nothing, Nothing)
                    btnValidateQAOK.Visible = True
                    Return False
                End If
                If qaStage = "BeforeIndexing2ConsecutiveBlankPages" AndAlso oThThumbs.oThBatch.BatchPagesCountFilter("BlankPagesConsecutive", "", "") > 0 Then
                    If Not PanelQA.Visible Then PanelShowHide(PanelQA)
                    ShowConsecutiveBlankPagesClick(Nothing, Nothing)
                    btnValidateQAOK.Visible = True
                    Return False
                End If
            End If

            If Not oThThumbs.BatchValidateFields(oThThumbs.CurrentDocument, errMsg, forceReviewAfterValidation) Then
                ' The flag is left True after a failed validation and reset to False once
                ' validation passes.
                oThThumbs.bIsValidatingAllBatch = True
                Return False
            End If
            oThThumbs.bIsValidatingAllBatch = False

            ' The same QA stop as above, applied after the fields have been validated. Only the
            ' After stages are matched here.
            If performQACheck Then
                Dim qaStageAfter As String = oThThumbs.oThBatch.oThBatchReleaseInstructions.ValidateQAStage
                If qaStageAfter = "AfterIndexingAlways" Then
                    If Not PanelQA.Visible Then PanelShowHide(PanelQA)
                    ShowBlankPagesClick(Nothing, Nothing)
                    btnValidateQAOK.Visible = True
                    Return False
                End If
                If qaStageAfter = "AfterIndexing2ConsecutiveBlankPages" AndAlso oThThumbs.oThBatch.BatchPagesCountFilter("BlankPagesConsecutive", "", "") > 0 Then
                    If Not PanelQA.Visible Then PanelShowHide(PanelQA)
                    ShowConsecutiveBlankPagesClick(Nothing, Nothing)
                    btnValidateQAOK.Visible = True
                    Return False
                End If
            End If

            ProcessingShow(Me, ckLocalizations.BatchPublishPublishing, ckLocalizations.PleaseWait, 0, 0)
            ' The inner Finally closes the publishing overlay even if BatchPublish throws. The
            ' exception then reaches the outer Catch.
            Try
                bPublished = oThThumbs.BatchPublish(True, errMsg)
            Finally
                ProcessingEnd(Me)
            End Try

            If bPublished Then
                RefreshBatchList(True)
                ' The page count taken before publishing is added to the released-images
                ' statistic.
                oThStats.oStatRecord.ImagesReleased += pagesCount
                oThStats.ShowVariable()
                ' A transparent status colour is treated as hidden, so the label is cleared
                ' instead of showing the statistics text.
                If StatusDailyStatics.ForeColor = Color.Transparent Then
                    StatusDailyStatics.Text = ""
                Else
                    StatusDailyStatics.Text = oThStats.oLabel.Text
                End If
                tsScanDocuments.Enabled = True
                oThThumbs.ShowCriteria = txtFramesShowCriteria.Text
                ResizeControls()

                If Not Scripting_Execute(txtCodeScript.Text, "Desktop_PublishCompleted", True, scriptParamNames, scriptParamValues, False, errMsg, 0, 0) Then
                    ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                    Return False
                End If

                ' BatchGetNext calls BatchPublish again when it finds documents. While batches
                ' keep coming, each publish runs inside the previous one's call.
                If bAutoCaptureNextBatch Then
                    BatchGetNext()
                End If
            Else
                ' On failure the list is refreshed and the viewer is cleared, so the batch that
                ' was not released is no longer shown.
                RefreshBatchList(True)
                oThThumbs.ShowNothing()
                oThThumbs.BatchName = ""
                ShowMsg(ckLocalizations.BatchRelease_BatchNotReleased & vbNewLine & errMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
            End If

            Return bPublished

        Catch ex As Exception
            ShowMsg("BatchPublish: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
            Return False
        Finally
            ' Re-enables scanning on every exit, including the early returns before it was
            ' disabled.
            tsScanDocuments.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Takes the first listed batch. When none is listed, it imports from Thuban if that import is
    ''' enabled, otherwise from a directory, and then publishes with QA and forced review if the
    ''' batch has documents.
    ''' </summary>
    Public Function BatchGetNext() As Boolean
        Try
            RefreshBatchList(True)
            If cmbBatches.Items.Count > 0 Then
                cmbBatches.Text = CStr(cmbBatches.Items(0))
            ElseIf chkThubanImport.Checked Then
                Dim errMsg As String = ""
                BatchImportFromTh(errMsg)
            Else
                BatchImportFromDir()
            End If

            If oThThumbs.oThBatch IsNot Nothing AndAlso oThThumbs.oThBatch.DocumentsCount > 0 Then
                BatchPublish(True, True)
            End If
        Catch ex As Exception
            ShowMsg("BatchGetNext: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

End Class
