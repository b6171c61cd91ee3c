' Shows, hides and configures an embedded document viewer for the thumbnail control, and forwards
' the viewer's document, page, field and button events to functions in the batch's VB script.
' DocumentViewerShow docks the viewer into Panel2 of scThumbsContainer, reapplies the field pane
' layout and splitter position when the document class changes, and loads the requested document
' and page. While it does so it turns bThDocViewerRememberSplitConfig off, so the two layout
' handlers do not save its programmatic changes as user preferences. Each event handler packs
' named parameters into two parallel lists and calls Scripting. Scripting's Boolean result decides
' whether the viewer hides, the frames refresh or a key event is raised. Option Compare Text makes
' every string = and <> in the file case-insensitive, including the WorkSet against DocumentClass
' checks.
Option Compare Text

Imports DraviVo.ThImgOps
Imports DralanexOCR

Partial Public Class ThThumbs
    Inherits UserControl


#Region "Document Viewer"
    ''' <summary>
    ''' Returns True when the viewer ends up showing the requested page, or when the mode shows no
    ''' document. Returns False on a nested call, when DocumentLoad fails, or on an exception; the
    ''' last two leave the reason in errMsg.
    ''' </summary>
    Public Function DocumentViewerShow(ByVal DocumentOrder As Integer, ByVal PageOrder As Integer, ByVal ShowRequestMsg As String, ByVal FocusOnField As String, ByVal ShowSpecialButon As Boolean, ByRef errMsg As String) As Boolean
        ' This is a re-entrancy guard. A nested call returns False at once, before the Try, so
        ' it leaves the outer call's guard and remembering as they are. Every exit path of the
        ' call that set the flag, including the early Return True, goes through Finally, which
        ' clears it.
        If bShowingDocViewer Then Return False
        Try
            bShowingDocViewer = True

            ' DonShowDocument exits at once. ShowDocumentOnDoubleClick marks the viewer maximized
            ' and always reloads. Any other mode first syncs CurrentDocument, then takes a
            ' shortcut if the page is already open.
            Select Case _ThumbsDocumentView
                Case DraviVo.ThumbsDocumentView.DonShowDocument
                    Return True
                Case DraviVo.ThumbsDocumentView.ShowDocumentOnDoubleClick
                    bShowDocumentMaximized = True
                Case Else
                    If DocumentOrder <> CurrentDocument Then CurrentDocument = DocumentOrder
                    If Me.oThDocumentViewer IsNot Nothing Then
                        If Me.oThDocumentViewer.oThCurrentDocument IsNot Nothing Then
                            If Me.oThDocumentViewer.oThCurrentPage IsNot Nothing Then
                                ' If the viewer already holds the same document order and page
                                ' order, only the request message and the field focus are
                                ' refreshed, and the costly DocumentLoad is skipped.
                                If Me.oThDocumentViewer.oThCurrentDocument.DocumentOrder = DocumentOrder Then
                                    If Me.oThDocumentViewer.oThCurrentPage.PageOrder = PageOrder Then
                                        If ShowRequestMsg <> "" Then
                                            Me.oThDocumentViewer.ShowRequestMsg(ShowRequestMsg, Color.DarkRed)
                                        End If
                                        If FocusOnField = "" Then
                                            Me.oThDocumentViewer.FieldsShowReadyToIndex(False)
                                        Else
                                            Me.oThDocumentViewer.FieldSetFocus(FocusOnField)
                                        End If
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
            End Select
            ' The viewer is attached only while Panel2 holds no controls. Attaching it also sets
            ' the back-reference to this control and turns on auto-save, so later calls reuse the
            ' same docked instance.
            If Me.oThDocumentViewer Is Nothing OrElse Me.scThumbsContainer.Panel2.Controls.Count = 0 Then
                Me.oThDocumentViewer.oThThumbs = Me
                Me.oThDocumentViewer.bAutoSaveChanges = True
                Me.oThDocumentViewer.Dock = DockStyle.Fill
                Me.oThDocumentViewer.Top = 0
                Me.scThumbsContainer.Panel2.Controls.Add(Me.oThDocumentViewer)
                Me.scThumbsContainer.Panel2.Refresh()
            End If

            ' Cleared before the pane view and splitter distance are set below, so the Changed
            ' handlers do not store these values as user choices. Finally sets it back to True on
            ' every exit.
            Me.bThDocViewerRememberSplitConfig = False
            Me.oThDocumentViewer.TemplatePath = Me._RecognitionLibraryPath
            Me.oThDocumentViewer.oImageRecognitionLibrary = Me.oThBatch.oImageRecognitionLibrary
            ' Called even with an empty string, so any message from an earlier document is
            ' replaced before the new load.
            Me.oThDocumentViewer.ShowRequestMsg(ShowRequestMsg, Color.DarkRed)
            Me.oThDocumentViewer.dDeleteBlankPagesBytesPerPixel = dDeleteBlankPagesBytesPerPixel
            ' The layout is reapplied only when nothing is loaded yet or the loaded document's
            ' class differs from the current WorkSet. Moving between documents of one class keeps
            ' whatever layout the user has now.
            Dim bAdjustFieldPanelView As Boolean
            If Me.oThDocumentViewer.oThCurrentDocument Is Nothing Then
                bAdjustFieldPanelView = True
            Else
                If Me.oThDocumentViewer.oThCurrentDocument.DocumentClass <> Me._WorkSet Then
                    bAdjustFieldPanelView = True
                End If
            End If

            If bAdjustFieldPanelView Then
                If Me.bAllowDocumentViewChange Then
                    ' The stored preference is a string converted with CType to the enum; an empty
                    ' value keeps the current view. The splitter falls back to 0.5 when nothing is
                    ' stored.
                    If Me.oThStats.UserPreferenceGet(WorkSet, "DocumentViewerFieldPaneView") <> "" Then
                        Me.DocumentViewerFieldPaneView = CType(Me.oThStats.UserPreferenceGet(WorkSet, "DocumentViewerFieldPaneView"), ThDocumentViewerFieldPaneView)
                    End If
                    Me.DocumentViewerSplitterDistance = Me.oThStats.UserPreferenceGetDecimal(WorkSet, "DocumentViewerSplitterDistance", 0.5D)
                Else
                    ' When layout changes are not allowed, the four listed views get a fixed 0.7
                    ' distance. Any other view keeps its current distance.
                    Select Case Me.DocumentViewerFieldPaneView
                        Case ThDocumentViewerFieldPaneView.FieldPanelRight, ThDocumentViewerFieldPaneView.FieldPanelLeft
                            Me.DocumentViewerSplitterDistance = 0.7D
                        Case ThDocumentViewerFieldPaneView.FieldPanelUp, ThDocumentViewerFieldPaneView.FieldPanelDown
                            Me.DocumentViewerSplitterDistance = 0.7D
                    End Select
                End If

            End If
            Dim oThDocument As ThDocument = Me.oThBatch.DocumentGet(DocumentOrder)

            ' A PageOrder of 0 asks for no particular page. If the document has at least one page
            ' it becomes 1, so the first page opens; an empty or missing document keeps 0.
            If PageOrder = 0 AndAlso oThDocument IsNot Nothing Then
                If oThDocument.PagesCount(0) > 0 Then
                    PageOrder = 1
                End If
            End If

            ' On failure errMsg is filled by DocumentLoad itself, and Finally still clears the
            ' guard and restores remembering.
            If Not Me.oThDocumentViewer.DocumentLoad(oThDocument, Me.oThBatch.oThBatchReleaseInstructions.FieldsList, PageOrder, errMsg) Then Return False
            ' The button shows during a whole-batch validation even if the caller did not ask for
            ' it. Pressing it reaches BatchCancelRelease through
            ' DocumentViewer_SpecialButtonPressed; an empty caption is passed otherwise.
            If ShowSpecialButon OrElse Me.bIsValidatingAllBatch Then
                Me.oThDocumentViewer.ShowEspecialButton("Detener Liberación de Lote", Color.Red)
            Else
                Me.oThDocumentViewer.ShowEspecialButton("", Color.Red)
            End If
            ' Sent again after the load and the button setup, so a non-empty request is the last
            ' message set before the viewer becomes visible.
            If ShowRequestMsg <> "" Then
                Me.oThDocumentViewer.ShowRequestMsg(ShowRequestMsg, Color.DarkRed)
            End If

            Me.oThDocumentViewer.Visible = True
            Me.PrepareControlUi(Nothing, Nothing)
            If FocusOnField = "" Then
                Me.oThDocumentViewer.FieldsShowReadyToIndex(False)
            Else
                Me.oThDocumentViewer.FieldSetFocus(FocusOnField)
            End If
            Return True
        Catch ex As Exception
            ' After logging, control leaves the Try without a Return, so the function yields its
            ' default False.
            errMsg = "DocumentViewerShow: " & ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "", "DocumentViewerShow")
        Finally
            ' Runs after every Return inside the Try, including the early True paths and the
            ' DocumentLoad failure.
            bShowingDocViewer = False
            bThDocViewerRememberSplitConfig = True
        End Try
    End Function
    ''' <summary>
    ''' Returns True after hiding, or with no change in DonShowDocument mode. Any exception is
    ''' swallowed and the default False is returned.
    ''' </summary>
    Public Function DocumentViewerHide() As Boolean
        Try
            Select Case Me._ThumbsDocumentView
                Case DraviVo.ThumbsDocumentView.DonShowDocument
                    Return True
                Case DraviVo.ThumbsDocumentView.ShowDocumentOnDoubleClick
                    Me.bShowDocumentMaximized = False
            End Select
            Me.oThDocumentViewer.Visible = False
            Return True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Saves the pane view as a per-WorkSet user preference only under all of these conditions:
    ''' remembering is on, changes are allowed, WorkSet is non-empty and equals the loaded
    ''' document's class, oThStats exists, and the value differs from the stored one. AndAlso stops
    ''' at the first false condition.
    ''' </summary>
    Private Sub DocumentViewer_FieldPaneViewChanged(FieldPaneView As String)
        Try
            If bThDocViewerRememberSplitConfig AndAlso bAllowDocumentViewChange AndAlso
                Not Me.WorkSet Is Nothing AndAlso Me.WorkSet <> "" AndAlso
                Me.WorkSet = Me.oThDocumentViewer.oThCurrentDocument.DocumentClass AndAlso
                Me.oThStats IsNot Nothing AndAlso
                Me.oThStats.UserPreferenceGet(Me.WorkSet, "DocumentViewerFieldPaneView") <> FieldPaneView Then
                Me.oThStats.UserPreferenceAdd(Me.WorkSet, "DocumentViewerFieldPaneView", FieldPaneView)
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4, "", "DocumentViewer_FieldPaneViewChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Same gating as the pane view handler. The comparison uses the 0.5 default, so with nothing
    ''' stored, a distance of exactly 0.5 is not written; 0.62 would be written.
    ''' </summary>
    Private Sub DocumentViewer_SplitterDistanceChanged(SplitterDistance As Decimal) Handles oThDocumentViewer.DocumentViewerSplitterDistanceChanged
        Try
            If bThDocViewerRememberSplitConfig AndAlso bAllowDocumentViewChange AndAlso
                Not Me.WorkSet Is Nothing AndAlso Me.WorkSet <> "" AndAlso
                Me.WorkSet = Me.oThDocumentViewer.oThCurrentDocument.DocumentClass AndAlso
                Me.oThStats IsNot Nothing AndAlso
                Me.oThStats.UserPreferenceGetDecimal(Me.WorkSet, "DocumentViewerSplitterDistance", 0.5D) <> SplitterDistance Then
                Me.oThStats.UserPreferenceAddDecimal(Me.WorkSet, "DocumentViewerSplitterDistance", SplitterDistance)
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4, "", "DocumentViewer_SplitterDistanceChanged")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Does nothing during a multi-page delete. Otherwise it refreshes the thumbnails once, and
    ''' only if a frame currently shows the deleted page, matched by the same document order and
    ''' page order.
    ''' </summary>
    Private Sub Document_PageDeleted(PageNumber As Integer) Handles oThCurrentDocument.PageDeleted
        If Me.bDeletingMultiplePages Then Exit Sub
        For Each oFrame As PictureBox In MyFrames
            If oFrame.Tag IsNot Nothing Then
                Dim oThDocumentPage As ThDocumentPage = CType(oFrame.Tag, ThDocumentPage)
                If oThDocumentPage.DocumentParentGet().DocumentOrder = oThCurrentDocument.DocumentOrder Then
                    If oThDocumentPage.PageOrder = PageNumber Then
                        ShowRefresh("")
                        Exit Sub
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub DocumentViewer_SpecialButtonPressed() Handles oThDocumentViewer.SpecialButtonPressed
        BatchCancelRelease()
    End Sub


    ''' <summary>
    ''' Keeps the thumbnail frames in step with the viewer's page. Suppose frames show pages 5–8 of
    ''' document 2. A visible page 4 scrolls back one step, and page 9 scrolls forward. Page 12 is
    ''' absent, so ShowPages reloads the frames around it and it is then selected. If the first
    ''' frame is empty, all of this is skipped.
    ''' </summary>
    Private Sub Page_PageChanged(oThPage As ThDocumentPage)
        If Me.MyFrames(0).Tag IsNot Nothing Then
            If (Me.MyFrames(0).Tag IsNot Nothing AndAlso oThPage.PageisVisible(dDeleteBlankPagesBytesPerPixel) AndAlso oThPage.PageOrder = Me.MyFrames(0).Tag.PageOrder - 1 And oThPage.DocumentParentGet().DocumentOrder = Me.MyFrames(0).Tag.DocumentParentGet.DocumentOrder) Then
                PrevImages(False)
            ElseIf Me.MyFrames(_TotalFrames - 1).Tag IsNot Nothing AndAlso oThPage.PageOrder = Me.MyFrames(_TotalFrames - 1).Tag.PageOrder + 1 AndAlso oThPage.DocumentParentGet().DocumentOrder = Me.MyFrames(_TotalFrames - 1).Tag.DocumentParentGet.DocumentOrder Then
                NextImages(False)
            Else
                ' A change that arrives while ShowPages is already running is ignored, so it does
                ' not start a second rebuild.
                If Me.bShowingPages Then Exit Sub
                Dim iPageFound As Boolean = False
                For Each oFrame As PictureBox In MyFrames
                    If oFrame.Tag IsNot Nothing Then
                        If oThPage.PageisVisible(dDeleteBlankPagesBytesPerPixel) AndAlso oThPage.PageOrder = oFrame.Tag.PageOrder AndAlso oThPage.DocumentParentGet().DocumentOrder = oFrame.Tag.DocumentParentGet.DocumentOrder Then
                            iPageFound = True
                            Exit For
                        End If
                    End If
                Next
                If Not iPageFound Then
                    ' Reuses the current show criteria and asks for the page's own document and
                    ' page order, so the filter stays the same while the frames move to the page.
                    ShowPages(Me.ShowCriteria, Me.ShowCriteriaFieldName, Me.ShowCriteriaFieldValue, False, oThPage.DocumentParentGet().DocumentOrder, oThPage.PageOrder, 0, "")
                End If
                PageSelect(oThPage, False)
            End If
        End If
        ' When ThGdip.DralanexChkDown returns True, the final selection sync is skipped.
        If ThGdip.DralanexChkDown() Then Exit Sub
        ' Selection happens only when a different page is selected, which avoids reselecting and
        ' redrawing the same frame.
        If Me.GetSelectedPage() IsNot oThPage Then PageSelect(oThPage, False)
    End Sub

    ''' <summary>
    ''' Assigns only on a real change, so the CurrentDocument setter is not run again for the same
    ''' value.
    ''' </summary>
    Private Sub SetCurrentDocument(iDocumentOrder As Integer)
        If iDocumentOrder <> CurrentDocument Then
            CurrentDocument = iDocumentOrder
        End If
    End Sub

    ''' <summary>
    ''' Returns True when no script text is configured, or when the function ran without raising a
    ''' message. Returns False on a script error (line error shown, silently if requested), a script
    ''' message, or an exception (default False). Empty parameter lists are replaced with the viewer
    ''' alone, and because the lists are ByRef the caller sees the new lists.
    ''' </summary>
    Private Function Scripting(ByVal sFunctionName As String, ByRef lParamNames As List(Of String), ByRef lParamValues As List(Of Object), Optional ByVal bSilentLineError As Boolean = False, Optional ByVal bShowMsgInViewer As Boolean = False) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Me.oThBatch.oThBatchReleaseInstructions.ValidateVBScripting) Then Return True
            Dim bShowMsg As Boolean = False
            Dim sMsg As String = ""
            Dim lStartTime As Long = 0
            Dim lEndTime As Long = 0
            Dim sError As String = ""
            Dim iErrorLine As Integer = 0
            If lParamNames Is Nothing Then
                lParamNames = New List(Of String)
                lParamNames.Add("oDralanexDocumentViewer")
            End If
            If lParamValues Is Nothing Then
                lParamValues = New List(Of Object)
                lParamValues.Add(Me.oThDocumentViewer)
            End If
            ' ExecuteScripting gets the whole script text and the function name. It returns the
            ' message flag and text, the timing and the error line through its ByRef arguments.
            If Not ckScripting.DralanexScripting.ExecuteScripting(Me.oThBatch.oThBatchReleaseInstructions.ValidateVBScripting, sFunctionName, lParamNames, lParamValues, bShowMsg, sMsg, lStartTime, lEndTime, "", sError, iErrorLine) Then
                Me.oVBScriptingObj.ScriptingShowLineError(iErrorLine, MelnoRo.Localizations.ckLocalizations.ThThumbs_ScriptingError & vbCrLf & sError, bSilentLineError)
                Return False
            End If
            ' A script message counts as a veto. For example, a DocViewer_DocumentClose that sets
            ' a message returns False here, so the viewer stays open.
            If bShowMsg AndAlso sMsg <> "" Then
                If bShowMsgInViewer Then
                    Me.oThDocumentViewer.ShowRequestMsg(sMsg, Color.DarkRed)
                Else
                    ShowMsg(sMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            ShowMsg(String.Format("Scrippting {0}:  {1}", sFunctionName, ex.Message), MessageBoxButtons.OK, "Dralanex Software", 0)
            Functions.ckConfig.TrackEx(ex, 1, "", "ScriptingExecute")
        End Try
    End Function

    ''' <summary>
    ''' The script can inspect the page before it loads. This handler never sets bCancel or
    ''' sMessage, and it ignores the script result.
    ''' </summary>
    Private Sub DocumentViewer_PageLoad(ByVal oThDocumentPage As ThDocumentPage, ByRef bCancel As Boolean, ByRef sMessage As String) Handles oThDocumentViewer.PageLoad
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocumentPage")
            lParamValues.Add(oThDocumentPage)
            Scripting("DocViewer_PageLoad", lParamNames, lParamValues, False, False)
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_PageLoad")
        End Try
    End Sub

    ''' <summary>
    ''' Finally runs Page_PageChanged even after the Return or an exception, so the thumbnails
    ''' follow the viewer whatever the script does.
    ''' </summary>
    Private Sub DocumentViewer_PageLoaded(ByVal oThDocumentPage As ThDocumentPage) Handles oThDocumentViewer.PageLoaded
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocumentPage")
            lParamValues.Add(oThDocumentPage)
            lParamNames.Add("oDralanexDocumentViewer")
            lParamValues.Add(Me.oThDocumentViewer)
            Scripting("DocViewer_PageLoaded", lParamNames, lParamValues, False, False)
            Return
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_PageLoaded")
        Finally
            Page_PageChanged(oThDocumentPage)
        End Try
    End Sub

    Private Sub DocumentViewer_DocumentLoad(ByVal oThDocument As ThDocument, ByRef bCancel As Boolean, ByRef sMessage As String) Handles oThDocumentViewer.Document_Load
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocument")
            lParamValues.Add(oThDocument)
            Scripting("DocViewer_DocumentLoad", lParamNames, lParamValues, False, False)
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_DocumentLoad")
        End Try
    End Sub

    ''' <summary>
    ''' Finally records the loaded document as current even if the script fails; a Nothing document
    ''' leaves CurrentDocument unchanged.
    ''' </summary>
    Private Sub DocumentViewer_DocumentLoaded(ByVal oThDocument As ThDocument) Handles oThDocumentViewer.DocumentLoaded
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocument")
            lParamValues.Add(oThDocument)
            lParamNames.Add("oDralanexDocumentViewer")
            lParamValues.Add(Me.oThDocumentViewer)
            Scripting("DocViewer_DocumentLoaded", lParamNames, lParamValues, False, False)
            Return
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_DocumentLoaded")
        Finally
            If oThDocument IsNot Nothing Then Me.SetCurrentDocument(oThDocument.DocumentOrder)
        End Try
    End Sub
    ''' <summary>
    ''' The viewer hides only when the close script returns True. bCancel is left as the viewer
    ''' passed it.
    ''' </summary>
    Private Sub DocumentViewer_DocumentClose(ByVal oThDocument As ThDocument, ByRef bCancel As Boolean, ByRef sMessage As String) Handles oThDocumentViewer.Document_Close
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocument")
            lParamValues.Add(oThDocument)
            lParamNames.Add("oDralanexDocumentViewer")
            lParamValues.Add(Me.oThDocumentViewer)
            If Scripting("DocViewer_DocumentClose", lParamNames, lParamValues, False, False) Then
                Me.DocumentViewerHide()
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_DocumentClose")
        End Try
    End Sub

    ''' <summary>
    ''' During a whole-batch validation the viewer stays visible after the script succeeds, so the
    ''' next document can load into it.
    ''' </summary>
    Private Sub DocumentViewer_DocumentClosed(iDralanexDocumentOrder As Integer) Handles oThDocumentViewer.DocumentClosed
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("iDralanexDocumentOrder")
            lParamValues.Add(iDralanexDocumentOrder)
            If Scripting("DocViewer_DocumentClosed", lParamNames, lParamValues, False, False) Then
                If Not bIsValidatingAllBatch Then
                    Me.DocumentViewerHide()
                End If
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_DocumentClosed")
        End Try
    End Sub

    ''' <summary>
    ''' Script messages go to the viewer's message line. On success the message is cleared with an
    ''' empty string and every frame is refreshed to show the new value.
    ''' </summary>
    Private Sub DocumentViewer_FieldValueChanged(ByVal oThField As ThField, sField As String, oVisualFieldObj As Object) Handles oThDocumentViewer.FieldValueChanged
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocumentViewer")
            lParamValues.Add(Me.oThDocumentViewer)
            lParamNames.Add("oDralanexField")
            lParamValues.Add(oThField)
            lParamNames.Add("oVisualFieldObj")
            lParamValues.Add(oVisualFieldObj)
            If Scripting("DocViewer_FieldValueChanged", lParamNames, lParamValues, False, True) Then
                oThDocumentViewer.ShowRequestMsg("", Color.White)
                Me.FrameRefresUIAll(False)
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_FieldValueChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Focus scripts show line errors silently, so a broken focus handler does not interrupt
    ''' typing.
    ''' </summary>
    Private Sub DocumentViewer_FieldGotFocus(oThField As ThField, sField As String, oVisualFieldObj As Object) Handles oThDocumentViewer.FieldGotFocus
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocumentViewer")
            lParamValues.Add(Me.oThDocumentViewer)
            lParamNames.Add("oDralanexField")
            lParamValues.Add(oThField)
            lParamNames.Add("oVisualFieldObj")
            lParamValues.Add(oVisualFieldObj)
            Scripting("DocViewer_FieldGotFocus", lParamNames, lParamValues, True, True)
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_FieldGotFocus")
        End Try
    End Sub
    Private Sub DocumentViewer_FieldLostFocus(oThField As ThField, sField As String, oVisualFieldObj As Object) Handles oThDocumentViewer.FieldLostFocus
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocumentViewer")
            lParamValues.Add(Me.oThDocumentViewer)
            lParamNames.Add("oDralanexField")
            lParamValues.Add(oThField)
            lParamNames.Add("oVisualFieldObj")
            lParamValues.Add(oVisualFieldObj)
            Scripting("DocViewer_FieldLostFocus", lParamNames, lParamValues, True, True)
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_FieldLostFocus")
        End Try
    End Sub
    ''' <summary>
    ''' ThThumbsKeyUp is raised only when the script accepts the key. The KeyEventArgs are not
    ''' passed to the script.
    ''' </summary>
    Private Sub DocumentViewer_FieldKeyUp(ThField As ThField, VisualFieldObj As Object, e As KeyEventArgs) Handles oThDocumentViewer.FieldKeyUp
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocumentViewer")
            lParamValues.Add(Me.oThDocumentViewer)
            lParamNames.Add("oDralanexField")
            lParamValues.Add(ThField)
            lParamNames.Add("oVisualFieldObj")
            lParamValues.Add(VisualFieldObj)
            If Scripting("DocViewer_FieldKeyUp", lParamNames, lParamValues, False, True) Then
                RaiseEvent ThThumbsKeyUp(VisualFieldObj, e)
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_FieldUp")
        End Try
    End Sub
    ''' <summary>
    ''' The script function name is built from the button number, so button 3 calls
    ''' "DocViewer_CustomButton3" with the current document and the viewer.
    ''' </summary>
    Private Sub RunCustomButton(sCustomButtonText As String, iCustomButtonNumber As Integer) Handles oThDocumentViewer.CustomButtonPressed
        Try
            Dim lParamNames As New List(Of String)
            Dim lParamValues As New List(Of Object)
            lParamNames.Add("oDralanexDocument")
            lParamValues.Add(Me.oThDocumentViewer.oThCurrentDocument)
            lParamNames.Add("oDralanexDocumentViewer")
            lParamValues.Add(Me.oThDocumentViewer)
            Scripting("DocViewer_CustomButton" & iCustomButtonNumber, lParamNames, lParamValues, False, False)
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "", "Scripting_DocViewer_CustomButton")
        End Try
    End Sub
End Class
