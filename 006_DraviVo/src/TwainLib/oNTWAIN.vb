' Drives TWAIN scanning through the NTwain library and hands each scanned page to callers as a
' GDI+ Bitmap. ScannersGetList and ScanStart each build a fresh TwainSession. ScanStart then
' chooses and opens a data source, applies optional capabilities and the page count, and enables
' the source. Pages then arrive through the DataTransferred handler as TwainPageScanned events.
' ScanStop only raises the shared bCancelStream flag, which the TransferReady and DataTransferred
' handlers read, and a disabled source leads to Close and TwainScannerClosed. Option Compare Text
' makes every = and <> on strings here case-insensitive, including source-name comparisons.
Option Compare Text

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports DraviVo.ThImgOps
Imports NTwain
Imports NTwain.Data
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Namespace TwainLib
''' <summary>
''' Holds one session and one data source at a time in its public WithEvents fields; each list or
''' scan call replaces the session, so one instance serves one scanner at a time.
''' </summary>
Public Class oNTwain

    ''' <summary>
    ''' Raised once per transferred page with the bitmap built from the native stream and the
    ''' current bIsDualStream value passed through unchanged; the class keeps no reference to the
    ''' bitmap and never disposes it.
    ''' </summary>
    Public Event TwainPageScanned(bitmapPage As Bitmap, bIsDualStream As Boolean)
    Public Event TwainScannerClosed()

    ''' <summary>
    ''' As New Boolean starts at False. ScanStart resets it to False; ScanStop sets it True, after
    ''' which the transfer handlers cancel pending transfers or close the source.
    ''' </summary>
    Public bCancelStream As New Boolean
    ''' <summary>
    ''' Not assigned anywhere in this class; its value is only forwarded with each TwainPageScanned
    ''' event.
    ''' </summary>
    Public bIsDualStream As New Boolean

    ''' <summary>
    ''' Both ScannersGetList and ScanStart assign a new instance; WithEvents makes the Handles
    ''' clauses below follow each replacement.
    ''' </summary>
    Public WithEvents oNTwainSession As TwainSession
    Public WithEvents oNTDataSource As DataSource

    ''' <summary>
    ''' Stamped onto each page bitmap only when both X and Y are greater than zero, so leaving
    ''' either at 0 keeps the resolution that came with the scanner's image.
    ''' </summary>
    Public PostScan_SetResolutionX As Integer = 0
    Public PostScan_SetResolutionY As Integer = 0
    Public PostScan_SetCompression As String = ""

#Region "NTwain library"
#Region "Shared Sub's & Functions"

#End Region

#Region "Session Events"
    ''' <summary>
    ''' Runs before each transfer; once ScanStop has set the flag, CancelAll drops this page and
    ''' every remaining one.
    ''' </summary>
    Private Sub NTwainSession_TransferReady(sender As Object, e As TransferReadyEventArgs) Handles oNTwainSession.TransferReady
        Try
            If bCancelStream = True Then
                e.CancelAll = True
            End If
        Catch ex As Exception
            ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.TransferReady", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The details are read in a nested Try so that a missing exception object still leaves empty
    ''' strings and the log line is still written.
    ''' </summary>
    Private Sub NTwainSession_TransferError(sender As Object, e As TransferErrorEventArgs) Handles oNTwainSession.TransferError
        Try
            Dim errMsg As String = ""
            Dim errSrc As String = ""
            Dim errTrc As String = ""
            Try
                errMsg = e.Exception.Message
                errSrc = e.Exception.Source
                errTrc = e.Exception.StackTrace
            Catch ex As Exception
                'Not Interested
            End Try
            ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.TransferError", 1, 1, "Err:" & errMsg & " Source:" & errSrc & " Trace:" & errTrc)
        Catch ex As Exception
            ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.TransferError(2)", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Publishes the page before checking the cancel flag, so a page already in flight when
    ''' ScanStop is called still reaches subscribers, and only then is the source closed.
    ''' </summary>
    Private Sub NTwainSession_DataTransferred(sender As Object, e As DataTransferredEventArgs) Handles oNTwainSession.DataTransferred
        Try
            ' NativeData is a pointer; comparing it to Nothing tests for a zero pointer, meaning
            ' no image arrived.
            If e.NativeData = Nothing Then Exit Sub
            Dim memStream As MemoryStream = e.GetNativeImageStream

            If memStream Is Nothing Then Exit Sub
            ' The stream is not disposed, since a GDI+ Bitmap built from a stream needs that
            ' stream for its whole life.
            Dim bmpPage As New Bitmap(memStream)
            If Me.PostScan_SetResolutionX > 0 AndAlso Me.PostScan_SetResolutionY > 0 Then
                bmpPage.SetResolution(Me.PostScan_SetResolutionX, Me.PostScan_SetResolutionY)
            End If
            RaiseEvent TwainPageScanned(bmpPage, Me.bIsDualStream)

            If bCancelStream = True Then
                ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.TransferTransferred", 1, 1, "Trying to close on DataTranferred...")
                e.DataSource.Close()
                ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.TransferTransferred", 1, 1, "Close successful")
            End If

        Catch ex As Exception
            ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.TransferTransferred", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' When the driver disables the source, Close tears down the source and session and raises
    ''' TwainScannerClosed, because bNoEvents defaults to False.
    ''' </summary>
    Private Sub NTwainSession_SourceDisabled(sender As Object, e As EventArgs) Handles oNTwainSession.SourceDisabled
        Try
            Close()
        Catch ex As Exception
            ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.SourceDisabled", 1, 1, ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Fills oScannerList with source names and sDefaultScanner with the default source's name,
    ''' returning True. On failure errMsg is set and False returned. The session opened here is
    ''' closed before returning, so ScanStart opens its own.
    ''' </summary>
    Public Function ScannersGetList(ByRef oScannerList As List(Of String), ByRef sDefaultScanner As String, ByRef errMsg As String) As Boolean
        Try
            ' An existing session with an open source is closed before a new one is built. If the
            ' manager also reports open, the method returns False with a message (in Spanish)
            ' saying the scanner selection window is up.
            If Not oNTwainSession Is Nothing AndAlso oNTwainSession.IsSourceOpen Then
                If oNTwainSession.IsDsmOpen Then
                    errMsg = "NTwain.ScannersGetList: La ventana de seleccion de escanner se encuentra levantada!"
                    ThGdip.DralanexTrackLog("NTWAIN", "NTwain.ScannersGetList", 1, 1, errMsg)
                    Return False
                End If
                oNTwainSession.Close()
            End If
            oNTwainSession = New TwainSession(DataGroups.Image)
            oNTwainSession.Open()

            oScannerList = New List(Of String)
            ' The enumerator is advanced by hand: the loop ends when Current is Nothing or repeats
            ' the name just added. With sources A and B, both are added; should Current still
            ' report B after the final MoveNext, the repeat check ends the loop. Adjacent equal
            ' names, compared case-insensitively, also end the list early.
            Dim os As IEnumerator(Of DataSource) = oNTwainSession.GetEnumerator()
            os.MoveNext()
            Do Until os.Current Is Nothing
                If oScannerList.Count = 0 OrElse os.Current.Name <> oScannerList(oScannerList.Count - 1) Then
                    oScannerList.Add(os.Current.Name)
                    os.MoveNext()
                Else
                    Exit Do
                End If
            Loop

            sDefaultScanner = oNTwainSession.DefaultSource.Name

            oNTwainSession.Close()
            Return True
        Catch ex As Exception
            errMsg = "NTwain.ScannersGetList.Err: " & ex.Message
            ThGdip.DralanexTrackLog("CAPTIKA", "NTwain.ScannerGetList", 1, 1, errMsg)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' True means acquisition was started, not that pages were received; pages arrive later through
    ''' DataTransferred. Failed compression, pixel type or custom settings are only logged, ErrMsg
    ''' keeps the last one, and the scan still starts. False comes from a refused start, a failed
    ''' source open, an unresolved transfer count or an exception.
    ''' </summary>
    Public Function ScanStart(ByVal windowHandle As IntPtr, ByVal ShowSourceSelector As Boolean, ByVal SourceName As String, ByVal ShowGUI As Short, ByVal bUseCustomCapabilities As Boolean, _
                              ByVal iTransferMode As Integer, ByVal iCompression As Integer, ByVal iPixelType As Integer, Optional ByRef Capabilities As Dictionary(Of String, String) = Nothing, _
                              Optional ByVal iPagesToScan As Integer = -1, Optional ByRef ErrMsg As String = "") As Boolean

        Try
            ' Cleared first so a stop requested during an earlier scan does not cancel this one.
            Me.bCancelStream = False
            If Not oNTwainSession Is Nothing AndAlso oNTwainSession.IsSourceOpen Then
                If oNTwainSession.IsDsmOpen Then
                    ErrMsg = "NTwainSession.ScanStart: La ventana de seleccion de escanner se encuentra levantada!"
                    ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.ScanStart", 1, 1, ErrMsg)
                    Return False
                End If
                oNTwainSession.Close()
            End If

            oNTwainSession = New TwainSession(DataGroups.Image)
            oNTwainSession.Open()

            Dim oRC As ReturnCode
            ' A named source is opened only when it is non-empty and differs, case-insensitively,
            ' from the default's name; an empty name or the default's own name falls through to
            ' the default source below. A failed open closes the session and returns False.
            If ShowSourceSelector Then
                oNTwainSession.ShowSourceSelector()
            ElseIf SourceName <> "" AndAlso SourceName <> oNTwainSession.DefaultSource.Name Then
                oRC = oNTwainSession.OpenSource(SourceName)
                If oRC <> ReturnCode.Success Then
                    ErrMsg = "NTwainSession.ScanStart: Source " & SourceName & " could not be opened "
                    ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.ScanStart", 1, 1, ErrMsg)
                    oNTwainSession.Close()
                    Return False
                End If
            End If


            ' The source opened above by its name is scanned from, already open; otherwise (also
            ' after the selector) the scan uses DefaultSource, opened here.
            oNTDataSource = If(oNTwainSession.CurrentSource, oNTwainSession.DefaultSource)

            ' A source already opened by OpenSource is not opened a second time.
            oRC = If(oNTDataSource.IsOpen, ReturnCode.Success, oNTDataSource.Open())
            If oRC <> ReturnCode.Success Then
                ErrMsg = "DataSourceOpen Failed: " & oNTDataSource.Name
                ThGdip.DralanexTrackLog("TWAIN", "NTwainSession.ScanStart", 1, 1, ErrMsg)
                oNTwainSession.Close()
                Return False
            End If

            ' The name is kept for the ThTwain call below, which runs while the NTwain source is
            ' closed.
            Dim sDataSourceName As String = oNTDataSource.Name
            Dim oNTwDataSource As DataSource = oNTDataSource

            If bUseCustomCapabilities Then
                ' The integers are cast straight to NTwain's CompressionType and PixelType, so
                ' callers pass TWAIN numeric codes. Each is set only where the source reports
                ' CanSet.
                If oNTwainSession.CurrentSource.Capabilities.ICapCompression.CanSet Then
                    'Compression
                    oRC = oNTwainSession.CurrentSource.Capabilities.ICapCompression.SetValue(CType(iCompression, CompressionType))
                    If Not oRC = ReturnCode.Success Then
                        Dim serr As NTwain.Data.TWStatus = oNTwainSession.CurrentSource.GetStatus()
                        ErrMsg = "NTwainSession.ScanStart: CapabilitySet Failed: " & serr.ConditionCode & " CapCompression " & oNTwainSession.CurrentSource.Capabilities.CapXferCount.GetCurrent()
                        ThGdip.DralanexTrackLog("TWAIN", "NTwainSession.ScanStartCompressionSet", 1, 1, ErrMsg)
                    End If
                End If

                If oNTwainSession.CurrentSource.Capabilities.ICapPixelType.CanSet Then
                    'PixelType
                    oRC = oNTwainSession.CurrentSource.Capabilities.ICapPixelType.SetValue(CType(iPixelType, PixelType))
                    If Not oRC = ReturnCode.Success Then
                        Dim serr As NTwain.Data.TWStatus = oNTwainSession.CurrentSource.GetStatus()
                        ErrMsg = "NTwainSession.ScanStart: CapabilitySet Failed: " & serr.ConditionCode & " CapPixelType " & oNTwainSession.CurrentSource.Capabilities.CapXferCount.GetCurrent()
                        ThGdip.DralanexTrackLog("TWAIN", "NTwainSession.ScanStartPixelSet", 1, 1, ErrMsg)
                    End If
                End If

                ' Asignar custom capabilities
                For Each kvCap As KeyValuePair(Of String, String) In If(Capabilities, New Dictionary(Of String, String))
                    ' Each dictionary entry becomes a one-value UInt16 capability keyed by its
                    ' Key; a Nothing dictionary yields no entries. A failed Set is logged and the
                    ' loop moves on.
                    Dim oVal As New NTwain.Data.TWOneValue
                    oVal.Item = kvCap.Value
                    oVal.ItemType = NTwain.Data.ItemType.UInt16
                    Dim oCap As New NTwain.Data.TWCapability(kvCap.Key, oVal)

                    oNTwDataSource.DGControl.CapabilityCustom.GetLabel(kvCap.Key, oCap)
                    oRC = oNTwDataSource.DGControl.Capability.Set(oCap)

                    If Not oRC = ReturnCode.Success Then
                        Dim serr As NTwain.Data.TWStatus = oNTwainSession.CurrentSource.GetStatus()
                        ErrMsg = "NTwainSession.ScanStart: CapabilityListSet Failed: " & serr.ConditionCode & " Capability: " & kvCap.Key & " ToValue: " & kvCap.Value
                        ThGdip.DralanexTrackLog("TWAIN", "NTwainSession.ScanStartCapListSet", 1, 1, ErrMsg)
                    End If
                Next
            End If

            ' CAP_XFERCOUNT follows the TWAIN rule that -1, the default here, asks for all
            ' available pages. It is written only when the source allows it and the current value
            ' differs. Three attempts follow: the typed SetValue, a raw one-value Set with -1 sent
            ' as 99999, and the ThTwain call.
            If oNTwDataSource.Capabilities.CapXferCount.CanSet Then
                If oNTwainSession.CurrentSource.Capabilities.CapXferCount.GetCurrent <> iPagesToScan Then
                    oRC = oNTwainSession.CurrentSource.Capabilities.CapXferCount.SetValue(iPagesToScan)
                    If Not oRC = ReturnCode.Success Then
                        Dim serr As NTwain.Data.TWStatus = oNTwainSession.CurrentSource.GetStatus()
                        ErrMsg = "NTwainSession.ScanStart: CapabilitySet Failed: " & serr.ConditionCode & " TransferXCount " & oNTwainSession.CurrentSource.Capabilities.CapXferCount.GetCurrent()
                        ThGdip.DralanexTrackLog("TWAIN", "NTwainSession.ScanStart", 1, 1, ErrMsg)

                        If Not oRC = ReturnCode.Success Then

                            Dim oVal As New NTwain.Data.TWOneValue
                            oVal.Item = IIf(iPagesToScan = -1, 99999, iPagesToScan)
                            oVal.ItemType = NTwain.Data.ItemType.UInt16
                            Dim oCap As New NTwain.Data.TWCapability(NTwain.Data.CapabilityId.CapXferCount, oVal)

                            oRC = oNTwDataSource.DGControl.Capability.Set(oCap)

                            If Not oRC = ReturnCode.Success Then
                                serr = oNTwainSession.CurrentSource.GetStatus()
                                ErrMsg = "NTwainSession.ScanStart: CapabilityListSet Failed (2): " & serr.ConditionCode & " TransferXCount ToValue: " & iPagesToScan
                                ThGdip.DralanexTrackLog("TWAIN", "NTwainSession.ScanStart", 1, 1, ErrMsg)
                                oNTwDataSource.Close()

                                ' The NTwain source is closed while ThTwain is called with the
                                ' saved name and window handle, then opened again; this path
                                ' leaves oRC at the failed value.
                                Dim oDS As New ThTwain
                                oDS.SetTransferX(sDataSourceName, windowHandle, iPagesToScan, ErrMsg)
                                oDS.CloseScanner()
                                oNTDataSource.Open()
                            End If

                            ' Because oRC still holds the failed raw Set, the outcome rests on the
                            ' count read back. Example: iPagesToScan 5 with both sets failing;
                            ' after ThTwain, a read-back of 5 lets the scan start, any other value
                            ' closes the source and returns False.
                            If oNTwainSession.CurrentSource.Capabilities.CapXferCount.GetCurrent <> iPagesToScan AndAlso Not oRC = ReturnCode.Success Then
                                serr = oNTwainSession.CurrentSource.GetStatus()
                                ErrMsg = "NTwainSession.ScanStart: TransferXCount Failed (3): " & serr.ConditionCode & " CurrentPageCount " & oNTwainSession.CurrentSource.Capabilities.CapXferCount.GetCurrent()
                                ThGdip.DralanexTrackLog("TWAIN", "NTwainSession.ScanStart", 1, 1, ErrMsg)
                                oNTwDataSource.Close()
                                Return False
                            End If
                        End If

                    End If
                End If
            End If

            ' Only the local alias is cleared; oNTDataSource stays set for Close.
            oNTwDataSource = Nothing

            ' Enable starts acquisition: ShowGUI 0 runs without the driver's dialog and any other
            ' value shows it; pages then arrive through the session events.
            If ShowGUI <> 0 Then
                'show dialog, do not close after acquire
                oNTDataSource.Enable(SourceEnableMode.ShowUI, False, windowHandle)
            Else
                'no dialog and disable after acquire
                oNTDataSource.Enable(SourceEnableMode.NoUI, True, windowHandle)
            End If

            Return True
        Catch ex As Exception
            ErrMsg = "NTwainSession.ScanStart: " & ex.Message
            ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.ScanStart", 1, 1, ErrMsg)
            ' Only the data source is closed on failure; the session is left as it is.
            Try
                If Not oNTDataSource Is Nothing AndAlso oNTDataSource.IsOpen Then
                    oNTDataSource.Close()
                End If
            Catch ex2 As Exception
                ErrMsg = ErrMsg & vbCrLf & "NTwainSession.ScanStart: " & ex.Message
                ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.ScanStart", 1, 1, "CloseDataSource: " & ErrMsg)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Only raises the flag; the scan stops at the next TransferReady or right after the next page
    ''' in DataTransferred.
    ''' </summary>
    Public Function ScanStop()
        Me.bCancelStream = True
    End Function

    ''' <summary>
    ''' Closes the data source, then the session, each in its own Try so that a failure in one still
    ''' lets the next step and the event run. A Nothing oNTDataSource throws in the first block, is
    ''' logged, and also skips the session close. Passing bNoEvents True suppresses
    ''' TwainScannerClosed.
    ''' </summary>
    Public Function Close(Optional bNoEvents As Boolean = False)
        Try
            Try
                If oNTDataSource.IsOpen Then
                    oNTDataSource.Close()
                End If
            Catch ex As Exception
                ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.CloseSource", 1, 1, ex.Message)
            End Try
            Try
                If Not oNTDataSource Is Nothing Then
                    oNTwainSession.Close()
                End If
            Catch ex As Exception
                ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.CloseSession", 1, 1, ex.Message)
            End Try
            If bNoEvents = False Then
                RaiseEvent TwainScannerClosed()
            End If
        Catch ex As Exception
            ThGdip.DralanexTrackLog("NTWAIN", "NTwainSession.CloseAll", 1, 1, ex.Message)
        End Try


    End Function
#End Region


End Class
End Namespace
