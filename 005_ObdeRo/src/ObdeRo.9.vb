' Drives the main form's background-facing features: it shows worker status, routes scanned pages
' and scan-end requests onto the UI thread, and manages workset definitions (an XML file plus a
' same-named folder) and their configuration editor. Worker and scanner callbacks reach the form
' from other threads, so each one is posted through BeginInvoke or Invoke before any control is
' touched. Creating, cloning and importing all refuse a name whose XML already exists, and
' creating and importing first check the per-user workset limit. Option Compare Text makes every
' string "=" and Select Case here case-insensitive, so "idle", ".tif" or differently cased file
' names still match.
Option Compare Text

Imports System.IO
Imports System.Net.Mail
Imports System.Xml
Imports SkiaSharp
Imports MelnoRo
Imports ObdeRo.ckINI
Imports DraviVo
Imports DraviVo.ThImgOps
Imports ObdeRo.Ghostscript.NET
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

Partial Public Class ObdeRo
    Inherits Form

#Region "Source: Desktop.Other.vb"

    ''' <summary>
    ''' Callable from any thread: it queues ShowWorksetStatus on the form's thread and returns at
    ''' once without waiting for the labels to update.
    ''' </summary>
    Private Sub PostWorksetStatus(ByVal worker As String, ByVal state As String, ByVal message As String)
        Try
            Dim oDelegate = New AsyncWorksetProcessingCallBack(AddressOf ShowWorksetStatus)
            Me.BeginInvoke(oDelegate, New Object() {worker, state, message})
        Catch ex As Exception
            ShowMsg("DralanexDekstop.AsyncWorksetProcessingStop: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Both service buttons are disabled first, and then at most one is re-enabled according to the
    ''' state, so Start and Stop are never enabled together.
    ''' </summary>
    Private Sub ShowWorksetStatus(ByVal worker As String, ByVal state As String, ByVal message As String)
        ' Unset locals keep their defaults: "Stopping" and "Stopped" clear the status image
        ' (Nothing), and an unknown state gets an empty color.
        Dim statusColor As Color
        Dim statusImage As Image
        Try
            btnServiceStop.Enabled = False
            btnServiceStart.Enabled = False
            Select Case state
                Case "Idle", "Queuing"
                    statusColor = Color.Transparent
                    statusImage = My.Resources.Resources.Boton_publicar_lote
                    btnServiceStop.Enabled = True
                Case "Processing", "Working"
                    statusColor = Color.LightSeaGreen
                    statusImage = My.Resources.Resources.Boton_importar_filesystem
                    btnServiceStop.Enabled = True
                Case "Stopping"
                    statusColor = Color.IndianRed
                ' An empty state is reported as "Stopped", so the label never shows blank text.
                Case "Stopped", ""
                    state = "Stopped"
                    statusColor = Color.PaleVioletRed
                    btnServiceStart.Enabled = True
                Case Else
                    statusImage = My.Resources.Resources.Boton_ayuda
            End Select

            lblServiceStatus.Text = state
            lblServiceStatus.BackColor = statusColor
            ' Worker prefix is optional: worker "W1", state "Idle", message "ok" gives "[W1] Idle.
            ' ok"; with an empty worker it gives "Idle. ok".
            lblServiceStatusMsg.Text = IIf(worker <> "", "[" & worker & "] ", "") & state & ". " & message
            lblServiceStatusMsg.BackColor = statusColor
            StatusReleaserState.Text = IIf(worker <> "", "[" & worker & "] ", "") & state & ". " & message
            StatusReleaserState.BackColor = statusColor
            StatusReleaserState.Image = statusImage
        Catch ex As Exception
            ShowMsg("DralanexDekstop.AsyncWorksetProcessingStop: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

#End Region

#Region "Source: Desktop.Scanning.vb"

    ''' <summary>
    ''' Raised by the TWAIN wrapper for each page, so it may run off the UI thread; null bitmaps are
    ''' logged and dropped.
    ''' </summary>
    Private Sub DispatchScannedPage(ByVal bm As Bitmap, ByVal bIsNewScanJob As Boolean) Handles oThTwain.TwainPageScanned
        Try
            If bm Is Nothing Then
                Functions.ckConfig.TrackLog("ckDesktop", 1, "ThreadTaskScanPage null bitmap, skipping")
                Return
            End If
            ' There are three routes. An active scan queue takes the page directly. A forced
            ' Invoke blocks the scanner thread until Scanning_PageScanned finishes. Otherwise
            ' BeginInvoke lets scanning continue while the page waits in the UI message queue.
            If _scanQueueActive Then
                _scanQueue.ReceivePage(bm, bIsNewScanJob)
            ElseIf _scanForceInvoke Then
                Dim d As New AsyncScanning_PageScannedCallback(AddressOf Scanning_PageScanned)
                Me.Invoke(d, New Object() {bm, bIsNewScanJob})
            Else
                Dim d As New AsyncScanning_PageScannedCallback(AddressOf Scanning_PageScanned)
                Me.BeginInvoke(d, New Object() {bm, bIsNewScanJob})
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackLog("ckDesktop", 1, $"ThreadTaskScanPage: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Posts Scanning_End to the UI thread without waiting for it. The inner handler logs failures
    ''' that occur when the posted call runs, and the outer one logs failures while posting.
    ''' </summary>
    Private Sub RequestScanEnd()
        Try
            Me.BeginInvoke(Sub()
                               Try
                                   Scanning_End()
                               Catch ex As Exception
                                   Functions.ckConfig.TrackLog("ckDesktop", 1, $"ThreadTaskScanClose.Scanning_End err: {ex.Message}")
                               End Try
                           End Sub)
        Catch ex As Exception
            Functions.ckConfig.TrackLog("ckDesktop", 1, $"ThreadTaskScanClose.Outer err: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "Source: Desktop.WorkSetConfig.vb"

    ''' <summary>
    ''' Mirrors the selected tab's caption into the tab combo, and assigns only when they differ.
    ''' Exceptions such as no tab being selected are silently ignored.
    ''' </summary>
    Private Sub SyncConfigTabText(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabConfigWorksetConfig.SelectedIndexChanged
        Try
            If cmbWorksetConfigTabs.Text = TabConfigWorksetConfig.SelectedTab.Text Then

            Else
                cmbWorksetConfigTabs.Text = TabConfigWorksetConfig.SelectedTab.Text
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saving requires a selected workset and a passing validation. A change comment is requested
    ''' only when versioning is checked. The configuration is written first and then applied.
    ''' </summary>
    Private Sub SaveWorkset(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWorkSetSave.Click
        Dim applyMessage As String = Nothing
        If cmbWorkSet.Text <> "" Then
            Dim changeComment As String = ""
            If WorkSetConfigurationValidate() Then
                If chkWorkstepVersioning.Checked Then
                    changeComment = InputBox(MelnoRo.Localizations.ckLocalizations.Workbench_SaveRequestComments)
                End If
                WorksetConfigurationSave(changeComment)
                WorksetConfigurationApply(applyMessage)
            End If
        End If
    End Sub

    Private Sub DeleteWorkset(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWorkSetDelete.Click
        WorksetConfigurationDelete()
    End Sub

    ''' <summary>
    ''' Re-prompts until the name is unused. Cancelling, entering an empty or file-system-invalid
    ''' name, or reaching the limit ends the command without creating anything.
    ''' </summary>
    Private Sub CreateWorkset(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWorkSetNew.Click
        Dim cancelled As Boolean
        Dim worksetName As String
        Do
            ' A limit of 0 or less means unlimited. With a limit of 5 and 5 listed worksets, 5 <
            ' 6, so creation is refused.
            If (oUserCredentials.GetMaxWorksets() > 0 AndAlso oUserCredentials.GetMaxWorksets() < (cmbWorkSet.Items.Count + 1)) Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.LWorksetLimitCrossed, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If

            worksetName = Functions.ckConfig.UiShowPrompt(MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText28, "Dralanex Software", cancelled)
            If cancelled OrElse worksetName = "" Then Exit Sub
            If Not ThGdip.DataValidateTextForFileSystem(worksetName) Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.ValidationText09, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If
            If worksetName = "" Then Exit Sub

            ' Existence is judged by the XML definition under the thumbnails working path, not by
            ' the folder.
            If My.Computer.FileSystem.FileExists(oThThumbs.WorkingPath & worksetName & ".xml") Then
                ShowMsg($"{MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText29}{worksetName} {MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText7}", MessageBoxButtons.OK, "Dralanex Software", 0)
            Else
                Exit Do
            End If
        Loop

        ' Create Directories
        If Not My.Computer.FileSystem.DirectoryExists(oThThumbs.WorkingPath & worksetName) Then
            My.Computer.FileSystem.CreateDirectory(oThThumbs.WorkingPath & worksetName)
            ' Re-checks after CreateDirectory, so a folder that still cannot be found aborts
            ' before the name is added to the list.
            If Not My.Computer.FileSystem.DirectoryExists(oThThumbs.WorkingPath & worksetName) Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText30, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If
        End If
        ' Create Directories ()

        cmbWorkSet.Items.Add(worksetName)
        cmbWorkSet.Text = worksetName

        ' The config panel is shown only once, and the thumbnail view is shifted right by the
        ' panel width before layout is recalculated.
        If Not PanelWorkSetConfig.Visible Then
            PanelWorkSetConfig.Show()
            oThThumbs.Left = PanelWorkSetConfig.Width
            ResizeControls()
        End If

        Try
            Dim itemIndex As Integer = 0
            ' A new workset starts by accepting only TIF and PDF input, and every other listed
            ' extension is unchecked.
            For itemIndex = 0 To clbInputAcceptedFiles.Items.Count - 1
                Dim itemText As String = clbInputAcceptedFiles.Items(itemIndex).ToString()
                If (itemText = ".TIF" OrElse itemText = ".PDF") Then
                    clbInputAcceptedFiles.SetItemChecked(itemIndex, True)
                Else
                    clbInputAcceptedFiles.SetItemChecked(itemIndex, False)
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cloning copies the selected workset's XML under a new name, creates its Batches folder, and
    ''' copies its ImageTemplates folder with overwrite on. The list is then refreshed and the clone
    ''' selected.
    ''' </summary>
    Private Sub CloneWorkset(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWorksetClone.Click
        Dim newName As String

        Try
            Dim cancelled As Boolean
            If cmbWorkSet.Text = "" Then Exit Sub
            newName = Functions.ckConfig.UiShowPrompt(MelnoRo.Localizations.ckLocalizations.ThConfigurationNewCloneWorksetName & cmbWorkSet.Text, "Dralanex Software", cancelled)
            If cancelled OrElse newName = "" Then Exit Sub

            If Not ThGdip.DataValidateTextForFileSystem(newName) Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.ValidationText09, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If

            ' Clone paths are built from RootPath and "Batches\", unlike CreateWorkset, which
            ' checks oThThumbs.WorkingPath.
            If My.Computer.FileSystem.FileExists(RootPath & "Batches\" & newName & ".xml") Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.ThConfigurationNewCloneWorksetExists, MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If
            My.Computer.FileSystem.CopyFile(RootPath & "Batches\" & cmbWorkSet.Text & ".xml", RootPath & "Batches\" & newName & ".xml")

            If Not My.Computer.FileSystem.DirectoryExists(RootPath & "Batches\" & newName) Then
                My.Computer.FileSystem.CreateDirectory(RootPath & "Batches\" & newName)
            End If

            If My.Computer.FileSystem.DirectoryExists(RootPath & "ImageTemplates\" & cmbWorkSet.Text) Then
                My.Computer.FileSystem.CopyDirectory(RootPath & "ImageTemplates\" & cmbWorkSet.Text, RootPath & "ImageTemplates\" & newName, True)
            End If
            WorkSetRefreshList()

            cmbWorkSet.Text = newName

        Catch ex As Exception
            ShowMsg("Se han producido erroes intentando clonar la configuracion del paso de trabajo" & vbCrLf & "Error: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try

    End Sub

    ''' <summary>
    ''' Imports an external XML definition under its own file name. It uses the same workset limit
    ''' as CreateWorkset and refuses a name that already exists in Batches.
    ''' </summary>
    Private Sub ImportWorkset(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWorkSetImportXML.Click
        Try

            If (oUserCredentials.GetMaxWorksets() > 0 AndAlso oUserCredentials.GetMaxWorksets() < (cmbWorkSet.Items.Count + 1)) Then
                ShowMsg("Límite de trabajos alcanzado máximo. No es posible configurar más trabajos", MessageBoxButtons.OK, "Dralanex Software", 0)
                Exit Sub
            End If

            Dim fileName As String
            Dim dialog As New OpenFileDialog()
            dialog.Filter = "Cursor Files|*.xml"
            dialog.Title = "Select a XML File"
            If dialog.ShowDialog(Me) = DialogResult.OK Then

                Try
                    fileName = Path.GetFileName(dialog.FileName)
                    If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet() & "Batches\" & fileName) Then
                        ShowMsg("TRABAJO NO IMPORTADO!" & vbCrLf & "El trabajo " & fileName & " ya existe!", MessageBoxButtons.OK, "Dralanex Software", 0)
                        Exit Sub
                    End If
                    My.Computer.FileSystem.CopyFile(dialog.FileName, Functions.ckConfig.RootPathGet() & "Batches\" & fileName)

                    ' The companion folder takes the file name without its extension, matching the
                    ' name-plus-".xml" pairing used elsewhere.
                    fileName = Path.GetFileNameWithoutExtension(dialog.FileName)
                    My.Computer.FileSystem.CreateDirectory(Functions.ckConfig.RootPathGet() & "Batches\" & fileName)
                    WorkSetRefreshList()
                Catch ex As Exception
                    ' Copy or folder errors are only written to the console, with no message to
                    ' the user.
                    Console.WriteLine(ex.Message)
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Selects the tab whose caption equals the combo text. If several match, the last one wins,
    ''' and if none match, the selection is unchanged.
    ''' </summary>
    Private Sub SelectMatchingConfigTab(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbWorksetConfigTabs.SelectedIndexChanged
        For Each tb In TabConfigWorksetConfig.TabPages
            If cmbWorksetConfigTabs.Text = tb.Text Then
                TabConfigWorksetConfig.SelectedTab = tb
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets the editor controls. filterByName is passed down to WorksetConfigurationClearObj.
    ''' "_Field" keeps the PDF metadata field list, and only an empty filter also restores the full
    ''' set of defaults below.
    ''' </summary>
    Function WorksetConfigurationClear(Optional ByVal filterByName As String = "") As Object

        Try
            If filterByName <> "_Field" Then
                clb_SaveAsPDF_MetaDataFields.Items.Clear()
            End If

            ' Walks each tab page's controls and descends one level into plain Panel controls. The
            ' check uses the exact type name, so subclasses of Panel are cleared as single
            ' objects.
            For Each ct As Object In TabConfigWorksetConfig.Controls
                If Not ct Is Nothing Then
                    For Each CurrentObject As Object In ct.Controls
                        If CurrentObject.GetType().FullName = "System.Windows.Forms.Panel" Then
                            For Each [cobj] As Object In CurrentObject.controls
                                WorksetConfigurationClearObj([cobj], filterByName)
                            Next
                        Else
                            WorksetConfigurationClearObj(CurrentObject, filterByName)
                        End If
                    Next
                End If
            Next
            ' Barcode field checks are cleared whatever the filter.
            For Each itm In clb_FieldBarcode.CheckedIndices()
                clb_FieldBarcode.SetItemChecked(itm, False)
            Next

            If filterByName = "" Then
                ' Colors
                colorFrame.BackColor = Color.WhiteSmoke
                colorFrameLabel.BackColor = Color.LightGray

                colorFrameAlternative.BackColor = Color.Khaki
                colorFrameAlternativeLabel.BackColor = Color.BurlyWood

                colorFrameSelected.BackColor = Color.RoyalBlue
                colorFrameSelectedLabel.BackColor = Color.DodgerBlue
                ' Colors ()

                ' Input
                For Each itm In clbInputAcceptedFiles.CheckedIndices()
                    clbInputAcceptedFiles.SetItemChecked(itm, False)
                Next
                chkInputCutEachDocument.Checked = True

                ' Visual Customization Buttons
                For Each itm In clbVisualCustomizationMainButtons.CheckedIndices()
                    clbVisualCustomizationMainButtons.SetItemChecked(itm, False)
                Next
                For Each itm In clbVisualCustomizationThumbsButtons.CheckedIndices()
                    clbVisualCustomizationThumbsButtons.SetItemChecked(itm, False)
                Next
                For Each itm In clbVisualCustomizationDocumentButtons.CheckedIndices()
                    clbVisualCustomizationDocumentButtons.SetItemChecked(itm, False)
                Next
                ' Visual Customization Buttons ()

                cmbInputPDFRenderizationFormat.Text = "PDFIUM,SMART|PNG150"
                txtCodeScript.Text = ""
                cmbValidateQAStage.Text = ""
                ' Output
                chk_OutputReformat.Checked = False
                nup_OutputResolutionX.Value = 200
                nup_OutputResolutionY.Value = 200
                cmb_OutputCompressionType.Text = "CompressionNone"
                nupOutputCompressionTolerance.Value = 0
                ' Output ()

                ' SaveAs
                rb_SaveAsPDF.Checked = True
                ' SaveAs ()

                ' Scan
                chkInputScanShowScannerSelector.Checked = True
                chkInputScanShowUI.Checked = True
                rbInputScanDefault.Checked = True
                txt_Thuban_Class.Items.Clear()
                btnThubanFieldsCreate.Visible = False
                cmbValidateQAStage.Text = ""
                ' Scan ()

                ' Coordinates
                txt_FrameX.Value = 3
                txt_FrameY.Value = 2
                ' Coordinates ()

                ' ViewCustom
                chkViewAllowCustomPreviewDoc.Checked = True
                chkViewAllowCustomFieldView.Checked = True
                cmbViewCustomPreviewDoc.Text = "ShowDocumentRight"
                cmbViewCustomFieldView.Text = "FieldPanelRight"
                ' ViewCustom ()

                ' ServiceDefs
                cmbServiceRunRestrictions.Text = ""
                nupRecognitionThreads.Value = 1
                nupServiceReprocessTimer.Value = 43200
                cmb_InputCompressionType.Text = "CompressionBest"
                rtEmailInputAcceptedFormats.Text = "|PDF|TIF|"
                ' Hides the panels, resets the change state through
                ' WorksetConfigurationFieldChanged(False), and empties mWorksetUnreadSecrets, so a
                ' cleared editor keeps nothing from the previous workset.
                PanelHideAll()
                WorksetConfigurationFieldChanged(False)
                mWorksetUnreadSecrets.Clear()

            End If
        Catch ex As Exception
            ShowMsg("WorksetConfigurationClear: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Function

#End Region

End Class
