' Manages the recognition templates of the selected workset, toggles the form's side panels,
' validates field settings and drives the Thuban, SharePoint and mail input options. The up and
' down methods reorder rows in lvConfigureDataExtraction, and WorksetConfigurationRecognitionSave
' writes that on-screen order back to each template on disk. PanelShowHide keeps at most one of
' its four listed panels visible and shifts oThThumbs to the right of whichever panel is shown.
' Option Compare Text makes every string comparison here case-insensitive, including the
' template-name match in the save and the checkbox-name tests in the criteria handler.
Option Compare Text
Imports MelnoRo.Localizations
Imports DraviVo
Imports DraviVo.ThImgOps
Imports Microsoft.SharePoint.Client
Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form
    Function WorksetConfigurationRecognitionUp()
        'Funcion que inserta en el indice selecionado de la colecion una registro en la posicion actual-1

        If lvConfigureDataExtraction.SelectedItems.Count = 1 Then

            ' Only acts when exactly one row is selected, so multi-selection and no selection are
            ' both ignored.
            Dim oItem = lvConfigureDataExtraction.SelectedItems(0)
            Dim iIndex = oItem.Index
            Dim iItems = lvConfigureDataExtraction.Items.Count
            ' The first row (index 0) cannot move up. For example, a row at index 3 is removed and
            ' reinserted at index 2, and EnsureVisible scrolls it into view.
            If iIndex > 0 Then
                ' The item must be removed before it is inserted again, because a ListViewItem
                ' cannot belong to two positions or lists at once.
                lvConfigureDataExtraction.Items.Remove(oItem)
                lvConfigureDataExtraction.Items.Insert(iIndex - 1, oItem)
                oItem.EnsureVisible()
            End If

        End If

    End Function
    Function WorksetConfigurationRecognitionDown()
        'Funcion que inserta en el indice seleccionado de la coleccion un registro en la posicion actual+1
        If lvConfigureDataExtraction.SelectedItems.Count = 1 Then
            Dim oItem = lvConfigureDataExtraction.SelectedItems(0)
            Dim iIndex = oItem.Index

            Dim iItems = lvConfigureDataExtraction.Items.Count
            ' The last row (index iItems - 1) cannot move down. With 5 rows, index 4 stays put,
            ' while index 2 is removed and reinserted at index 3.
            If iIndex <> iItems - 1 Then
                lvConfigureDataExtraction.Items.Remove(oItem)
                lvConfigureDataExtraction.Items.Insert(iIndex + 1, oItem)
                oItem.EnsureVisible()
            End If

        End If
    End Function
    Function WorksetConfigurationRecognitionSave() As Boolean
        Dim sMsg As String = ""
        ' The workset folder is RootPath\ImageTemplates\<workset name>\, so RootPath is expected
        ' to end with a separator.
        Dim sWorkSetpath = RootPath & "ImageTemplates\" & cmbWorkSet.Text & "\"
        Dim aConfigs As List(Of ThImgRecognitionConfig)
        Dim iCounter As Integer = 0

        'Carga en memoria todos los templates y actualiza sus ordenes respecto de la coleccion mostrada por pantalla
        If ThGdip.RecoLoadLibraryFromPath(sWorkSetpath, aConfigs, sMsg) = False Then

            ' If the template library cannot be loaded, nothing is written, and the caller gets
            ' False after the message is shown.
            ShowMsg(sMsg)
            Return False
        End If

        ' iCounter gives each on-screen row a 1-based order. With rows A, B, C, a template B whose
        ' stored order was 3 becomes 2.
        For Each oItem In lvConfigureDataExtraction.Items
            iCounter += 1

            For Each oConfig In aConfigs
                ' Matching is by name and is case-insensitive. Only templates whose order actually
                ' changed are saved, so an unchanged list writes no files. Every config with a
                ' matching name is checked, not just the first.
                If oConfig.ConfigName = oItem.text And oConfig.ConfigOrder <> iCounter Then
                    'grabar al disco el nuevo orden
                    oConfig.ConfigOrder = iCounter
                    oConfig.ConfigSave()
                End If
            Next

        Next
        ShowMsg("Configuraciones de templates guardadas con éxito")
        Return True

    End Function
    Function WorksetConfigurationRecognitionUpdateSelected(ByRef errMsg As String) As Boolean
        '20/11/2020 Funcion que actualiza el xml las propiedades cargadas en la interface en una lista de workset con entidades de la coleccion mostrada por pantalla
        Try
            ' The form is disabled while files are rewritten. The Finally block re-enables it even
            ' after an early Return or an exception.
            Me.Enabled = False
            Dim sWorkSetpath = RootPath & "ImageTemplates\" & cmbWorkSet.Text & "\"
            ' Each selected row names a template XML in the workset folder. It is loaded fresh
            ' from disk, so values not edited on screen keep their stored content.
            For Each oItem In lvConfigureDataExtraction.SelectedItems
                Dim oConfig As New ThImgRecognitionConfig
                Dim sFileName = RootPath & "ImageTemplates\" & cmbWorkSet.Text & "\" & oItem.text & ".xml"
                ' A template that cannot be parsed stops the loop. Templates already saved earlier
                ' in the loop stay saved.
                If ThGdip.ImgOpsCreateObjectFromXml(sFileName, oConfig, errMsg) = False Then
                    Return False
                End If
                With oConfig
                    ' ConfigXMLPath is set to the workset folder before ConfigSave can run on this
                    ' object.
                    .ConfigXMLPath = sWorkSetpath
                    ' An empty combo text means "leave this property as it is", so one edit can
                    ' change a single property across many templates.
                    Dim bModified = False
                    'Actualizar RecognitionTime
                    If cmbConfigureDataExtractionExecTime.Text <> "" AndAlso cmbConfigureDataExtractionExecTime.Text <> .RecognitionTime Then
                        .RecognitionTime = cmbConfigureDataExtractionExecTime.Text
                        bModified = True
                    End If
                    'Actualizar ConfigEnabled
                    If cmbConfigureDataExtractionOnOff.Text <> "" AndAlso CBool(cmbConfigureDataExtractionOnOff.Text) <> .ConfigEnabled Then
                        .ConfigEnabled = CBool(cmbConfigureDataExtractionOnOff.Text)
                        bModified = True
                    End If
                    'Actualizar OCR Extraction
                    If cmbConfigureDataExtractionOCRMode.Text <> "" OrElse cmbConfigureDataExtractionOCRLang.Text <> "" Then
                        'Modificar entidades ocr
                        If .ConfigOcrExtractionSet(cmbConfigureDataExtractionOCRMode.Text, cmbConfigureDataExtractionOCRLang.Text, errMsg) = False Then
                            Return False
                        End If

                    End If
                    If bModified Then
                        'Grabar en disco
                        .ConfigSave()
                    End If
                End With
            Next
            ' Reloads the list so the screen shows the values just written.
            WorksetConfigurationRecognitionGet()
            Return True
        Catch ex As Exception
            ' On an exception the function ends without an explicit Return, so it yields False
            ' with errMsg set.
            errMsg = "WorksetConfigurationRecognitionUpdateSelected: " & ex.Message
        Finally
            Me.Enabled = True
        End Try

    End Function
    Function PanelHideAll()
        ' PanelShowHide toggles, so calling it only for visible panels hides each of them.
        If PanelQA.Visible = True Then PanelShowHide(PanelQA)
        If PanelThubanWorkflow.Visible = True Then PanelShowHide(PanelThubanWorkflow)
        If PanelDocumentSearch.Visible = True Then PanelShowHide(PanelDocumentSearch)

    End Function
    ''' <summary>
    ''' Muestra u oculta un panel de configuración lateral
    ''' </summary>
    ''' <param name="oPanel"></param>
    Function PanelShowHide(oPanel As Panel) As Boolean
        Dim sErrMsg As String = ""
        Me.SuspendLayout()
        Try
            ' Hiding resets the panel's Left to 0. Showing instead hides the other listed panels
            ' and moves the thumbnails to the panel's right edge.
            If oPanel.Visible Then
                oPanel.Hide()
                oPanel.Left = 0
            Else
                'Verificar si es necesario el usuario admin
                If oPanel Is PanelWorkSetConfig AndAlso oUserCredentials.bIsAdmin = False Then
                    Return False
                End If
                'Hay que cerrar el documento vigente cuando se muestra el panel QA
                If oPanel Is PanelQA Then
                    ' The open document is closed before the QA panel appears. Any error text from
                    ' the close lands in sErrMsg and is not shown.
                    oThThumbs.oThDocumentViewer.DocumentClose(sErrMsg)

                    'Muestra u oculta pamel con opciones personalizables de borrado de paginas en blanco
                    PanelBlankPagesCriteria.Visible = chkAllowCustomDeleteBlankPagesCriteria.Checked
                End If
                oPanel.Show()
                ' At most one of these four panels stays visible after a show.
                Dim aPanels As New List(Of Panel) From {PanelDocumentSearch, PanelWorkSetConfig, PanelThubanWorkflow, PanelQA}
                For Each pnl In aPanels
                    If pnl IsNot oPanel Then
                        pnl.Visible = False
                    End If
                Next
                ' oThThumbs starts where the shown panel ends. For example, a 300-pixel-wide panel
                ' puts the thumbnails at Left = 300.
                oThThumbs.Left = oPanel.Width
            End If
            ' Controls are resized in both the show and hide branches, after the visibility
            ' changes.
            ResizeControls()
        Catch ex As Exception
            ' Errors are only logged, and the panels stay in whatever state was reached before the
            ' failure.
            ThGdip.DralanexTrackLog("DRALANEX", "ckDesktop.PanelShowHide", 1, 1, ex.Message)
        Finally
            Me.ResumeLayout()
        End Try
    End Function
    Function ValidateFields() As Boolean
        Try
            'validar que los valores de tamaño final del campo sean coherentes
            If txt_FieldMinSize.Value < 0 OrElse txt_FieldMinSize.Value > 100 Then
                ShowMsg(ckLocalizations.ValidationText07)
                txt_FieldMinSize.Focus()
                Return False
            End If
            If txt_FieldMaxSize.Value < 0 OrElse txt_FieldMaxSize.Value > 200 Then
                ShowMsg(ckLocalizations.ValidationText07)
                txt_FieldMaxSize.Focus()
                Return False
            End If
            'Validar que el valor mayor del compo sea mayor que el menor
            If txt_FieldMaxSize.Value < txt_FieldMinSize.Value Then
                ShowMsg(ckLocalizations.ValidationText08)
                txt_FieldMaxSize.Focus()
                Return False
            End If
            'Validate FieldName
            If Not ThGdip.DataValidateTextForFileSystem(txt_FieldName.Text) Then
                ShowMsg(ckLocalizations.ValidationText09)
                txt_FieldName.Focus()
                Return False
            End If


            Return True
        Catch ex As Exception
            ' After an exception the function falls through and yields False.
            ShowMsg("ObdeRo.ValidateFields: " & ex.Message)
        End Try

    End Function
    Function ValidateFieldContent(CharacterMin As Integer, CharacterMax As Integer, box As TextBox) As Boolean
        Dim op As Integer
        Dim l As Integer
        ' Each character of the box is tested on its own. One character such as "a" shows
        ' ValidationText10, empties the box and returns False.
        For op = 1 To Len(box.Text)
            If IsNumeric(Mid$(box.Text, op, 1)) = False Then
                ShowMsg(ckLocalizations.ValidationText10)
                box.Clear()
                Return False

            End If
        Next op
        ' An empty box fails with ValidationText11 and is left empty.
        If box.Text = "" Then
            ShowMsg(ckLocalizations.ValidationText11)
            Return False
        ElseIf box.Text < CharacterMin OrElse box.Text > CharacterMax Then
            ShowMsg(ckLocalizations.ValidationText12 & "  " & CharacterMin & " - " & CharacterMax)
            box.Clear()
            Return False
        Else
            If l <> 1 Then Return True

        End If
    End Function
    Private Sub OnInputFolderBrowseClick(sender As Object, e As EventArgs) Handles btnInputFolderPick.Click
        DirectorySelect(txtInputFolder)
    End Sub
    Private Sub OnThubanImportToggled(sender As Object, e As EventArgs) Handles chkThubanImport.CheckedChanged
        EnableDisableParentControls(chkThubanImport)
    End Sub
    Private Sub OnThubanSecFilePickClick(sender As Object, e As EventArgs) Handles btnThubanInputMode.Click
        ' Opens the secure-file manager for "Thuban", preselected with the current combo text. The
        ' fields are refreshed whether or not a file was accepted.
        Dim oResponse = Functions.Security.UI.frmSecFilesManager.Pick(Me, "Thuban", cmbThubanInputMode.Text)
        UpdateSecFilesFields()
        If oResponse.Accepted Then
            cmbThubanInputMode.Text = oResponse.Name
        End If
    End Sub
    Private Sub OnThubanCheckConnectionClick(sender As Object, e As EventArgs) Handles btnThubanInputCheckConnection.Click
        Try
            UpdateSecFilesFields()
            Dim sMsg As String
            Dim sServerProxy As String = ""
            Dim sHttpPreviousUrl As String = ""
            Dim sEndPoint As String = ""
            Dim sRestUser As String = ""
            Dim sRestPassword As String = ""

            ' With no secure file chosen, the combo is flagged through DataValidateField and no
            ' connection is attempted.
            If cmbThubanInputMode.Text = "" Then
                ThGdip.DataValidateField(cmbThubanInputMode, "", True, True, True, "")
                Exit Sub
            End If
            ' "[Integrated]" takes proxy, URL, endpoint and user from the signed-in user's
            ' credentials and decodes the stored password. Any other choice passes only a prefixed
            ' secure-file name as the endpoint, with the other values left empty.
            If cmbThubanInputMode.Text = "[Integrated]" Then
                sServerProxy = oUserCredentials.ElvenixHttpProxyServer
                sHttpPreviousUrl = oUserCredentials.ElvenixHttpPreviousURL
                sEndPoint = oUserCredentials.ElvenixHttpEndPoint
                sRestUser = oUserCredentials.ElvenixHttpUser
                sRestPassword = ThGdip.oUserCredential.oAddressBook.DecodeConfig(oUserCredentials.ElvenixHTTPPassword)


            Else
                sEndPoint = SQL_SECFILE_PREFIX & cmbThubanInputMode.Text
            End If
            ' Both lists are cleared before the query, so a failed connection leaves them empty.
            cmbThubanInputFieldsCriteriaClass.Items.Clear()
            txtThubanInputWorkflowTray.Items.Clear()

            Dim aResults As New List(Of String)
            ' The class query alone decides the success or failure message. A failed tray query is
            ' not reported and only leaves the tray list empty.
            If ThubanJsonServices.ThubanUserGetClasses(sServerProxy, sHttpPreviousUrl, sEndPoint, sRestUser, sRestPassword, "search", aResults, 3, sMsg) Then
                For Each sItem In aResults
                    cmbThubanInputFieldsCriteriaClass.Items.Add(sItem)
                Next
                'Recorrer workflow-trays
                If ThubanJsonServices.ThubanTrayListGet(sServerProxy, sHttpPreviousUrl, sEndPoint, sRestUser, sRestPassword, "true", aResults, 3, sMsg) Then
                    For Each sTray In aResults
                        txtThubanInputWorkflowTray.Items.Add(sTray)
                    Next
                End If


                ShowMsg(ckLocalizations.Thuban_CheckConectionOK)
            Else
                ShowMsg(ckLocalizations.Thuban_CheckConectionFailed & vbNewLine & sMsg)
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1)
        End Try
    End Sub
    Private Sub OnThubanFieldsCriteriaDisable(sender As Object, e As EventArgs)
        txtThubanInputFieldsCriteria.Enabled = False
    End Sub
    Private Sub OnThubanTrayCriteriaDisable(sender As Object, e As EventArgs)
        txtThubanInputSQLCriteria.Enabled = False
        txtThubanInputFieldsCriteria.Enabled = False
    End Sub

    Private Sub OnThubanCriteriaCheckChanged(sender As Object, e As EventArgs) Handles chkThubanInputFieldsCriteria.CheckedChanged, chkThubanInputSQLCriteria.CheckedChanged, chkThubanInputWorkflowTray.CheckedChanged
        ' The three criteria checkboxes work as one exclusive group. Checking one unchecks the
        ' other two, and unchecking a box changes nothing.
        If sender.name = "chkThubanInputFieldsCriteria" And sender.checked Then
            ' Setting Checked = False raises this handler again for the other boxes. Their checked
            ' state is then False, so those calls fall through without effect.
            chkThubanInputSQLCriteria.Checked = False
            chkThubanInputWorkflowTray.Checked = False
            Return
        End If
        If sender.name = "chkThubanInputSQLCriteria" And sender.checked Then
            chkThubanInputFieldsCriteria.Checked = False
            chkThubanInputWorkflowTray.Checked = False
            Return
        End If
        If sender.name = "chkThubanInputWorkflowTray" And sender.checked Then
            chkThubanInputFieldsCriteria.Checked = False
            chkThubanInputSQLCriteria.Checked = False
            Return
        End If

    End Sub

    Private Sub OnThubanImportClick(sender As Object, e As EventArgs) Handles btnBatchImportFromTh.Click
        Dim sMsg As String = ""
        ' On failure BatchImportFromTh supplies the text that is shown.
        If Not BatchImportFromTh(sMsg) Then
            ShowMsg(sMsg)
        End If

    End Sub

    Private Sub OnThubanImportSecondaryClick(sender As Object, e As EventArgs)
        Dim sMsg As String = ""
        If Not BatchImportFromTh(sMsg) Then
            ShowMsg(sMsg)
        End If
    End Sub

    '2024-01-08
    Private Sub OnSharepointInputToggled(sender As Object, e As EventArgs) Handles chkSharepointInput.CheckedChanged
        EnableDisableParentControls(chkSharepointInput)

    End Sub

    Private Sub OnSharepointListsLoadClick(sender As Object, e As EventArgs) Handles btnSharepointInputCheckLibrary.Click
        Dim sMsg As String
        Dim ctx As ClientContext = Nothing

        Try
            Dim client = New Functions.ckSharepoint

            ' Connects using the chosen secure file and fills ctx. On failure the message includes
            ' the secure-file text as the URL.
            If client.Connect(cmbSharepointInputSecFile.Text, ctx, 1, sMsg) Then
                lvSharepointInputLists.Items.Clear()
                Dim lists As ListCollection = ctx.Web.Lists
                ctx.Load(lists)
                ' ExecuteQueryAsync is waited on synchronously, so the form blocks until the list
                ' collection is fetched.
                ctx.ExecuteQueryAsync().Wait()
                For Each oItem As Microsoft.SharePoint.Client.List In lists
                    ' Each row shows the list title, its creation time and its item count.
                    ' SubItems(0) is the row's own text, so setting it repeats the title.
                    Dim oResults = lvSharepointInputLists.Items.Add(oItem.Title)
                    oResults.SubItems.Item(0).Text = oItem.Title
                    oResults.SubItems.Add(oItem.Created.ToString)
                    oResults.SubItems.Add(oItem.ItemCount)
                Next

            Else
                ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & sMsg & vbNewLine & vbNewLine & "URL: " & cmbSharepointInputSecFile.Text)
            End If
        Catch ex As Exception
            ShowMsg(ex.Message)

        Finally
            ' The client context is disposed on every path once Connect has produced one.
            If ctx IsNot Nothing Then ctx.Dispose()
        End Try
    End Sub

    Private Sub OnSharepointSampleQueryClick(sender As Object, e As EventArgs) Handles btnSharepointInputDefaultCriteria.Click
        ' A sample CAML view with one equality filter and a RowLimit of 100, meant to be edited by
        ' the user.
        Dim sDefaultQuery =
        "<View><Query><Where><Eq><FieldRef Name='NroFactura'/> <Value Type='Number'>2874</Value></Eq></Where></Query><RowLimit>100</RowLimit></View>"
        rtSharepointInputCriteria.Text = sDefaultQuery

    End Sub

    Private Sub OnSharepointImportClick(sender As Object, e As EventArgs) Handles btnSharepointInputQuery.Click

        BatchImportFromSharepoint()

    End Sub

    Private Sub OnSharepointSecFilePickClick(sender As Object, e As EventArgs) Handles btnSharepointInputSecFile.Click
        Functions.Security.UI.SecFileCombo.PickInto(cmbSharepointInputSecFile, "Sharepoint", Me)
    End Sub

    Private Sub OnSharepointCheckConnectionClick(sender As Object, e As EventArgs) Handles btnSharepointInputCheckSite.Click
        Dim sMsg As String
        Dim ctx As ClientContext = Nothing
        Try
            Dim client = New Functions.ckSharepoint
            ' Only tests that the connection works. Exceptions produce the same failure message as
            ' a refused connection.
            If client.Connect(cmbSharepointInputSecFile.Text, ctx, 1, sMsg) Then
                ShowMsg(ckLocalizations.Sharepoint_ConnectionOK & vbNewLine & vbNewLine & "SecFile: " & cmbSharepointInputSecFile.Text)
            Else
                ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & sMsg & vbNewLine & vbNewLine & "SecFile: " & cmbSharepointInputSecFile.Text)
            End If
        Catch ex As Exception
            ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & ex.Message & vbNewLine & vbNewLine & "SecFile: " & cmbSharepointInputSecFile.Text)
        Finally
            If ctx IsNot Nothing Then ctx.Dispose()
        End Try


    End Sub

    Private Sub OnSharepointListSelectionChanged(sender As Object, e As EventArgs) Handles lvSharepointInputLists.SelectedIndexChanged
        If lvSharepointInputLists.SelectedItems.Count > 0 Then
            ' Only the first selected list is used. Its title is copied into the library textbox.
            txtSharepointInputLibrary.Text = lvSharepointInputLists.SelectedItems(0).Text.ToString
        End If
    End Sub

    Private Sub OnSharepointImportButtonClick(sender As Object, e As EventArgs) Handles btnBatchImportFromSp.Click
        BatchImportFromSharepoint()
    End Sub
    Private Sub OnEmailInputToggled(sender As Object, e As EventArgs) Handles chkEmailInput.CheckedChanged
        EnableDisableParentControls(chkEmailInput)

    End Sub
    Private Sub OnEmailSecFilePickClick(sender As Object, e As EventArgs) Handles btnEmailInputSecFile.Click
        ' The mail input uses "Azure" secure files.
        Functions.Security.UI.SecFileCombo.PickInto(cmbEmailInputSecFile, "Azure", Me)
    End Sub
    Private Sub OnEmailFoldersLoadClick(sender As Object, e As EventArgs) Handles btnEmailInputVerify.Click
        Try
            Me.Enabled = False
            Dim sMsg As String = ""

            Dim oFoldersIds As New Dictionary(Of String, String)
            'Conectar y leer los folders disponibles
            If Functions.ckAzure.MailGetFolders(cmbEmailInputSecFile.Text, txtEmailInputMailboxName.Text, oFoldersIds, sMsg) Then
                ' The combo is cleared only after a successful read, so a failed check keeps the
                ' earlier folder names.
                cmbEmailInputFolderName.Items.Clear()

                For Each oItem In oFoldersIds
                    cmbEmailInputFolderName.Items.Add(oItem.Value)
                Next
                ShowMsg("Successful conection!")
            Else
                ShowMsg(sMsg)
            End If


        Catch ex As Exception
            ShowMsg("ObdeRo.EmailInputVerify: " & ex.Message)

        Finally
            Me.Enabled = True
        End Try

    End Sub
    ''' <summary>
    ''' Imports up to nupEmailInputCount mails of the workset's mailbox into the selected batch
    ''' (ThBatch.CaptureFromMail) and shows the last document. False with errMsg set on failure.
    ''' </summary>
    Public Function BatchImportFromMail(ByRef errMsg As String) As Boolean
        Try
            Me.Enabled = False
            ' A batch must be selected before capture. BatchCheckSelected fills errMsg when it is
            ' not.
            If Not BatchCheckSelected(errMsg) Then Return False
            If Not oThThumbs.oThBatch.CaptureFromMail(errMsg, True, CInt(nupEmailInputCount.Value)) Then Return False
            ' After import the last document of the batch is shown. For example, a batch of 3
            ' shows document 3, and an empty batch shows nothing.
            oThThumbs.CurrentDocument = oThThumbs.BatchDocumentsCount
            If oThThumbs.CurrentDocument = 0 Then
                oThThumbs.ShowNothing()
            Else
                oThThumbs.ShowDoc(oThThumbs.CurrentDocument, True, oThThumbs.FrameGetFirstPageOrder, 0)
            End If
            Return True
        Catch ex As Exception
            errMsg = "ObdeRo.BatchImportFromMail: " & ex.Message
            Return False
        Finally
            Me.Enabled = True
        End Try
    End Function

    Private Sub OnEmailImportClick(sender As Object, e As EventArgs) Handles btnBatchImportFromMail.Click
        Try
            Dim msg As String = ""
            If Not BatchImportFromMail(msg) Then
                ShowMsg(msg)
            End If

        Catch ex As Exception
            ShowMsg("ObdeRo.EmailInputDownload: " & ex.Message)

        End Try

    End Sub
    Private Sub OnEmailFieldsDefaultFill(sender As Object, e As EventArgs) Handles btnEmailInputFields.Click
        ' Defaults are filled in only when the box is empty, so text the user entered is never
        ' overwritten.
        If String.IsNullOrEmpty(rtEmailInputFields.Text) Then
            '2023-02-26 agreagsr opciones extraidas del mail
            Dim xNewSettings As New CaptureMailSettings("")
            rtEmailInputFields.Text = xNewSettings.Fields
        End If

    End Sub

    Private Sub OnEmailDownloadPathBrowseClick(sender As Object, e As EventArgs) Handles btnEmailIInputDownloadPath.Click
        DirectorySelect(txtEmailIInputDownloadPath)
    End Sub

    Private Sub OnDeleteBlankPagesCheckedChanged(sender As Object, e As EventArgs) Handles chk_DeleteBlankPages.CheckedChanged
        ' The options that depend on blank-page deletion appear only while it is checked.
        If chk_DeleteBlankPages.Checked = True Then
            chk_HaltIfTwoBlankPagesDetected.Visible = True
            chkAllowCustomDeleteBlankPagesCriteria.Visible = True
            Label_bytePixel.Visible = True
            txt_DeleteBlankPagesCriteria.Visible = True

        Else
            chk_HaltIfTwoBlankPagesDetected.Visible = False
            chkAllowCustomDeleteBlankPagesCriteria.Visible = False
            Label_bytePixel.Visible = False
            txt_DeleteBlankPagesCriteria.Visible = False
            Label_bytePixel.Visible = False
            txt_DeleteBlankPagesCriteria.Visible = False
        End If
        ' Called directly because that handler fires only when its own checkbox changes. This
        ' keeps the criteria controls in step with this checkbox.
        OnBlankPagesCriteriaStateChanged(Nothing, Nothing)
    End Sub

    Private Sub OnBlankPagesCriteriaStateChanged(sender As Object, e As EventArgs) Handles chkAllowCustomDeleteBlankPagesCriteria.CheckedChanged
        ' When custom criteria are active, the plain criteria text is locked and the button for
        ' the custom panel appears. Otherwise the text stays editable.
        If chk_DeleteBlankPages.Checked AndAlso chkAllowCustomDeleteBlankPagesCriteria.Checked Then
            txt_DeleteBlankPagesCriteria.Enabled = False
            btnAllowCustomDeleteBlankPagesCriteria.Visible = True
        Else
            txt_DeleteBlankPagesCriteria.Enabled = True
            btnAllowCustomDeleteBlankPagesCriteria.Visible = False
        End If
    End Sub
    Private Sub OnBlankPagesCriteriaCheckedChanged(sender As Object, e As EventArgs) Handles btnAllowCustomDeleteBlankPagesCriteria.Click
        ' The custom criteria panel follows the checkbox. Toggling the QA panel then shows it if
        ' hidden, where PanelShowHide sets the criteria panel from the same checkbox again, or
        ' hides it if it is already visible.
        PanelBlankPagesCriteria.Visible = chkAllowCustomDeleteBlankPagesCriteria.Checked
        PanelBlankPagesCriteria.Enabled = chkAllowCustomDeleteBlankPagesCriteria.Checked
        PanelShowHide(PanelQA)
    End Sub

End Class
