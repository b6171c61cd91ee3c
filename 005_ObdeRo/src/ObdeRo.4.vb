' Keeps the document navigation toolbar and status bar in step with the loaded batch, fills the
' work-set and batch combo boxes, and drives creating, selecting and importing into batches.
' cmbWorkSet.Text and cmbBatches.Text name the current work set and batch, and oThThumbs.oThBatch
' is the batch object that the counters read and BatchNew replaces. An import runs
' BatchImportFromDir, then BatchImportFromSpecificDir, then BatchCheckSelected, which may pick a
' pending batch through BatchCheckSingleBatch or start a new one, and finally
' oThThumbs.AddImagesFromDirectory. Option Compare Text makes the string equality tests and Select
' Case matches here ignore case, so "allpages" matches "AllPages".
Option Compare Text

Imports MelnoRo
Imports MelnoRo.Localizations
Imports DraviVo

Partial Public Class ObdeRo
    Inherits Form

    ''' <summary>
    ''' Shows total and current document numbers in the toolbar, enables the navigation buttons, and
    ''' updates the batch status label from the current batch's counts.
    ''' </summary>
    Private Sub UpdateDocumentCounters(ByVal iTotal As Integer, ByVal iCurrent As Integer, ByVal iTotalPages As Integer)

        ' Aqui me aseguro de que la llamada pueda hacer Invoke del Main Thread para actualizar los contols
        If Me.InvokeRequired Then
            ' BeginInvoke posts the same call to the UI thread and returns at once, so a worker
            ' thread never touches the controls and never waits for the update.
            Me.BeginInvoke(Sub() UpdateDocumentCounters(iTotal, iCurrent, iTotalPages))
            Return
        End If

        Try
            Dim sStatPages As String = ""

            ' While cancelAction holds any text, only the total field is touched, and only when
            ' its text changes, so repeated calls during a cancelled action skip the rest of the
            ' refresh.
            If cancelAction <> "" Then
                Dim iTot As String = iTotal.ToString
                If txtDocsTotal.Text <> iTot Then
                    txtDocsTotal.Text = iTot
                    txtDocsTotal.AutoSize = True
                    ' AutoSize and Refresh make the field take its new width and repaint at once,
                    ' for example when the total grows from 9 to 10 digits wide.
                    txtDocsTotal.TextBox.Refresh()
                End If
                Exit Sub
            End If

            ' Zero means no document is shown, so fields are blanked and all navigation is
            ' disabled. With iCurrent 1 of iTotal 5, Prev and First are off and Next and Last are
            ' on; at 5 of 5 it is the reverse; at 1 of 1 all four are off.
            If iCurrent = 0 Then
                txtDocsTotal.Text = ""
                txtDocCurrent.Text = ""
                txtDocCurrent.Enabled = False
                btnDocPrev.Enabled = False
                btnDocNext.Enabled = False
                btnDocFirst.Enabled = False
                btnDocLast.Enabled = False
            Else
                txtDocCurrent.Enabled = True
                txtDocsTotal.Text = iTotal.ToString
                txtDocCurrent.Text = iCurrent.ToString
                btnDocPrev.Enabled = (iCurrent > 1)
                btnDocFirst.Enabled = (iCurrent > 1)
                btnDocNext.Enabled = (iCurrent < iTotal)
                btnDocLast.Enabled = (iCurrent < iTotal)
            End If

            ' The status text is compared with the literal empty-batch string, so an empty batch
            ' hides the label. ResizeStatusBar runs only when visibility actually flips.
            sStatPages = oThThumbs.oThBatch.DocumentsCount() & " Docs " & oThThumbs.oThBatch.BatchPagesCount(0) & " Imgs"
            If sStatPages = "0 Docs 0 Imgs" Then
                StatusBatchPages.Text = ""
                If StatusBatchPages.Visible = True Then
                    StatusBatchPages.Visible = False
                    Me.ResizeStatusBar()
                End If
            Else
                StatusBatchPages.Text = sStatPages
                If StatusBatchPages.Visible = False Then
                    StatusBatchPages.Visible = True
                    Me.ResizeStatusBar()
                End If
            End If

            ' Any leftover search state is cleared on every counter update while the search panel
            ' is hidden.
            If PanelDocumentSearch.Visible = False Then
                DocumentSearchClean()
            End If

        Catch ex As Exception
            ' Some invalid change that happends sometimes
        End Try

    End Sub

    ''' <summary>
    ''' Has a KeyUp handler signature, so it can be attached to other controls and send their key
    ''' releases to the form's own FormKeyUp logic.
    ''' </summary>
    Private Sub ForwardKeyUp(sender As Object, e As KeyEventArgs)
        FormKeyUp(sender, e)
    End Sub

    ''' <summary>
    ''' Hide and ShowDocumentOnDoubleClick share the same image; a value not listed leaves the
    ''' current image unchanged.
    ''' </summary>
    Private Sub SetThumbViewImage(ByVal view As ThumbsDocumentView)
        Select Case view
            Case ThumbsDocumentView.Hide, ThumbsDocumentView.ShowDocumentOnDoubleClick
                btnThumbView.Image = My.Resources.Resources.botonViewNone
            Case ThumbsDocumentView.Right
                btnThumbView.Image = My.Resources.Resources.botonViewRightLeft
            Case ThumbsDocumentView.Down
                btnThumbView.Image = My.Resources.Resources.botonViewTopBottom
        End Select
    End Sub

    Private Sub ClearBatchText(sLabel As String)
        cmbBatches.Text = ""
    End Sub

    ''' <summary>
    ''' All five filter buttons are reset to gray first, so exactly one ends up highlighted. An
    ''' empty criteria means the by-documents view. Blank-page views swap Delete and Rotate for
    ''' Keep.
    ''' </summary>
    Private Sub HighlightValidateCriteria(sShowCriteria As String)
        btnValidateQAShowBlankPages.BackColor = Color.LightGray
        btnValidateQAShowAllPages.BackColor = Color.LightGray
        btnValidateQAShowByDocs.BackColor = Color.LightGray
        btnValidateQAShowByFields.BackColor = Color.LightGray
        btnValidateQAShowConsecutiveBlank.BackColor = Color.LightGray

        Select Case sShowCriteria
            Case ""
                btnValidateQAShowByDocs.BackColor = Color.PaleVioletRed
                btnValidateQActionDeletePages.Visible = True
                btnValidateQActionKeepPages.Visible = False
                btnValidateQActionRotatePages.Visible = True
            Case "AllPages"
                btnValidateQAShowAllPages.BackColor = Color.PaleVioletRed
                btnValidateQActionDeletePages.Visible = True
                btnValidateQActionKeepPages.Visible = False
                btnValidateQActionRotatePages.Visible = True
            Case "Field"
                btnValidateQAShowByFields.BackColor = Color.PaleVioletRed
                btnValidateQActionDeletePages.Visible = True
                btnValidateQActionKeepPages.Visible = False
                btnValidateQActionRotatePages.Visible = True
            Case "BlankPagesConsecutive"
                btnValidateQAShowConsecutiveBlank.BackColor = Color.PaleVioletRed
                btnValidateQActionDeletePages.Visible = False
                btnValidateQActionKeepPages.Visible = True
                btnValidateQActionRotatePages.Visible = False
            Case "BlankPages"
                btnValidateQAShowBlankPages.BackColor = Color.PaleVioletRed
                btnValidateQActionDeletePages.Visible = False
                btnValidateQActionKeepPages.Visible = True
                btnValidateQActionRotatePages.Visible = False
            Case Else
                ' For an unknown criteria all buttons stay gray and the action buttons keep their
                ' previous visibility.
                ShowMsg("Unexpected show criteria in Thumbs: " & sShowCriteria, MessageBoxButtons.OK, "Captika Software", 0)
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the batch list only when the work-set folder exists. WorkingPath is joined directly
    ''' to the work-set name, so it must end with a separator. Pass clearText False to keep the
    ''' typed text.
    ''' </summary>
    Private Sub RefreshBatchList(Optional clearText As Boolean = True)

        cmbBatches.Items.Clear()
        If clearText Then cmbBatches.Text = ""
        If My.Computer.FileSystem.DirectoryExists(oThThumbs.WorkingPath & cmbWorkSet.Text) Then
            Dim oList As List(Of String) = oThThumbs.BatchGetLists(True)
            If Not oList Is Nothing Then
                For Each batch As String In oList
                    cmbBatches.Items.Add(batch)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on each click of the combo and only appends names it does not yet contain, so the
    ''' selection and text survive. Names whose folders disappeared stay in the list.
    ''' </summary>
    Private Sub AddMissingBatches() Handles cmbBatches.Click
        Dim oList As List(Of String) = New List(Of String)
        If My.Computer.FileSystem.DirectoryExists(oThThumbs.WorkingPath & cmbWorkSet.Text) Then
            oList = oThThumbs.BatchGetLists(True)
            If Not oList Is Nothing Then
                For Each batch As String In oList
                    If Not cmbBatches.Items.Contains(batch) Then
                        cmbBatches.Items.Add(batch)
                    End If
                Next
            End If
        End If
    End Sub

    Public Function WorkSetRefreshList() As Boolean
        WorkSetRefreshList(cmbWorkSet)
    End Function

    ''' <summary>
    ''' comboBox is typed Object, so Items and Text are resolved late at run time, and any control
    ''' with those members can be filled from WorksetsGetList(False, False).
    ''' </summary>
    Public Sub WorkSetRefreshList(ByRef comboBox As Object)
        comboBox.Items.Clear()
        comboBox.Text = ""

        Dim oListOfNames As List(Of String) = oUserCredentials.WorksetsGetList(False, False)

        For Each sName As String In oListOfNames
            comboBox.Items.Add(sName)
        Next
    End Sub

    ''' <summary>
    ''' Returns True when a pending batch was selected in single-batch mode or a new batch was
    ''' created and started. The loop exits toward creation only when the chosen name has no folder
    ''' yet.
    ''' </summary>
    Public Function BatchNew(Optional sBatchName As String = "", Optional retry As Boolean = True) As Boolean
        Dim sResp As String = ""
        Dim oErrMsg As String = ""

        Try

            If cmbWorkSet.Text = "" Then
                ShowMsg(ckLocalizations.TelmerenScanDesktopText4, MessageBoxButtons.OK, "Captika Software", 0)
                Return False
            End If

            ' The work set is known to be non-empty here, so True means a pending batch was
            ' already put in cmbBatches and no new batch is made.
            If BatchCheckSingleBatch(True, oErrMsg) Then
                Return True
            End If

            Dim sBatchFullPath As String

            ' Si ya viene un nombre propuesto lo usamos como estaba pensado sino se lo pedimos al usuario
            Do
                If sBatchName = "" Then
                    sResp = InputBox(ckLocalizations.TelmerenScanDesktopText5, "Captika")
                Else
                    sResp = sBatchName
                End If

                ' An empty reply, which is also what InputBox gives on Cancel, stops without
                ' creating anything.
                If sResp = "" Then Return False

                ' A name with characters the file system rejects shows a message and goes round
                ' the loop again.
                If Not ThImgOps.ThGdip.DataValidateTextForFileSystem(sResp) Then
                    ShowMsg(ckLocalizations.TelmerenScanDesktopText6 & sResp & " contiene caracteres invalidos!. Ingrese otro nombre por favor!", MessageBoxButtons.OK, "Captika Software", 0)
                Else

                    ' Sacamos la ruta completa para continuar
                    sBatchFullPath = oThThumbs.WorkingPath & cmbWorkSet.Text & "\" & sResp
                    ' A free name leaves the loop to creation. An existing one is either reused
                    ' (retry False) or reported so the user can type another (retry True).
                    If Not My.Computer.FileSystem.DirectoryExists(sBatchFullPath) Then Exit Do

                    ' Si retry = True dejamos que reingrese el nombre sino, usamos el batch existente y salimos
                    If retry = False Then

                        ' Si el directorio contiene el BatchDefinition y el AsyncProcessing el batch se esta liberando
                        ' en segundo plano
                        If My.Computer.FileSystem.FileExists(sBatchFullPath & "\BatchDefinition.xml") _
                            AndAlso My.Computer.FileSystem.FileExists(oThThumbs.WorkingPath & cmbWorkSet.Text & "\" & sResp & "\AsyncProcessing.xml") Then
                            ' A folder holding both BatchDefinition.xml and AsyncProcessing.xml is
                            ' refused instead of being reused.
                            ShowMsg("El batch " & sResp & " no se encuentra liberando en segundo plano!", MessageBoxButtons.OK, "Captika Software", 0)
                            Return False
                        End If

                        ' Si el batch ya existe simplemente lo fijamos
                        If Not cmbBatches.Items.Contains(sResp) Then
                            cmbBatches.Items.Add(sResp)
                        End If

                        ' The existing batch becomes the selection, but False is returned because
                        ' nothing was created; callers read cmbBatches.Text to find it.
                        cmbBatches.Text = sResp
                        Return False
                    End If

                    ShowMsg(ckLocalizations.TelmerenScanDesktopText6 & sResp & " " & ckLocalizations.TelmerenScanDesktopText7, MessageBoxButtons.OK, "Captika Software", 0)
                End If

                ' Clearing the proposed name makes every later pass prompt the user instead of
                ' retrying the same rejected name.
                sBatchName = ""
            Loop

            ' Crear el directorio de trabajo del lote dentro de la carpeta del work set
            My.Computer.FileSystem.CreateDirectory(sBatchFullPath)
            ' Valido la creacion del batch antes de continuar
            If Not My.Computer.FileSystem.DirectoryExists(sBatchFullPath) Then
                ShowMsg(ckLocalizations.TelmerenScanDesktopText8, MessageBoxButtons.OK, "Captika Software", 0)
                Return False
            End If

            My.Computer.FileSystem.CreateDirectory(sBatchFullPath)
            ' The name is selected before BatchStartup because cmbBatches.Text is passed to it as
            ' the batch name.
            cmbBatches.Items.Add(sResp)
            cmbBatches.Text = sResp

            Dim oThBatch As New ThBatch

            ' En este punto el nuevo batch ya fue validado que no existe así que usamos la rutina de startup
            ' que crea el nuevo registro de batch y documentos y realiza la inicializacion
            If Not oThBatch.BatchStartup(cmbWorkSet.Text, "", cmbBatches.Text, oErrMsg) Then
                ShowMsg("ObdeRo.BatchNew: " & oErrMsg, MessageBoxButtons.OK, "Captika Software", 1)
                Return False
            End If

            ' The form's current batch is replaced only after BatchStartup succeeds, and the
            ' work-set configuration is then applied to it.
            oThThumbs.oThBatch = oThBatch
            WorksetConfigurationApply(oErrMsg)

            Return True

        Catch ex As Exception
            ShowMsg("ObdeRo.BatchNew: " & ex.Message, MessageBoxButtons.OK, "Captika Software", 0)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Makes sure a batch is ready before images are added. With no batch named, it needs the
    ''' work-set XML under the root Batches folder, then tries a pending batch, and else starts a
    ''' new one. The result is that of WorksetConfigurationApply.
    ''' </summary>
    Public Function BatchCheckSelected(ByRef errMsg As String) As Boolean
        Try

            If cmbBatches.Text = "" Then
                ' Si no hay batch indicado y tenemos activa la propiedad de SingleBatch procesamos el work set propuesto con CheckSingleBatch
                If Not My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet() & "Batches\" & cmbWorkSet.Text & ".XML") Then
                    errMsg = Replace(ckLocalizations.ObdeRoCheckBach, "%cmbWorkSet.Text%", cmbWorkSet.Text)
                    Return False
                End If

                If Not BatchCheckSingleBatch(bShowMsg:=True, errMsg:=errMsg) Then
                    ' No hay batch, o el proximo batch disponible de acuerdo al user role y privilegios
                    ' De no ser el caso creamos un Batch nuevo
                    Dim tmpBatch As New ThBatch
                    ' An empty batch name lets BatchStartup choose the name, which is read back
                    ' from BatchName and shown in the combo.
                    If Not tmpBatch.BatchStartup(cmbWorkSet.Text, "", "", errMsg) Then
                        Return False
                    End If
                    Dim sNewBatchName As String = tmpBatch.BatchName

                    cmbBatches.Items.Add(sNewBatchName)
                    cmbBatches.Text = sNewBatchName
                    tmpBatch = Nothing
                    ' The thumbnail view takes the filter criteria from txtFramesShowCriteria for
                    ' the newly started batch.
                    oThThumbs.ShowCriteria = txtFramesShowCriteria.Text
                End If

            ElseIf chkCaptureProtectBatchImport.Checked AndAlso oThThumbs.oThBatch.DocumentsCount() > 0 Then
                ' Ya existe un lote abierto
                ' Si no puede importar a lotes abiertos lo notificamos
                errMsg = Replace("El plan de trabajo %cmbWorkSet.Text% no permite importar imágenes en lotes que ya contienen documentos", "%cmbWorkSet.Text%", cmbWorkSet.Text)
                ' The protection flag blocks importing only when the open batch already holds at
                ' least one document.
                Return False
            End If
            Return WorksetConfigurationApply(errMsg)
        Catch ex As Exception
            ' The exception is only logged, and the function then returns its default value,
            ' False.
            ThImgOps.ThGdip.DralanexTrackLog("CAPTIKA", "ckDesktop.BatchCheckSelected", 1, 1, "ckDesktop.BatchCheckSelected: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True for an empty work set and after selecting a pending batch. It returns False
    ''' when single-batch mode is off, when none are pending, or after an exception.
    ''' </summary>
    Public Function BatchCheckSingleBatch(bShowMsg As Boolean, ByRef errMsg As String) As Boolean

        Try

            ' Si no hay workset indicado o no tenemos activa la propiedad de SingleBatch salimos sin más porque no hay nada que hacer
            If cmbWorkSet.Text = "" Then Return True
            If Not chkCaptureSingleBatch.Checked Then Return False

            Dim oPendingBatches As New List(Of String)
            oPendingBatches = oUserCredentials.BatchGetLists(cmbWorkSet.Text, True)
            If oPendingBatches.Count > 0 Then
                ' Only the first pending batch from the list is chosen; the message reports how
                ' many there were.
                cmbBatches.Text = oPendingBatches(0)
                If bShowMsg Then
                    ' The three placeholders in the localized text are replaced with the pending
                    ' count, a line break and the chosen batch name.
                    ShowMsg(Replace(Replace(Replace(ckLocalizations.ObdeRoCheckSingleBatch, "%oPendingBatches.Count%", oPendingBatches.Count), "%vbCrLf%", vbCrLf), "%cmbBatches.Text%", cmbBatches.Text), MessageBoxButtons.OK, "Captika Software", 0)
                End If
                Return True
            End If

            Return False

        Catch ex As Exception
            ShowMsg("ObdeRo.BatchCheckSingleBatch: " & ex.Message, MessageBoxButtons.OK, "Captika Software", 0)
        End Try

    End Function

    ''' <summary>
    ''' Ensures a batch, takes the folder from txtInputFolder or a folder dialog, and imports it.
    ''' The Finally block runs on every exit, including early Returns, so the controls are restored
    ''' and the view refreshed each time.
    ''' </summary>
    Public Function BatchImportFromDir() As Boolean
        Dim oscanDir As String
        Dim sErrMsg As String = ""

        Try

            If Not BatchCheckSelected(sErrMsg) Then
                ShowMsg(sErrMsg, MessageBoxButtons.OK, "Captika Software", 0)
                Return False
            End If
            If cmbWorkSet.Text = "" Then Return False
            If txtInputFolder.Text <> "" Then
                oscanDir = txtInputFolder.Text
                ThImgOps.ThGdip.UiCommonDecipherStringInteract(oscanDir)
            Else
                If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    oscanDir = FolderBrowserDialog1.SelectedPath
                End If
                ' A cancelled dialog leaves no folder, which counts as success because nothing
                ' needed importing.
                If oscanDir = "" Then Return True
            End If

            ' Failures come back as text in sErrMsg and are shown here, because the inner routine
            ' shows no messages itself.
            If Not BatchImportFromSpecificDir(oscanDir, sErrMsg) Then
                ShowMsg(sErrMsg, MessageBoxButtons.OK, "Captika Software", 0)
                Return False
            End If

            Return True

        Catch ex As Exception
            ShowMsg("ObdeRo.BatchImportFromDir: " & ex.Message, MessageBoxButtons.OK, "Captika Software", 0)
            Return False
        Finally
            RestoreControlsAfterAction("Import")
            ShowCurrentDocument()
            oThThumbs.ScrollBarRefresh()
        End Try
    End Function


    ''' <summary>
    ''' Imports one folder into the current batch and reports failures through errMsg instead of
    ''' message boxes. The work-set script runs first and can reject the import, and the form is
    ''' passed to it as a user variable.
    ''' </summary>
    Public Function BatchImportFromSpecificDir(directory As String, ByRef errMsg As String) As Boolean

        Dim oCheckedFiles As New List(Of String)
        Try

            PanelHideAll()

            ' Nos fijamos si el workset tiene alguna validacion OnImportImages que rechace el import
            Dim ScriptResponse As Boolean = False
            Dim ScriptAssemblies As List(Of String) = New List(Of String) From {"ObdeRo"}
            Dim ScriptUserVariables As List(Of Object) = New List(Of Object) From {Me}

            If Not Scripting_Execute(txtCodeScript.Text, "Desktop_CaptureFilesystem", True, ScriptAssemblies, ScriptUserVariables, ScriptResponse, errMsg, 0, 0) Then
                Return False
            End If

            ' Si la entrada son lotes de Captika los importamos directamente
            If chkInputDralanexBatches.Checked Then
                ' Folders holding complete batches are moved whole into the work set's folder
                ' under the root Batches path, with the "Rename" mode, skipping every file option
                ' below.
                Return oThThumbs.oThBatch.CaptureBatchFromFileSystem(directory, Functions.ckConfig.RootPathGet() & "Batches" & IO.Path.DirectorySeparatorChar & cmbWorkSet.Text, "Rename", errMsg)
            End If

            DisableControlsForAction("Import")

            ' The option controls are copied into locals once, so the long import works on a fixed
            ' set of settings.
            Dim bInputDeleteOnImport As Boolean = chkInputDeleteOnImport.Checked
            Dim bInputCutEachDocument As Boolean = chkInputCutEachDocument.Checked

            Dim bInputEnableNested As Boolean = chkInputEnableNested.Checked

            Dim sInputPDFRenderizationFormat As String = cmbInputPDFRenderizationFormat.Text

            Dim sInputFieldName As String = cmbInputFieldName.Text
            Dim sInputFieldPath As String = cmbInputFieldPath.Text

            Dim sInputFieldNameSeparatorOrder As List(Of String) = New List(Of String)
            Dim sInputFieldNameSeparatorList As String = cmbInputFieldNameSeparatorList.Text

            If Not cmbInputFieldNameSeparatorOrder.Text = "" Then
                ' Each "[" piece keeps the text before its "]". "[Name]-[Date]" splits into "",
                ' "Name]-" and "Date]", giving Name and Date; pieces without "]" are dropped.
                ' InStr counts from 1, hence the minus one for Substring.
                For Each sItem As String In Split(cmbInputFieldNameSeparatorOrder.Text, "[")
                    If (InStr(sItem, "]") > 0) Then sInputFieldNameSeparatorOrder.Add(sItem.Substring(0, InStr(sItem, "]") - 1))
                Next
            End If

            Dim bInputFieldsFromIndexFile As Boolean = chkInputFieldsFromIndexFile.Checked

            ' Only the file types ticked in the list are passed on as accepted.
            For Each chkItem In clbInputAcceptedFiles.CheckedItems
                oCheckedFiles.Add(chkItem)
            Next

            Dim sInputFieldOwner As String = cmbInputFieldOwner.Text

            Dim bInputFSCriteriaAccess As Boolean = chkInputFSCriteriaAccess.Checked
            Dim iInputFSCriteriaSize As Integer = nupInputFSCriteriaSize.Value
            Dim iInputFSCriteriaAging As Integer = nupInputFSCriteriaAging.Value
            Dim sInputFSCriteriaFlag As String = txtInputFSCriteriaFlag.Text

            Dim iInputFSFileCount As Integer = nupInputFSFileCount.Value

            ' The batches placeholder token is replaced with the root path for this existence
            ' check only; the unreplaced directory string is what AddImagesFromDirectory receives.
            If Not My.Computer.FileSystem.DirectoryExists(Replace(directory, "%CaptikaBatches%", Functions.ckConfig.RootPathGet())) Then
                errMsg = ckLocalizations.InputFolderNotReachable & " " & Replace(directory, "%CaptikaBatches%", Functions.ckConfig.RootPathGet())
                Return False
            End If

            ' Places the cancel button 20 pixels in from the form's right edge; Math.Abs keeps
            ' Left positive when the form is narrower than that.
            btnBatchInputFilesystemCancel.Left = Math.Abs(Me.Width - btnBatchInputFilesystemCancel.Width - 20)

            ' Si el desktop no puede continuar sin antes resolver un workset o un lote o ambos salimos y ya
            If Not BatchCheckSelected(errMsg) Then Return False

            ' llamamos a la funcion que buscara los archivos dentro de la carpeta y los importara
            If Not oThThumbs.AddImagesFromDirectory(directory, iInputFSFileCount, sInputPDFRenderizationFormat, bInputEnableNested, sInputFieldName, sInputFieldPath, sInputFieldNameSeparatorList, sInputFieldNameSeparatorOrder, bInputFieldsFromIndexFile, sInputFieldOwner, bInputDeleteOnImport, bInputCutEachDocument, oCheckedFiles, cancelTokenSource, bInputFSCriteriaAccess, iInputFSCriteriaSize, iInputFSCriteriaAging, sInputFSCriteriaFlag, errMsg) Then
                ' The reason for failure is left in errMsg by AddImagesFromDirectory;
                ' cancelTokenSource is what lets the cancel button stop it midway.
                Return False
            End If

            Return True

        Catch ex As Exception
            ' Exceptions become errMsg text, so the caller decides how to show them.
            errMsg = "ObdeRo.BatchImportFromSpecificDir: " & ex.Message
            Return False
        Finally
            ' Runs after every Return above, including those taken before
            ' DisableControlsForAction, and BatchImportFromDir repeats the restore in its own
            ' Finally.
            RestoreControlsAfterAction("Import")
            ShowCurrentDocument()
        End Try

    End Function

End Class
