' Queues batches for background work and runs one worker loop that recognizes, publishes or
' deletes each batch according to its state. BatchAdd records a publish event, readies the batch
' and creates the AsyncProcessing.xml marker before queueing it; the worker only keeps batches
' whose folder holds both that marker and BatchDefinition.xml. BatchProcessStart queues
' BatchProcess on the thread pool, BatchProcessHalt cancels the shared token, and Working keeps a
' second loop from starting. Every change to or copy of Batches made in this class goes through
' SyncLock on the list itself, because callers and the worker share it. Option Compare Text makes
' every state and name comparison here case-insensitive.
Option Compare Text

Public Class ThUserPreference
    Public WorkSet As String
    Public ConfigurationName As String
    Public ConfigurationValue As String
End Class
Public Class ThBatchReleaser
    Public SleepTimeIfError As Integer = 10000
    ''' <summary>
    ''' Shared by callers and the worker thread; any access should lock this same list, as
    ''' BatchesSnapshot, BatchesRemove and BatchAdd do.
    ''' </summary>
    Public Batches As New List(Of ThBatch)
    ''' <summary>
    ''' Returns a copy taken under the lock, so callers can enumerate it while other threads add or
    ''' remove batches.
    ''' </summary>
    Public Function BatchesSnapshot() As ThBatch()
        SyncLock Me.Batches
            Return Me.Batches.ToArray()
        End SyncLock
    End Function
    Private Sub BatchesRemove(ByVal oThBatch As ThBatch)
        SyncLock Me.Batches
            Me.Batches.Remove(oThBatch)
        End SyncLock
    End Sub
    Private _WorkingPath As String
    Public Property WorkingPath As String
        Set(ByVal Value As String)
            If _WorkingPath <> Value Then
                ' Creates the folder when missing and stores the path with a trailing backslash,
                ' so file names can be appended directly; for example "C:\Work" is kept as
                ' "C:\Work\".
                If Not IO.Directory.Exists(Value) Then
                    IO.Directory.CreateDirectory(Value)
                End If
                _WorkingPath = Value
                If _WorkingPath.Last <> "\" Then 'Add the "\" to the end
                    _WorkingPath += "\"
                End If
            End If
        End Set
        Get
            Return _WorkingPath
        End Get
    End Property

    Private _CurrentState As String
    Public Property CurrentState() As String
        Get
            Return _CurrentState
        End Get
        Set(ByVal Value As String)
            ' Equal values are ignored, and under Option Compare Text "idle" equals "Idle", so a
            ' change of case alone is not stored.
            If Value = _CurrentState Then Exit Property
            _CurrentState = Value
        End Set
    End Property
    Private _CurrentStateMsg As String
    Public Property CurrentStateMsg() As String
        Get
            Return _CurrentStateMsg
        End Get
        Set(ByVal Value As String)
            If Value = _CurrentStateMsg Then Exit Property
            _CurrentStateMsg = Value
        End Set
    End Property
    ''' <summary>
    ''' Readies a batch and queues it for the worker. It returns False with errMsg from the cloud
    ''' call or with a log entry when a step fails; after a logged exception it ends with the
    ''' default False.
    ''' </summary>
    Public Function BatchAdd(ByVal oThBatch As ThBatch, ByRef errMsg As String) As Boolean
        Try
            ' This page count, taken with the batch's blank-page setting, is the amount the
            ' Publish event reports.
            Dim BatchTotalPages As Integer = oThBatch.BatchPagesCount(oThBatch.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel)
            If Not ThImgOps.ThGdip.oUserCredential.AddEventOnCloud("Publish", BatchTotalPages, "", oThBatch.WorksetName, errMsg) Then
                oThBatch.TrackLog("DRALANEX", "BatchReleaser.AddEventOnCloud", 1, 1, errMsg)
                Return False
            End If
            ' BatchProcess and BatchMakeAvailable both depend on this definition file, so a batch
            ' without it is never queued.
            If Not IO.File.Exists(oThBatch.WorkingPath & "BatchDefinition.xml") Then
                oThBatch.TrackLog("DRALANEX", "BatchReleaser.AddEventOnCloud", 1, 1, "File BatchDefinition.xml dont exits")
                Return False
            End If
            Dim Tmp As String = ""
            oThBatch.BatchStartup(oThBatch.WorksetName, "", oThBatch.BatchName, Tmp)

            ' An empty file is enough as a marker; BatchProcess drops any queued batch whose
            ' folder lacks it, and BatchMakeAvailable deletes it when the batch leaves the queue.
            If Not IO.File.Exists(oThBatch.WorkingPath & "AsyncProcessing.xml") Then
                IO.File.WriteAllText(oThBatch.WorkingPath & "AsyncProcessing.xml", "")
            End If
            ' The worker only handles the states without the OCR_ prefix, so these two are
            ' renamed; any other state is kept, for example SENDING goes straight to publishing.
            Select Case oThBatch.BatchState
                Case "OCR_RECOGNIZING_ONBACKGROUND"
                    oThBatch.BatchState = "RECOGNIZING_ONBACKGROUND"
                Case "OCR_RECOGNIZING_ONPUBLISH"
                    oThBatch.BatchState = "RECOGNIZING_ONPUBLISH"

            End Select
            SyncLock Me.Batches
                Me.Batches.Add(oThBatch)
            End SyncLock
            Return True
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "BatchReleaser", 1, 1, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' With a definition file it marks the batch AVAILABLE, saves it, deletes the marker, dequeues
    ''' it and returns True; without one it only dequeues it and returns the default False, as it
    ''' also does after a logged exception.
    ''' </summary>
    Public Function BatchMakeAvailable(ByVal oThBatch As ThBatch) As Boolean
        Try
            If IO.File.Exists(oThBatch.WorkingPath & "BatchDefinition.xml") Then
                oThBatch.BatchState = "AVAILABLE"
                oThBatch.BatchSave(False)
                If IO.File.Exists(oThBatch.WorkingPath & "AsyncProcessing.xml") Then
                    IO.File.Delete(oThBatch.WorkingPath & "AsyncProcessing.xml")
                End If
                BatchesRemove(oThBatch)
                Return True
            Else
                BatchesRemove(oThBatch)
            End If

        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "BatchReleaser.BatchMakeAvailable", 1, 1, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Workset name joined to batch name for the batch the worker is handling, or empty between
    ''' batches; BatchRecoverBatch reads it to leave that batch alone.
    ''' </summary>
    Private _CurrentWorksetBatch As String
    Public Function BatchRecoverBatch(ByVal worksetName As String, ByVal batchName As String) As Boolean
        Try
            ' Skips the batch the worker is on now, unless the worker has stopped. Returning right
            ' after the removal ends the search.
            If _CurrentState = "Stopped" OrElse _CurrentWorksetBatch <> (worksetName & batchName) Then
                ' Only the first batch matching both names, compared case-insensitively, is made
                ' available.
                For Each oThBatch As ThBatch In BatchesSnapshot()
                    If oThBatch.BatchName = batchName AndAlso oThBatch.WorksetName = worksetName Then
                        BatchMakeAvailable(oThBatch)
                        Return True

                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "BatchReleaser.BatchRecoverBatch", 1, 1, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shared by the worker and BatchProcessHalt; the worker checks it before each pass and each
    ''' batch and hands it to recognition and publishing. A cancelled source cannot be reset, so
    ''' BatchProcessStart replaces it.
    ''' </summary>
    Public cancelationToken As New System.Threading.CancellationTokenSource

    Public bThOCRProcessorUse As Boolean = False

    ''' <summary>
    ''' Only requests cancellation; the loop stops at its next check, and Working stays True until
    ''' it has.
    ''' </summary>
    Public Function BatchProcessHalt()
        cancelationToken.Cancel()
    End Function
    Public Function BatchProcessStart(ByRef errMsg As String) As Boolean
        ' After a halt, waits in 100 ms steps for the old loop to finish so the new token is never
        ' shared with it.
        If cancelationToken.IsCancellationRequested Then
            While Working
                System.Threading.Thread.Sleep(100)
            End While
        End If
        If Working = False Then

            ' A cancelled source would stop the new loop at once, so a fresh one is created.
            If cancelationToken.IsCancellationRequested Then
                cancelationToken = New System.Threading.CancellationTokenSource
            End If
            System.Threading.ThreadPool.SetMaxThreads(1, 1)
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.BatchProcess)
            ' Gives the queued worker a second to set Working before returning; True is returned
            ' whether or not a worker was queued.
            System.Threading.Thread.Sleep(1000)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Set by BatchProcess while its loop runs and cleared in its Finally; BatchProcessStart and
    ''' BatchProcess both read it to keep to one loop.
    ''' </summary>
    Public Working As Boolean
    ''' <summary>
    ''' Each pass waits two seconds, then walks the queued batches in order; every finished batch
    ''' ends the pass with Exit For, so at most one batch completes per pass. A batch that fails is
    ''' saved with state Error and a logged message, stays queued and is tried again on later
    ''' passes. The function always returns False; the loop's end shows as Working turning False and
    ''' CurrentState becoming Stopped.
    ''' </summary>
    Public Function BatchProcess() As Boolean
        Dim AllResults As String = ""
        Dim FileCount As Integer = 0
        Dim FolderCount As Integer = 0

        If Me.Working Then
            Return False
        End If
        Me.Working = True
        CurrentState = "Idle"
        CurrentStateMsg = ""
        Try
            While Not cancelationToken.IsCancellationRequested


                System.Threading.Thread.Sleep(2000)
                System.Windows.Forms.Application.DoEvents()

                CurrentState = "Idle"
                CurrentStateMsg = ""
                ' Clearing the busy batch between passes lets BatchRecoverBatch act on any batch
                ' while the worker waits.
                _CurrentWorksetBatch = ""
                System.Windows.Forms.Application.DoEvents()
                ' The loop walks a copy of Batches, so batches added or removed meanwhile are only
                ' seen on the next pass.
                For Each oThBatch As ThBatch In BatchesSnapshot()
                    CurrentState = "Idle"
                    CurrentStateMsg = ""
                    _CurrentWorksetBatch = ""
                    System.Windows.Forms.Application.DoEvents()
                    If cancelationToken.IsCancellationRequested Then Return False
                    ' A batch missing either file is dropped, and Exit For starts a new pass.
                    If Not (IO.File.Exists(oThBatch.WorkingPath & "BatchDefinition.xml") AndAlso IO.File.Exists(oThBatch.WorkingPath & "AsyncProcessing.xml")) Then
                        BatchesRemove(oThBatch)
                        Exit For
                    End If
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)
                    ' Marks this batch as busy so BatchRecoverBatch will not release it while it
                    ' is processed.
                    _CurrentWorksetBatch = oThBatch.WorksetName & oThBatch.BatchName
                    Select Case oThBatch.BatchState
                        Case "RECOGNIZING_ONBACKGROUND"
                            CurrentState = "Recognizing"
                            CurrentStateMsg = "[" & oThBatch.WorksetName & ": " & oThBatch.BatchName & "] Docs: " & oThBatch.Documents.Count
                            ' CurrentStateMsg is passed ByRef, so the text the call leaves in it,
                            ' such as its error, becomes the message wrapped below.
                            If Not oThBatch.BatchDocumentsRecognizeAndExtractData("OnBackground", cancelationToken, CurrentStateMsg) Then

                                CurrentState = "Error"
                                CurrentStateMsg = "[" & oThBatch.WorksetName & ": " & oThBatch.BatchName & "] Err Recognizing: " & CurrentStateMsg
                                oThBatch.TrackLog("DRALANEX", "BatchReleaser.ProcessRecognition", 1, 1, CurrentStateMsg)
                                oThBatch.BatchSave(False)
                                ' The batch stays queued with its state saved; the loop moves to
                                ' the next batch and retries this one on a later pass.
                                Continue For
                            End If
                            ' Background recognition ends with the batch handed back as AVAILABLE
                            ' rather than deleted.
                            BatchMakeAvailable(oThBatch)
                            Exit For
                        Case "SENDING", "PUBLISHING", "RECOGNIZING_ONPUBLISH"
                            CurrentState = "Releasing"
                            CurrentStateMsg = "[" & oThBatch.WorksetName & ": " & oThBatch.BatchName & "] Docs: " & oThBatch.Documents.Count
                            ' AllResults feeds both the error message below and
                            ' BatchRemoveLockedFolders after a successful publish.
                            If Not oThBatch.BatchPublish("", FileCount, FolderCount, "", cancelationToken, AllResults) Then
                                CurrentState = "Error"
                                CurrentStateMsg = "[" & oThBatch.WorksetName & ": " & oThBatch.BatchName & "] Err Publishing: " & AllResults
                                oThBatch.TrackLog("DRALANEX", "BatchReleaser.ProcessPublish", 1, 1, CurrentStateMsg)
                                oThBatch.BatchSave(False)
                                Continue For
                            End If
                            oThBatch.BatchRemoveLockedFolders(AllResults)
                            ' A published batch is dequeued before its folder is deleted.
                            BatchesRemove(oThBatch)
                            oThBatch.BatchDelete(True, "")
                            Exit For
                        Case "DELETING"
                            ' A failed deletion leaves the batch queued in DELETING, so it is
                            ' tried again on a later pass.
                            If oThBatch.BatchDelete(True, "") Then
                                BatchesRemove(oThBatch)
                                Exit For
                            End If
                    End Select
                Next
            End While
        Catch ex As Exception
            ' An exception ends the whole loop, not just the current batch; the last state message
            ' is logged with it.
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "BatchReleaser.ProcessErr", 1, 1, CurrentStateMsg & " Err:" & ex.Message)
        Finally
            ' Runs on every exit, including the cancellation returns, so BatchProcessStart sees
            ' Working False and can start a new loop.
            Me.Working = False
            CurrentState = "Stopped"
        End Try
        Return False
    End Function
End Class
