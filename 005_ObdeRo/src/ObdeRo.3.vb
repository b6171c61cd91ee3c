' Lays out the main form's panels, thumbnail area and status bar, and routes keyboard and
' mouse-wheel input to the thumbnail control. ResizeControls runs on every form Resize and first
' sizes the status bar through ResizeStatusBar. It then stacks the side panels at the same
' position and size as PanelWorkSetConfig, and places oThThumbs beside them or across the full
' width. The bResizing flag, shared state, blocks overlapping passes. FormKeyUp maps keys to
' batch, document and page actions, and uses CanHandleKeyNavigation to decide when arrow, Home and
' End keys may move the selection. Option Compare Text makes every string comparison here
' case-insensitive, including the checked-item name tests in FormKeyUp.
Option Compare Text

Partial Public Class ObdeRo
    Inherits Form

    ''' <summary>
    ''' Heights derived below go through Math.Abs. A negative difference becomes its magnitude, so a
    ''' form shorter than the toolbar plus status strip still gets a non-negative height.
    ''' </summary>
    Public Sub ResizeControls()
        ' The flag keeps a Resize raised while a pass is running from starting a second, nested
        ' pass. The Finally block clears it and resumes layout even when a step throws.
        If bResizing = False Then
            bResizing = True
            Me.SuspendLayout()
            Try
                ' The status bar is sized before anything else because StatusStrip.Height is used
                ' in the heights that follow.
                Call ResizeStatusBar()

                'Workset setup
                PanelWorkSetConfig.Height = Math.Abs(Me.Height - tsScanDocuments.Height - StatusStrip.Height)
                StatusStrip.Top = Math.Abs(Me.Height - StatusStrip.Height)
                StatusStrip.Width = Me.Width

                ' Docking is turned off so the explicit Top, Left, Width and Height values below
                ' take effect instead of being overridden by the dock.
                oThThumbs.Dock = DockStyle.None
                oThThumbs.Top = tsScanDocuments.Height
                oThThumbs.Height = Math.Abs(Me.Height - tsScanDocuments.Height - StatusStrip.Height - 40)

                ' When no side panel is visible, the thumbnails take the whole width less 20.
                ' Otherwise they start at PanelWorkSetConfig.Width. That also works for the
                ' search, QA and workflow panels, because each is given the same width further
                ' down.
                If Not PanelWorkSetConfig.Visible AndAlso Not PanelDocumentSearch.Visible AndAlso Not PanelThubanWorkflow.Visible AndAlso Not PanelQA.Visible Then
                    oThThumbs.Left = 0
                    oThThumbs.Width = Math.Abs(Me.Width - 20)
                Else
                    oThThumbs.Left = PanelWorkSetConfig.Width
                    oThThumbs.Width = Math.Abs(Me.Width - PanelWorkSetConfig.Width - 20)
                End If

                PanelWorkSetConfig.Top = tsScanDocuments.Height
                ' This overwrites the height set at the top of the pass. The panel now starts
                ' below the scan toolbar and leaves a 40-pixel margin above the status strip.
                PanelWorkSetConfig.Height = Math.Abs(Me.Height - PanelWorkSetConfig.Top - StatusStrip.Height - 40)


                TabConfigWorksetConfig.Top = tsWorkSetConfig.Top + tsWorkSetConfig.Height
                TabConfigWorksetConfig.Left = 0
                ' If the tab control's bottom edge is lower than the panel, the vertical scrollbar
                ' is shown and the tab is narrowed by 18 pixels so it does not sit under the
                ' scrollbar.
                If PanelWorkSetConfig.Height < TabConfigWorksetConfig.Top + TabConfigWorksetConfig.Height Then
                    PanelWorkSetConfig.HorizontalScroll.Visible = False
                    PanelWorkSetConfig.VerticalScroll.Visible = True
                    TabConfigWorksetConfig.Width = PanelWorkSetConfig.Width - 18
                Else
                    PanelWorkSetConfig.VerticalScroll.Visible = False
                    TabConfigWorksetConfig.Width = PanelWorkSetConfig.Width
                End If

                ' The search, QA and workflow panels are stacked exactly over the workset
                ' configuration panel, so any of them fills the same slot beside the thumbnails.
                PanelDocumentSearch.Left = TabConfigWorksetConfig.Left
                PanelDocumentSearch.Top = PanelWorkSetConfig.Top
                PanelDocumentSearch.Width = PanelWorkSetConfig.Width
                PanelDocumentSearch.Height = PanelWorkSetConfig.Height

                PanelQA.Left = TabConfigWorksetConfig.Left
                PanelQA.Top = PanelWorkSetConfig.Top
                PanelQA.Width = PanelWorkSetConfig.Width
                PanelQA.Height = PanelWorkSetConfig.Height
                ' The OK button is pinned to the QA panel's bottom edge, and Cancel is aligned on
                ' the same row.
                btnValidateQAOK.Top = Math.Abs(PanelQA.Height - btnValidateQAOK.Height)
                btnValidateQACancel.Top = btnValidateQAOK.Top

                ' The space left after the first label's top offset (counted twice) and the three
                ' label heights is split evenly among the three checked lists. Example: panel 600,
                ' label top 10, label height 20 gives 600 − 20 − 60 = 520. Each list gets 520 / 3
                ' = 173.33, which is stored as 173 in the Integer Height.
                Dim itsCustomizationButtonHeight As Integer = Math.Abs((PanelWorkSetConfig.Height - lblVisualCustomizationMainButtons.Top * 2 - lblVisualCustomizationMainButtons.Height * 3))
                clbVisualCustomizationMainButtons.Height = itsCustomizationButtonHeight / 3
                clbVisualCustomizationThumbsButtons.Height = itsCustomizationButtonHeight / 3
                clbVisualCustomizationDocumentButtons.Height = itsCustomizationButtonHeight / 3

                ' Each label and list is placed directly under the one before it, so this order
                ' must be kept: each Top depends on the previous control's final Top and Height.
                clbVisualCustomizationMainButtons.Top = lblVisualCustomizationMainButtons.Top + lblVisualCustomizationMainButtons.Height
                lblVisualCustomizationThumbsButtons.Top = clbVisualCustomizationMainButtons.Top + clbVisualCustomizationMainButtons.Height
                clbVisualCustomizationThumbsButtons.Top = lblVisualCustomizationThumbsButtons.Top + lblVisualCustomizationThumbsButtons.Height
                lblVisualCustomizationDocumentButtons.Top = clbVisualCustomizationThumbsButtons.Top + clbVisualCustomizationThumbsButtons.Height
                clbVisualCustomizationDocumentButtons.Top = lblVisualCustomizationDocumentButtons.Top + lblVisualCustomizationDocumentButtons.Height

                itsToolbarHeight = tsScanDocuments.Height

                ' Space for the data-fields list is what remains under the tab header after the
                ' 40-pixel margin, the list's own top and the fields panel below it. When that is
                ' under 150, the list is moved to the top and held at 150 pixels.
                Dim itsLVDIHeight As Integer = Math.Abs((PanelWorkSetConfig.Height - TabConfigWorksetConfig.Top - 40 - lv_DataFields.Top - Panel_Fields.Height))
                If itsLVDIHeight < 150 Then
                    lv_DataFields.Top = 0
                    lv_DataFields.Height = 150
                Else
                    lv_DataFields.Height = itsLVDIHeight
                End If
                ' The fields panel always follows the list's final bottom edge, whichever branch
                ' set the height.
                Panel_Fields.Top = lv_DataFields.Top + lv_DataFields.Height

                ' The extraction list fills the scripting tab above its change panel, with a floor
                ' of 200 pixels. Example: tab 500, list top 30, panel 120 gives 350, which is used
                ' as is.
                itsLVDIHeight = Math.Abs((WorksetScripting.Height - lvConfigureDataExtraction.Top - PanelConfigureDataExtractionConfigChanges.Height))
                If itsLVDIHeight < 200 Then
                    lvConfigureDataExtraction.Height = 200
                Else
                    lvConfigureDataExtraction.Height = itsLVDIHeight
                End If
                PanelConfigureDataExtractionConfigChanges.Top = lvConfigureDataExtraction.Top + lvConfigureDataExtraction.Height

                ' The script editor stretches down to the same 40-pixel margin used for the
                ' data-fields list.
                txtCodeScript.Height = Math.Abs((PanelWorkSetConfig.Height - TabConfigWorksetConfig.Top - 40 - txtCodeScript.Top))

                PanelThubanWorkflow.Left = TabConfigWorksetConfig.Left
                PanelThubanWorkflow.Top = PanelWorkSetConfig.Top
                PanelThubanWorkflow.Width = PanelWorkSetConfig.Width
                PanelThubanWorkflow.Height = PanelWorkSetConfig.Height
                PanelThubanWorkflow.Height = Math.Abs(PanelThubanWorkflow.Height - PanelThubanWorkflow.Top)

            Catch ex As Exception
                Call ShowMsg("ObdeRo.ResizeControls: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
            Finally
                bResizing = False
                Me.ResumeLayout()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Gives the releaser-state label whatever strip width the user, daily statistics and
    ''' batch-pages labels do not use, less 20. The batch-pages label counts only while it has text.
    ''' Example: strip 800, user 150, statistics 200, pages 100 gives 330. Any exception is
    ''' swallowed, so a failed status-bar layout never stops ResizeControls.
    ''' </summary>
    Public Function ResizeStatusBar()
        Try
            Dim itsStatusBatchPagesWidth As Integer = 0
            ' An empty page text hides the label and leaves its width out of the sum, so the state
            ' label takes that space.
            If StatusBatchPages.Text <> "" Then
                itsStatusBatchPagesWidth = StatusBatchPages.Width
                StatusBatchPages.Visible = True
            Else
                StatusBatchPages.Visible = False
            End If
            StatusReleaserState.Width = Math.Abs(StatusStrip.Width - StatusUserID.Width - StatusDailyStatics.Width - itsStatusBatchPagesWidth - 20)
            StatusReleaserState.ImageAlign = ContentAlignment.MiddleLeft
            StatusReleaserState.TextAlign = ContentAlignment.MiddleLeft
            StatusReleaserState.Dock = DockStyle.Bottom
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Every resize of the form recomputes the whole layout, subject to the bResizing guard.
    ''' </summary>
    Private Sub HandleFormResize(sender As Object, e As EventArgs) Handles Me.Resize
        Call ResizeControls()
    End Sub

    Private Sub HandleWorkSetConfigClick(sender As Object, e As EventArgs) Handles btnConfigWorkset.Click
        Call PanelShowHide(PanelWorkSetConfig)
    End Sub

    ''' <summary>
    ''' Maps key releases to navigation, batch, page and document actions on the thumbnail control.
    ''' Exceptions go to TrackEx rather than to a message box.
    ''' </summary>
    Public Sub FormKeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Try
            Dim ResponseMessage As String = ""

            ' With arrow interception off, the two QA numeric boxes stop changing value on arrow
            ' keys, so those keys stay free for page navigation.
            nupQAThumbsX.InterceptArrowKeys = False
            nupQAThumbsY.InterceptArrowKeys = False

            ' Keys act only when the form is enabled, the configuration panel is closed and the
            ' thumbnail control is not receiving pages. Anything else leaves e.Handled false.
            If Me.Enabled = True AndAlso PanelWorkSetConfig.Visible = False AndAlso oThThumbs.bReceivingPages = False Then

                Select Case e.KeyCode
                    Case Keys.Home
                        ' Ctrl+Home goes to document 1, and Home stays on the current document's
                        ' order. Both pass 0 as the last argument, where End passes the document's
                        ' page count.
                        If CanHandleKeyNavigation() AndAlso oThThumbs.oThCurrentDocument Is Nothing = False Then
                            If My.Computer.Keyboard.CtrlKeyDown = True Then
                                oThThumbs.ShowDoc(1, True, 1, 0)
                            Else
                                oThThumbs.ShowDoc(oThThumbs.oThCurrentDocument.DocumentOrder, True, 1, 0)
                            End If
                        End If
                        e.Handled = True
                    Case Keys.End

                        If CanHandleKeyNavigation() AndAlso oThThumbs.oThCurrentDocument Is Nothing = False Then
                            If My.Computer.Keyboard.CtrlKeyDown = True Then
                                ' Ctrl+End uses BatchDocumentsCount both as the target document
                                ' and to read that document's page count.
                                oThThumbs.ShowDoc(oThThumbs.BatchDocumentsCount, True, 1, oThThumbs.oThBatch.DocumentGet(oThThumbs.BatchDocumentsCount).PagesCount(0))
                            Else
                                oThThumbs.ShowDoc(oThThumbs.oThCurrentDocument.DocumentOrder, True, 1, oThThumbs.oThCurrentDocument.PagesCount(0))
                            End If
                        End If
                        e.Handled = True
                    Case Keys.PageUp
                        ' Page Up and Page Down need a current document but not
                        ' CanHandleKeyNavigation, so they work even while a field has focus. Ctrl
                        ' switches from paging images to moving between documents.
                        If oThThumbs.oThCurrentDocument Is Nothing = False Then
                            If My.Computer.Keyboard.CtrlKeyDown = True Then
                                oThThumbs.GotoPrevDoc()
                            Else
                                oThThumbs.PrevImages(False)
                            End If
                        End If
                        e.Handled = True
                    Case Keys.PageDown
                        If oThThumbs.oThCurrentDocument Is Nothing = False Then
                            If My.Computer.Keyboard.CtrlKeyDown = True Then
                                oThThumbs.GotoNextDoc()
                            Else
                                oThThumbs.NextImages(False)
                            End If
                        End If
                        e.Handled = True
                    Case Keys.Down
                        ' The arrow keys move the frame selection. With Ctrl, Left and Right
                        ' instead move the selected page to the neighbouring position.
                        If CanHandleKeyNavigation() Then oThThumbs.FrameSelectDown()
                        e.Handled = True
                    Case Keys.Up
                        If CanHandleKeyNavigation() Then oThThumbs.FrameSelectUp()
                        e.Handled = True
                    Case Keys.Left
                        If CanHandleKeyNavigation() Then
                            If My.Computer.Keyboard.CtrlKeyDown = True Then
                                'Move the selected page to left
                                oThThumbs.PageMove(oThThumbs.GetSelectedPage, oThThumbs.FrameGetPageSelectedLeft)
                            Else
                                oThThumbs.FrameSelectLeft()
                            End If
                        End If
                        e.Handled = True
                    Case Keys.Right
                        If CanHandleKeyNavigation() Then
                            If My.Computer.Keyboard.CtrlKeyDown = True Then
                                'Move the selected page to right
                                oThThumbs.PageMove(oThThumbs.GetSelectedPage, oThThumbs.FrameGetPageSelectedRight)
                            Else
                                oThThumbs.FrameSelectRight()
                            End If
                        End If
                        e.Handled = True
                    Case Keys.F1
                        ' Each function key runs its action only while the matching toolbar button
                        ' is visible, so hiding a button also disables its shortcut. The key is
                        ' marked handled either way.
                        If btnBatchNew.Visible = True Then
                            Call BatchNew("", True)
                        End If
                        e.Handled = True
                    Case Keys.F2
                        If btnBatchImportFromFs.Visible = True Then
                            Call BatchImportFromDir()
                        End If
                        e.Handled = True
                    Case Keys.F3
                        If btnScannerShowGUI.Visible = True Then
                            Call Scanning_ShowGUI()
                        End If
                        e.Handled = True
                    Case Keys.F4
                        If btnScanBatch.Visible = True Then
                            Call Scanning_Start("New")
                        End If
                        e.Handled = True
                    Case Keys.F5
                        If btnBatchImportFromTh.Visible = True Then
                            If BatchImportFromTh(ResponseMessage, "") = False Then
                                Call ShowMsg(ResponseMessage, MessageBoxButtons.OK, "Dralanex Software", 0)
                            End If
                        End If
                        e.Handled = True
                    Case Keys.F6
                        If btnBatchImportFromSp.Visible = True Then
                            Call BatchImportFromSharepoint()
                        End If
                        e.Handled = True
                    Case Keys.F7
                        If btnBatchRelease.Visible = True Then
                            Call BatchPublish(True, False)
                        End If
                        e.Handled = True
                    Case Keys.F8
                        If btnBatchDelete.Visible = True Then
                            Call BatchDelete()
                        End If
                        e.Handled = True
                    Case Keys.F9
                        If btnBatchRecognize.Visible = True Then
                            Call BatchRecognize()
                        End If
                        e.Handled = True
                    Case Keys.F10
                        If btnDocSearch.Visible = True Then
                            PanelShowHide(PanelDocumentSearch)
                        End If
                        e.Handled = True
                    Case Keys.F11
                        If btnDocumentDelete.Visible = True Then
                            Call DocsDeleteCurrentDoc()
                        End If
                        e.Handled = True
                    Case Keys.F12
                        Call ShowKeyboardShortcuts()
                        e.Handled = True
                    Case Keys.Delete
                        ' If "btnPageDelete" is checked in both the thumbnail and document button
                        ' lists, the sub exits before deleting, and e.Handled stays false.
                        ' Otherwise Ctrl+Delete deletes the selected pages.
                        For Each itsAction As Object In clbVisualCustomizationThumbsButtons.CheckedItems
                            If itsAction = "btnPageDelete" Then
                                For Each itsAction2 As Object In clbVisualCustomizationDocumentButtons.CheckedItems
                                    If itsAction2 = "btnPageDelete" Then
                                        Exit Sub
                                    End If
                                Next
                            End If
                        Next

                        If My.Computer.Keyboard.CtrlKeyDown = True Then
                            Call PagesDeleteSelected()
                        End If
                        e.Handled = True
                    Case Keys.R
                        ' Ctrl+Shift+R rotates all pages 90 degrees unless "btnRotateRightAll" is
                        ' checked. Plain Ctrl+R rotates the selected pages unless "btnRotateRight"
                        ' and "btnPageRotate" are both checked.
                        If My.Computer.Keyboard.CtrlKeyDown = True AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                            For Each itsAction As Object In clbVisualCustomizationThumbsButtons.CheckedItems
                                If itsAction = "btnRotateRightAll" Then
                                    Exit Sub
                                End If
                            Next
                            oThThumbs.PagesRotateAll(90)
                            e.Handled = True
                        ElseIf My.Computer.Keyboard.CtrlKeyDown = True Then
                            For Each itsAction As Object In clbVisualCustomizationThumbsButtons.CheckedItems
                                If itsAction = "btnRotateRight" Then
                                    For Each itsAction2 As Object In clbVisualCustomizationDocumentButtons.CheckedItems
                                        If itsAction2 = "btnPageRotate" Then
                                            Exit Sub
                                        End If
                                    Next
                                End If
                            Next
                            oThThumbs.PagesRotateSelected(90)
                            e.Handled = True
                        End If
                    Case Keys.E
                        If My.Computer.Keyboard.CtrlKeyDown = True AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                            oThThumbs.PagesCopyAll()
                            e.Handled = True
                        End If
                    Case Keys.C
                        If My.Computer.Keyboard.CtrlKeyDown = True AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                            oThThumbs.PagesCopy()
                            e.Handled = True
                        End If
                    Case Keys.V
                        If My.Computer.Keyboard.CtrlKeyDown = True AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                            ' e.Handled is set only when the paste reports failure and its message
                            ' has been shown.
                            If oThThumbs.PagesPaste(ResponseMessage) = False Then
                                Call ShowMsg(ResponseMessage, MessageBoxButtons.OK, "Dralanex Software", 0)
                                e.Handled = True
                            End If
                        End If
                    Case Keys.X
                        If My.Computer.Keyboard.CtrlKeyDown = True Then
                            If Not oThThumbs.GetSelectedPage Is Nothing Then
                                ' Ctrl+X and Ctrl+F both cut at the selected page and differ only
                                ' in the Boolean second argument. Nothing happens when no page is
                                ' selected.
                                oThThumbs.DocumentCut(oThThumbs.GetSelectedPage, False, "")
                            End If
                            e.Handled = True
                        End If
                    Case Keys.F
                        If My.Computer.Keyboard.CtrlKeyDown = True Then
                            If Not oThThumbs.GetSelectedPage Is Nothing Then
                                oThThumbs.DocumentCut(oThThumbs.GetSelectedPage, True, "")
                            End If
                            e.Handled = True
                        End If
                    Case Keys.Z
                        If My.Computer.Keyboard.CtrlKeyDown = True Then
                            oThThumbs.DocumentMerge("")
                            e.Handled = True
                        End If
                    Case Keys.Enter

                        ' Enter publishes the batch only during whole-batch validation, with the
                        ' scan toolbar enabled and the field pane showing.
                        If oThThumbs.bIsValidatingAllBatch AndAlso tsScanDocuments.Enabled AndAlso oThThumbs.oThDocumentViewer.oThFieldPane.Visible Then
                            Call BatchPublish(True, False)
                            e.Handled = True
                        End If

                    Case Keys.Escape
                        'If the whole batch is being validated, cancel the validation process
                        If oThThumbs.bIsValidatingAllBatch Then
                            oThThumbs.BatchCancelRelease()
                        Else
                            'If current document is open, close it
                            If oThThumbs.oThDocumentViewer.DocumentClose(ResponseMessage) = False Then
                                Call ShowMsg(ResponseMessage, MessageBoxButtons.OK, "Dralanex Software", 0)
                            End If
                        End If


                        e.Handled = True
                End Select
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether arrow, Home and End keys may move the selection. In the two page-selected
    ''' views this requires the thumbnail pane (Panel1) to be expanded. Otherwise it requires either
    ''' no field panel or KeyPressFocusFieldCheck returning False. Every other path reaches End
    ''' Function and returns the Boolean default, False.
    ''' </summary>
    Private Function CanHandleKeyNavigation() As Boolean
        If oThThumbs.ThumbsDocumentView = DraviVo.ThumbsDocumentView.ShowDocumentFramesOnPageSelected OrElse oThThumbs.ThumbsDocumentView = DraviVo.ThumbsDocumentView.ShowDocumentOnPageSelected Then
            'Frame view or page view
            If oThThumbs.scThumbsContainer.Panel1Collapsed = False Then
                Return True
            End If
        Else
            If oThThumbs.DocumentViewerFieldPaneView = DraviVo.ThDocumentViewerFieldPaneView.NoFieldPanel Then
                'Page view mode
                Return True
            Else
                'Batch mode
                If oThThumbs.oThDocumentViewer.KeyPressFocusFieldCheck = False Then
                    'Field button selection (document or batch fields)
                    Return True
                End If
            End If
        End If
    End Function
    Public Sub ShowKeyboardShortcuts()
        Try
            ' A single shortcuts window is reused, and a new one is created only when none exists
            ' or the previous one was closed and disposed.
            If ofrmShortcuts Is Nothing OrElse ofrmShortcuts.IsDisposed Then
                ofrmShortcuts = New frmKeyboardShortcuts(Nothing)
            End If
            ' Showing with Me as owner keeps the window tied to this form.
            ofrmShortcuts.Show(Me)
            ofrmShortcuts.BringToFront()
        Catch ex As Exception
            Call ShowMsg("No se pudo abrir la ayuda de atajos: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub

    Private Sub HandleShortcutsClick(sender As Object, e As EventArgs) Handles btnShowKeyHelp.Click
        Call ShowKeyboardShortcuts()
    End Sub
    ''' <summary>
    ''' Subscribes this form to events from the thumbnail control and the user-credentials object,
    ''' including forwarding the thumbnail control's KeyUp. Each call adds another set of
    ''' subscriptions, so every handler runs once per call made. Exceptions are swallowed.
    ''' </summary>
    Private Sub WireThumbsEvents()
        Try
            AddHandler oThThumbs.CurrentDocumentChanged, AddressOf UpdateDocumentCounters
            AddHandler oThThumbs.KeyUp, AddressOf ForwardKeyUp
            AddHandler oThThumbs.MouseWheel, AddressOf HandleThumbsMouseWheel
            AddHandler oThThumbs.ThumbsDocumentViewChange, AddressOf SetThumbViewImage
            AddHandler oThThumbs.BatchLoadInvalid, AddressOf ClearBatchText
            AddHandler oThThumbs.ShowCriteriaChanged, AddressOf HighlightValidateCriteria 'Calculated on updated criteria event
            AddHandler oUserCredentials.LicenseRestrictionDetected, AddressOf ShowLicenseRestriction
            AddHandler oUserCredentials.RequestAppClose, AddressOf EndApplicationSafe

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' When the pointer is over the page viewer and a document is open, the wheel zooms the image.
    ''' Otherwise it pages through the thumbnails. A positive Delta (wheel rolled away from the
    ''' user) means previous images or zoom in, and any other Delta means next images or zoom out.
    ''' </summary>
    Private Sub HandleThumbsMouseWheel(sender As Object, e As MouseEventArgs)
        Try
            ' The same guards as the keyboard apply: a disabled form or incoming pages make the
            ' wheel do nothing.
            If Me.Enabled AndAlso oThThumbs.bReceivingPages = False Then
                Dim itsGoPages As Boolean
                If oThThumbs.oThDocumentViewer.oThPageViewer.IsMouseIn = True AndAlso Not Me.oThThumbs.oThDocumentViewer Is Nothing AndAlso oThThumbs.oThDocumentViewer.Visible = True AndAlso Not oThThumbs.oThDocumentViewer.oThCurrentDocument Is Nothing Then
                    itsGoPages = False
                Else
                    itsGoPages = True
                End If

                If itsGoPages = True Then
                    If e.Delta > 0 Then
                        oThThumbs.PrevImages(False)
                    Else
                        oThThumbs.NextImages(False)
                    End If
                Else
                    If e.Delta > 0 Then
                        oThThumbs.oThDocumentViewer.oThPageViewer.ImageZoomIn()
                    Else
                        oThThumbs.oThDocumentViewer.oThPageViewer.ImageZoomOut()
                    End If
                End If
            End If
        Catch ex As Exception
            Call ShowMsg("ObdeRo.MouseWheel: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try
    End Sub
End Class
