' Handles events on the main form for FTP batch import, connection tests, frame colours, the
' data-field list, zone picking on the page viewer, SharePoint term lookup, barcode test reads,
' recognition settings, script loading and SOAP web service tests. Most handlers read controls,
' pass their values to helpers elsewhere, and report results or errors through ShowMsg. The shared
' state is oThThumbs, which carries the batch, the current document and the document viewer.
' Handlers that work on a page first check that the viewer has a current page. Option Compare Text
' makes string comparisons with = in this file case-insensitive, which matters for the scope and
' prefix tests below.
Option Compare Text

Imports DraviVo
Imports MelnoRo.Localizations

Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Ignores the Boolean result, because BatchImportFromFtp already shows its own errors to the
    ''' user.
    ''' </summary>
    Private Sub ImportBatchFromFtpClick(sender As System.Object, e As System.EventArgs) Handles btnBatchImportFromFTP.Click
        Call Me.BatchImportFromFtp("")
    End Sub

    ''' <summary>
    ''' Returns True only when the selection check and the FTP capture both succeed; each failure is
    ''' shown with ShowMsg and returns False. A caught exception is shown, and the function then
    ''' ends without a Return, so it yields False, the Boolean default. errMsg is ByVal, so text
    ''' written into it here never reaches the caller.
    ''' </summary>
    Public Function BatchImportFromFtp(ByVal errMsg As String) As Boolean
        Try
            ' The form stays disabled for the whole import so the user cannot start another
            ' action; the Finally block re-enables it on every exit path, including the early
            ' Returns.
            Me.Enabled = False

            ' The selection check must pass before anything is captured, and the errMsg it leaves
            ' is what the user sees.
            If Me.BatchCheckSelected(errMsg) = False Then
                Call Me.ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", MessageBoxIcon.None)
                Return False
            End If

            ' The value of nupInputFTPFileCountLimit is handed to the capture; failure comes back
            ' through the Boolean result and errMsg, which is shown as is.
            If Not Me.oThThumbs.oThBatch.CaptureFromFtp(errMsg, True, Me.nupInputFTPFileCountLimit.Value, False, , False) Then
                Call Me.ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", MessageBoxIcon.None)
                Return False
            End If

            ' The document count is used as the index of the document to show, so the last
            ' document in the batch is displayed: with 4 documents, CurrentDocument becomes 4 and
            ' ShowDoc opens document 4. A count of 0 means the batch is empty, and ShowNothing
            ' clears the view instead of calling ShowDoc with an index that has no document.
            Me.oThThumbs.CurrentDocument = Me.oThThumbs.BatchDocumentsCount

            If Me.oThThumbs.CurrentDocument = 0 Then
                Me.oThThumbs.ShowNothing()
            Else
                Call Me.oThThumbs.ShowDoc(Me.oThThumbs.CurrentDocument, True, Me.oThThumbs.FrameGetFirstPageOrder, 0)
            End If

            Return True
        Catch ex As Exception
            errMsg = "ObdeRo.BatchImportFromFTP: " & ex.Message
            Call Me.ShowMsg(errMsg, MessageBoxButtons.OK, "Dralanex Software", MessageBoxIcon.None)
        Finally
            Me.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Lets the user choose a security file for cmbInputFtpSecFile; the connection test below reads
    ''' that combo's text.
    ''' </summary>
    Private Sub PickSftpFileClick(sender As System.Object, e As System.EventArgs) Handles btnInputFtpSecFile.Click
        Call Functions.Security.UI.SecFileCombo.PickInto(Me.cmbInputFtpSecFile, "SFTP", Me)
    End Sub

    ''' <summary>
    ''' Tests the server described by the security file named in cmbInputFtpSecFile.Text, so typed
    ''' text is used as well as a picked entry. A failed check and a thrown exception both end in a
    ''' message prefixed with "Error: ", and Finally re-enables the form either way.
    ''' </summary>
    Private Sub TestFtpConnectionClick(sender As System.Object, e As System.EventArgs) Handles btnInputFTPCheckConnection.Click
        Dim oFtpConnection As MelnoRo.Functions.IFtpSession = Nothing

        Try
            Me.Enabled = False
            Dim errMsg As String = ""

            If Not MelnoRo.Functions.ckSftp.CheckFtpServer(Me.cmbInputFtpSecFile.Text, oFtpConnection, errMsg) Then
                Call Me.ShowMsg("Error: " & errMsg)
            Else
                Call Me.ShowMsg(ckLocalizations.FTPConnectionOK)
            End If
        Catch ex As Exception
            Call Me.ShowMsg("Error: " & ex.Message)
        Finally
            Me.Enabled = True
        End Try
    End Sub

    Private Sub ToggleFtpInputControlsClick(sender As System.Object, e As System.EventArgs) Handles chkFTPInput.CheckedChanged
        Call EnableDisableParentControls(Me.chkFTPInput)
    End Sub

    ''' <summary>
    ''' The dialog is seeded with the swatch's current colour and its result is not checked. Cancel
    ''' leaves ColorDialog1.Color at the seeded value, so the swatch gets its own colour back and
    ''' stays unchanged; OK stores the picked colour. The handlers below share ColorDialog1 and
    ''' repeat this seed-then-read order, which keeps one swatch's colour from leaking into another.
    ''' </summary>
    Private Sub PickColorFrameClick(sender As System.Object, e As System.EventArgs) Handles colorFrame.Click
        Me.ColorDialog1.Color = Me.colorFrame.BackColor
        Call Me.ColorDialog1.ShowDialog()
        Me.colorFrame.BackColor = Me.ColorDialog1.Color
    End Sub

    Private Sub PickColorFrameLabelClick(sender As System.Object, e As System.EventArgs) Handles colorFrameLabel.Click
        Me.ColorDialog1.Color = Me.colorFrameLabel.BackColor
        Call Me.ColorDialog1.ShowDialog()
        Me.colorFrameLabel.BackColor = Me.ColorDialog1.Color
    End Sub
    Private Sub PickColorFrameAlternativeLabelClick(sender As System.Object, e As System.EventArgs) Handles colorFrameAlternativeLabel.Click
        Me.ColorDialog1.Color = Me.colorFrameAlternativeLabel.BackColor
        Call Me.ColorDialog1.ShowDialog()
        Me.colorFrameAlternativeLabel.BackColor = Me.ColorDialog1.Color
    End Sub
    Private Sub PickColorFrameAlternativeClick(sender As System.Object, e As System.EventArgs) Handles colorFrameAlternative.Click
        Me.ColorDialog1.Color = Me.colorFrameAlternative.BackColor
        Call Me.ColorDialog1.ShowDialog()
        Me.colorFrameAlternative.BackColor = Me.ColorDialog1.Color
    End Sub

    Private Sub PickColorFrameSelectedLabelClick(sender As System.Object, e As System.EventArgs) Handles colorFrameSelectedLabel.Click
        Me.ColorDialog1.Color = Me.colorFrameSelectedLabel.BackColor
        Call Me.ColorDialog1.ShowDialog()
        Me.colorFrameSelectedLabel.BackColor = Me.ColorDialog1.Color
    End Sub

    Private Sub PickColorFrameSelectedClick(sender As System.Object, e As System.EventArgs) Handles colorFrameSelected.Click
        Me.ColorDialog1.Color = Me.colorFrameSelected.BackColor
        Call Me.ColorDialog1.ShowDialog()
        Me.colorFrameSelected.BackColor = Me.ColorDialog1.Color
    End Sub
    ''' <summary>
    ''' The three name boxes are editable only while custom buttons are turned on; disabling them
    ''' leaves their text in place.
    ''' </summary>
    Private Sub UpdateCustomButtonNamesEnabled(sender As System.Object, e As System.EventArgs) Handles chkCustomButtons.CheckedChanged
        Me.txtCustomButton1Name.Enabled = Me.chkCustomButtons.Checked
        Me.txtCustomButton2Name.Enabled = Me.chkCustomButtons.Checked
        Me.txtCustomButton3Name.Enabled = Me.chkCustomButtons.Checked
    End Sub

    Private Sub UpdateFieldActionVisibility(sender As System.Object, e As System.EventArgs) Handles cmb_FieldScope.SelectedIndexChanged

        ' Because of Option Compare Text, "document" in any letter case also counts as the
        ' Document scope, and only that scope shows the field action label and combo.
        Dim visible As Boolean = If(Me.cmb_FieldScope.Text = "Document", True, False)

        Me.lblFieldAction.Visible = visible
        Me.cmb_FieldAction.Visible = visible
    End Sub

    Private Sub AddFieldClick(sender As System.Object, e As System.EventArgs) Handles btnFieldAdd.Click
        Call Me.WorkSetConfigurationFieldAdd()
    End Sub

    ''' <summary>
    ''' Double-click reruns the selection-changed handler, so both events load the selected field's
    ''' settings through WorksetConfigurationFieldGet.
    ''' </summary>
    Private Sub HandleFieldGetEvent(sender As System.Object, e As System.EventArgs) Handles lv_DataFields.DoubleClick
        Call Me.GetFieldConfiguration(sender, e)
    End Sub

    Private Sub GetFieldConfiguration(sender As System.Object, e As System.EventArgs) Handles lv_DataFields.SelectedIndexChanged
        Call Me.WorksetConfigurationFieldGet()
    End Sub

    Private Sub DeleteFieldClick(sender As System.Object, e As System.EventArgs) Handles btnFieldDelete.Click
        Call Me.WorksetConfigurationFieldDelete()
    End Sub

    Private Sub ClearFieldConfigurationClick(sender As System.Object, e As System.EventArgs) Handles btnFieldNew.Click
        ' Clears the configuration with the "_Field" argument and moves focus to the name box so a
        ' new field can be typed at once.
        Call Me.WorksetConfigurationClear("_Field")
        Call Me.txt_FieldName.Focus()
    End Sub

    ''' <summary>
    ''' Shows the zone already stored in cmb_FieldConfig as the viewer's selection, then starts an
    ''' interactive selection in COORDINATES_TO_FIELD mode with cmb_FieldConfig passed as the target
    ''' control. The Catch shows the same text as the no-page branch, so any failure here, including
    ''' one from the viewer calls, is reported as no page being shown.
    ''' </summary>
    Private Sub SelectFieldZoneClick(sender As System.Object, e As System.EventArgs) Handles btn_ConfigCapture.Click
        Try
            If Not Me.oThThumbs.oThDocumentViewer.oThCurrentPage Is Nothing Then
                Call Me.oThThumbs.oThDocumentViewer.oThPageViewer.SelectionSetFromString(Me.cmb_FieldConfig.Text)
                Call Me.oThThumbs.oThDocumentViewer.oThPageViewer.SelectionStartUserSelection("COORDINATES_TO_FIELD", "", "", "", , , Me.cmb_FieldConfig)
            Else
                Call Me.ShowMsg("Debe estar visualizando una pagina en el Visor de imagenes para poder seleccionar la zona")
            End If
        Catch ex As Exception
            Call Me.ShowMsg("Debe estar visualizando una pagina en el Visor de imagenes para poder seleccionar la zona")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the field zone, but the selection is seeded from and aimed at
    ''' txt_FieldBarcodeZone.
    ''' </summary>
    Private Sub SelectBarcodeZoneClick(sender As System.Object, e As System.EventArgs) Handles btn_ConfigZoneBarcode.Click
        Try
            If Not Me.oThThumbs.oThDocumentViewer.oThCurrentPage Is Nothing Then
                Call Me.oThThumbs.oThDocumentViewer.oThPageViewer.SelectionSetFromString(Me.txt_FieldBarcodeZone.Text)
                Call Me.oThThumbs.oThDocumentViewer.oThPageViewer.SelectionStartUserSelection("COORDINATES_TO_FIELD", "", "", "", , , Me.txt_FieldBarcodeZone)
            Else
                Call Me.ShowMsg("Debe estar visualizando una pagina en el Visor de imagenes para poder seleccionar la zona!")
            End If
        Catch ex As Exception
            Call Me.ShowMsg("Debe estar visualizando una pagina en el Visor de imagenes para poder seleccionar la zona")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the advanced coordinates dialog for cmb_FieldConfig on the page now in the viewer,
    ''' giving it the fields built from lv_DataFields. If the field list cannot be built, a message
    ''' is shown but Startup is still called, with oFields as the failed call left it. The dialog is
    ''' shown only if Startup returns True, and its result is not used. Finally disposes the form on
    ''' every path, including when no page is shown and it was never displayed.
    ''' </summary>
    Private Sub OpenCoordinatesConfigClick(sender As System.Object, e As System.EventArgs) Handles btn_ConfigCaptureAdv.Click
        Dim frm As New DraviVo.frmCoordinatesConfig
        Dim oThCurrentPage As ThDocumentPage = Me.oThThumbs.oThDocumentViewer.oThCurrentPage
        Dim obj As Object = Me.cmb_FieldConfig
        Dim oFields As List(Of DraviVo.ThField) = Nothing
        Dim txt As String = ""
        Dim result As System.Windows.Forms.DialogResult
        Try
            If Not oThCurrentPage Is Nothing Then
                If ThImgOps.ThGdip.DralanexGetFieldsListFromListview(Me.lv_DataFields, oFields, txt) = False Then
                    Me.ShowMsg("WorksetConfigurationApply: Unable to create list of fields")
                End If
                If frm.Startup(obj, oThCurrentPage, oFields) Then
                    result = frm.ShowDialog()
                End If
            End If
        Catch ex As System.Exception
            Me.ShowMsg("OpenCoordinatesConfig: " & ex.Message)
        Finally
            frm.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Same as the handler above, with txt_FieldBarcodeZone as the control the dialog works on.
    ''' </summary>
    Private Sub OpenBarcodeCoordinatesConfigClick(sender As System.Object, e As System.EventArgs) Handles btn_ConfigZoneBarcodeAdv.Click
        Dim frm As New DraviVo.frmCoordinatesConfig
        Dim oThCurrentPage As ThDocumentPage = Me.oThThumbs.oThDocumentViewer.oThCurrentPage
        Dim obj As Object = Me.txt_FieldBarcodeZone
        Dim oFields As List(Of DraviVo.ThField) = Nothing
        Dim txt As String = ""
        Dim result As System.Windows.Forms.DialogResult
        Try
            If Not oThCurrentPage Is Nothing Then
                If ThImgOps.ThGdip.DralanexGetFieldsListFromListview(Me.lv_DataFields, oFields, txt) = False Then
                    Me.ShowMsg("WorksetConfigurationApply: Unable to create list of fields")
                End If
                If frm.Startup(obj, oThCurrentPage, oFields) Then
                    result = frm.ShowDialog()
                End If
            End If
        Catch ex As System.Exception
            Me.ShowMsg("OpenBarcodeCoordinatesConfig: " & ex.Message)
        Finally
            frm.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' The button appears only when the value list starts with the prefix "Sharepoint:" (11
    ''' characters) and has text after it. Option Compare Text makes the prefix check
    ''' case-insensitive, so "sharepoint:Store|Set|Col" shows the button, while "Sharepoint:" alone,
    ''' at exactly 11 characters, hides it. Any exception also hides it.
    ''' </summary>
    Private Sub UpdateSharepointMetadataButtonVisibility(sender As System.Object, e As System.EventArgs) Handles txt_FieldValueList.TextChanged
        Try
            If Len(Me.txt_FieldValueList.Text) > Len("Sharepoint:") Then
                If Me.txt_FieldValueList.Text.Substring(0, Len("Sharepoint:")) = "Sharepoint:" Then
                    Me.btnFieldSharepointMetadata.Visible = True
                Else
                    Me.btnFieldSharepointMetadata.Visible = False
                End If
            Else
                Me.btnFieldSharepointMetadata.Visible = False
            End If
        Catch ex As Exception
            Me.btnFieldSharepointMetadata.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads the term store, term set and column from the value list text after the prefix,
    ''' connects with the output SharePoint security file, and lists the terms found. Errors from
    ''' parsing, connecting or the lookup are all shown to the user.
    ''' </summary>
    Private Sub LookupSharepointTermsClick(sender As System.Object, e As System.EventArgs) Handles btnFieldSharepointMetadata.Click
        Dim oSPlib As New DraviVo.DllLibSharepoint
        Dim errMsg As String

        Dim oThFieldValues As New List(Of DraviVo.ThFieldValue)
        Try
            ' Text shorter than 11 characters makes Substring throw, and the Catch reports it; the
            ' button is normally hidden in that case.
            If Me.txt_FieldValueList.Text.Substring(0, Len("Sharepoint:")) = "Sharepoint:" Then

                ' Mid is 1-based, so starting at 12 drops exactly the 11-character prefix.
                Dim sValueData = Mid(Me.txt_FieldValueList.Text, Len("Sharepoint:") + 1)
                Dim TermStore, TermSetName, ColumnName As String

                ' Expects three parts separated by "|": "Sharepoint:Store1|Colors|Color" gives
                ' TermStore "Store1", TermSetName "Colors" and ColumnName "Color". With fewer than
                ' three parts the index access throws and the Catch shows the message; parts after
                ' the third are ignored.
                Dim Data() = Split(sValueData, "|")
                TermStore = Data(0)
                TermSetName = Data(1)
                ColumnName = Data(2)
                Dim oThSP As New Functions.ckSharepoint
                Dim oSpContext As Microsoft.SharePoint.Client.ClientContext

                ' The connection uses cmbOutputSharepointSecFile rather than an input setting, and
                ' oSpContext receives the client context that the term lookup then uses.
                If oThSP.Connect(Me.cmbOutputSharepointSecFile.Text, oSpContext, 1, errMsg) Then
                    If DraviVo.DllLibSharepoint.GetTermCollection(oSpContext, TermStore, TermSetName, ColumnName, oThFieldValues, errMsg) Then
                        ' sValueData is reused here: it is emptied and rebuilt with one line per
                        ' term, each started by a CRLF, in the form "Key: name - Guid: value".
                        sValueData = ""

                        For Each oThFieldValue In oThFieldValues
                            sValueData = sValueData & vbCrLf & "Key: " & oThFieldValue.FieldName & " - Guid: " & oThFieldValue.FieldValue
                        Next
                        Me.ShowMsg("Se han encontrado los siguientes términos:" & vbCrLf & vbCrLf & vbCrLf & sValueData)
                    Else
                        Me.ShowMsg(errMsg)
                    End If

                Else
                    Me.ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed)
                End If
            End If
        Catch ex As Exception
            Me.ShowMsg("FieldSharepointMetadata= " & ex.Message)
        End Try
    End Sub
    Private Sub ShowValidationPatternHelpClick(sender As System.Object, e As System.EventArgs) Handles lblFieldMask.DoubleClick
        Me.ShowMsg(ckLocalizations.ThFieldTextValidationPatternHelp, , ckLocalizations.ThFieldTextValidationPatternHelpTitle)
    End Sub

    ''' <summary>
    ''' Acts only when exactly one item is selected, moving it up by removing it and inserting it
    ''' one index earlier. An item at index 2 lands at 1, swapping with its neighbour, while index 0
    ''' stays put; EnsureVisible scrolls so the moved item stays on screen.
    ''' </summary>
    Private Sub MoveFieldUpClick(sender As System.Object, e As System.EventArgs) Handles btn_FieldUp.Click
        If Me.lv_DataFields.SelectedItems.Count = 1 Then
            Dim lvItem As ListViewItem = Me.lv_DataFields.SelectedItems(0)
            Dim iIndex As Integer = lvItem.Index
            Dim iTotalItems As Integer = Me.lv_DataFields.Items.Count
            If iIndex > 0 Then
                Me.lv_DataFields.Items.Remove(lvItem)
                Me.lv_DataFields.Items.Insert(iIndex - 1, lvItem)
                lvItem.EnsureVisible()
            End If
        End If
    End Sub

    Private Sub MoveFieldDownClick(sender As System.Object, e As System.EventArgs) Handles btn_FieldDown.Click
        If Me.lv_DataFields.SelectedItems.Count = 1 Then
            Dim lvItem As ListViewItem = Me.lv_DataFields.SelectedItems(0)
            Dim iIndex As Integer = lvItem.Index
            Dim iTotalItems As Integer = Me.lv_DataFields.Items.Count
            ' The last item, at index Count - 1, cannot move down. For any other item, removing it
            ' shifts the later items up by one, so inserting at index + 1 places it after its old
            ' neighbour: with 5 items, index 2 becomes index 3.
            If iIndex <> (iTotalItems - 1) Then
                Me.lv_DataFields.Items.Remove(lvItem)
                Me.lv_DataFields.Items.Insert(iIndex + 1, lvItem)
                lvItem.EnsureVisible()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both buttons run this fixed test read, which ignores the user's tuning options and turns on
    ''' every symbology set below plus patch codes. The page image is loaded from the page's file,
    ''' read and disposed, and then the reader's barcode count and result message are shown.
    ''' </summary>
    Private Sub ReadBarcodesClick(sender As System.Object, e As System.EventArgs) Handles btnCheckBarcodes.Click, btnCheckBarcodesWithoutConfig.Click
        Try
            If Not Me.oThThumbs.oThDocumentViewer.oThCurrentPage Is Nothing Then
                Dim oCKD As New ckBarcode
                Dim cfg As New ckBarcodeConfig
                Dim LoadedImage As System.Drawing.Image
                ' The cast to talvaTia.ckPage is needed to reach PagePath. A page of another type
                ' throws, and the handler then shows the error message.
                LoadedImage = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(CType(Me.oThThumbs.oThDocumentViewer.oThCurrentPage, talvaTia.ckPage).PagePath, "FromStream")

                ' Only this fixed read sets _DatabarOptions; the advanced read below leaves it
                ' unset.
                cfg._DatabarOptions = 1
                cfg._Barcode128 = True
                cfg._Barcode25 = True
                cfg._Barcode39 = True
                cfg._BarcodeDatabar = True
                cfg._BarcodeDataMatrix = True
                cfg._BarcodeEAN13 = True
                cfg._BarcodeEAN8 = True
                cfg._BarcodeMicroPDF417 = True
                cfg._BarcodePDF417e = True
                cfg._BarcodeUPCA = True
                cfg._BarcodeUPCE = True
                cfg._BarcodeQR = True
                cfg._BarcodePDF417a = True
                cfg._PatchCodes = True

                Call oCKD.BarcodeSoftekReadFromImage(LoadedImage, cfg)
                LoadedImage.Dispose()

                Me.ShowMsg(oCKD._ResultNumBarcodes & " Barcodes Detected!" & vbCrLf & oCKD._ResultMsg)
            Else
                Me.ShowMsg("Debe estar visualizando una pagina en el Visor de imagenes para poder leer sus codigos de barra!")
            End If
        Catch ex As Exception
            Me.ShowMsg("ReadBarcodes: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works like the fixed read, but multiple-read, noise reduction, quiet zone, skew, minimum bar
    ''' width and median filter come from the option controls, and _BarcodeUnread is also set. The
    ''' values are read even when chkBarcodeUseDefault has disabled those controls. The Catch is
    ''' empty, so any exception, such as a page that is not a talvaTia.ckPage, ends the handler with
    ''' no message.
    ''' </summary>
    Private Sub ReadBarcodesAdvancedClick(sender As System.Object, e As System.EventArgs) Handles btnCheckBarcodesWithConfig.Click
        Try
            If Not Me.oThThumbs.oThDocumentViewer.oThCurrentPage Is Nothing Then
                Dim oCKD As New ckBarcode
                Dim cfg As New ckBarcodeConfig
                Dim LoadedImage As System.Drawing.Image
                LoadedImage = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(CType(Me.oThThumbs.oThDocumentViewer.oThCurrentPage, talvaTia.ckPage).PagePath, "FromStream")

                cfg._MultipleRead = Me.chkBarcodeMultipleRead.Checked
                cfg._NoiseReduction = Me.txtBarcodeNoiseReduction.Value
                cfg._QuietZoneSize = Me.txtBarcodeQuietZoneSize.Value
                cfg._SkewTolerance = Me.txtBarcodeSkewTolerance.Value
                cfg._MinSpaceBarWidth = Me.txtBarcodeMinSpaceBarWidth.Value
                cfg._MedianFilter = Me.chkBarcodeMedianFilter.Checked

                cfg._Barcode128 = True
                cfg._Barcode25 = True
                cfg._Barcode39 = True
                cfg._BarcodeDatabar = True
                cfg._BarcodeDataMatrix = True
                cfg._BarcodeEAN13 = True
                cfg._BarcodeEAN8 = True
                cfg._BarcodeMicroPDF417 = True
                cfg._BarcodePDF417e = True
                cfg._BarcodeUPCA = True
                cfg._BarcodeUPCE = True
                cfg._BarcodeQR = True

                cfg._BarcodePDF417a = True
                cfg._BarcodePDF417e = True
                cfg._PatchCodes = True
                cfg._BarcodeUnread = True
                Call oCKD.BarcodeSoftekReadFromImage(LoadedImage, cfg)
                LoadedImage.Dispose()

                Me.ShowMsg(oCKD._ResultNumBarcodes & " Barcodes Detected!" & vbCrLf & oCKD._ResultMsg)

            Else
                Me.ShowMsg("Debe estar visualizando una pagina en el Visor de imagenes para poder leer sus codigos de barra!")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' sender is read through late binding, and the handler is wired only to chkBarcodeUseDefault.
    ''' When that box is checked the six tuning controls are enabled; when it is cleared they are
    ''' disabled.
    ''' </summary>
    Private Sub UpdateBarcodeOptionsEnabled(sender As System.Object, e As System.EventArgs) Handles chkBarcodeUseDefault.CheckedChanged
        If Not sender.checked Then
            Me.chkBarcodeMultipleRead.Enabled = False
            Me.txtBarcodeNoiseReduction.Enabled = False
            Me.txtBarcodeQuietZoneSize.Enabled = False
            Me.txtBarcodeSkewTolerance.Enabled = False
            Me.txtBarcodeMinSpaceBarWidth.Enabled = False
            Me.chkBarcodeMedianFilter.Enabled = False

        Else
            Me.chkBarcodeMultipleRead.Enabled = True
            Me.txtBarcodeNoiseReduction.Enabled = True
            Me.txtBarcodeQuietZoneSize.Enabled = True
            Me.txtBarcodeSkewTolerance.Enabled = True
            Me.txtBarcodeMinSpaceBarWidth.Enabled = True
            Me.chkBarcodeMedianFilter.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' This and the next three buttons pass straight to the matching
    ''' WorksetConfigurationRecognition methods on this form.
    ''' </summary>
    Private Sub MoveRecognitionUpClick(sender As System.Object, e As System.EventArgs) Handles btnConfigureDataExtractionUp.Click
        Call Me.WorksetConfigurationRecognitionUp()
    End Sub

    Private Sub MoveRecognitionDownClick(sender As System.Object, e As System.EventArgs) Handles btnConfigureDataExtractionDown.Click
        Call Me.WorksetConfigurationRecognitionDown()
    End Sub

    Private Sub GetRecognitionClick(sender As System.Object, e As System.EventArgs) Handles btnConfigureDataExtractionRefresh.Click
        Call Me.WorksetConfigurationRecognitionGet()
    End Sub

    Private Sub SaveRecognitionClick(sender As System.Object, e As System.EventArgs) Handles btnConfigureDataExtractionSave.Click
        Call Me.WorksetConfigurationRecognitionSave()
    End Sub

    ''' <summary>
    ''' Acts only when exactly one recognition entry is selected, opening the recognition form for
    ''' the current workset on that entry. The template folder is RootPath &amp; "ImageTemplates\"
    ''' &amp; workset &amp; "\", so workset "Invoices" uses RootPath &amp;
    ''' "ImageTemplates\Invoices\".
    ''' </summary>
    Private Sub ConfigureDataExtractionDoubleClick(sender As System.Object, e As System.EventArgs) Handles lvConfigureDataExtraction.DoubleClick
        Dim errMsg As String

        Try
            If (Me.lvConfigureDataExtraction.SelectedItems.Count = 1) Then

                errMsg = ""
                Dim sform As DraviVo.frmImageRecongnition
                sform = ThImgOps.ThGdip.GetFormRecognition(Me.cmbWorkSet.Text)
                ' With a current document, the form also gets a page: the selected thumbnail page,
                ' or the document's first visible page when none is selected. Without a document
                ' it opens with no page.
                If Not Me.oThThumbs.oThCurrentDocument Is Nothing Then
                    Dim firstpage As DraviVo.ThDocumentPage = Me.oThThumbs.GetSelectedPage()
                    If firstpage Is Nothing Then
                        firstpage = Me.oThThumbs.oThCurrentDocument.PageGet(Me.oThThumbs.oThCurrentDocument.PageGetVisibleFirst())
                    End If
                    sform.ShowForm((RootPath & "ImageTemplates\" & Me.cmbWorkSet.Text & "\"), Me.oThThumbs.oThBatch.oThBatchReleaseInstructions.FieldsList, Me.lvConfigureDataExtraction.SelectedItems(0).Text,,, firstpage)
                Else
                    sform.ShowForm((RootPath & "ImageTemplates\" & Me.cmbWorkSet.Text & "\"), Me.oThThumbs.oThBatch.oThBatchReleaseInstructions.FieldsList, Me.lvConfigureDataExtraction.SelectedItems(0).Text)
                End If

                ' After ShowForm returns, the batch's recognition library is reloaded from the
                ' same template folder; this step is skipped when there is no batch.
                If Not Me.oThThumbs.oThBatch Is Nothing Then
                    Call DraviVo.ThImgOps.ThGdip.RecoLoadLibraryFromPath(RootPath & "ImageTemplates\" & Me.cmbWorkSet.Text & "\", Me.oThThumbs.oThBatch.oImageRecognitionLibrary, errMsg)
                End If
            End If

        Catch ex As Exception
            ' Exceptions are passed to TrackEx instead of being shown to the user.
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try
    End Sub

    Private Sub ShowRecognitionClick(sender As System.Object, e As System.EventArgs) Handles btnConfigureDataExtraction.Click
        Call Me.WorksetConfigurationRecognitionShow()
    End Sub

    Private Sub UpdateSelectedRecognitionClick(sender As System.Object, e As System.EventArgs) Handles btnConfigureDataExtractionChangeConfigs.Click
        Dim errMsg As String = ""
        If Not Me.WorksetConfigurationRecognitionUpdateSelected(errMsg) Then
            Call Me.ShowMsg(errMsg)
        End If
    End Sub

    ''' <summary>
    ''' Passes OpenFileDialog1 and txtCodeScript to UiScriptingLoadDll with the same base type name
    ''' that the VB and C# loaders below use; those two loaders differ only in the language
    ''' argument.
    ''' </summary>
    Private Sub LoadScriptingDllClick(sender As System.Object, e As System.EventArgs) Handles btnScriptingDLL.Click
        Call DraviVo.ThImgOps.ThGdip.UiScriptingLoadDll(Me.OpenFileDialog1, Me.txtCodeScript, "DralanexScriptBase")
    End Sub

    Private Sub LoadVbScriptClick(sender As System.Object, e As System.EventArgs) Handles btnScriptingNewVB.Click
        Call DraviVo.ThImgOps.ThGdip.UiScriptingLoad(Me.txtCodeScript, "DralanexScriptBase", "vb")
    End Sub

    Private Sub LoadCSharpScriptClick(sender As System.Object, e As System.EventArgs) Handles btnScriptingNewC.Click
        Call DraviVo.ThImgOps.ThGdip.UiScriptingLoad(Me.txtCodeScript, "DralanexScriptBase", "c#")
    End Sub

    ''' <summary>
    ''' Runs the SOAP call with the endpoint, action, credentials and envelope from the form, but
    ''' with no document, page 0 and an empty script. On failure errMsg is shown and the handler
    ''' exits before sRes is used; on success the response XML is shown as text.
    ''' </summary>
    Private Sub ExecuteWebServiceClick(sender As System.Object, e As System.EventArgs) Handles btnWebServiceSOAPCheck.Click
        Dim sRes As System.Xml.XmlDocument
        Dim errMsg As String
        Try
            If Not DraviVo.ThImgOps.ThGdip.SoapWebServiceExecute(Me.txtWebServiceEndpoint.Text, Me.txtWebServiceSOAPAction.Text, Me.txtWebServiceUser.Text, Me.txtWebServicePass.Text, Nothing, 0, Me.txtWebServiceSOAPEnvelope.Text, "", sRes, , errMsg) Then
                Me.ShowMsg("Error consumiendo WebService:  " & errMsg)
                Exit Sub
            End If

            Me.ShowMsg(sRes.InnerXml.ToString)

        Catch ex As Exception
            Me.ShowMsg("Error consumiendo WebService:  " & ex.Message)
        End Try
    End Sub

    Private Sub ExecuteWebServiceOnPageClick(sender As System.Object, e As System.EventArgs) Handles btnWebServiceTestCurrentDoc.Click
        Dim pn, iEV As Integer
        Dim errMsg As String
        Dim sres As System.Xml.XmlDocument
        Try
            ' The string from InputBox is converted implicitly to Integer. Cancel or non-numeric
            ' input raises an exception in the conversion, and the Catch then shows its message.
            pn = InputBox("PageNumber: ")
            ' This variant sends the current document, the entered page number and the script in
            ' txtCodeScript. When the call fails with iEV greater than 0, iEV and errMsg go to
            ' ScriptingShowLineError; otherwise errMsg is shown as a web service error.
            If Not DraviVo.ThImgOps.ThGdip.SoapWebServiceExecute(Me.txtWebServiceEndpoint.Text, Me.txtWebServiceSOAPAction.Text, Me.txtWebServiceUser.Text, Me.txtWebServicePass.Text, Me.oThThumbs.oThCurrentDocument, pn, Me.txtWebServiceSOAPEnvelope.Text, Me.txtCodeScript.Text, sres, , errMsg, iEV) Then
                If iEV > 0 Then
                    Call Me.ScriptingShowLineError(iEV, errMsg, False)
                Else
                    Me.ShowMsg("Error consumiendo WebService: " & errMsg)
                End If
                Exit Sub
            End If

            Me.ShowMsg(sres.InnerXml.ToString)

        Catch ex As Exception
            Me.ShowMsg("Error consumiendo WebService: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every web service setting and both test buttons are enabled only while validation is
    ''' checked; disabling them keeps their text.
    ''' </summary>
    Private Sub UpdateWebServiceControlsEnabled(sender As System.Object, e As System.EventArgs) Handles chkWebServiceValidate.CheckedChanged
        Me.txtWebServiceEndpoint.Enabled = Me.chkWebServiceValidate.Checked
        Me.txtWebServiceSOAPAction.Enabled = Me.chkWebServiceValidate.Checked
        Me.txtWebServiceUser.Enabled = Me.chkWebServiceValidate.Checked
        Me.txtWebServicePass.Enabled = Me.chkWebServiceValidate.Checked
        Me.txtWebServiceSOAPEnvelope.Enabled = Me.chkWebServiceValidate.Checked

        Me.btnWebServiceSOAPCheck.Enabled = Me.chkWebServiceValidate.Checked
        Me.btnWebServiceTestCurrentDoc.Enabled = Me.chkWebServiceValidate.Checked
    End Sub

End Class
