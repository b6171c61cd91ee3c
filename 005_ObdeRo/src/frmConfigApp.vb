' Builds the application settings dialog and its three command buttons. The constructor styles the
' form from the visual template and loads the config tree, templates and stored settings. It then
' narrows the UI by license type and by pipe-delimited startup flags, removing tabs or hiding
' controls, and fills the OCR engine, workbench and cloud server lists. Apply disposes the form
' only when ConfigSave succeeds, and Cancel just disposes it. Option Compare Text makes each =
' string comparison here, such as license types and tab names, ignore case.
Option Compare Text

Imports DralanexConfigDB
Imports DraviVo
Imports System.Runtime.InteropServices

Imports MelnoRo
Imports MelnoRo.Localizations
Imports DralanexDB
Imports DralanexDB.Security
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net.Mail

Imports DralanexCloud
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ListView
Imports System.Net.WebRequestMethods
Imports File = System.IO.File

Imports System.Threading.Thread
Imports Microsoft.SharePoint.Client

Partial Public Class frmConfigApp
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmbGeneralLog2Thuban As ComboBox
    Friend WithEvents ColumnHeaderAPICli5 As ColumnHeader
    Friend WithEvents Label71 As Label
    Friend WithEvents Label74 As Label
    Friend WithEvents cmbAmazonDefaultSecFile As ComboBox
    Friend WithEvents cmbWebScanAPiConnectionStr As ComboBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents Label90 As Label
    Friend WithEvents btnAuthenticateThubanCheckConnection As Button
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents txtAuthenticateThubanPass As TextBox
    Friend WithEvents txtAuthenticateThubanUser As TextBox
    Friend WithEvents chkAuthenticateThubanLogin As CheckBox
    Friend WithEvents chkAuthenticateThubanrRememberLogin As CheckBox
    Friend WithEvents Label93 As Label
    Friend WithEvents Label92 As Label
    Friend WithEvents nupAmazonLimit As NumericUpDown
    Friend WithEvents nupOpenAILimit As NumericUpDown
    Friend WithEvents Label91 As Label
    Friend WithEvents cmbOpenAIDefaultSecFile As ComboBox
    Friend WithEvents Label94 As Label
    Friend WithEvents Label95 As Label
    Friend WithEvents nupAmazonCache As NumericUpDown
    Friend WithEvents nupOpenAICache As NumericUpDown
    Friend WithEvents btnSecFiles As Button

    Public bShowDemosDownload As Boolean = False
    Public oMainDesk As ObdeRo
    Public WithEvents oDralanexCloudListView As ListView
    Public bDralanexCloudListViewDrawing As Boolean = False
    ''' <summary>
    ''' Created at field initialization, so its VisualCustomizationTemplate is already available
    ''' when the constructor's first styling call runs.
    ''' </summary>
    Dim oDralanexConfig As New DraviVo.ThDralanexConfig
    Dim oDralanexConfigVisualTemplate As New DraviVo.ThDralanexConfigVisualTemplate
    Private _sPendingApiSecretHash As String = ""

    Public Sub New(ByVal oMainDeskToConfig As ObdeRo)

        ' Llamada necesaria para el diseñador.
        Me.InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Try

            Dim sTmpMsg As String = ""
            Dim sTmpFolder As String
            Dim bShowAdvanceChars As Boolean

            ' Fills the template object from the configured template name; the next line applies
            ' that template to this form's controls before any settings are loaded into them.
            DraviVo.ThImgOps.ThGdip.DralanexVisualCustomizationGet(oDralanexConfigVisualTemplate, oDralanexConfig.VisualCustomizationTemplate)
            DraviVo.ThImgOps.ThGdip.DralanexVisualCustomizationStylingFromTemplate("", Me, oDralanexConfigVisualTemplate, sTmpMsg)

            If Not Me.ConfigTreeRefresh(sTmpMsg) Then
                ShowMsg(sTmpMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
            End If
            If Not ConfigTemplateRefresh(sTmpMsg) Then
                ShowMsg(sTmpMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
            End If

            ObdeRo.Dralanex_VisualCustomizationFillLists(oMainDeskToConfig, Me.clbVisualCustomizationMainButtons, Me.clbVisualCustomizationThumbsButtons, Me.clbVisualCustomizationDocumentButtons)

            oMainDesk = oMainDeskToConfig
            ' oMainDesk is assigned just before this call. If loading fails, Apply is disabled, so
            ' the user can only cancel or close the app.
            If Not Me.ConfigGet(sTmpMsg) Then
                ShowMsg(sTmpMsg, MessageBoxButtons.OK, "Dralanex Software", 1)
                Me.btnApply.Enabled = False
            End If

            bShowAdvanceChars = True

            Try
                ' Runs after ConfigGet, so the forced values below overwrite whatever was loaded.
                ' COMMUNITY and FREE also lose the configuration tab through bShowAdvanceChars,
                ' while ONLINE only locks the cloud fields. If the credential throws, the error is
                ' tracked and bShowAdvanceChars stays True.
                If DraviVo.ThImgOps.ThGdip.oUserCredential.GetAplicType = "COMMUNITY" OrElse DraviVo.ThImgOps.ThGdip.oUserCredential.GetAplicType = "FREE" Then
                    Me.chkCloudReportsActivate.Checked = True
                    Me.chkCloudReportsActivate.Enabled = False
                    Me.cmbGeneralLog2Thuban.Text = "3-Cloud"
                    Me.cmbGeneralLog2Thuban.Enabled = False
                    Me.cmbAuthenticationMode.Text = "None"
                    Me.cmbAuthenticationMode.Enabled = False
                    bShowAdvanceChars = False

                ElseIf DraviVo.ThImgOps.ThGdip.oUserCredential.GetAplicType = "ONLINE" Then
                    Me.chkCloudReportsActivate.Checked = True
                    Me.chkCloudReportsActivate.Enabled = False
                    Me.cmbGeneralLog2Thuban.Text = "3-Cloud"
                    Me.cmbGeneralLog2Thuban.Enabled = False

                End If
            Catch ex As Exception
                Functions.ckConfig.TrackEx(ex)
            End Try

            If Me.cmbVisualCustomizationTemplateName.Text <> "" Then
                If Not ConfigTemplateGet(Me.cmbVisualCustomizationTemplateName.Text, sTmpMsg) Then
                    ShowMsg(sTmpMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                End If
            End If

            ' The engine list is rebuilt from the program folder on every open rather than kept
            ' from earlier runs.
            Me.cmbOCREngine.Items.Clear()
            Dim sFolders As String() = System.IO.Directory.GetDirectories(Functions.ckConfig.DralanexPathExeGet)
            For Each sTmpFolder In sFolders
                ' The match ignores case, so a folder named "\Tesseract-OCR" is also listed.
                ' Only direct subfolders of the program
                ' folder are checked.
                If sTmpFolder.ToString.IndexOf(IO.Path.DirectorySeparatorChar & "tesseract-ocr", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' IndexOf matches the name anywhere in the path, so a folder such as
                    ' "tesseract-ocr5" is listed too. Each entry is stored with a trailing
                    ' separator.
                    Me.cmbOCREngine.Items.Add(sTmpFolder & IO.Path.DirectorySeparatorChar)
                End If
            Next

            With Me.TabConfigApp
                Dim sTmpTabName As String
                For Each tab As TabPage In .TabPages
                    sTmpTabName = tab.Name
                    ' Each tab is tested by its Name. Visual customization and cloud reports are
                    ' kept only when their flag, wrapped in pipes, appears in
                    ' GeneralStartupConfigs; the web cam tab is always removed.
                    If sTmpTabName = "TabWebCam" Then
                        .TabPages.Remove(tab)
                    ElseIf sTmpTabName = "TabVisualCustomization" Then
                        If Not oCaptikaConfig.GeneralStartupConfigs.Contains("|TabVisualCustomization|") Then
                            .TabPages.Remove(tab)
                        End If
                    ElseIf sTmpTabName = "TabConfiguration" Then
                        If Not bShowAdvanceChars Then
                            .TabPages.Remove(tab)
                        Else
                            ' Only reached when the configuration tab stays; the cloud option
                            ' shows only if the AllowCloudConfigurations general setting exists.
                            Me.rbConfigEngineCaptikaCloud.Visible = Functions.ckConfig.ConfigGeneralSettingsExists("AllowCloudConfigurations")

                        End If
                    ElseIf sTmpTabName = "TabCloudReports" Then
                        If Not oCaptikaConfig.GeneralStartupConfigs.Contains("|TabCloudReports|") Then
                            .TabPages.Remove(tab)
                        End If
                    ElseIf sTmpTabName = "TabWebScan" Then
                        ' The web scan tab itself stays; only its API group depends on the
                        ' WebScanAPI flag.
                        Me.gbWebScanAPI.Visible = oCaptikaConfig.GeneralStartupConfigs.Contains("|WebScanAPI|")

                    End If
                Next

            End With
            sTmpFolder = Functions.ckConfig.RootPathGet & "Workbenches"
            Me.cmbVisualCustomizationWellcomeWorkbench.Items.Clear()
            For Each sWorkbenchFile As String In My.Computer.FileSystem.GetFiles(sTmpFolder)
                If UCase(My.Computer.FileSystem.GetFileInfo(sWorkbenchFile).Extension) = ".XML" Then
                    ' The extension text is removed from the file name, so "Inbox.XML" is listed
                    ' as "Inbox". Files with other extensions are skipped.
                    Me.cmbVisualCustomizationWellcomeWorkbench.Items.Add(Replace(My.Computer.FileSystem.GetFileInfo(sWorkbenchFile).Name, My.Computer.FileSystem.GetFileInfo(sWorkbenchFile).Extension, ""))
                End If
            Next

            ' The thread label and counter share one flag, so they are shown or hidden together.
            Me.lblServiceThreads.Visible = oCaptikaConfig.GeneralStartupConfigs.Contains("|WorkSetServiceAllowMultiThread|")
            Me.nupServiceThreads.Visible = oCaptikaConfig.GeneralStartupConfigs.Contains("|WorkSetServiceAllowMultiThread|")

            Try
                Me.lblLicenseType.Text = DraviVo.ThImgOps.ThGdip.oUserCredential.GetAplicType
                Me.lblLicenseCustomer.Text = DraviVo.ThImgOps.ThGdip.oUserCredential.GetAppLic2
                ' A positive remaining-image count is shown in the label; zero or a negative count
                ' leaves it blank.
                If DraviVo.ThImgOps.ThGdip.oUserCredential.GetMaxImagesPerBatch > 0 Then
                    Me.lblLicencesLimit.Text = "Quedan " & DraviVo.ThImgOps.ThGdip.oUserCredential.GetMaxImagesPerBatch & " imagenes por procesar"
                Else
                    Me.lblLicencesLimit.Text = ""
                End If

            Catch ex As Exception
                Functions.ckConfig.TrackEx(ex)
                Me.lblLicenseType.Text = ""
                Me.lblLicenseCustomer.Text = ""
            End Try


            Me.cmbConfigEngineCaptikaCloudServerFilter.Items.Add("Cloud")
            Me.cmbConfigEngineCaptikaCloudServerFilter.Items.Add("CloudDemos")
            ' Reads the mode after the license override, so COMMUNITY and FREE licenses, which
            ' were forced to "None", never get the Thuban entry.
            If Me.cmbAuthenticationMode.Text = "Thuban" Then
                Me.cmbConfigEngineCaptikaCloudServerFilter.Items.Add("Thuban")
            End If
            ' An empty stored server falls back to "Cloud", one of the entries always added above.
            If oCaptikaConfig.ConfigurationEngineDralanexCloudServer <> "" Then
                Me.cmbConfigEngineCaptikaCloudServerFilter.Text = oCaptikaConfig.ConfigurationEngineDralanexCloudServer
            Else
                Me.cmbConfigEngineCaptikaCloudServerFilter.Text = "Cloud"
            End If
            ' Runs after all tab removals and visibility changes, so the tab order covers only the
            ' controls that remain.
            DraviVo.ThImgOps.ThGdip.UiCommonTabIndexForm(Me)

            Try
                ' Has its own handler, so a failure here is tracked without any effect on the
                ' setup already done. Any exception escaping earlier steps goes to the outer catch
                ' instead and skips all later steps, though the form is still created.
                Me.UpdateSecFilesFields()
            Catch ex As Exception
                Functions.ckConfig.TrackEx(ex)
            End Try


        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex)
        End Try

    End Sub

    ''' <summary>
    ''' After a Yes answer, End stops the whole process at once, not just this form, and nothing is
    ''' saved.
    ''' </summary>
    Private Sub ConfirmCloseApp(sender As Object, e As EventArgs) Handles btnCaptikaClose.Click
        If ShowMsg(ckLocalizations.CaptikaCloseApp, MessageBoxButtons.YesNo, "Dralanex Software", 0) = DialogResult.Yes Then
            End
        End If
    End Sub

    Private Sub SaveConfigAndClose(sender As Object, e As EventArgs) Handles btnApply.Click
        Dim sMsg As String = ""
        ' On failure the message from ConfigSave is shown and the form stays open with its edits,
        ' so the user can correct them and apply again.
        If Not Me.ConfigSave(sMsg) Then
            ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 1)
        Else
            Me.Dispose()
        End If

    End Sub

    Private Sub CloseForm(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Dispose()
    End Sub

End Class
