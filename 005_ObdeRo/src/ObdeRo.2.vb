' Builds the main capture window during startup and reports each stage on a status label owned by
' the caller. It loads the configuration, credentials, daily stats and thumbnail paths, and can
' sync workbench configs. It then trims the optional config tabs and accepted file types to the
' tokens in the configuration's pipe-delimited startup list. After that it starts the background
' batch release and status monitoring, applies the first workset and loads the scanners. Option
' Compare Text makes the "=" comparisons and the InStr searches here case-insensitive.
Option Compare Text
Imports DraviVo
Imports MelnoRo
Imports MelnoRo.Localizations
Imports System.Threading

Partial Public Class ObdeRo
    Inherits Form

    Public oThBatchReleaser As New ThBatchReleaser
    Private _scanEnded As Boolean = False
    Private _scanEngine As String = ""
    Private _scanForceInvoke As Boolean = False
    Private _scanQueueActive As Boolean = False
    Private workerTmpPath As String = ""
    Private _BitmapStresstester As New Functions.Scanning.BitmapStressTester
    Private Property ckTwain As New Functions.Scanning.Native.ScannerServiceDynamicDsm(Nothing)
    Public bScannningCanceledByUser As Boolean = False
    Public bScanningShowButton As Boolean = False
    Public WithEvents oThThumbs As New DraviVo.ThThumbs
    Private _bSecFilesAuthActive As Boolean = False
    Public oThImgOps As New ThImgOps.ThGdip
    Public oThUserPreferences As New ThUserPreference
    Public oVariableList As New Dictionary(Of String, Object)
    Public oThStats As New ThStats
    Public bAutoCaptureNextBatch As Boolean = False
    Private bWelcomeFormShowed As Boolean = True
    Public oElvenixWorksetCacheRobot As New Dictionary(Of String, Task)
    Private _cancelFormActive As Boolean = True
    Private cancelWatch As New Stopwatch
    Private bLicenseLimitReached As Boolean = False
    Private sLicenseRestriction As String = ""
    Private _licenseFormOpen As Boolean = False
    ''' <summary>
    ''' Keys use OrdinalIgnoreCase, so two names that differ only in case share one entry.
    ''' </summary>
    Private mWorksetUnreadSecrets As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

#Region " Start up "

#Disable Warning CA1509 ' Las claves de configuración de DpiAware deben usar el prefijo "WinForms"
    ''' <summary>
    ''' The label lives on another form and gets a new message at each stage. A non-empty
    ''' quickStartWorkbench skips the workbench sync.
    ''' </summary>
    Public Sub New(userCredentials As ThUserCredentials, lblStatus As Label, Optional quickStartWorkbench As String = "")
#Enable Warning CA1509 ' Las claves de configuración de DpiAware deben usar el prefijo "WinForms"
        Dim optInitResultDescError As String = ""

        ' DralanexConfigGet fills this object. Its GeneralStartupConfigs string then decides which
        ' tabs, file types and thread options are offered.
        Dim initialConfig As New ThDralanexConfig
        InitializeComponent()

        Try

            ' This is paired with ResumeLayout in the Finally block, so layout resumes even when a
            ' startup step throws.
            Me.SuspendLayout()


#Region "Init par "
            lblStatus.Text = ckLocalizations.StartingStateStart
            ' Refresh paints the text at once, because this constructor keeps the UI thread busy
            ' until it returns.
            lblStatus.Refresh()
            lblStatus.Visible = True
            Me.Text = Me.Text & " (" & Functions.ckConfig.DralanexGetVersion & ") .NET10"
#End Region

#Region "CaptikaConfig"

            Dim optionalUserPath As String = ""
            Dim optionalAppDataPath As String = ""
            ThImgOps.ThGdip.DralanexConfigGet(initialConfig, optionalUserPath, optionalAppDataPath)

            oUserCredentials = userCredentials
            ' Secured-file authentication counts as active for every authentication mode except
            ' NONE.
            _bSecFilesAuthActive = initialConfig.AuthenticationMode <> AuthenticationMode.NONE
            ' This registers this form's CanRevealSecrets as the shared SecFileHooks callback, so
            ' that hook asks this instance.
            Functions.Security.SecFileHooks.CanRevealSecrets = AddressOf CanRevealSecrets
            ' AppStartup receives optInitResultDescError, and the same variable goes to the sync,
            ' workset and scanner steps further down.
            Functions.ckConfig.AppStartup(optInitResultDescError)
            UpdateSecFilesFields()
#End Region

#Region "Fill Configuration Lists"

            ' One dictionary list fills both the OCR and the PDF text language combos, each
            ' cleared first so items are not doubled.
            Dim languages = DraviVo.ThOCRLib.GetAvailableDictionaries
            cmbConfigureDataExtractionOCRLang.Items.Clear()
            cmbSaveAsPDFTextLanguage.Items.Clear()
            For Each lang As String In languages
                cmbConfigureDataExtractionOCRLang.Items.Add(lang)
                cmbSaveAsPDFTextLanguage.Items.Add(lang)
            Next

#End Region

#Region "Create Configurations dirs"

            lblStatus.Text = ckLocalizations.StartStateCreatingDirs
            lblStatus.Refresh()


            RootPath = Functions.ckConfig.RootPathGet()
            oUserCredentials.WorksetCleanDirs()
            ' The subfolder names are appended directly with no separator, so they rely on the
            ' root path ending in a backslash.
            oThThumbs.WorkingPath = Functions.ckConfig.RootPathGet() & "Batches\"
            oThThumbs.TempPath = Functions.ckConfig.RootPathGet() & "Temp\"

#End Region

#Region "Start Stats"
            ' Stats load per user for today's date, and their label text is copied into the status
            ' bar. The thumbnails component then shares the same stats object.
            oThStats.LoadStats(Functions.ckConfig.RootPathGet() & "Stats\", oUserCredentials.UserName, Today)

            StatusUserID.Text = oUserCredentials.UserName
            StatusDailyStatics.Text = oThStats.oLabel.Text
            StatusBatchPages.Text = ""

            oThThumbs.oThStats = oThStats

#End Region


#Region "Sync Workbenches"

            If quickStartWorkbench = "" Then
                lblStatus.Text = ckLocalizations.StartStateSyncConfigs
                lblStatus.Refresh()
                Dim parent As Form = lblStatus.Parent
                ' If the sync fails and the description is "CLOSE", End stops the process at once.
                ' Any other failure is shown and logged, and startup goes on.
                If Not ThImgOps.ThGdip.DralanexConfigSyncronize(
                optInitResultDescError, True, lblStatus.Parent) Then
                    If optInitResultDescError = "CLOSE" Then
                        End
                    End If
                    lblStatus.Text = ckLocalizations.CaptikaConfigSyncFailed & " -DescErr: " & optInitResultDescError
                    lblStatus.Refresh()
                    ' DoEvents lets the failure message paint before the log call runs.
                    System.Windows.Forms.Application.DoEvents()
                    ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA" _
                    , "ckDesktop.Startup" _
                    , 1 _
                    , 1 _
                    , "ConfigSync Err: " & optInitResultDescError)
                End If
            End If
#End Region

#Region "CreateUI"
            lblStatus.Text = ckLocalizations.StartingStateUi
            lblStatus.Refresh()

            ' Users who are not admins lose the application and workset configuration buttons.
            If oUserCredentials.bIsAdmin = False Then
                btnConfigApp.Visible = False
                btnConfigWorkset.Visible = False
            End If

            WireThumbsEvents()

            Dralanex_VisualCustomizationFillLists(Me, Me.clbVisualCustomizationMainButtons, Me.clbVisualCustomizationThumbsButtons, Me.clbVisualCustomizationDocumentButtons)


            WorkSetRefreshList()

            For Each Page As Object In TabConfigWorksetConfig.TabPages
                Dim PageName = Page.name
                If PageName = "WorksetWebServiceValidation" _
                OrElse PageName = "WorkSetOutputWebservice" _
                OrElse PageName = "WorkSetOutputGdrive" _
                OrElse PageName = "WorkSetStampFields" _
                OrElse PageName = "WorkSetMobileFlow" _
                OrElse PageName = "WorkSetDigitalSignature" _
                OrElse PageName = "WorksetMLRecognition" _
                OrElse PageName = "WorkSetOutputElvenixCloud" Then

                    ' The list is wrapped in pipes so only whole tokens match. For
                    ' "WorkSetMobileFlow|Capture.XLSX" the search text becomes
                    ' "|WorkSetMobileFlow|Capture.XLSX|". "|WorkSetMobileFlow|" is found, so that
                    ' page stays, while "|WorkSetStampFields|" returns 0 and that page is removed.
                    ' In the same way "|Capture.XLS|" does not match inside "|Capture.XLSX|".
                    If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|" & Page.name & "|") = 0 Then
                        TabConfigWorksetConfig.TabPages.Remove(Page)
                    End If

                ElseIf PageName = "WorkSetService" Then
                    ' The service tab is kept only when server mode is enabled for these
                    ' credentials.
                    If Not oUserCredentials.IsServerModeEnabled Then
                        TabConfigWorksetConfig.TabPages.Remove(Page)
                    End If
                ElseIf PageName = "WorkdSetInputFTP" Then
                    ' The executable path is treated as a directory, so its parent is the folder
                    ' holding the exe. The FTP input tab is kept only if WinSCP.exe sits there.
                    Dim winScpPath = String.Concat(My.Computer.FileSystem.GetDirectoryInfo(Application.ExecutablePath).Parent.FullName, "\WinSCP.exe")
                    Dim bWinScpExists = My.Computer.FileSystem.FileExists(winScpPath)
                    If bWinScpExists = False Then
                        TabConfigWorksetConfig.TabPages.Remove(Page)
                    End If
                End If


                ' The late-bound call on Object turns on scrolling for every page that survives
                ' the checks above.
                Page.AutoScroll = True

            Next
            ThImgOps.ThGdip.SetComboCaptureStrategies(cmbConfigureDataExtractionOCRMode, True, True, True)

            ' Each extra input extension is offered only when its matching Capture token is in the
            ' startup list.
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.MSG|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".MSG")
            End If
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.DOC|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".DOC")
            End If
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.XLS|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".XLS")
            End If
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.XLSX|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".XLSX")
            End If
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.EML|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".EML")
            End If
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.TXT|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".TXT")
            End If
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.CSV|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".CSV")
            End If
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.XML|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".XML")
            End If
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|Capture.ZIP|") > 0 Then
                clbInputAcceptedFiles.Items.Add(".ZIP")
            End If

            ' Without the per-page multithreading token, recognition is pinned to one thread and
            ' the control is locked.
            If InStr("|" & initialConfig.GeneralStartupConfigs & "|", "|EnableMultiThreadingRecoPerPage|") = 0 Then
                Me.nupRecognitionThreads.Value = 1
                Me.nupRecognitionThreads.Enabled = False
            End If

            ' This runs after the removals, so the tab picker lists only the surviving pages.
            For Each Tab As Object In TabConfigWorksetConfig.TabPages
                cmbWorksetConfigTabs.Items.Add(Tab.text)
            Next

            txtDocCurrent.Anchor = AnchorStyles.None
            txtDocsTotal.Anchor = AnchorStyles.None

            For Each x As Object In tsScanDocuments.Controls
                x.anchor = AnchorStyles.None
            Next

            StatusBatchPages.Text = ""
            StatusBatchPages.Anchor = AnchorStyles.None
            cmbWorksetConfigTabs.Anchor = AnchorStyles.None


            Try
                ' Pending batches are released on a task while the status monitor runs on its own
                ' thread. IsBackground keeps that thread from holding the process open at exit.
                Dim WorkerThread As New Task(AddressOf ReleasePendingBatches)
                WorkerThread.Start()

                trdAsyncBatchProcessing = New Thread(AddressOf RunStatusMonitor)
                trdAsyncBatchProcessing.IsBackground = True
                trdAsyncBatchProcessing.Start()


            Catch ex As Exception

            End Try



            ' The first workset is selected and applied. The two handlers are then called directly
            ' so the document counters match it.
            If cmbWorkSet.Items.Count > 0 Then
                cmbWorkSet.Text = cmbWorkSet.Items(0)
                WorksetConfigurationApply(optInitResultDescError)

                OnDocsTotalResized(txtDocsTotal, Nothing)
                OnDocCurrentValidated(txtDocCurrent, Nothing)
            End If

            LastLayoutIDApplied = "NONE"
            Dralanex_VisualCustomization("", Me)

            lblStatus.Text = ckLocalizations.ObdeRoStartLoadingWorkbenches
            lblStatus.Refresh()

            If Environment.ProcessorCount = 1 Then
                nupSaveAsPDFTextLayerThreads.Maximum = 1
            Else
                ' One core is left free. With 8 processors the maximum is 7, and with 1 processor
                ' it stays at 1 rather than dropping to 0.
                nupSaveAsPDFTextLayerThreads.Maximum = Environment.ProcessorCount - 1
            End If

#End Region

            lblStatus.Text = ckLocalizations.StartStateLoadScanners
            lblStatus.Refresh()
            ' Scanner discovery comes last and reports into the same error description variable.
            Scanning_GetScannerList(optInitResultDescError)

            ThImgOps.ThGdip.UiCommonTabIndexForm(Me)

        Catch ex As Exception
            ' Any exception from the steps above is shown with an "ObdeRo.Startup:" prefix. The
            ' Finally block then resizes the controls and resumes layout either way.
            MessageBox.Show(Me, "ObdeRo.Startup:" & ex.Message)
        Finally
            ResizeControls()
            Me.ResumeLayout()
        End Try


    End Sub

#End Region

End Class
