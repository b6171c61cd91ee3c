' Validates, applies and deletes workset settings held in this form's controls. Validation checks
' the controls in a fixed order and stops at the first problem, showing a message and sometimes
' switching to the tab that holds the control. Applying pushes the settings into oThThumbs: it
' saves or starts a batch, closes the open document, then sets visual customization, view modes,
' release instructions, page separation, the frame grid, blank-page criteria and toolbar
' visibility. It suspends oThStats preference updates until it returns. Deleting asks for
' confirmation, removes the workset's folder and XML file, and refreshes the list. Option Compare
' Text makes every "=" and Select Case string match below case-insensitive.
Option Compare Text

Imports DraviVo.SystemFunctions
Imports App.Host.DllWinApi
Imports DraviVo
Imports System.Environment

Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns True only when every check passes. Each failed check shows its own message and
    ''' returns False at once, so only the first problem is reported. Any exception is caught, shown
    ''' as a generic message and also gives False.
    ''' </summary>
    Public Function WorkSetConfigurationValidate() As Boolean
        Dim errMsg As String = ""
        Try
            ' A page count is required only when per-page separation is on. It is not checked to
            ' be numeric here; when applying, Val turns non-numeric or non-positive text into 0,
            ' meaning no separation.
            If chk_SeparatePerPages.Checked Then
                If txt_SeparatePerPage.Text = "" Then
                    ShowMsg(MelnoRo.Localizations.ckLocalizations.ValidationText02)
                    txt_SeparatePerPage.Focus()
                    Return False
                End If
            End If
            ' At least one output format must be chosen. The radio button's Parent is given to
            ' SelectedTab, so the user lands on the page that holds the format options.
            If Not rb_SaveAsPDF.Checked AndAlso Not rb_SaveAsPDFTextLayer.Checked AndAlso Not rb_SaveAsTIF.Checked Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.ValidationText03)
                TabConfigWorksetConfig.SelectedTab = rb_SaveAsPDF.Parent
                Return False
            End If
            ' At least one of the eight release targets must be checked before the checks specific
            ' to each target run.
            If Not cb_ReleaseFileSystem.Checked AndAlso Not chk_ReleaseBatchComplete.Checked AndAlso Not cb_ReleaseFTPServer.Checked AndAlso Not cb_ReleaseThuban.Checked AndAlso Not cb_ReleaseSharepoint.Checked _
                    AndAlso Not cb_ReleaseSQL.Checked _
                    AndAlso Not cb_ReleaseAmazon.Checked _
                    AndAlso Not cbReleaseEmail.Checked Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.ValidationText04)
                Return False
            End If

            If cb_ReleaseFileSystem.Checked Then
                ' Path and name go through the shared DataValidateField helper, which receives the
                ' caption of the matching label. A False result ends validation.
                If Not ThImgOps.ThGdip.DataValidateField(Me.txt_RealeasePath, Me.Label26.Text, True, True, True, errMsg) Then Return False
                If Not ThImgOps.ThGdip.DataValidateField(Me.txt_ReleaseName, Me.Label27.Text, True, True, True, errMsg) Then Return False
            End If
            If cb_ReleaseFTPServer.Checked AndAlso txt_FTPFileName.Text = "" Then
                ShowMsg(MelnoRo.Localizations.ckLocalizations.ValidationText06)
                Return False
            End If
            If cbReleaseEmail.Checked Then
                ' With e-mail release on, all five e-mail fields are checked in order, from
                ' security file to body. The first one that fails stops validation.
                If Not ThImgOps.ThGdip.DataValidateField(Me.cmbOutputEmailSecFile, Me.lblOutputEmailSecFile.Text, True, True, True, errMsg) Then Return False
                If Not ThImgOps.ThGdip.DataValidateField(Me.txtOutputEmailMailbox, Me.lblOutputEmailMailbox.Text, True, True, True, errMsg) Then Return False
                If Not ThImgOps.ThGdip.DataValidateField(Me.txtOutputEmailTo, Me.lblOutputEmailTo.Text, True, True, True, errMsg) Then Return False
                If Not ThImgOps.ThGdip.DataValidateField(Me.txtOutputEmailSubject, Me.lblOutputEmailSubject.Text, True, True, True, errMsg) Then Return False
                If Not ThImgOps.ThGdip.DataValidateField(Me.rtOutputEmailBody, Me.lblOutputEmailBody.Text, True, True, True, errMsg) Then Return False
            End If

            If cb_ReleaseThuban.Checked Then
                If txt_Thuban_Class.Text = "" Then
                    ShowMsg(MelnoRo.Localizations.ckLocalizations.WorksetConfigValidateThubanOutputHTTP)
                    Return False
                End If
                ' An empty mode means none was chosen. "[Integrated]" needs no security file. Any
                ' other text is taken as a security file name and must open through
                ' SecFileThuban.getObject.
                Select Case cmbThubanPublishMode.Text
                    Case ""
                        ShowMsg(MelnoRo.Localizations.ckLocalizations.WorksetConfigValidateThubanOutputConnectionMode)
                        Return False
                    Case "[Integrated]" 'No secfile required!
                    Case Else
                        Dim oSecFile As New Functions.Security.SecFileThuban
                        If Not oSecFile.getObject(cmbThubanPublishMode.Text, True) Then
                            ShowMsg("SecFile could not be opened!")
                            Return False
                        End If
                End Select

                If txtThubanHttpFields.Text = "" Then
                    ShowMsg(MelnoRo.Localizations.ckLocalizations.WorksetConfigValidateThubanOutputHTTP)
                    Return False
                End If
                If txtThubanHttpFields.Text = "" Then
                    ShowMsg(MelnoRo.Localizations.ckLocalizations.WorksetConfigValidateThubanOutputHTTP)
                    Return False
                End If
            End If
            ' Three SharePoint values are checked in order: security file, library, upload name.
            ' Each failure brings the tab holding that control to the front.
            If cb_ReleaseSharepoint.Checked Then
                If cmbOutputSharepointSecFile.Text = "" Then
                    ShowMsg(MelnoRo.Localizations.ckLocalizations.Sharepoint_MissingLoginData)
                    TabConfigWorksetConfig.SelectedTab = cmbOutputSharepointSecFile.Parent
                    Return False
                End If
                If txtOutputSharepointLibraryName.Text = "" Then
                    ShowMsg(MelnoRo.Localizations.ckLocalizations.Sharepoint_MissingTargetLibrary)
                    TabConfigWorksetConfig.SelectedTab = txtOutputSharepointLibraryName.Parent
                    Return False
                End If
                If txtOutputSharepointUploadName.Text = "" Then
                    ShowMsg(MelnoRo.Localizations.ckLocalizations.Sharepoint_MissingItemName)
                    TabConfigWorksetConfig.SelectedTab = txtOutputSharepointUploadName.Parent
                    Return False
                End If
            End If
            ' At least one accepted input file type must be ticked, whichever release targets are
            ' chosen.
            If clbInputAcceptedFiles.CheckedIndices.Count = 0 Then
                ShowMsg("Seleccione los tipos de archivos a capturar\importar (Formatos Aceptados)")
                TabConfigWorksetConfig.SelectedTab = clbInputAcceptedFiles.Parent
                Return False
            End If

        Catch ex As Exception
            ShowMsg("Error while validating configuration. Please check configuration!")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns True when every stage completes. It returns False when filling the SharePoint terms
    ''' fails or when an exception is caught. aux holds the current stage name so the exception
    ''' message can say where it failed. errMsg is passed by reference to DocumentClose and to the
    ''' SharePoint fill, and it is included in the messages shown.
    ''' </summary>
    Public Function WorksetConfigurationApply(ByRef errMsg As String) As Boolean
        Dim aux As String = ""
        Try
            aux = "Initalize"
            ' Preference updates are suspended while the settings are applied. The Finally block
            ' clears the flag on every exit, including the early Return False and exceptions.
            oThStats.bUserPreferencesHaltUpdate = True
            ' An open batch is saved before the document is closed and the settings are replaced.
            ' Without a batch object, a new one is started for the workset.
            If Not Me.oThThumbs.oThBatch Is Nothing Then
                oThThumbs.oThBatch.BatchSave(True)
            Else
                oThThumbs.oThBatch = New ThBatch
                oThThumbs.oThBatch.BatchStartup(cmbWorkSet.Text, "", "", "")
            End If
            ' The document is closed only after the batch has been saved or started.
            oThThumbs.oThDocumentViewer.DocumentClose(errMsg)
            aux = "UiInitalize"
            ' The text of the checked items in the three customization lists is collected and
            ' handed to Dralanex_VisualCustomization. The main-button list is used again near the
            ' end to leave alone the buttons it governs.
            Dim _lstVisualCustomizationMainButtons As New List(Of String)
            Dim _lstVisualCustomizationThumbsButtons As New List(Of String)
            Dim _lstVisualCustomizationDocumentButtons As New List(Of String)
            For Each oItem As Object In clbVisualCustomizationMainButtons.CheckedItems
                _lstVisualCustomizationMainButtons.Add(CType(oItem, String))
            Next
            For Each oItem As Object In clbVisualCustomizationThumbsButtons.CheckedItems
                _lstVisualCustomizationThumbsButtons.Add(CType(oItem, String))
            Next
            For Each oItem As Object In clbVisualCustomizationDocumentButtons.CheckedItems
                _lstVisualCustomizationDocumentButtons.Add(CType(oItem, String))
            Next
            Dralanex_VisualCustomization(txtWorkstepVersion.Text, Me, Nothing, _lstVisualCustomizationMainButtons, _lstVisualCustomizationThumbsButtons, _lstVisualCustomizationDocumentButtons, "")


            oThThumbs.bAllowThumbsViewChange = chkViewAllowCustomPreviewDoc.Checked
            oThThumbs.WorkSet = cmbWorkSet.Text
            oThThumbs.UIFrameColor = colorFrame.BackColor
            oThThumbs.UIFrameLabelColor = colorFrameLabel.BackColor
            oThThumbs.UIFrameAlternateColor = colorFrameAlternative.BackColor
            oThThumbs.UIFrameLabelAlternateColor = colorFrameAlternativeLabel.BackColor
            oThThumbs.UIFrameSelected = colorFrameSelected.BackColor
            oThThumbs.UIFrameSelectedLabel = colorFrameSelectedLabel.BackColor
            oThThumbs.UIFrameLabelName = cmbFrameLabelName.Text
            oThThumbs.FrameRefresUIAll(True)
            Me.btnThumbView.Visible = chkViewAllowCustomPreviewDoc.Checked
            ' A fixed thumbnail view is set only when users may not change it; otherwise the
            ' current view is kept. Right and Down also set the splitter to 0.5. Double-click, or
            ' empty text, leaves the splitter as it is. Text matching no case changes nothing.
            If Not oThThumbs.bAllowThumbsViewChange Then
                Select Case cmbViewCustomPreviewDoc.Text
                    Case "ShowDocumentRight"
                        oThThumbs.ThumbsDocumentView = ThumbsDocumentView.ShowDocumentRight
                        oThThumbs.ThumbsSplitterDistance = 0.5
                    Case "ShowDocumentDown"
                        oThThumbs.ThumbsDocumentView = ThumbsDocumentView.ShowDocumentDown
                        oThThumbs.ThumbsSplitterDistance = 0.5
                    Case "ShowDocumentOnDoubleClick", ""
                        oThThumbs.ThumbsDocumentView = ThumbsDocumentView.ShowDocumentOnDoubleClick
                End Select
            Else
                'do nothing
            End If
            oThThumbs.bAllowDocumentViewChange = chkViewAllowCustomFieldView.Checked
            Me.oThThumbs.oThDocumentViewer.btnFieldPaneView.Visible = chkViewAllowCustomFieldView.Checked
            ' Same pattern for the field pane. Empty text falls back to FieldPanelRight with a 0.7
            ' splitter. NoFieldPanel leaves the splitter untouched.
            If Not oThThumbs.bAllowDocumentViewChange Then
                Select Case cmbViewCustomFieldView.Text
                    Case "FieldPanelRight", ""
                        oThThumbs.DocumentViewerFieldPaneView = ThDocumentViewerFieldPaneView.FieldPanelRight
                        oThThumbs.DocumentViewerSplitterDistance = 0.7
                    Case "FieldPanelDown"
                        oThThumbs.DocumentViewerFieldPaneView = ThDocumentViewerFieldPaneView.FieldPanelDown
                        oThThumbs.DocumentViewerSplitterDistance = 0.7
                    Case "NoFieldPanel"
                        oThThumbs.DocumentViewerFieldPaneView = ThDocumentViewerFieldPaneView.NoFieldPanel
                End Select
            End If
            aux = "GetFields"
            Dim bOutputSharepointFieldCollection As Boolean = False
            aux = "GetFieldsSharepoint"
            ' Fields are scanned in the release instructions the batch holds at this point, before
            ' they are replaced further down. The loop stops at the first value list that starts
            ' with "SHAREPOINT:" in any case and is longer than the prefix. "sharepoint:Terms"
            ' qualifies; "SHAREPOINT:" alone does not. Len of Nothing is 0, so AndAlso skips the
            ' Substring call for a field with no value list.
            For Each oField As DraviVo.ThField In oThThumbs.oThBatch.oThBatchReleaseInstructions.FieldsList
                If Len(oField.FieldValueList) > Len("SHAREPOINT:") AndAlso oField.FieldValueList.Substring(0, Len("SHAREPOINT:")).ToUpper = "SHAREPOINT:" Then
                    bOutputSharepointFieldCollection = True
                    Exit For
                End If
            Next
            ' The SharePoint terms are fetched only when such a field exists, using the chosen
            ' SharePoint security file. A failure shows errMsg and returns False.
            If bOutputSharepointFieldCollection AndAlso Not DllLibSharepoint.FillDralanexFieldsWithSharepointTermsCollection(oThThumbs.oThBatch.oThBatchReleaseInstructions.FieldsList, cmbOutputSharepointSecFile.Text, errMsg) Then
                ShowMsg(errMsg)
                Return False
            End If
            aux = "GetTemplates"
            ' The template path ends in a backslash, for example RootPath +
            ' "ImageTemplates\Invoices\".
            oThThumbs._RecognitionLibraryPath = RootPath + "ImageTemplates\" + cmbWorkSet.Text + "\"
            '*********************** SERVICE MANAGEMENT ************************************************************
            aux = "BatchStartup"


            ' Release instructions are rebuilt from the form's current controls. The viewer then
            ' gets this form as its scripting object.
            Me.oThThumbs.oThBatch.oThBatchReleaseInstructions = WorksetConfigurationGetReleaseInstructions()
            Me.oThThumbs.oVBScriptingObj = Me

            'iSeparateEachNPages
            aux = "DefaultSettings"
            ' The text is assigned straight to the number through implicit conversion. For
            ' example, "5" separates every 5 pages, while "0", "-2" or "abc" give Val ≤ 0 and
            ' store 0.
            If chk_SeparatePerPages.Checked AndAlso Val(txt_SeparatePerPage.Text) > 0 Then
                oThThumbs.iSeparateEachNPages = txt_SeparatePerPage.Text
            Else
                oThThumbs.iSeparateEachNPages = 0
            End If
            'static
            If Val(oThStats.UserPreferenceGet(cmbWorkSet.Text, "ThumbsFrameX")) > 0 AndAlso Val(oThStats.UserPreferenceGet(cmbWorkSet.Text, "ThumbsFrameY")) > 0 Then
                ' The saved per-workset grid size wins only when both ThumbsFrameX and
                ' ThumbsFrameY are positive. Otherwise the form's fields are used.
                oThThumbs._NoFramesX = Val(oThStats.UserPreferenceGet(cmbWorkSet.Text, "ThumbsFrameX"))
                oThThumbs._NoFramesY = Val(oThStats.UserPreferenceGet(cmbWorkSet.Text, "ThumbsFrameY"))
            Else
                ' Empty grid fields are filled with defaults of 10 across and 3 down before being
                ' used, so the form then shows those defaults too.
                If txt_FrameX.Text = "" Then
                    txt_FrameX.Text = 10
                End If
                If txt_FrameY.Text = "" Then
                    txt_FrameY.Text = 3
                End If
                oThThumbs._NoFramesX = txt_FrameX.Text
                oThThumbs._NoFramesY = txt_FrameY.Text
            End If
            ' The chosen grid is mirrored into the QA up-down controls. A value outside a
            ' NumericUpDown's Minimum–Maximum throws, which is caught below as a failure in the
            ' DefaultSettings stage.
            nupQAThumbsX.Value = oThThumbs._NoFramesX
            nupQAThumbsY.Value = oThThumbs._NoFramesY

            oThThumbs.ShowCriteria = txtFramesShowCriteria.Text
            ' Custom buttons are cleared first. The three named buttons are then added in slots 1
            ' to 3 only when the option is on, so turning it off leaves no custom buttons.
            oThThumbs.oThDocumentViewer.CustomButtonsClear()
            If chkCustomButtons.Checked Then
                oThThumbs.oThDocumentViewer.CustomButtonsAdd(txtCustomButton1Name.Text, 1)
                oThThumbs.oThDocumentViewer.CustomButtonsAdd(txtCustomButton2Name.Text, 2)
                oThThumbs.oThDocumentViewer.CustomButtonsAdd(txtCustomButton3Name.Text, 3)
            End If
            oThThumbs.oThDocumentViewer.PriorizeBrowserDisplay = chkViewPagesInNativeViewer.Checked
            'dDeleteBlankPagesBytesPerPixel
            If chk_DeleteBlankPages.Checked Then
                If txt_DeleteBlankPagesCriteria.Text <> "" Then
                    oThThumbs.dDeleteBlankPagesBytesPerPixel = CType(Functions.ckConfig.DecimalForceConversion(txt_DeleteBlankPagesCriteria.Text), Decimal)
                    oThThumbs.bValidateDblBlankPage = chk_HaltIfTwoBlankPagesDetected.Checked
                Else
                    oThThumbs.dDeleteBlankPagesBytesPerPixel = 0.00015
                    oThThumbs.bValidateDblBlankPage = False
                End If
                Me.PanelBlankPagesCriteria.Visible = chkAllowCustomDeleteBlankPagesCriteria.Checked
                Me.PanelBlankPagesCriteria.Enabled = chkAllowCustomDeleteBlankPagesCriteria.Checked
                If chkAllowCustomDeleteBlankPagesCriteria.Checked Then
                    If oThStats.UserPreferenceGet(cmbWorkSet.Text, "UserDeleteBlankPagesCriteria") = "" Then
                        ' With no saved user criteria, the workset value is copied only when it is
                        ' greater than 1. Otherwise the user value starts at 0.00015.
                        If txt_DeleteBlankPagesCriteria.Text <> "" AndAlso CType(txt_DeleteBlankPagesCriteria.Text, Decimal) > 1 Then
                            txt_UserDeleteBlankPagesCriteria.Text = CType(txt_DeleteBlankPagesCriteria.Text, Decimal)
                        Else
                            txt_UserDeleteBlankPagesCriteria.Text = 0.00015
                        End If
                    Else
                        txt_UserDeleteBlankPagesCriteria.Text = oThStats.UserPreferenceGet(cmbWorkSet.Text, "UserDeleteBlankPagesCriteria")
                    End If
                    ' The track bar works in steps of 1/10000, and values above its Maximum are
                    ' clamped. Example: 0.00015 × 10000 = 1.5, which implicit conversion to
                    ' Integer rounds to 2.
                    If (txt_UserDeleteBlankPagesCriteria.Text * 10000) > tbDeleteBlankPagesCriteria.Maximum Then
                        tbDeleteBlankPagesCriteria.Value = tbDeleteBlankPagesCriteria.Maximum
                    Else
                        tbDeleteBlankPagesCriteria.Value = txt_UserDeleteBlankPagesCriteria.Text * 10000
                    End If
                    ' The user check box is only ever ticked here, never cleared.
                    If tbDeleteBlankPagesCriteria.Value > 0 Then chkUserDeleteBlankPagesCriteria.Checked = True

                    ' The user text itself becomes the threshold, replacing any value set above.
                    ' The track bar's scaled value is not used.
                    oThThumbs.dDeleteBlankPagesBytesPerPixel = txt_UserDeleteBlankPagesCriteria.Text 'NO DIVIDIDE POR 10000!!!
                End If
            Else
                oThThumbs.dDeleteBlankPagesBytesPerPixel = 0
            End If
            ' A current document (number above 0) is shown again with the new settings. Otherwise
            ' the empty frames are prepared.
            If oThThumbs.CurrentDocument > 0 Then
                oThThumbs.ShowDoc(oThThumbs.CurrentDocument, True, 1, 0)
            Else
                oThThumbs.FramePrepare(False)
            End If
            Me.bAutoCaptureNextBatch = chkCaptureAutoNextBatch.Checked

            ' In service mode, only the workset-related toolbar items are shown and every other
            ' item is hidden. btnWorkbenchManager is left for the check below. The thumbnails are
            ' hidden.
            If chkService.Checked Then
                For Each ti In Me.tsScanDocuments.Items
                    Select Case ti.Name
                        Case "btnConfigApp", "btnConfigWorkset", "SeparatorWorkSet", "lblWorkset", "cmbWorkSet", "SeparatorBatch"
                            ti.visible = True
                        Case "btnWorkbenchManager"
                        Case Else
                            ti.visible = False
                    End Select
                Next
                oThThumbs.Visible = False
                tsScanDocuments.Visible = True
            Else
                ' Each import button follows its input option, unless its name is among the
                ' checked main-button customizations. In that case its visibility stays as the
                ' customization call set it.
                If Not _lstVisualCustomizationMainButtons.Contains("btnBatchImportFromTh") Then Me.btnBatchImportFromTh.Visible = chkThubanImport.Checked
                If Not _lstVisualCustomizationMainButtons.Contains("btnBatchImportFromSp") Then Me.btnBatchImportFromSp.Visible = chkSharepointInput.Checked
                If Not _lstVisualCustomizationMainButtons.Contains("btnBatchImportFromMail") Then Me.btnBatchImportFromMail.Visible = chkEmailInput.Checked
                If Not _lstVisualCustomizationMainButtons.Contains("btnBatchImportFromFTP") Then Me.btnBatchImportFromFTP.Visible = chkFTPInput.Checked
                Me.cmbBatches.Visible = True
                Me.txtDocCurrent.Visible = True
                Me.txtDocsTotal.Visible = True
                oThThumbs.Visible = True
                tsScanDocuments.Visible = True
            End If
            ' The workbench button depends only on the "|ShowWorkbenches|" general setting, in
            ' service mode as well.
            If Functions.ckConfig.ConfigGeneralSettingsExists("|ShowWorkbenches|") Then
                btnWorkbenchManager.Visible = True
            Else
                btnWorkbenchManager.Visible = False
            End If

            Return True
        Catch ex As Exception
            ' The message carries the stage name from aux and any errMsg text. The function then
            ' falls through to Return False.
            ShowMsg("WorksetConfigurationApply: Err(" & aux & "): " & errMsg & vbCrLf & "Exception: " & ex.Message)
        Finally
            oThStats.bUserPreferencesHaltUpdate = False
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Declared without a return type, so it returns Object. Neither path sets a value, so it
    ''' returns Nothing.
    ''' </summary>
    Public Function WorksetConfigurationDelete()
        Try
            Dim e As New EventArgs
            If cmbWorkSet.Text <> "" Then
                ' Any answer other than Yes exits at once. Nothing is deleted and the
                ' field-changed call below is skipped.
                If ShowMsg(MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText22 & cmbWorkSet.Text & vbCrLf & MelnoRo.Localizations.ckLocalizations.TelmerenScanDesktopText20, MessageBoxButtons.YesNo) <> MsgBoxResult.Yes Then
                    Exit Function
                End If
                ' WorkingPath is joined directly to the workset name, so it must already end with
                ' a path separator. The display is cleared before the workset's folder and XML
                ' file are removed.
                Dim sPath As String = oThThumbs.WorkingPath
                oThThumbs.ShowNothing()
                If My.Computer.FileSystem.DirectoryExists(sPath & cmbWorkSet.Text) Then
                    My.Computer.FileSystem.DeleteDirectory(sPath & cmbWorkSet.Text, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                If My.Computer.FileSystem.FileExists(sPath & cmbWorkSet.Text & ".xml") Then
                    My.Computer.FileSystem.DeleteFile(sPath & cmbWorkSet.Text & ".xml")
                End If
                ' After deletion, the batch and workset selections are emptied and the workset
                ' list is reloaded. The config panel is hidden and the controls are resized.
                cmbBatches.Text = ""
                cmbBatches.Items.Clear()
                cmbWorkSet.Text = ""
                WorkSetRefreshList()
                PanelWorkSetConfig.Visible = False
                ResizeControls()
            End If
            ' This runs whenever the function gets past the confirmation, including when no
            ' workset was selected.
            WorksetConfigurationFieldChanged(True)

        Catch ex As Exception
            ShowMsg("WorksetConfigurationDelete: " & ex.Message)
        End Try
    End Function


End Class
