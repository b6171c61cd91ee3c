' Runs one background loop that recognizes pages and extracts their data. Callers add pages with
' PageAdd and start the loop with PagesStartProcessing; every two seconds the loop walks a copy of
' Pages and, for each page not yet recognized and analyzed, recognizes it with its batch's
' recognition library and then extracts data using the template variable the recognition call was
' given. PagesHaltProcessing and PagesStopProcessing only set flags that the loop checks before
' each pass and each page, and Working keeps a second loop from starting.
Option Compare Text

Public Class ImageZone
    Public x As Integer
    Public y As Integer
    Public Width As Integer
    Public Height As Integer
    Public Type As String
    Public Name As String
End Class
Public Class ThDocumentPageProcessor
    Public SleepTimeIfError As Integer = 10000
    ''' <summary>
    ''' PageProcess enumerates a copy made with New ArrayList, so pages added during a pass are seen
    ''' on the next one.
    ''' </summary>
    Public Pages As New List(Of ThDocumentPage)
    Private _WorkingPath As String
    Public Property WorkingPath As String
        Set(ByVal Value As String)
            ' Same rule as in ThBatchReleaser: the folder is created if missing and the stored
            ' path ends with a backslash.
            If _WorkingPath <> Value Then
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
    Public Function PageAdd(ByVal oThPage As ThDocumentPage)
        Me.Pages.Add(oThPage)
    End Function
    Private _HaltProcessing As Boolean
    ''' <summary>
    ''' The loop sees this flag at the top of a pass or before the next page, so a page already
    ''' being recognized finishes first.
    ''' </summary>
    Public Function PagesHaltProcessing()
        _HaltProcessing = True
    End Function
    Public _RecoverPage As Boolean
    Private _RecoverPage_WorksetName As String
    Private _RecoverPage_BatchName As String
    Private _RecoverPage_DocumentOrder As String
    ''' <summary>
    ''' Records the workset, batch and document order of the recover request and raises
    ''' _RecoverPage, which the loop checks before each pass and before each page.
    ''' </summary>
    Public Function PagesStopProcessing(ByVal WorksetName As String, ByVal BatchName As String, ByVal DocumentOrder As Integer)
        _RecoverPage_WorksetName = WorksetName
        _RecoverPage_BatchName = BatchName
        _RecoverPage_DocumentOrder = DocumentOrder
        _RecoverPage = True
    End Function
    Public Function PagesStartProcessing(ByRef ErrMsg As String) As Boolean
        If Working = False Then
            ' Waits a second so the worker can set Working. PageProcess also exits at once if
            ' one is already running.
            _HaltProcessing = False
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.PageProcess)
            System.Threading.Thread.Sleep(1000)
        End If
        Return True
    End Function
    Public Working As Boolean
    ''' <summary>
    ''' Runs until _HaltProcessing is set or an exception escapes. A page whose recognition call
    ''' returns False is skipped for this pass; whether it is tried again depends on its
    ''' PageRecognizedAnalized flag.
    ''' </summary>
    Private Sub PageProcess(ByVal State As Object)
        Dim ztrErr As String = ""
        Dim CurrentThImgRecognitionConfig As ThImgRecognitionConfig
        Dim CurrentThImgRecognitionTemplate As ThImgRecognitionTemplate

        If Working Then Exit Sub
        Working = True
        CurrentState = "Idle"
        CurrentStateMsg = ""

        Try
            While Not _HaltProcessing

                ' Exit Sub here and below still runs the Finally block, so Working and the halt
                ' flag are reset on every stop.
                If _HaltProcessing Then Exit Sub
                System.Threading.Thread.Sleep(2000)
                System.Windows.Forms.Application.DoEvents()

                CurrentState = "Idle"
                CurrentStateMsg = ""
                System.Windows.Forms.Application.DoEvents()
                ' A pending recover request is handled before any page and restarts the pass.
                If _RecoverPage Then
                    RecoverPage()
                    Continue While
                End If
                For Each CurrentPage As ThDocumentPage In New ArrayList(Me.Pages)
                    System.Windows.Forms.Application.DoEvents()
                    If _HaltProcessing Then Exit Sub
                    If _RecoverPage Then
                        RecoverPage()
                        ' Continue While leaves the page loop and starts a new pass after the
                        ' two-second wait.
                        Continue While
                    End If
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)
                    If Not CurrentPage.PageRecognizedAnalized Then
                        ' The library is reached through the page's parent document and that
                        ' document's parent batch. The same config and template variables are
                        ' reused for every page, and the template variable is then handed to
                        ' ExtractDataWithTemplate.
                        If Not CurrentPage.RecognizePageWithLibrary(CurrentPage.DocumentParentGet().BatchParentGet().oImageRecognitionLibrary, False, CurrentThImgRecognitionConfig, CurrentThImgRecognitionTemplate, "", False, Nothing, "") Then
                            Continue For
                        End If
                        ' An extraction failure is only logged with ztrErr; the loop goes on to
                        ' the next page.
                        If Not CurrentPage.ExtractDataWithTemplate(CurrentThImgRecognitionTemplate, Nothing, ztrErr) Then
                            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DralanexPagesProcessor.PageProcess", 1, 1, "Error processing pages " & _
                                vbNewLine & "Please contact system administrator" & vbNewLine & _
                                "Desc:" & ztrErr & vbNewLine & _
                                "Source:" & vbNewLine & Err.Source)
                        End If
                    End If
                Next
            End While
        Catch ex As Exception
            ' An exception ends the loop for all pages; it is logged, then Finally marks the
            ' processor Stopped.
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DralanexPagesProcessor.PageProcessErr", 1, 1, "Error processing pages " & _
                                    vbNewLine & "Please contact system administrator" & vbNewLine & _
                                    "Desc:" & ex.Message & vbNewLine & _
                                    "Source:" & vbNewLine & Err.Source)
        Finally
            Working = False
            ' Clearing the halt flag lets a later PagesStartProcessing run a new loop;
            ' PagesStartProcessing also clears it before queueing.
            _HaltProcessing = False
            CurrentState = "Stopped"
        End Try
    End Sub
    Private Function RecoverPage() As Boolean
    End Function
End Class
