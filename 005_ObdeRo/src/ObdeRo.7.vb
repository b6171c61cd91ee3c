' Drives one of several scanning back ends for the form: three NTwain session types chosen by
' configuration flags, a NAPS2-based session, an external worker process, a native TWAIN service
' and a simulated bitmap source. Each Start calls its Init first, and Init replaces the previous
' instance held in a shared field (oNTwain, oNTwainNew, oNTwainBeta, twainNaps2, ckTwain). Init
' then hooks the page and end events to DispatchScannedPage or OnPageReceived, and to
' RequestScanEnd. Stop and StopRequest close or cancel that same instance. The configuration flags
' are read again on every call, so Init, Start, Stop and the source-list call act on the same
' field only while the flags stay unchanged.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports ObdeRo.DralanexFunctionForms
Imports Functions
Imports Functions.Scanning
Imports Functions.Workset
Imports ObdeRo.SearchByList
Imports DraviVo
Imports DraviVo.Scanner.Workset
Imports DraviVo.ThImgOps
Imports Newtonsoft.Json

Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Attaches a handler to a DynamoForm event through reflection, by event name and method name.
    ''' If DynamoForm's runtime type has no such event, nothing happens. The method is looked up on
    ''' this form's runtime type, public or not, and CreateDelegate binds it to Me with the event's
    ''' delegate type, so its signature must match that event.
    ''' </summary>
    Private Sub AddDynamoHandler(eventName As String, methodName As String)
        Dim eventInfo As System.Reflection.EventInfo = DynamoForm.GetType().GetEvent(eventName)
        If eventInfo IsNot Nothing Then
            Dim methodInfo As System.Reflection.MethodInfo = Me.GetType().GetMethod(methodName, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
            Dim d As [Delegate] = [Delegate].CreateDelegate(eventInfo.EventHandlerType, Me, methodInfo)
            eventInfo.AddEventHandler(DynamoForm, d)
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh delegate for the same method on Me and removes it. Removal works because
    ''' delegates to the same instance method on the same object compare equal.
    ''' </summary>
    Private Sub RemoveDynamoHandler(eventName As String, methodName As String)
        Dim eventInfo As System.Reflection.EventInfo = DynamoForm.GetType().GetEvent(eventName)
        If eventInfo IsNot Nothing Then
            Dim methodInfo As System.Reflection.MethodInfo = Me.GetType().GetMethod(methodName, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
            Dim d As [Delegate] = [Delegate].CreateDelegate(eventInfo.EventHandlerType, Me, methodInfo)
            eventInfo.RemoveEventHandler(DynamoForm, d)
        End If
    End Sub

    Public Function Scanning_DynaStop() As Boolean

        Try
            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "DynaScan", 1, 1, $"Stop: {ex.Message}")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Asks DynamoForm to stop. Any exception is logged and reported as False rather than thrown.
    ''' </summary>
    Public Function Scanning_DynaStopRequest() As Boolean

        Try
            'cal directly from the container when in capture
            DynamoForm.RequestStopScanning()
            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "DynaScan", 1, 1, $"StopRequest.Err: {ex.Message}")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Rebuilds the NTwain session chosen by configuration. "|ScanNTwainUse4|" takes precedence
    ''' over "|ScanNTwainUseLegacy|", and with neither flag the default session type is used. Each
    ''' branch first detaches the handlers from the existing instance so its pages and close events
    ''' no longer reach this form. It then creates a new instance and hooks DispatchScannedPage and
    ''' RequestScanEnd to it.
    ''' </summary>
    Public Function Scanning_NTwainInit(ByRef errMsg As String) As Boolean

        Dim useLegacyScan = (ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUseLegacy|"))
        If ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUse4|") Then
            If oNTwainBeta IsNot Nothing Then
                Try
                    RemoveHandler oNTwainBeta.TwainPageScanned, AddressOf DispatchScannedPage
                    RemoveHandler oNTwainBeta.TwainScannerClosed, AddressOf RequestScanEnd
                    ' The old session is closed and disposed before its replacement is created. An
                    ' exception here is only logged, and creation of the new session still goes
                    ' ahead.
                    oNTwainBeta.CloseSessionSafe()
                    oNTwainBeta.Dispose()
                    oNTwainBeta = Nothing
                Catch ex As Exception
                    DralanexTrackLog("DRALANEX", "NTwainB", 1, 1, $"Init.RemoveHandlers: {ex.Message}")
                End Try
            End If
            Try
                oNTwainBeta = New ckNTwain4Session
                AddHandler oNTwainBeta.TwainPageScanned, AddressOf DispatchScannedPage
                AddHandler oNTwainBeta.TwainScannerClosed, AddressOf RequestScanEnd
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "NTwainB", 1, 1, $"Init.Create: {ex.Message}")
                Return False
            End Try
        ElseIf useLegacyScan Then
            ' The legacy instance is only unhooked here, not closed or disposed, before the field
            ' is overwritten.
            If oNTwain IsNot Nothing Then
                Try
                    RemoveHandler oNTwain.TwainPageScanned, AddressOf DispatchScannedPage
                    RemoveHandler oNTwain.TwainScannerClosed, AddressOf RequestScanEnd
                Catch ex As Exception
                    DralanexTrackLog("DRALANEX", "NTwainLegacy", 1, 1, $"Init.RemoveHandlers: {ex.Message}")
                End Try
            End If
            Try
                oNTwain = New DraviVo.TwainLib.oNTwain
                AddHandler oNTwain.TwainPageScanned, AddressOf DispatchScannedPage
                AddHandler oNTwain.TwainScannerClosed, AddressOf RequestScanEnd
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "NTwainLegacy", 1, 1, $"Init.Create: {ex.Message}")
                Return False
            End Try
        Else
            If oNTwainNew IsNot Nothing Then
                Try
                    RemoveHandler oNTwainNew.TwainPageScanned, AddressOf DispatchScannedPage
                    RemoveHandler oNTwainNew.TwainScannerClosed, AddressOf RequestScanEnd
                    oNTwainNew.CloseSessionSafe()
                    oNTwainNew.Dispose()
                    oNTwainNew = Nothing
                Catch ex As Exception
                    DralanexTrackLog("DRALANEX", "NTwain", 1, 1, $"Init.RemoveHandlers: {ex.Message}")
                End Try
            End If
            Try
                oNTwainNew = New ckNTwainSession
                AddHandler oNTwainNew.TwainPageScanned, AddressOf DispatchScannedPage
                AddHandler oNTwainNew.TwainScannerClosed, AddressOf RequestScanEnd
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "NTwain", 1, 1, $"Init.Create: {ex.Message}")
                Return False
            End Try
        End If
        ' Returns False when creation fails; the failure also shows in errMsg and the log.
        Return True

    End Function

    ''' <summary>
    ''' Starts a scan on the configured NTwain back end after a fresh Init, so every start uses a
    ''' new session object. The ADF is off, pixel mode is 1 and brightness is 0 for every call, and
    ''' names is passed as an empty dictionary. The result is whatever the back end's ScanStart
    ''' returns; an exception yields False and a log entry.
    ''' </summary>
    Public Function Scanning_NTwainStart(bShowSourceSelector As Boolean, bShowSourceGuid As Boolean, sSourceName As String, iTransferMode As Integer, iPagesToScan As Integer, ByRef errMsg As String) As Boolean

        Try
            If Scanning_NTwainInit(errMsg) = False Then Return False
            Dim useAdf As Boolean = False
            Dim pixelMode As Integer = 1 'always RGB
            Dim Brightness As Integer = 0 'def
            Dim names = New Dictionary(Of String, String)()

            Dim useLegacyScan = (ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUseLegacy|"))
            If ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUse4|") Then
                ' Message pumping is on unless "|ScanNTwainDontPumpMsg|" is set. Only the Use4
                ' session receives this flag and SynchronizationContext.Current, which is the
                ' form's context when this runs on the UI thread.
                Dim pump = Not ckConfig.ConfigGeneralSettingsExists("|ScanNTwainDontPumpMsg|")
                Return oNTwainBeta.ScanStart(Me.Handle, bShowSourceSelector, sSourceName, bShowSourceGuid, useAdf, iTransferMode, Brightness, pixelMode, errMsg, names, iPagesToScan, SynchronizationContext.Current, pump)
            ElseIf useLegacyScan Then
                ' The legacy ScanStart takes errMsg as its last argument, unlike the other two
                ' back ends.
                Return oNTwain.ScanStart(Me.Handle, bShowSourceSelector, sSourceName, bShowSourceGuid, useAdf, iTransferMode, Brightness, pixelMode, names, iPagesToScan, errMsg)
            Else
                Return oNTwainNew.ScanStart(Me.Handle, bShowSourceSelector, sSourceName, bShowSourceGuid, useAdf, iTransferMode, Brightness, pixelMode, errMsg, names, iPagesToScan)
            End If

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NTwain", 1, 1, $"Scan.Err: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Closes the active session. The Use4 and default sessions keep their objects after closing.
    ''' The legacy object is closed with True and cleared, so the next Init creates it again.
    ''' </summary>
    Public Function Scanning_NTwainStop() As Boolean

        Try
            Dim useLegacyScan = (ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUseLegacy|"))
            If ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUse4|") Then
                If oNTwainBeta IsNot Nothing Then
                    oNTwainBeta.CloseSessionSafe()
                End If
            Else
                If useLegacyScan Then
                    oNTwain.Close(True)
                    oNTwain = Nothing
                Else
                    If oNTwainNew IsNot Nothing Then oNTwainNew.CloseSessionSafe()
                End If
            End If
            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NTwain", 1, 1, $"Stop: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Asks the active back end to stop. The Use4 and default sessions get
    ''' RequestStopScanning(10000, 20000). The legacy session is closed outright and cleared
    ''' instead.
    ''' </summary>
    Public Function Scanning_NTwainStopRequest() As Boolean

        Try
            Dim useLegacyScan = (ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUseLegacy|"))
            If ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUse4|") Then
                oNTwainBeta.RequestStopScanning(10000, 20000)
            Else
                If useLegacyScan Then
                    oNTwain.Close(True)
                    oNTwain = Nothing
                Else
                    oNTwainNew.RequestStopScanning(10000, 20000)
                End If
            End If
            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NTwain", 1, 1, $"StopRequest.Err: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills listOfScanners and defaultScanner through the active back end's ScannersGetList and
    ''' returns its result. The function has no As clause, so it returns Object, and after a logged
    ''' exception it falls through and returns Nothing. The field for the active back end must
    ''' already exist from Init; otherwise the call throws and is only logged.
    ''' </summary>
    Public Function Scanning_NTwainGetSourceList(ByRef listOfScanners As List(Of String), ByRef defaultScanner As String, ByRef errMsg As String)
        Try
            Dim useLegacyScan = (ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUseLegacy|"))
            If ckConfig.ConfigGeneralSettingsExists("|ScanNTwainUse4|") Then
                Return oNTwainBeta.ScannersGetList(listOfScanners, defaultScanner, errMsg)
            ElseIf useLegacyScan Then
                Return oNTwain.ScannersGetList(listOfScanners, defaultScanner, errMsg)
            Else
                Return oNTwainNew.ScannersGetList(listOfScanners, defaultScanner, errMsg)
            End If

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NTwain", 1, 1, $"Scanning_NTwainGetSourceList.Err: {ex.Message}")
        End Try

    End Function

    ''' <summary>
    ''' Uses the same detach-then-recreate pattern as the NTwain init, for the NAPS2-based session.
    ''' The old instance is unhooked but not closed here. A creation error is written to errMsg and
    ''' the log.
    ''' </summary>
    Public Function Scanning_Naps2Init(ByRef errMsg As String) As Boolean

        If twainNaps2 IsNot Nothing Then
            Try
                RemoveHandler twainNaps2.TwainPageScanned, AddressOf DispatchScannedPage
                RemoveHandler twainNaps2.TwainScannerClosed, AddressOf RequestScanEnd
            Catch ex As Exception
                DralanexTrackLog("DRALANEX", "NAPS2", 1, 1, $"Init.RemoveHandlers: {ex.Message}")
            End Try
        End If
        Try
            twainNaps2 = New ckNTwainNAPS2
            AddHandler twainNaps2.TwainPageScanned, AddressOf DispatchScannedPage
            AddHandler twainNaps2.TwainScannerClosed, AddressOf RequestScanEnd
        Catch ex As Exception
            errMsg = ex.Message
            DralanexTrackLog("DRALANEX", "NAPS2", 1, 1, $"Init.Create: {ex.Message}")
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Starts NAPS2 scanning with the same fixed ADF, pixel mode, brightness and empty names as the
    ''' NTwain start, after a fresh Init.
    ''' </summary>
    Public Function Scanning_Naps2Start(bShowSourceSelector As Boolean, bShowSourceGuid As Boolean, sSourceName As String, iTransferMode As Integer, iPagesToScan As Integer, ByRef errMsg As String) As Boolean

        Try
            If Scanning_Naps2Init(errMsg) = False Then Return False
            Dim useAdf As Boolean = False
            Dim pixelMode As Integer = 1 'always RGB
            Dim Brightness As Integer = 0 'def
            Dim names = New Dictionary(Of String, String)()

            Return twainNaps2.ScanStart(Me.Handle, bShowSourceSelector, sSourceName, bShowSourceGuid, useAdf, iTransferMode, Brightness, pixelMode, errMsg, names, iPagesToScan)

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NAPS2", 1, 1, $"Scan.Err: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Closes and clears the NAPS2 session. With no session present nothing is done and True is
    ''' returned.
    ''' </summary>
    Public Function Scanning_Naps2Stop() As Boolean

        Try
            If twainNaps2 IsNot Nothing Then
                twainNaps2.CloseSessionSafe()
                twainNaps2 = Nothing
            End If
            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NAPS2", 1, 1, $"Stop: {ex.Message}")
            Return False
        End Try

    End Function

    Public Function Scanning_Naps2StopRequest() As Boolean

        Try

            ' The field is cleared right after the stop request. A later Stop then finds nothing
            ' to close, and GetSourceList needs a new Init first.
            twainNaps2.RequestStopScanning(10000, 20000)
            twainNaps2 = Nothing
            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NAPS2", 1, 1, $"StopRequest.Err: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns Object because there is no As clause. It needs twainNaps2 from Init, and after a
    ''' logged exception it returns Nothing.
    ''' </summary>
    Public Function Scanning_Naps2GetSourceList(ByRef listOfScanners As List(Of String), ByRef defaultScanner As String, ByRef errMsg As String)
        Try
            Return twainNaps2.ScannersGetList(listOfScanners, defaultScanner, errMsg)
        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NAPS2", 1, 1, $"Scanning_NTwainGetSourceList.Err: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Runs the scan in an external GarnoTor.exe taken from the program's exe folder, with a new
    ''' temp directory for the worker. Each page file comes back through Scanning_FileScanned. The
    ''' method returns only after the worker ends. A null result or an unsuccessful one sets errMsg
    ''' and returns False; success logs the page count and calls Scanning_End.
    ''' </summary>
    Public Function Scanning_WorkerStart(bShowSourceSelector As Boolean, bShowSourceGuid As Boolean, sSourceName As String, iTransferMode As Integer, iPagesToScan As Integer, ByRef errMsg As String) As Boolean

        Try

            ' workerTmpPath is kept in a field because Scanning_WorkerStopRequest writes its
            ' cancel file into this same directory.
            workerTmpPath = ckConfig.RootPathTempCreateDir("ScanWorker")
            Dim workerExe As String = IO.Path.Combine(ckConfig.DralanexPathExeGet(), "GarnoTor.exe")

            Dim runTask = Task.Run(Function() GarnoTorClient.RunScanWorkerAndMonitorAsync(workerExe, workerTmpPath, sSourceName, bShowSourceSelector, AddressOf Scanning_FileScanned, pagesToScan:=iPagesToScan, winForm:=Me))

            ' Polls every 10 ms and calls DoEvents instead of waiting on the task. A blocking wait
            ' would freeze the form, including any stop control, until the worker exits.
            While Not runTask.IsCompleted
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While

            ' GetResult on a faulted task rethrows the original exception rather than an
            ' AggregateException, so the catch below logs the worker client's own message.
            Dim runRes = runTask.GetAwaiter().GetResult()

            If runRes Is Nothing Then
                errMsg = "Scanner worker returned null result."
                TrackLog(errMsg, 1)
                Return False
            End If

            If Not runRes.Success Then
                errMsg = $"Scanner worker failed. Status={runRes.status} Error={runRes.Error}"
                TrackLog(errMsg, 1)
                Return False
            End If

            ' Scanning_End runs only on this success path; the failure returns above skip it.
            TrackLog($"Scanner worker completed. Pages={runRes.PageCount}", 5)
            Scanning_End()
            Return True

        Catch ex As Exception
            errMsg = $"WorkerTaskStart: {ex.Message}"
            TrackLog(errMsg, 1)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Requests cancellation by having the client create "cancel.req" in workerTmpPath. This
    ''' expects Scanning_WorkerStart to have set that directory during the current run.
    ''' </summary>
    Public Function Scanning_WorkerStopRequest() As Boolean

        Try

            GarnoTorClient.RequestShutdownWithFile(IO.Path.Combine(workerTmpPath, "cancel.req"))
            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "NTwain", 1, 1, $"StopRequest.Err: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Starts a scan through the native TWAIN service on a dedicated STA background thread. The
    ''' request is fixed to duplex, feeder, 300 dpi and RGB colour, with no capability negotiation.
    ''' The method returns True as soon as the thread starts, not when scanning ends; pages,
    ''' completion and warnings arrive through the events hooked in Init.
    ''' </summary>
    Public Function Scanning_CkTwainStart(bShowSourceSelector As Boolean, bShowSourceGuid As Boolean,
                                          sSourceName As String, iTransferMode As Integer,
                                          iPagesToScan As Integer, ByRef errMsg As String) As Boolean
        Try
            If Scanning_CkTwainInit(errMsg) = False Then Return False

            ' Creates a new token source for each scan. Stop and StopRequest cancel, dispose and
            ' clear it, and a later start overwrites the field.
            _scanCts = New CancellationTokenSource

            Dim req As New Functions.Scanning.Native.ScanRequest With {
            .SourceName = sSourceName,
            .ShowSourceSelector = bShowSourceSelector,
            .ShowUi = bShowSourceGuid,
            .PageCount = iPagesToScan,
            .NegotiateCapabilities = False,
            .Duplex = True,
            .UseFeeder = True,
            .ResolutionDpi = 300,
            .PixelMode = Functions.Scanning.Native.PixelMode.RgbColor
        }
            Dim ct As CancellationToken = _scanCts.Token

            'Fire-and-forget call with cancellation support
            Dim th = New Threading.Thread(
            Sub()
                ' The value returned by ScanAsync is not observed here, so results reach the form
                ' only through the service's events.
                ckTwain.ScanAsync(req, IntPtr.Zero, ct)
            End Sub)

            th.SetApartmentState(Threading.ApartmentState.STA)
            ' As a background thread it does not keep the process alive when the application
            ' exits.
            th.IsBackground = True
            th.Start()

            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "CkTwainStart", 1, 1, $"Start {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' errMsg has no type, so it is a ByRef Object. True is returned only after the service is
    ''' created and all three handlers are attached. On any failure the function reaches its end
    ''' without Return and yields False.
    ''' </summary>
    Public Function Scanning_CkTwainInit(ByRef errMsg) As Boolean

        Try
            ' Old handlers are detached before the field is replaced, so a discarded service no
            ' longer delivers pages to this form.
            If ckTwain IsNot Nothing Then
                Try
                    RemoveHandler ckTwain.PageReceived, AddressOf OnPageReceived
                    RemoveHandler ckTwain.ScanCompleted, AddressOf OnScanCompleted
                    RemoveHandler ckTwain.ScanWarning, AddressOf OnScanWarning
                Catch ex As Exception
                    DralanexTrackLog("DRALANEX", "CkTwain", 1, 1, $"Init.RemoveHandlers: {ex.Message}")
                End Try
            End If
            Try
                ckTwain = New Functions.Scanning.Native.ScannerServiceDynamicDsm(Nothing)
                AddHandler ckTwain.PageReceived, AddressOf OnPageReceived
                AddHandler ckTwain.ScanCompleted, AddressOf OnScanCompleted
                AddHandler ckTwain.ScanWarning, AddressOf OnScanWarning
                Return True
            Catch ex As Exception
                errMsg = ex.Message
                DralanexTrackLog("DRALANEX", "CkTwain", 1, 1, $"Init.Create: {ex.Message}")
            End Try

        Catch ex As Exception

            DralanexTrackLog("DRALANEX", "CkTwain", 1, 1, $"Init.Err {ex.Message}")

        End Try

    End Function

    ''' <summary>
    ''' Cancels the running native scan through its token, then disposes and clears the source. The
    ''' null-conditional calls make repeated calls, or calls with no scan running, do nothing.
    ''' </summary>
    Public Sub Scanning_CkTwainStop()

        Try
            _scanCts?.Cancel()
            _scanCts?.Dispose()
            _scanCts = Nothing

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "ckTwain", 1, 1, $"Stop.CkTwain {ex.Message}")
        End Try


    End Sub

    ''' <summary>
    ''' Does the same as Scanning_CkTwainStop: cancellation is the only stop mechanism used for the
    ''' native service.
    ''' </summary>
    Public Sub Scanning_CkTwainStopRequest()

        Try

            _scanCts?.Cancel()
            _scanCts?.Dispose()
            _scanCts = Nothing

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "ckTwain", 1, 1, $"StopRequest.CkTwain {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Simulates a scan by prompting for an image count and a degree of parallelism. A cancelled
    ''' prompt or a value below 1 returns False before anything starts. The processed counter is
    ''' reset, then the tester reads the two temp TIFF paths. Each bitmap it emits goes through
    ''' DispatchScannedPage with False, like a scanned page, and its end callback calls
    ''' RequestScanEnd.
    ''' </summary>
    Public Function Scanning_SimulateStart() As Boolean


        Try
            Dim bCancel As Boolean = False
            Dim loops As Integer = ckConfig.UiShowPrompt("No. images?", "SimulateScan", bCancel)
            If bCancel OrElse loops < 1 Then Return False

            Dim Parallels As Integer = ckConfig.UiShowPrompt("Paralelismo?", "SimulateScan", bCancel)
            If bCancel OrElse Parallels < 1 Then Return False

            _BitmapStresstesterPocessed = 0
            _BitmapStresstester.Start(IO.Path.Combine(IO.Path.GetTempPath(), "ScanningSimulate.tif"), IO.Path.Combine(IO.Path.GetTempPath(), "ScanningSimulateAlternative.tif"),
                                      Sub(bmp As Bitmap)
                                          DispatchScannedPage(bmp, False)
                                      End Sub,
                                     Sub()
                                         RequestScanEnd()
                                     End Sub, 0, Parallels, loops)

            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "SimulateStop", 1, 1, $"Scan.Err: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stops the tester and logs its throughput. VB's "/" divides as floating point, so 2500 ms
    ''' gives 2.5 s. 500 images in that time log 200.00 img/s. An elapsed time of 0 gives a rate of
    ''' 0 instead of dividing by zero.
    ''' </summary>
    Public Function Scanning_SimulateStop() As Boolean

        Try

            _BitmapStresstester.Stop()
            Dim scanned = _BitmapStresstester.EmittedCount
            Dim elapsedTimeMs = _BitmapStresstester.ElapsedMs
            Dim elapsedTimeS = elapsedTimeMs / 1000
            Dim scanPerSec = If(elapsedTimeS > 0, scanned / elapsedTimeS, 0)
            DralanexTrackLog("DRALANEX", "SimulateStop", 1, 1, $"Emitted: {scanned} in {elapsedTimeMs} ms  ({scanPerSec:F2} img/s)")
            Return True

        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "SimulateStop", 1, 1, $"Scan.Err: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The native service may raise this off the UI thread. BeginInvoke queues the page to the
    ''' form's thread without waiting, and there Scanning_PageScanned receives it with False and an
    ''' empty string.
    ''' </summary>
    Private Sub OnPageReceived(sender As Object, e As Functions.Scanning.Native.ScanPageReceivedEventArgs)
        Dim callback As New AsyncScanning_PageScannedCallback(Sub(image As Bitmap, pageFlag As Boolean)
                                                                  Scanning_PageScanned(image, pageFlag, "")
                                                              End Sub)
        Me.BeginInvoke(callback, New Object() {e.Page.Image, False})
    End Sub

    Private Sub OnScanLifecycle(sender As Object, e As Functions.Scanning.Native.ScanLifecycleEventArgs)
    End Sub

    ''' <summary>
    ''' Completion ends the scan through RequestScanEnd on the UI thread, queued without blocking
    ''' the service's thread.
    ''' </summary>
    Private Sub OnScanCompleted(sender As Object, e As Functions.Scanning.Native.ScanLifecycleEventArgs)
        Me.BeginInvoke(New Action(Sub()
                                      RequestScanEnd()
                                  End Sub))
    End Sub

    ''' <summary>
    ''' A warning ends the scan the same way as completion; the warning's details are not examined.
    ''' </summary>
    Private Sub OnScanWarning(sender As Object, e As Functions.Scanning.Native.ScanWarningEventArgs)
        Me.BeginInvoke(New Action(Sub()
                                      RequestScanEnd()
                                  End Sub))
    End Sub


End Class
