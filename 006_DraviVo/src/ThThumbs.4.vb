' Drives a thumbnail strip: a vertical scroll bar pages through screens of _TotalFrames
' thumbnails, taken either from the current document or, when ShowCriteria is set, from a filtered
' page list; each frame carries its ThDocumentPage in Tag. Mouse and drag handlers on the frames
' select pages, drag-move them, open a context menu, toggle review marks and open viewers on
' double-click, while page-order callbacks redraw affected frames. ScrollBarRefresh and
' ScrollValueChanged share oVScrollBar.Tag as a re-entrancy guard, and the handler indexes the
' ShowCriteriaPagesList that ScrollBarRefresh fills lazily. Option Compare Text makes string tests
' such as the Tag guard case-insensitive.
Option Compare Text

Imports DralanexOCR
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Sets the scroll range so that each scroll value is one screen of _TotalFrames pages, then
    ''' positions the thumb on the screen holding the last viewed page. Returns True when it skips
    ''' its work because the guard is held or pages are still arriving, and False on error or an
    ''' empty range.
    ''' </summary>
    Public Function ScrollBarRefresh() As Boolean
        ' Stays at -1 until the filtered page count is fetched; the filtered positioning step only
        ' refetches it while it still holds this value.
        Dim nDefaultMaximum As Integer = -1

        ' While pages are still arriving the page count keeps changing, so the bar is hidden
        ' instead of recomputed.
        If Me.bReceivingPages Then
            oVScrollBar.Visible = False
            Return True
        Else
            oVScrollBar.Visible = True
        End If

        ' Setting Tag to "DONOTHING" stops the Value changes made below from re-entering
        ' ScrollValueChanged or this method; Finally always clears it.
        If oVScrollBar.Tag <> "DONOTHING" Then
            Try
                oVScrollBar.Tag = "DONOTHING"

                If CurrentDocument = 0 Then
                    oVScrollBar.Minimum = 1
                    ' Assigning the Double quotient to an Integer property rounds it, so no extra
                    ' screen is added here for a partial last screen.
                    oVScrollBar.Maximum = _CurrentDocumentPageCount / Me._TotalFrames
                    oVScrollBar.SmallChange = 0
                    oVScrollBar.SmallChange = 0
                Else
                    oVScrollBar.Minimum = 1
                    ' The filtered branch is also taken when no criteria are set but blank-page
                    ' deletion by bytes per pixel is configured.
                    If Me.ShowCriteria = "" AndAlso Me.oThBatch.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel = 0 Then
                        _CurrentDocumentPageCount = oThCurrentDocument.PagesCount(0)
                        ' Rounds up to whole screens, allowing for Math.Round's default to-even
                        ' rounding: 10 pages over 4 frames is 2.5, which rounds to 2, so the test
                        ' holds and Maximum becomes 3; 11 pages gives 2.75, which rounds to 3, so
                        ' Maximum stays 3.
                        If _CurrentDocumentPageCount / Me._TotalFrames > Math.Round(_CurrentDocumentPageCount / Me._TotalFrames, 0) Then
                            oVScrollBar.Maximum = Math.Round(_CurrentDocumentPageCount / Me._TotalFrames, 0) + 1
                        Else
                            oVScrollBar.Maximum = Math.Round(_CurrentDocumentPageCount / Me._TotalFrames, 0)
                        End If
                    Else
                        ' The list is built once and reused until something else resets it; a
                        ' failed fetch leaves an empty list so the Count calls and indexing below
                        ' don't hit Nothing.
                        If ShowCriteriaPagesList Is Nothing Then
                            If Not oThBatch.BatchPagesGetFilter(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, ShowCriteriaPagesList, "") Then
                                ShowCriteriaPagesList = New List(Of ThDocumentPage)
                            End If
                        End If
                        nDefaultMaximum = oThBatch.BatchPagesCountFilter(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue)
                        ' Uses the same round-up-to-whole-screens test, driven by the filtered
                        ' page count from BatchPagesCountFilter.
                        If nDefaultMaximum / Me._TotalFrames > Math.Round(ShowCriteriaPagesList.Count / Me._TotalFrames, 0) Then
                            oVScrollBar.Maximum = Math.Round(nDefaultMaximum / Me._TotalFrames, 0) + 1
                        Else
                            oVScrollBar.Maximum = Math.Round(nDefaultMaximum / Me._TotalFrames, 0)
                        End If
                    End If

                    ' An empty page set leaves Maximum at 0, and a zero range can't hold a valid
                    ' Value, so the method reports failure.
                    If oVScrollBar.Maximum = 0 OrElse oVScrollBar.Minimum = 0 Then
                        Return False
                    Else
                        Dim iLastPage As Integer
                        If Me.ShowCriteria = "" Then
                            ' Without criteria, the thumb position comes from the count
                            ' PagesGetRewindCount returns for _LastCurrentPage.
                            iLastPage = oThBatch.DocumentGet(Me.CurrentDocument).PagesGetRewindCount(dDeleteBlankPagesBytesPerPixel, Me._LastCurrentPage)
                            If iLastPage = 0 Then
                                oVScrollBar.Value = oVScrollBar.Minimum
                            Else
                                ' Scales that page position onto the scroll range and clamps it:
                                ' with Maximum 3, page 5 of 10 gives Floor(1.5) = 1.
                                Dim iTo As Double = Math.Floor(oVScrollBar.Maximum * iLastPage / Me._CurrentDocumentPageCount)
                                If iTo < oVScrollBar.Minimum Then
                                    oVScrollBar.Value = oVScrollBar.Minimum
                                ElseIf iTo > oVScrollBar.Maximum Then
                                    oVScrollBar.Value = oVScrollBar.Maximum
                                Else
                                    oVScrollBar.Value = iTo
                                End If
                            End If
                        Else
                            ' Finds the 1-based position of the last viewed page in the filtered
                            ' list. If that page isn't in the list, the loop runs to the end and
                            ' the position equals the list count; it is 0 only for an empty list.
                            Dim oPage As ThDocumentPage = FrameGetPageLastViewed()
                            iLastPage = 0
                            For iDelIndex As Integer = 0 To ShowCriteriaPagesList.Count - 1
                                iLastPage += 1
                                If oPage Is ShowCriteriaPagesList(iDelIndex) Then
                                    Exit For
                                End If
                            Next
                            If iLastPage = 0 Then
                                oVScrollBar.Value = oVScrollBar.Minimum
                            Else
                                If nDefaultMaximum < 0 Then nDefaultMaximum = oThBatch.BatchPagesCountFilter(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue)
                                ' Scales the position onto the scroll range in the same way as the
                                ' unfiltered case, with the filtered page count as the divisor.
                                Dim iTo As Double = Math.Floor(oVScrollBar.Maximum * iLastPage / nDefaultMaximum)
                                If iTo < oVScrollBar.Minimum Then
                                    oVScrollBar.Value = oVScrollBar.Minimum
                                ElseIf iTo > oVScrollBar.Maximum Then
                                    oVScrollBar.Value = oVScrollBar.Maximum
                                Else
                                    oVScrollBar.Value = iTo
                                End If
                            End If
                        End If

                        ' One arrow click or one page click moves by exactly one screen of frames.
                        oVScrollBar.SmallChange = 1
                        oVScrollBar.LargeChange = 1
                    End If
                End If
            Catch ex As Exception
                ckConfig.TrackEx(ex, 1, "")
                Return False
            Finally
                oVScrollBar.Tag = ""
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Shows the screen picked by the scroll value. Value v starts at page index (v - 1) *
    ''' _TotalFrames, so with 4 frames, value 3 starts at index 8. A splitter move also triggers
    ''' this handler and redraws the current screen.
    ''' </summary>
    Private Sub ScrollValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles oVScrollBar.ValueChanged, oVScrollBar.Scroll, scThumbsContainer.SplitterMoved
        If oVScrollBar.Tag <> "DONOTHING" And Not Me.bReceivingPages Then
            Try
                ' Holding the guard while ShowDoc runs keeps any scroll bar update it causes from
                ' recursing into this handler or ScrollBarRefresh.
                oVScrollBar.Tag = "DONOTHING"

                If Me.ShowCriteria = "" Then
                    If oVScrollBar.Value > 0 AndAlso Me._TotalFrames > 0 AndAlso oThBatch.Documents.Count > 0 AndAlso oThBatch.DocumentGet(CurrentDocument) IsNot Nothing Then
                        Try
                            ' Asks the document for the page at that offset, allowing for
                            ' blank-page deletion, and shows the document from that page. Any
                            ' failure, such as an empty result, is swallowed and the view stays as
                            ' it was.
                            Dim iPage As Integer = Me.oThBatch.DocumentGet(CurrentDocument).PagesGetFinalForward(dDeleteBlankPagesBytesPerPixel, ((oVScrollBar.Value - 1) * Me._TotalFrames), 1)(0).PageOrder
                            ShowDoc(CurrentDocument, True, iPage, 0)
                        Catch exd As Exception
                        End Try
                    End If
                Else
                    If oVScrollBar.Value > 0 AndAlso Me._TotalFrames > 0 AndAlso oThBatch.BatchPagesCountFilter(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue) > 0 Then
                        ' In filtered mode the offset indexes ShowCriteriaPagesList directly, and
                        ' the page's parent document is opened at that page.
                        Dim oPage As ThDocumentPage = ShowCriteriaPagesList((oVScrollBar.Value - 1) * Me._TotalFrames)
                        ShowDoc(oPage.DocumentParentGet.DocumentOrder, True, oPage.PageOrder, 0)
                    End If
                End If
            Catch ex As Exception
                ShowMsg("ThThumbs.ScrollValueChanged: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 1)
            Finally
                oVScrollBar.Tag = ""
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A left-button move starts a drag of the frame's page, carrying the text "PAGESELECTED",
    ''' unless multi-page mode is on or DralanexChkDown returns True. MouseIsDown is cleared on
    ''' every move.
    ''' </summary>
    Private Sub FrameMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = MouseButtons.Left AndAlso Not bSelectingMultiplePages AndAlso Not sender.tag Is Nothing AndAlso Not ThImgOps.ThGdip.DralanexChkDown() AndAlso sender.Tag IsNot Nothing Then
                PageSelect(sender.tag, False)
                ' The page is selected first because FrameDragDrop moves whatever GetSelectedPage
                ' returns, not the drag payload.
                sender.DoDragDrop("PAGESELECTED", DragDropEffects.Move)
            End If
            MouseIsDown = False
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkThumbs.FrameMouseMove", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only this control's own "PAGESELECTED" text is accepted as a move. Other text keeps the
    ''' default effect, and other string data is refused.
    ''' </summary>
    Private Sub FrameDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            If e.Data.GetDataPresent(DataFormats.Text) Then
                If e.Data.GetData(DataFormats.Text) = "PAGESELECTED" Then
                    e.Effect = DragDropEffects.Move
                End If
            ElseIf (e.Data.GetDataPresent(DataFormats.StringFormat)) Then
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkThumbs.FrameDragEnter", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected page relative to the page of the frame it was dropped on. A drop on an
    ''' empty frame does nothing.
    ''' </summary>
    Private Sub FrameDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim oDocPage As ThDocumentPage
        Dim oDocPageParent As ThDocumentPage

        Try
            If e.Data.GetData(DataFormats.Text) = "PAGESELECTED" Then
                oDocPage = Me.GetSelectedPage()
                If Not sender.tag Is Nothing Then
                    oDocPageParent = sender.tag
                    PageMove(oDocPage, oDocPageParent)
                End If
            End If
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkThumbs.FrameDragDrop", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A right-click opens the context menu with only the applicable commands enabled. Other
    ''' buttons handle double-click detection, review toggling in multi-page mode, and selection.
    ''' </summary>
    Private Sub FrameMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim oDocPage As ThDocumentPage
        Dim nFrameIndex As Integer
        Dim bRet As Boolean

        Try
            If Not sender.tag Is Nothing Then
                If e.Button = MouseButtons.Right Then
                    ' Protected documents and multi-page mode get no context menu.
                    If CType(sender.tag.DocumentParentGet, ThDocument).DocumentProtected Then Return

                    If Me.bSelectingMultiplePages Then Return

                    ' Unless exactly one page is selected, only rotate and delete stay enabled in
                    ' this group, since the other commands act on a single page.
                    If Me.GetSelectedPagesCount() <> 1 Then
                        Me.btnCutDocument.Enabled = False
                        Me.btnPagePaste.Enabled = False
                        Me.btnJoinDocument.Enabled = False
                        Me.btnRotateRight.Enabled = True
                        Me.btnRotateLeft.Enabled = True
                        Me.btnPageDelete.Enabled = True
                        Me.btnShowPixesPerBytes.Enabled = False
                        Me.btnReadOCR.Enabled = False
                        Me.btnRecognizePage.Enabled = False
                        Me.btnMovePageLeft.Enabled = False
                        Me.btnMovePageRight.Enabled = False
                        Me.btnDualStreamPageSwitch.Enabled = False
                        Me.btnPageDeleteFromHere.Enabled = False
                        Me.btnPageRescan.Enabled = False
                        Me.btnPageInsert.Enabled = False
                    Else
                        Me.btnCutDocument.Enabled = True
                        Me.btnPagePaste.Enabled = True
                        Me.btnJoinDocument.Enabled = True
                        Me.btnRotateRight.Enabled = True
                        Me.btnRotateLeft.Enabled = True
                        Me.btnPageDelete.Enabled = True
                        Me.btnShowPixesPerBytes.Enabled = True
                        Me.btnReadOCR.Enabled = True
                        Me.btnRecognizePage.Enabled = True
                        Me.btnMovePageLeft.Enabled = True
                        Me.btnMovePageRight.Enabled = True
                        Me.btnDualStreamPageSwitch.Enabled = True
                        Me.btnPageDeleteFromHere.Enabled = True
                        Me.btnPageRescan.Enabled = True
                        Me.btnPageInsert.Enabled = True
                    End If

                    ' Select-all is offered only for unfiltered views.
                    If Me.ShowCriteria <> "" Then
                        Me.btnPageSelectAll.Enabled = False
                    Else
                        Me.btnPageSelectAll.Enabled = True
                    End If

                    Me.FrameSelectByObj(sender, ThImgOps.ThGdip.DralanexChkDown())
                    Me.cmsContextThumbsMenu.Show(System.Windows.Forms.Cursor.Position)
                Else
                    ' A double-click is two releases on the same page within the system
                    ' double-click time, measured with TickCount. The second release opens the
                    ' viewer and skips the selection step.
                    If Me.MouseFrameClicked Is sender.tag AndAlso Not sender.tag Is Nothing Then
                        If (System.Environment.TickCount - MouseLastClick < SystemInformation.DoubleClickTime) Then
                            FrameDoubleClick(sender, e)
                            Return
                        Else
                            MouseLastClick = System.Environment.TickCount
                        End If
                    Else
                        Me.MouseFrameClicked = sender.tag
                        MouseLastClick = System.Environment.TickCount
                    End If

                    ' In multi-page mode a click clears the selection and toggles the page's
                    ' review mark instead of selecting it. A protected document stops it after the
                    ' clear, without toggling.
                    If Me.bSelectingMultiplePages Then
                        ' ACA porque estara varderos
                        Me.PagesUnselectAll()

                        If Not sender.tag Is Nothing Then
                            If CType(sender.tag.DocumentParentGet, ThDocument).DocumentProtected Then Return
                            oDocPage = sender.tag

                            If oDocPage.NeedReview Then
                                oDocPage.NeedReview = False
                            Else
                                oDocPage.NeedReview = True
                            End If
                            nFrameIndex = Nothing
                            ' When the frame index is found, only that frame is redrawn and
                            ' selection is skipped. If it isn't found, the code falls through to
                            ' the selection call below.
                            If FrameGetIndex(sender, nFrameIndex) Then
                                FrameRefreshUI(nFrameIndex, -1)
                                Return
                            End If
                        End If
                    End If
                    Me.FrameSelectByObj(sender, ThImgOps.ThGdip.DralanexChkDown())
                End If
            End If
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkThumbs.FrameMouseUp", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' In multi-page mode it tries the simple viewer first and stops if that succeeds. Otherwise,
    ''' or after that viewer fails and its message is shown, it opens the document viewer at the
    ''' page's document and order.
    ''' </summary>
    Private Sub FrameDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim oPage As ThDocumentPage
        Dim sResult As String
        Dim bRet As Boolean

        Try
            oPage = sender.tag
            If Not oPage Is Nothing Then
                If bSelectingMultiplePages Then
                    bRet = SimpleViewerShow(oPage, sResult)
                    If bRet = False Then
                        ShowMsg(sResult, MessageBoxIcon.Information, "Dralanex Software", 0)
                    Else
                        Return
                    End If
                End If
                bRet = DocumentViewerShow(oPage.DocumentParentGet.DocumentOrder, oPage.PageOrder, "", "", False, sResult)
                If Not bRet Then
                    ShowMsg(sResult, MessageBoxIcon.Information, "Dralanex Software", 0)
                End If
            End If
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkThumbs.FrameDoubleClick", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the first frame showing the page with the given order, ignoring pages not on screen.
    ''' </summary>
    Private Sub FramePageImageChanged(ByVal nPageOrder As Integer)
        Try
            For i = 0 To MyFrames.Count - 1
                If Not MyFrames(i).Tag Is Nothing Then
                    If MyFrames(i).Tag.PageOrder = nPageOrder Then
                        Try
                            ' Deletes the cached thumbnail file beside the page image before the
                            ' frame is redrawn. A delete error is ignored so the redraw still
                            ' runs.
                            Dim sThumbPath As String = MyFrames(i).Tag.PagePath & ".thumb"
                            If IO.File.Exists(sThumbPath) Then IO.File.Delete(sThumbPath)
                        Catch
                        End Try

                        FrameRefreshImage(i)
                        Return
                    End If
                End If
            Next
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
        End Try
    End Sub

    ''' <summary>
    ''' Redraws only the first frame whose page order is at or after nPageOrder: with frames showing
    ''' pages 4 to 7, order 2 redraws the frame for page 4.
    ''' </summary>
    Private Sub FramePageFieldChanged(ByVal nPageOrder As Integer, ByVal sMoveAction As String, ByVal sFieldName As String)
        Try
            For i = 0 To MyFrames.Count - 1
                If Not MyFrames(i).Tag Is Nothing Then
                    If MyFrames(i).Tag.PageOrder >= nPageOrder Then
                        FrameRefreshUI(i, -1)
                        Return
                    End If
                End If
            Next
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same rule as FramePageFieldChanged: only the first frame at or after the recognized
    ''' page order is redrawn.
    ''' </summary>
    Private Sub FramePageRecognized(ByVal nPageOrder As Integer, ByVal sResult As String)
        Try
            For i = 0 To MyFrames.Count - 1
                If Not MyFrames(i).Tag Is Nothing Then
                    If MyFrames(i).Tag.PageOrder >= nPageOrder Then
                        FrameRefreshUI(i, -1)
                        Return
                    End If
                End If
            Next
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
        End Try
    End Sub

    ''' <summary>
    ''' Redraws every frame that holds a page. With RefeshFrameColors set, each frame is redrawn
    ''' once more, including empty frames.
    ''' </summary>
    Public Function FrameRefresUIAll(Optional ByVal RefeshFrameColors As Boolean = False)
        Try
            For i = 0 To MyFrames.Count - 1
                If Not MyFrames(i).Tag Is Nothing Then
                    FrameRefreshUI(i, -1)
                End If
                If RefeshFrameColors Then
                    FrameRefreshUI(i, -1)
                End If
            Next
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function

End Class
