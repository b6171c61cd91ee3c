' Adds to the main form the handlers that run user scripts, react to licence limits, search the
' open batch by field value, drive quality review of thumbnails, pull selected workflow items into
' the batch, and reset state on close or workset change. Most handlers forward to the shared
' oThThumbs object and its oThBatch, so the form mainly toggles panels and control states around
' those calls. QA page selection takes two clicks: the first click on Keep or Delete calls
' QAPageSelectionStart, and the second applies the action to the reviewed pages and then calls
' QAPageSelectionEnd to restore the panel. Option Compare Text makes every string = and Like in
' this file ignore case, including the search filter, the ShowCriteria checks and the column
' header lookup.
Option Compare Text

Imports System.ComponentModel
Imports DraviVo
Imports MelnoRo.Localizations
Imports Functions

Partial Public Class ObdeRo
    Inherits Form

#Region "Scripting Functions"
    ''' <summary>
    ''' Runs the named function of a script through ExecuteScripting and returns whether the caller
    ''' may continue. It returns True when the activation checkbox is off or the script is blank,
    ''' and otherwise returns the negation of the halt flag the script set. For example, a script
    ''' that sets bHalt and finishes without error yields False.
    ''' </summary>
    Public Function Scripting_Execute(ByVal sVBScripting As String, ByVal sVBScriptingFunctionName As String, Optional ByVal bShowErrMsg As Boolean = False, Optional ByVal sObjName As List(Of String) = Nothing, Optional ByRef sObjRef As List(Of Object) = Nothing, Optional ByRef bHalt As Boolean = False, Optional ByRef sHaltMsg As String = "", Optional ByRef iHaltOnDoc As Long = 0, Optional ByRef iHaltOnPage As Long = 0)
        Dim sResultMsg As String = ""
        Dim iErrorLine As Integer = 0
        Try

            ' This early return comes before the halt outputs are reset, so on this path the ByRef
            ' values keep whatever the caller passed in.
            If Not Me.chkActivateCodeScript.Checked OrElse String.IsNullOrWhiteSpace(sVBScripting) Then Return True
            ' The outputs are cleared so that a halt flag or message left in the caller's
            ' variables from an earlier run cannot decide this run's result.
            bHalt = False
            sHaltMsg = ""
            iHaltOnDoc = 0
            iHaltOnPage = 0

            ' When no lists are given, the script sees this form under the name oObdeRo.
            If sObjName Is Nothing Then
                sObjName = New List(Of String)
                sObjName.Add("oObdeRo")
            End If
            ' Each list gets its default separately, so a caller that passes only names still gets
            ' the form as the sole object reference.
            If sObjRef Is Nothing Then
                sObjRef = New List(Of Object)
                sObjRef.Add(Me)
            End If

            ' A False result marks a script error. The error text is copied into sHaltMsg only
            ' when the script did not set its own halt message. Without bShowErrMsg, the return
            ' value still depends only on bHalt.
            If ckScripting.DralanexScripting.ExecuteScripting(sVBScripting, sVBScriptingFunctionName, sObjName, sObjRef, bHalt, sHaltMsg, iHaltOnDoc, iHaltOnPage, "", sResultMsg, iErrorLine) = False Then
                If sHaltMsg = "" Then sHaltMsg = sResultMsg
                If bShowErrMsg Then
                    ScriptingShowLineError(iErrorLine, ckLocalizations.ThThumbs_ScriptingError & vbCrLf & sResultMsg, True)
                    Return False
                End If
            End If
            Return Not bHalt
        Catch ex As Exception
            ' Exceptions are reported through TrackEx with this method's name as context.
            Call ckConfig.TrackEx(ex, 1, "", "Scripting_Execute", "C:\LocalSourceCodes\DralanexNet10\ObdeRoNET\Forms\frmObdeRo.vb")
        End Try
    End Function
#End Region

#Region "License batch and page limit reached"
    ''' <summary>
    ''' During a Scan or Import (cancelAction), the restriction is only recorded in
    ''' bLicenseLimitReached and sLicenseRestriction instead of opening a form. Otherwise the
    ''' licence form is queued on the UI thread, unless one is already open.
    ''' </summary>
    Private Sub ShowLicenseRestriction(ByVal sRestriction As String)
        If cancelAction = "Scan" Or cancelAction = "Import" Then
            bLicenseLimitReached = True
            sLicenseRestriction = sRestriction
        Else
            ' BeginInvoke posts the call to the form's message loop, so this method returns at
            ' once and the form opens on the UI thread even when the limit is raised from another
            ' thread.
            If _licenseFormOpen = False Then Me.BeginInvoke(CType(Sub() LicenseShowLimitReached(sRestriction), Action))
        End If
    End Sub

    ''' <summary>
    ''' Shows the licence form for a limit reported by ThUserCredentials. _licenseFormOpen keeps a
    ''' second form from stacking up while this one is open.
    ''' </summary>
    Private Sub LicenseShowLimitReached(ByVal sRestriction As String)
        _licenseFormOpen = True
        Try
            ThCrypto.ShowLicencesForm(sRestriction, False)
        Finally
            ' The flag is reset in Finally so that an exception inside ShowLicencesForm still lets
            ' later limits open the form again.
            _licenseFormOpen = False
        End Try
    End Sub

    ''' <summary>
    ''' End stops execution immediately without running Dispose or Finalize on the remaining
    ''' objects.
    ''' </summary>
    Private Sub EndApplicationSafe()
        Try
            End
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Document search section"
    Private Sub ToggleDocumentSearchPanel(sender As Object, e As EventArgs) Handles btnDocSearch.Click
        PanelShowHide(PanelDocumentSearch)
    End Sub

    ''' <summary>
    ''' Rebuilds the result list on every change of the criteria text. The first pass tests
    ''' document-level fields against each document and adds at most one entry per document. The
    ''' second pass tests page-level fields against each page. Each entry's Tag holds the ThDocument
    ''' or ThDocumentPage that the click handlers later navigate to.
    ''' </summary>
    Private Sub RunDocumentSearch(sender As Object, e As EventArgs) Handles txtDocSearchCriteria.TextChanged
        Try
            ' Limpiar los resultados anteriores
            lvDocSearchResult.Items.Clear()

            ' Validar que el criterio de búsqueda no esté vacío
            If txtDocSearchCriteria.Text = "" Then
                Exit Sub
            End If

            ' Recorrer todos los documentos delo batch actual
            For Each oDocument As ThDocument In Me.oThThumbs.oThBatch.Documents
                ' Buscar en los campos de documento
                For Each oField As ThField In Me.oThThumbs.oThBatch.GetElvenixFieldsDefinitions
                    ' A blank scope is treated as document level.
                    If oField.FieldScope = "Document" OrElse oField.FieldScope = "" Then
                        ' The criteria is wrapped in * on both sides and keeps its Like meaning,
                        ' so a typed ? matches any single character and # matches any digit. Under
                        ' Option Compare Text, "inv" matches "INV-001".
                        If oDocument.FieldGetValue(oField.FieldName, 1) Like "*" & txtDocSearchCriteria.Text & "*" Then
                            ' Agregar via a la lista de resultados
                            lvDocSearchResult.Items.Add("Doc: " & oDocument.DocumentOrder.ToString & " [" & oField.FieldName & "=" & oDocument.FieldGetValue(oField.FieldName, 1) & "]").Tag = oDocument
                            Exit For ' Solo necesitamos agregar el via una vez
                        End If
                    End If
                Next
            Next

            ' Recorrer las páginas, varibles de la página para encontrar coincidencias
            For Each oDocument As ThDocument In Me.oThThumbs.oThBatch.Documents
                ' Buscar en los campos a nivel de página
                For Each oField As ThField In Me.oThThumbs.oThBatch.GetElvenixFieldsDefinitions
                    ' Any scope other than Batch, Document or blank counts as page level, so Batch
                    ' fields are searched in neither pass.
                    If oField.FieldScope <> "Batch" AndAlso oField.FieldScope <> "Document" AndAlso oField.FieldScope <> "" Then
                        For Each oPage As ThDocumentPage In oDocument.Pages
                            ' Buscar en los campos de página
                            If oPage.FieldGetValue(oField.FieldName, False) Like "*" & txtDocSearchCriteria.Text & "*" Then
                                ' Agregar vía a la lista de resultados
                                lvDocSearchResult.Items.Add("Doc: " & oDocument.DocumentOrder.ToString & " Page: " & CType(oPage, ThDocumentPage).PageOrder & " [" & oField.FieldName & "=" & oPage.FieldGetValue(oField.FieldName, False) & "]").Tag = oPage
                                ' This leaves only the page loop. For each page-level field, only
                                ' the first matching page of a document is listed, and a page that
                                ' matches two fields appears twice.
                                Exit For ' Solo necesitamos agregar la página una vez
                            End If
                        Next
                    End If
                Next
            Next

            ' Una vez terminada la rutina, mostrar la lista de resultados y ajustar los tamaños
            If lvDocSearchResult.Items.Count > 0 Then
                ' Math.Abs keeps the height positive when the panel is shorter than the list top
                ' plus 100. For example, a panel of 300 with the list top at 250 gives
                ' |300-250-100| = 50.
                lvDocSearchResult.Height = Math.Abs(Me.PanelDocumentSearch.Height - lvDocSearchResult.Top - 100)
                lvDocSearchResult.Visible = True
                lblDocSearchResult.Visible = True
            Else
                lvDocSearchResult.Visible = False
                lblDocSearchResult.Visible = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Navigates in the same way as OpenSelectedSearchResult but from a context-menu item. A
    ''' document Tag opens at page 1, and a page Tag opens its parent document at that page's order.
    ''' The menu is hidden afterwards.
    ''' </summary>
    Private Sub OpenSearchResultFromMenu(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuSearchDocs.ItemClicked
        Dim oItem As ToolStripItem = e.ClickedItem
        Dim oType As Type = oItem.Tag.GetType
        ' The type check uses exact Type identity, so an instance of a subclass of either type
        ' would match neither branch.
        If oType Is GetType(ThDocument) Then
            Dim oDoc As ThDocument = CType(oItem.Tag, ThDocument)
            oThThumbs.ShowDoc(oDoc.DocumentOrder, True, 1, 0)
        ElseIf oType Is GetType(ThDocumentPage) Then
            Dim oPage As ThDocumentPage = CType(oItem.Tag, ThDocumentPage)
            oThThumbs.ShowDoc(CType(oPage.DocumentParentGet, ThDocument).DocumentOrder, True, oPage.PageOrder, 0)
        End If
        Me.ContextMenuSearchDocs.Visible = False
    End Sub

    Private Sub OpenSelectedSearchResult(sender As Object, e As EventArgs) Handles lvDocSearchResult.Click
        Try
            ' Only a single selected row navigates; with zero or several rows selected, the click
            ' does nothing.
            If lvDocSearchResult.SelectedItems.Count = 1 Then
                Dim oItem As ListViewItem = Me.lvDocSearchResult.SelectedItems(0)
                Dim oType As Type = oItem.Tag.GetType
                If oType Is GetType(ThDocument) Then
                    Dim oDoc As ThDocument = CType(oItem.Tag, ThDocument)
                    oThThumbs.ShowDoc(oDoc.DocumentOrder, True, 1, 0)
                ElseIf oType Is GetType(ThDocumentPage) Then
                    Dim oPage As ThDocumentPage = CType(oItem.Tag, ThDocumentPage)
                    oThThumbs.ShowDoc(CType(oPage.DocumentParentGet, ThDocument).DocumentOrder, True, oPage.PageOrder, 0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Setting the text raises TextChanged only when the text actually changes, and that handler
    ''' clears the list and exits on blank text. The explicit Clear covers the case where the box
    ''' was already empty and no event fired.
    ''' </summary>
    Public Function DocumentSearchClean()
        Me.txtDocSearchCriteria.Text = ""
        lvDocSearchResult.Items.Clear()
    End Function

    Private Sub ToggleSearchPanelVisibility(sender As Object, e As EventArgs) Handles btnDocSearchHide.Click
        PanelShowHide(PanelDocumentSearch)
    End Sub
#End Region

#Region "QA and publish"
    ''' <summary>
    ''' Copies the X and Y thumbnail counts from the two numeric controls into oThThumbs. When a
    ''' workset is chosen and a count changed, it also saves them as that workset's preferences. It
    ''' then closes the viewer and rebuilds the frames. Every QA show handler calls this first so
    ''' the grid matches the controls before pages are filtered.
    ''' </summary>
    Public Function ThumbsQAFrameSet()
        Try
            ' Recordar el zoom para los frames de QA
            If cmbWorkSet.Text <> "" Then
                ' Preferences are written only on a change. For example, moving from 4x3 to 5x3
                ' writes both keys, while leaving 4x3 unchanged writes nothing.
                If Me.oThThumbs._NoFramesX <> nupQAThumbsX.Text OrElse Me.oThThumbs._NoFramesY <> nupQAThumbsY.Text Then
                    ' Grabar el worksheet en la base de datos
                    oThStats.UserPreferenceAdd(cmbWorkSet.Text, "ThumbsFrameX", nupQAThumbsX.Text)
                    oThStats.UserPreferenceAdd(cmbWorkSet.Text, "ThumbsFrameY", nupQAThumbsY.Text)
                End If
            End If
            ' CInt throws on non-numeric text. The empty Catch then leaves the old counts in place
            ' and skips closing the viewer and preparing the frames.
            Me.oThThumbs._NoFramesX = CInt(nupQAThumbsX.Text)
            Me.oThThumbs._NoFramesY = CInt(nupQAThumbsY.Text)
            Me.oThThumbs.bIsValidatingAllBatch = False

            ' Cerrar el visor de documentos
            Me.oThThumbs.oThDocumentViewer.DocumentClose("")

            ' Actualizar los thumbs
            Me.oThThumbs.FramePrepare(False)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Shows every page filtered by the field name and value chosen in the QA combos. When
    ''' ShowPages returns False, it explains why in sMsg.
    ''' </summary>
    Public Function ThumbsShowAllPages()
        Dim sMsg As String = ""
        If Me.oThThumbs.ShowPages("AllPages", cmbValidateQAShowFieldNameFilter.Text, cmbValidateQAShowFieldValueFilter.Text, True, 0, 0, 0, sMsg) = False Then
            ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
        End If
    End Function

    ''' <summary>
    ''' With no current document, this only clears the three show-criteria properties and does not
    ''' redraw. Otherwise it calls ShowPages with empty criteria, positioned on the current document
    ''' at page 1.
    ''' </summary>
    Public Function ThumbsShowDocs()
        Try
            Dim sMsg As String = ""
            If Me.oThThumbs.oThCurrentDocument Is Nothing Then
                Me.oThThumbs.ShowCriteria = ""
                Me.oThThumbs.ShowCriteriaFieldName = ""
                Me.oThThumbs.ShowCriteriaFieldValue = ""
            Else
                If Me.oThThumbs.ShowPages("", "", "", True, Me.oThThumbs.oThCurrentDocument.DocumentOrder, 1, 0, sMsg) = False Then
                    ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    Private Sub btnBatchQA_Click(sender As Object, e As EventArgs) Handles btnBatchQA.Click
        PanelShowHide(PanelQA)
    End Sub

    ''' <summary>
    ''' Each QA show handler resets the frame grid through ThumbsQAFrameSet and then passes one
    ''' criteria string to ShowPages. This handler uses BlankPages, and its siblings use
    ''' BlankPagesConsecutive, Field, AllPages or the document view.
    ''' </summary>
    Private Sub ShowBlankPagesClick(sender As Object, e As EventArgs) Handles btnValidateQAShowBlankPages.Click
        Dim sMsg As String = ""
        ThumbsQAFrameSet()
        If Me.oThThumbs.ShowPages("BlankPages", "", "", True, 0, 0, 0, sMsg) = False Then
            ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
        End If
    End Sub

    Private Sub ShowConsecutiveBlankPagesClick(sender As Object, e As EventArgs) Handles btnValidateQAShowConsecutiveBlank.Click
        Dim sMsg As String = ""
        ThumbsQAFrameSet()
        If Me.oThThumbs.ShowPages("BlankPagesConsecutive", "", "", True, 0, 0, 0, sMsg) = False Then
            ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
        End If
    End Sub

    ''' <summary>
    ''' Unlike its siblings, this handler reports exceptions to the user, prefixed with a handler
    ''' name.
    ''' </summary>
    Private Sub ShowPagesByFieldClick(sender As Object, e As EventArgs) Handles btnValidateQAShowByFields.Click
        Try
            Dim sMsg As String = ""
            ThumbsQAFrameSet()
            If Me.oThThumbs.ShowPages("Field", cmbValidateQAShowFieldNameFilter.Text, cmbValidateQAShowFieldValueFilter.Text, True, 0, 0, 0, sMsg) = False Then
                ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
            End If
        Catch ex As Exception
            ShowMsg("DralanexDekstopo.QAShowByFieldsClick: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    Private Sub ShowAllPagesClick(sender As Object, e As EventArgs) Handles btnValidateQAShowAllPages.Click
        ThumbsQAFrameSet()
        ThumbsShowAllPages()
    End Sub

    Private Sub ShowDocsClick(sender As Object, e As EventArgs) Handles btnValidateQAShowByDocs.Click
        ThumbsQAFrameSet()
        ThumbsShowDocs()
    End Sub

    ''' <summary>
    ''' The first click, made while not selecting, enters selection mode with green frames. The next
    ''' click copies the reviewed pages into Selection and keeps them. When PagesKeepSelected
    ''' returns True, QAPageSelectionEnd skips the refresh; otherwise it refreshes the thumbs.
    ''' </summary>
    Private Sub KeepPagesClick(sender As Object, e As EventArgs) Handles btnValidateQActionKeepPages.Click
        Try
            If Me.oThThumbs.bSelectingMultiplePages Then
                ' Limpiar todas las selecciones
                Me.oThThumbs.Selection.Clear()

                ' y migrar las revisadas a la lista de seleccionados
                Me.oThThumbs.PagesReviewToSelection()

                If Me.oThThumbs.PagesKeepSelected("") Then
                    QAPageSelectionEnd(False)
                Else
                    QAPageSelectionEnd(True)
                End If
            Else
                QAPageSelectionStart(Color.LightSeaGreen, Color.LightGreen, Me.btnValidateQActionKeepPages)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same two-click pattern as KeepPagesClick, with red frames, but hides the
    ''' reviewed pages instead of keeping them. The form stays disabled throughout and is re-enabled
    ''' in Finally.
    ''' </summary>
    Private Sub DeletePagesClick(sender As Object, e As EventArgs) Handles btnValidateQActionDeletePages.Click
        Try
            Me.Enabled = False
            Dim sMsg As String = ""

            ' Asegurarse de que no se está en modo Review
            If Me.oThThumbs.ShowCriteria <> "AllPages" Then
                If Me.oThThumbs.ShowPages("AllPages", cmbValidateQAShowFieldNameFilter.Text, cmbValidateQAShowFieldValueFilter.Text, True, 0, 0, 0, sMsg) = False Then
                    ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                End If
            End If

            If Me.oThThumbs.bSelectingMultiplePages Then
                ' Limpiar todas las selecciones
                Me.oThThumbs.Selection.Clear()

                ' y migrar las revisadas a la lista de seleccionados
                Me.oThThumbs.PagesReviewToSelection()

                ' When PagesHideSelected returns False, selection mode stays active, so the user
                ' can adjust the selection and click again or cancel.
                If Me.oThThumbs.PagesHideSelected("") Then
                    QAPageSelectionEnd(False)
                End If
            Else
                QAPageSelectionStart(Color.IndianRed, Color.OrangeRed, Me.btnValidateQActionDeletePages)
            End If
        Catch ex As Exception
            ShowMsg("ObdeRo.QADiscardPages: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        Finally
            Me.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Enters multi-page selection mode. It sets bSelectingMultiplePages, clears selection marks
    ''' and pending reviews, and recolours the review frames. It then disables every PanelQA control
    ''' except the action button and the cancel button, and disables the scan toolbar.
    ''' QAPageSelectionEnd reverses these steps.
    ''' </summary>
    Public Function QAPageSelectionStart(ByVal selectionFrameColor As Color, ByVal selectionFrameLabelColor As Color, ByVal enableButton As Windows.Forms.Button)
        Try
            ' Desactivar Batch Scan mientras se está en modo de QA por prompts
            Me.oThThumbs.bSelectingMultiplePages = True

            ' Remover todas las marcas de páginas seleccionadas
            Me.oThThumbs.PagesUnselectAll()
            Me.oThThumbs.Selection.Clear()

            ' Remover cualquier group pending
            Me.oThThumbs.PagesReviewClearAll()

            ' Cambiar el color de los frames de las páginas
            Me.oThThumbs.UIFrameReview = selectionFrameColor
            Me.oThThumbs.UIFrameReviewLabel = selectionFrameLabelColor

            ' Desactivar los controles que pudieran generar colisiones con la selección
            Me.btnBatchInputFilesystemCancel.Visible = False
            For Each oActive As Object In Me.PanelQA.Controls
                ' The controls are typed Object, so enabled is resolved through late binding. The
                ' button that started the mode stays enabled so that its second click can apply
                ' the action.
                If oActive IsNot enableButton AndAlso oActive IsNot btnValidateQACancelReview Then oActive.enabled = False
            Next

            ' Activar el botón para ver el resultado de la selección, y darle el Backcolor del frame de selección
            enableButton.BackColor = selectionFrameColor
            Me.tsScanDocuments.Enabled = False
            btnValidateQACancelReview.Visible = True
            ' The panel and the thumbs are explicitly enabled, so they stay usable while the
            ' individual controls inside the panel remain disabled.
            Me.PanelQA.Enabled = True
            Me.oThThumbs.Enabled = True
        Catch ex As Exception
            Call ckConfig.TrackEx(ex, 1, "", "QAPageSelectionStart", "C:\LocalSourceCodes\DralanexNet10\ObdeRoNET\Forms\frmObdeRo.vb")
        End Try
    End Function


    ''' <summary>
    ''' Leaves selection mode by undoing QAPageSelectionStart and also hides the simple viewer. Keep
    ''' and Delete pass False after their action succeeds, which skips ShowRefresh.
    ''' </summary>
    Public Function QAPageSelectionEnd(Optional refreshThumbs As Boolean = True)
        Try
            Me.oThThumbs.PagesUnselectAll()
            Me.oThThumbs.Selection.Clear()
            Me.oThThumbs.PagesReviewClearAll()
            ' Nothing converts to Color.Empty here, which makes each button fall back to its
            ' inherited background colour.
            Me.btnValidateQActionDeletePages.BackColor = Nothing
            Me.btnValidateQActionKeepPages.BackColor = Nothing
            Me.oThThumbs.bSelectingMultiplePages = False
            If refreshThumbs Then
                Me.oThThumbs.ShowRefresh("")
            End If
            ' Reactivar todos los controles
            For Each oActive As Object In Me.PanelQA.Controls
                oActive.enabled = True
            Next

            Me.btnValidateQACancelReview.Visible = False
            Me.tsScanDocuments.Enabled = True

            ' Desactivar el visor simple
            Me.oThThumbs.SimpleViewerHide("")
        Catch ex As Exception
            Call ckConfig.TrackEx(ex, 1, "", "QAPageSelectionEnd", "C:\LocalSourceCodes\DralanexNet10\ObdeRoNET\Forms\frmObdeRo.vb")
        End Try
    End Function

    Private Sub EndPageSelectionClick(sender As Object, e As EventArgs) Handles btnValidateQACancelReview.Click
        QAPageSelectionEnd(True)
    End Sub

    ''' <summary>
    ''' Rotates the selected pages by 90 degrees with the form disabled. Finally re-enables the form
    ''' even when the rotation throws.
    ''' </summary>
    Private Sub RotatePagesClick(sender As Object, e As EventArgs) Handles btnValidateQActionRotatePages.Click
        Try
            Me.Enabled = False
            Me.oThThumbs.PagesRotateSelected(90)
        Catch ex As Exception
        Finally
            Me.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Only after BatchPublish succeeds does the view return to document mode and the QA panel
    ''' close.
    ''' </summary>
    Private Sub PublishBatchClick(sender As Object, e As EventArgs) Handles btnValidateQAOK.Click
        Dim sMsg As String = ""
        If BatchPublish(False, False) Then
            If Me.oThThumbs.ShowPages("", "", "", True, 0, 0, 0, sMsg) = False Then
                ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
            End If
            If Me.PanelQA.Visible Then PanelShowHide(PanelQA)
        End If
    End Sub

    ''' <summary>
    ''' Runs whenever PanelQA is shown or hidden. With a filter active, it returns to document view
    ''' unless all pages are already shown and the criteria box also reads AllPages.
    ''' </summary>
    Private Sub RefreshShowCriteria(sender As Object, e As EventArgs) Handles PanelQA.VisibleChanged
        If Me.oThThumbs.ShowCriteria <> "" Then
            If Me.oThThumbs.ShowCriteria = "AllPages" AndAlso Me.txtFramesShowCriteria.Text = "AllPages" Then Exit Sub   ' Si ya se estaba revisando todas las páginas, no hacer nada
            Me.ThumbsShowDocs()   ' Reset al modo de mostrar los documentos
        End If
    End Sub

    ''' <summary>
    ''' Runs on both showing and hiding the search panel, so each toggle starts with empty criteria
    ''' and no results.
    ''' </summary>
    Private Sub CleanDocumentSearchClick(sender As Object, e As EventArgs) Handles PanelDocumentSearch.VisibleChanged
        DocumentSearchClean()
    End Sub

    Private Sub HideQAPanelClick(sender As Object, e As EventArgs) Handles btnValidateQACancel.Click
        If Me.PanelQA.Visible Then PanelShowHide(PanelQA)
    End Sub
#End Region

#Region "Thuban Workflow"
    Private Sub HideThubanWorkflowPanelClick(sender As Object, e As EventArgs) Handles btnThubanWorkflowHide.Click
        If Me.PanelThubanWorkflow.Visible Then PanelShowHide(PanelThubanWorkflow)
    End Sub

    ''' <summary>
    ''' First checks that a batch is selected and loads the workset instructions. It then finds the
    ''' ITEM_ID column and calls AddDocumentFromThubanByIdu for each selected row, using the fields
    ''' and security file from those instructions. An Exit Sub inside the Try still runs the Finally
    ''' that re-enables the form.
    ''' </summary>
    Private Sub AddThubanWorkflowSelectedClick(sender As Object, e As EventArgs) Handles btnThubanWorkflowAddSelected.Click
        Me.Enabled = False
        Try
            Dim sMsg As String = ""
            If BatchCheckSelected(sMsg) = False Then Exit Sub
            Dim oCaptureThubanSettings = New CaptureThubanSettings

            ' Cargar los datos del script para entender las ligas que vienen de thuban

            If Not oCaptureThubanSettings.GetInstructions(Me.oThThumbs.WorkSet) Then Exit Sub

            ' Recuperar la lista de los IDU del control para buscarlos en indexweb, y recuperar los respectivos PDFs

            Dim oListView As ListView = Me.oThubanWorkflow.GetSelectedListItemObject.ListView

            ' Ubicar la columna de símbolo
            Dim iColumnIDU As Integer
            ' The header match is case-insensitive. If no column is named ITEM_ID, iColumnIDU
            ' stays 0 and the first column is read.
            For Each column As Object In oListView.Columns
                If column.text = "ITEM_ID" Then
                    iColumnIDU = column.index
                    Exit For
                End If
            Next

            ' Obtener los Idu de las lsitas seleccionadas
            For Each oItem As Object In oListView.SelectedItems
                Dim sIdu = CType(oItem, ListViewItem).SubItems(iColumnIDU).Text
                ' The security file name gets SQL_SECFILE_PREFIX in front. On the first failure
                ' the message is shown and the remaining rows are skipped, while documents already
                ' added stay in the batch.
                If Not Me.oThThumbs.oThBatch.AddDocumentFromThubanByIdu("", sIdu, oCaptureThubanSettings.FieldsBringThis, oCaptureThubanSettings.FieldIDU, "", "", SQL_SECFILE_PREFIX & oCaptureThubanSettings.SecFile, "", "", 0, 1, sMsg) Then ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0) : Exit For
            Next
            ' DocumentsCount is passed as the order to reach the last position; for example, after
            ' adding to a batch of 6 documents, it shows order 7.
            Me.oThThumbs.ShowDoc(Me.oThThumbs.oThBatch.DocumentsCount, True, 1, 0)
        Catch ex As Exception
            ShowMsg("ThWorkflowAddSelected: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        Finally
            Me.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the workflow results. BatchImportFromThubanShowResults fills sMsg when it returns
    ''' False.
    ''' </summary>
    Private Sub ImportFromThubanClick(sender As Object, e As EventArgs) Handles btnThubanWorkflowRefresh.Click
        Dim sMsg As String = ""
        If Me.BatchImportFromThubanShowResults(sMsg) = False Then ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
    End Sub
#End Region

#Region "Simulate shutdown"
    Private Sub CancelScanClick(sender As Object, e As EventArgs) Handles btnScanCancel.Click
        ' The text passed here is the reason recorded with the cancellation request.
        Me.Scanning_RequestCancel("Cancelado por el usuario")
    End Sub

    ''' <summary>
    ''' A text box counts as secret when any of these checks holds, tested in order: the system
    ''' password character is on, the Tag equals Encrypt ignoring case, a custom PasswordChar is
    ''' set, or its Name is in SecretFieldNames. Nothing returns False.
    ''' </summary>
    Private Shared Function IsSecretTextBox(ByVal oTextBox As TextBox) As Boolean
        If oTextBox Is Nothing Then Return False
        If oTextBox.UseSystemPasswordChar Then Return True
        ' CStr of an empty Tag gives Nothing, and String.Equals then returns False instead of
        ' throwing.
        If String.Equals(CStr(oTextBox.Tag), "Encrypt", StringComparison.OrdinalIgnoreCase) Then Return True
        ' Comparing with Nothing compares with Char 0, the value that means no masking character
        ' is set.
        If oTextBox.PasswordChar <> Nothing Then Return True
        Return SecretFieldNames.Contains(oTextBox.Name)
    End Function

    Private Sub ExitClick(sender As Object, e As EventArgs)
        End
    End Sub

#End Region

#Region "Close Dralanex"
    ''' <summary>
    ''' On close, this clears BatchName, shows a processing notice and stops async workset
    ''' processing with True. This handler never sets Cancel on the event arguments.
    ''' </summary>
    Private Sub StopServicesOnClosing(sender As Object, e As CancelEventArgs) Handles Me.FormClosing
        Me.oThThumbs.BatchName = ""
        Me.ProcessingShow(Me, "Cerrando servicios", "Cerrando servicios, por favor aguarde...", 0, 0)
        AsyncWorksetProcessingStop(True)
    End Sub
#End Region

#Region "Cleaning operations"
    ''' <summary>
    ''' Only a blank workset triggers the reset, which empties the batch combo, clears the thumbs
    ''' through ShowNothing and wipes the workset configuration. Choosing a non-empty workset does
    ''' nothing here.
    ''' </summary>
    Private Sub ResetWorksetSelection(sender As Object, e As EventArgs) Handles cmbWorkSet.TextChanged
        ' Si el worksheet está en blanco borrar los batches para que se llene con los datos nuevos
        If Me.cmbWorkSet.Text = "" Then
            Me.cmbBatches.Text = ""
            Me.cmbBatches.Items.Clear()

            ' Limpiar los frames de los thumbs
            Me.oThThumbs.ShowNothing()

            ' Resetear la configuración de batch
            WorksetConfigurationClear("")
        End If
    End Sub

#End Region

End Class
