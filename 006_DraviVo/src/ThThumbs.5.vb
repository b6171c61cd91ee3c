' Shows document pages as a grid of thumbnail cells and keeps each cell's picture, colour and
' caption in step with its page. MyFrames (PictureBox) and MyFramesLabels (Label) are parallel
' lists, so index i in both is the same cell, and each picture's Tag holds that cell's
' ThDocumentPage or Nothing. FramePrepare must run first: it builds or resets the _NoFramesX by
' _NoFramesY grid, and FramesReflow then sizes and places the cells. FrameRefreshImage loads a
' cell's thumbnail and FrameRefreshUI sets its colours and caption, and the button handlers pass
' page operations on to the selected page. Option Compare Text makes every string comparison here
' ignore case, so a state of "released" still matches "RELEASED".
Option Compare Text

Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Works out a cell's colours and caption from its page, the page's document and the cell
    ''' before it. A precomputedOrdinal of 0 or more is used as the page counter, which saves a
    ''' PagesGetRewindCount call for each cell when a caller refreshes many cells.
    ''' </summary>
    Public Function FrameRefreshUI(ByVal FrameNumber As Integer, Optional ByVal precomputedOrdinal As Integer = -1) As Boolean
        'refreshes back color as needed
        'used when a review happens or application review
        Try
            ' The Tag is converted to ThDocumentPage here. An empty cell only gets the base
            ' colours and keeps whatever caption text it had.
            Dim CurrentPage As ThDocumentPage = MyFrames(FrameNumber).Tag
            If CurrentPage Is Nothing Then
                MyFrames(FrameNumber).BackColor = UIFrameColor
                MyFramesLabels(FrameNumber).BackColor = UIFrameLabelColor
                Return True
            End If

            Dim CurrentDoc As ThDocument = CurrentPage.DocumentParentGet()
            Dim PageCounterTemp As Integer
            ' Use precomputed ordinal when available
            If precomputedOrdinal >= 0 Then
                PageCounterTemp = precomputedOrdinal
            Else
                ' The counter shown in the caption comes from the page's document, given the
                ' blank-page setting and the page's PageOrder.
                PageCounterTemp = CurrentDoc.PagesGetRewindCount(dDeleteBlankPagesBytesPerPixel, CurrentPage.PageOrder)
            End If
            Dim theLabelPre As String = ""
            Dim theLabelPost As String = ""
            Dim theLabelState As String
            Dim RefPage As ThDocumentPage
            ' theLabelPre comes from the previous cell's own document, which may differ from
            ' CurrentDoc, so comparing it with theLabelPost finds where the field value changes
            ' between neighbouring cells.
            If FrameNumber > 0 Then
                RefPage = MyFrames(FrameNumber - 1).Tag
                theLabelPre = RefPage.DocumentParentGet().FieldDecipherString(UIFrameLabelName, RefPage.PageOrder)
            End If
            If UIFrameLabelName <> "" Then
                theLabelPost = CurrentDoc.FieldDecipherString(UIFrameLabelName, CurrentPage.PageOrder)
            End If

            ' The state marker is the first part of the caption. Queued, empty and unknown states
            ' all give an empty marker.
            Select Case CurrentDoc.DocumentState
                Case "RELEASED"
                    theLabelState = "▲"
                Case "QUEUED", ""
                    theLabelState = ""
                Case "ERROR"
                    theLabelState = "�"
                Case Else
                    theLabelState = ""
            End Select

            ' Removing any background image lets the label's BackColor show.
            MyFramesLabels(FrameNumber).BackgroundImage = Nothing

            ' When criteria are set, the review colour applies only while several pages are being
            ' selected. Otherwise colours alternate by document order: documents 1, 2 and 3 get
            ' base, alternate and base.
            If ShowCriteria <> "" Then
                If CurrentPage.NeedReview AndAlso bSelectingMultiplePages = True Then
                    MyFrames(FrameNumber).BackColor = UIFrameReview
                    MyFramesLabels(FrameNumber).BackColor = UIFrameReviewLabel
                ElseIf CurrentDoc.DocumentOrder Mod 2 <> 0 Then
                    MyFrames(FrameNumber).BackColor = UIFrameColor
                    MyFramesLabels(FrameNumber).BackColor = UIFrameLabelColor
                Else
                    MyFrames(FrameNumber).BackColor = UIFrameAlternateColor
                    MyFramesLabels(FrameNumber).BackColor = UIFrameLabelAlternateColor
                End If
            Else
                'This is default color processing when showcriteria was not setup
                If CurrentPage.NeedReview Then
                    ' Without criteria, pages that need review are highlighted whatever the
                    ' selection mode.
                    MyFrames(FrameNumber).BackColor = UIFrameReview
                    MyFramesLabels(FrameNumber).BackColor = UIFrameReviewLabel
                Else
                    'only set, the original page state is not UI set
                    If CurrentPage.PageBackColor <> "" Then
                        ' PageBackColor is a string that is converted to an ARGB integer. Only the
                        ' picture's colour is set here, so the label keeps its current colour.
                        MyFrames(FrameNumber).BackColor = Color.FromArgb(CurrentPage.PageBackColor)
                    Else
                        ' The first cell has no neighbour to compare with, so it starts the colour
                        ' run with the base colours.
                        If FrameNumber = 0 Then
                            MyFrames(FrameNumber).BackColor = UIFrameColor
                            MyFramesLabels(FrameNumber).BackColor = UIFrameLabelColor
                        Else
                            'This is a differential processing between last and current page
                            Dim RowsColor As Color
                            ' Example with a left-to-right refresh: cell 0 is base; cell 1 has the
                            ' same field value and copies base; cell 2 has a new value and flips
                            ' to alternate; cell 3 has a new value and flips back to base. This
                            ' reads the previous cell's colour, so cells must be refreshed in
                            ' ascending order.
                            If theLabelPre <> theLabelPost Then
                                'Process new document
                                RowsColor = MyFrames(FrameNumber - 1).BackColor
                                ' Any colour other than the base (alternate, review or a page
                                ' colour) flips the new run to the base.
                                If RowsColor = CType(UIFrameColor, Color) Then
                                    MyFrames(FrameNumber).BackColor = UIFrameAlternateColor
                                    MyFramesLabels(FrameNumber).BackColor = UIFrameLabelAlternateColor
                                Else
                                    MyFrames(FrameNumber).BackColor = UIFrameColor
                                    MyFramesLabels(FrameNumber).BackColor = UIFrameLabelColor
                                End If
                            Else
                                ' Clearing the value means only the first cell of each run shows
                                ' the field value in its caption.
                                theLabelPost = ""
                                'Same doc as prior page
                                MyFrames(FrameNumber).BackColor = MyFrames(FrameNumber - 1).BackColor
                                MyFramesLabels(FrameNumber).BackColor = MyFramesLabels(FrameNumber - 1).BackColor
                            End If
                        End If
                    End If
                End If
            End If

            ' The caption is the marker, a space, the counter, a space and the field value, so an
            ' empty marker leaves a leading space.
            MyFramesLabels.Item(FrameNumber).Text = theLabelState & " " & PageCounterTemp & " " & theLabelPost
            ' Refresh repaints at once rather than waiting for the next paint cycle.
            MyFramesLabels(FrameNumber).Refresh()
            MyFrames(FrameNumber).Refresh()

        Catch ex As Exception
            ' Errors are logged and not rethrown, so a cell may be left partly updated.
            ckConfig.TrackEx(ex, 1)
        End Try
    End Function

    ''' <summary>
    ''' Reloads a cell's thumbnail from the page's PagePath, turned by PostRotation. Val reads the
    ''' leading number, so text that is not a number gives 0 degrees. If the loader returns Nothing
    ''' or anything throws, a clone of the delete button's image is shown instead.
    ''' </summary>
    Public Function FrameRefreshImage(FrameNumber)
        Try

            If MyFrames(FrameNumber).Tag Is Nothing = False Then
                Dim iRotationDegree As Integer = Val(MyFrames(FrameNumber).Tag.PostRotation)
                Try
                    If MyFrames(FrameNumber).Image Is Nothing = False Then
                        ' The old image is released before the new one is made. The cell still
                        ' points at it until the new image is assigned below.
                        MyFrames(FrameNumber).Image.Dispose()
                    End If
                Catch
                    'Not really a handled error, because GDI+ sometimes throws an error when there
                    'is not enough memory for the image I want to dispose.
                End Try
                'Refresh frame image
                Dim thisImage As Image = ThumbnailGetFromFile(MyFrames(FrameNumber).Tag.PagePath, iRotationDegree)

                ' Cloning gives the cell its own bitmap, so a later Dispose of the cell's image
                ' here or in FramePrepare never releases the button's own image.
                If thisImage Is Nothing Then
                    'Verify image is not corrupt or null
                    thisImage = btnPageDelete.Image.Clone
                End If

                MyFrames(FrameNumber).Image = thisImage
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1)
            Try
                ' This has its own Try so that a failed fallback cannot escape the Catch block.
                MyFrames(FrameNumber).Image = btnPageDelete.Image.Clone
            Catch 'ignore
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the grid when there are no cells, when force is set, or when the counts differ from
    ''' _NoFramesX * _NoFramesY. A different cell count recreates every control; otherwise the
    ''' existing cells are emptied. Returns True when nothing needed doing and False only when an
    ''' exception is logged.
    ''' </summary>
    Public Function FramePrepare(Optional ByVal force As Boolean = False) As Boolean
        ' Check if we need to recalculte frame and size grid
        Try
            ' Paired with ResumeLayout in Finally, so layout resumes even on error.
            Me.SuspendLayout()
            ' Example: with a 4x3 grid, 12 cells and _TotalFrames at 12, nothing happens unless
            ' force is set. With force set and the same count, the reset branch runs, not a
            ' rebuild.
            If MyFrames.Count = 0 OrElse force OrElse _TotalFrames <> _NoFramesX * _NoFramesY OrElse MyFrames.Count <> _NoFramesX * _NoFramesY Then


                If MyFrames.Count <> _NoFramesX * _NoFramesY Then
                    ' This happens the first time, when user changes the frames displayed or when you want to hide a frame like in last modes
                    ' So you must free all these frames and recreate what you will need
                    If MyFrames Is Nothing = False Then
                        ' Each teardown step has its own Try, so one failure does not stop the
                        ' rest. Page event handlers are removed because the page objects may
                        ' outlive the cells and would otherwise keep calling into this control.
                        For i As Integer = 0 To MyFrames.Count - 1
                            Try
                                RemoveHandler MyFrames(i).MouseUp, AddressOf FrameMouseUp
                                RemoveHandler MyFrames(i).MouseMove, AddressOf FrameMouseMove
                                RemoveHandler MyFrames(i).DragEnter, AddressOf FrameDragEnter
                                RemoveHandler MyFrames(i).DragDrop, AddressOf FrameDragDrop
                            Catch ex As Exception
                                ckConfig.TrackEx(ex, 4)
                            End Try
                            Try
                                Dim thCurrentPage As ThDocumentPage = TryCast(MyFrames(i).Tag, ThDocumentPage)
                                If thCurrentPage Is Nothing = False Then
                                    RemoveHandler thCurrentPage.PageChanged, AddressOf FramePageImageChanged
                                    RemoveHandler thCurrentPage.PageFieldChanged, AddressOf FramePageFieldChanged
                                    RemoveHandler thCurrentPage.PageRecognized, AddressOf FramePageRecognized
                                End If
                            Catch ex As Exception
                                ckConfig.TrackEx(ex, 4)
                            End Try
                            Try
                                If MyFrames(i).Image Is Nothing = False Then
                                    MyFrames(i).Image.Dispose()
                                    MyFrames(i).Image = Nothing
                                End If
                            Catch ex As Exception
                                ckConfig.TrackEx(ex, 4)
                            End Try
                            MyFrames(i).Dispose()
                            MyFramesLabels(i).Dispose()
                        Next
                    End If
                    MyFrames.Clear()
                    MyFramesLabels.Clear()
                    ' The new count is set before the loop because both the loop and FramesReflow
                    ' read _TotalFrames.
                    _TotalFrames = _NoFramesX * _NoFramesY
                    For AddFrame = 1 To _TotalFrames

                        ' Each picture and its label are added as a pair so the two lists keep the
                        ' same index.
                        MyFrames.Add(New PictureBox)
                        scThumbsContainer.Panel1.Controls.Add(MyFrames.Item(AddFrame - 1))
                        MyFramesLabels.Add(New Label)

                        MyFramesLabels(AddFrame - 1).Font = New Font("Microsoft Sans Serif", 6.75, FontStyle.Bold)
                        MyFramesLabels(AddFrame - 1).BackColor = UIFrameLabelColor
                        MyFramesLabels(AddFrame - 1).BorderStyle = Windows.Forms.BorderStyle.FixedSingle
                        MyFrames(AddFrame - 1).BackColor = UIFrameColor
                        MyFrames(AddFrame - 1).SizeMode = PictureBoxSizeMode.Zoom
                        MyFrames(AddFrame - 1).BorderStyle = BorderStyle.FixedSingle
                        ' A disabled label takes no clicks or focus, so mouse handling is left to
                        ' the picture below it.
                        MyFramesLabels(AddFrame - 1).Enabled = False
                        scThumbsContainer.Panel1.Controls.Add(MyFramesLabels(AddFrame - 1))

                        AddHandler MyFrames(AddFrame - 1).MouseUp, AddressOf FrameMouseUp
                        AddHandler MyFrames(AddFrame - 1).MouseMove, AddressOf FrameMouseMove
                        AddHandler MyFrames(AddFrame - 1).DragEnter, AddressOf FrameDragEnter
                        AddHandler MyFrames(AddFrame - 1).DragDrop, AddressOf FrameDragDrop

                        ' DragEnter and DragDrop only fire when AllowDrop is set.
                        MyFrames(AddFrame - 1).AllowDrop = True

                    Next
                    ' Places the new cells in the grid.
                    FramesReflow()

                Else
                    ' This scenario is for Frames already created and only needing drop any existing image on them and property refresh
                    For IndexFrame As Integer = 0 To MyFrames.Count - 1
                        ' Colours go back to the base because FrameRefreshUI copies or flips the
                        ' previous cell's colour, so old colours would throw off the alternation.
                        MyFramesLabels(IndexFrame).BackColor = UIFrameLabelColor
                        'Set the default frame color so we can refresh right and left
                        MyFrames(IndexFrame).BackColor = UIFrameColor
                        Try
                            If MyFrames(IndexFrame).Image Is Nothing = False Then
                                MyFrames(IndexFrame).Image.Dispose()
                            End If
                        Catch ex As Exception
                            ckConfig.TrackEx(ex, 4)
                        End Try
                        ' This is outside the Try so the cell never keeps a disposed image even if
                        ' Dispose failed.
                        MyFrames(IndexFrame).Image = Nothing
                        Try
                            Dim thCurrentPage As ThDocumentPage = TryCast(MyFrames(IndexFrame).Tag, ThDocumentPage)
                            If thCurrentPage Is Nothing = False Then
                                RemoveHandler thCurrentPage.PageChanged, AddressOf FramePageImageChanged
                                RemoveHandler thCurrentPage.PageFieldChanged, AddressOf FramePageFieldChanged
                                RemoveHandler thCurrentPage.PageRecognized, AddressOf FramePageRecognized
                            End If
                        Catch ex As Exception
                            ckConfig.TrackEx(ex, 4)
                        End Try
                        ' With no Tag, FrameRefreshUI gives the cell base colours and
                        ' FrameGetByPageOrder skips it.
                        MyFrames(IndexFrame).Tag = Nothing
                        MyFramesLabels.Item(IndexFrame).Text = ""
                    Next
                End If
                ' Both branches reset _LastFrame to 0.
                _LastFrame = 0

                _TotalFrames = _NoFramesX * _NoFramesY
                Me.Refresh()
            End If
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1)
            Return False
        Finally
            Me.ResumeLayout()
        End Try
    End Function


    ''' <summary>
    ''' Splits the panel into equal cells. The width leaves out a visible vertical scrollbar and the
    ''' height leaves out a visible menu strip. Example: an 800x620 panel with a 20-pixel scrollbar,
    ''' a 20-pixel menu and a 4x3 grid gives 780/4 = 195 wide and 600/3 = 200 high. Putting the
    ''' result of / into an Integer rounds to the nearest value, with halves going to even.
    ''' </summary>
    Private Sub FramesReflow()
        Dim bVisibilityChanged As Boolean = False
        Me.SuspendLayout()
        Try
            ' Size, not Width/Height: Mono's SplitterPanel gives Width and Height 0 while the form is not shown yet.
            Dim NewFrameWidth As Integer = Math.Abs(scThumbsContainer.Panel1.Size.Width - IIf(oVScrollBar.Visible, oVScrollBar.Width, 0)) / _NoFramesX
            Dim NewMenuHeight As Integer = IIf(tsThumbsMenu.Visible, tsThumbsMenu.Height, 0)
            Dim NewFrameHeight As Integer = (scThumbsContainer.Panel1.Size.Height - NewMenuHeight) / _NoFramesY
            Dim bProcessFrames As Boolean = True
            ' Nothing is moved when the cell size is unchanged or when either side would be under
            ' 10 pixels.
            If NewFrameWidth = _FrameWidth AndAlso NewFrameHeight = _FrameHeight Then
                bProcessFrames = False
            End If
            If NewFrameHeight < 10 OrElse NewFrameWidth < 10 Then
                bProcessFrames = False
            End If
            'Setup positions and sizes of the grid
            If bProcessFrames Then
                _FrameWidth = NewFrameWidth
                _FrameHeight = NewFrameHeight
                ' The container is hidden while cells move to avoid partial repaints, and Finally
                ' shows it again only if it was hidden here.
                scThumbsContainer.Visible = False
                bVisibilityChanged = True
                Dim thisRow As Integer = 1
                Dim thisCol As Integer = 0
                ' The column counts up until it would pass _NoFramesX, then goes back to 1 on the
                ' next row. With 3 columns, cells 1 to 5 land at (row 1, col 1), (1, 2), (1, 3),
                ' (2, 1) and (2, 2).
                For AddFrame = 1 To _TotalFrames
                    'Verify if we have to increment row or column
                    If thisCol + 1 > _NoFramesX Then
                        'This is a new row
                        thisCol = 1
                        thisRow += 1
                    Else
                        thisCol += 1
                    End If

                    ' Setup Labels
                    MyFramesLabels(AddFrame - 1).Width = _FrameWidth
                    ' Each label sits at the top of its cell, pushed down by the menu height. The
                    ' picture goes under it, its height being the cell height less the label
                    ' height, and Math.Abs keeps that value from going negative.
                    MyFramesLabels(AddFrame - 1).Location = New Point(((thisCol - 1) * _FrameWidth), ((thisRow - 1) * _FrameHeight) + NewMenuHeight)

                    'Setup Pictures
                    MyFrames(AddFrame - 1).Location = New Point(MyFramesLabels(AddFrame - 1).Location.X, (MyFramesLabels(AddFrame - 1).Location.Y + MyFramesLabels(AddFrame - 1).Height))
                    MyFrames(AddFrame - 1).Width = _FrameWidth
                    MyFrames(AddFrame - 1).Height = Math.Abs(_FrameHeight - MyFramesLabels(AddFrame - 1).Height)
                    MyFrames(AddFrame - 1).Visible = True
                    MyFramesLabels(AddFrame - 1).Visible = True
                Next AddFrame

            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1)
        Finally
            If bVisibilityChanged Then
                scThumbsContainer.Visible = True
            End If

            Me.ResumeLayout()
        End Try

    End Sub


    ''' <summary>
    ''' Reads PageOrder from the first cell's page. Any failure, such as having no cells or an empty
    ''' first cell, gives 0.
    ''' </summary>
    Public Function FrameGetFirstPageOrder() As Integer
        Try
            Return MyFrames(0).Tag.pageorder
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Scans the cells in order and returns the first whose page has the given PageOrder, through
    ''' oFrame. oFrame is left unchanged when no cell matches.
    ''' </summary>
    Public Function FrameGetByPageOrder(iPageOrder As Integer, ByRef oFrame As PictureBox) As Boolean

        Try
            For thiFrame As Integer = 0 To MyFrames.Count - 1
                If MyFrames(thiFrame).Tag Is Nothing = False Then
                    If MyFrames(thiFrame).Tag.pageorder = iPageOrder Then
                        oFrame = MyFrames(thiFrame)
                        Return True
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub btnMovePageRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMovePageRight.Click
        ' Moves the selected page to the right-hand or left-hand position that the
        ' FrameGetPageSelected helpers give.
        PageMove(GetSelectedPage, FrameGetPageSelectedRight)
    End Sub
    Private Sub btnMovePageLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMovePageLeft.Click
        PageMove(GetSelectedPage, FrameGetPageSelectedLeft)
    End Sub

    Private Sub btnRotateRightAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRotateRightAll.Click
        ' 90 turns right and -90 turns left, either for all pages or only for the selected ones.
        PagesRotateAll(90)
    End Sub

    Private Sub btnRotateRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRotateRight.Click
        PagesRotateSelected(90)
    End Sub
    Private Sub btnRotateLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRotateLeft.Click
        PagesRotateSelected(-90)
    End Sub
    Private Sub btnDualStreamPageSwitch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDualStreamPageSwitch.Click
        ' The switch is called on the selected cell's page without a Try, so an error here reaches
        ' the caller.
        Dim iFrame As Integer = FrameGetSelected()
        MyFrames(iFrame).Tag.DualStreamPageSwitch()
    End Sub
    Private Sub btnPageDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPageDelete.Click
        Dim ReturnMsg As String = ""
        ' A message is shown only when the delete reports False, using the text it returned.
        If PagesDeleteSelected(ReturnMsg) = False Then
            ShowMsg(ReturnMsg, MessageBoxIcon.Information, "Dralanex Software", 0)
        End If

    End Sub

    Private Sub btnPageDeleteFromHere_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPageDeleteFromHere.Click
        Dim ReturnMsg As String = ""
        If PagesDeleteFromSelectedPage(ReturnMsg) = False Then
            ShowMsg(ReturnMsg, MessageBoxIcon.Information, "Dralanex Software", 0)
        End If
    End Sub

    Private Sub btnCutDocument_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCutDocument.Click
        Dim SelectedPage As ThDocumentPage = GetSelectedPage()
        Dim NewDoc As Boolean = False
        Dim ReturnMsg As String = ""
        ' The two cut buttons differ only in the NewDoc flag passed: False here and True for the
        ' keep-fields cut. The returned message is not shown.
        DocumentCut(SelectedPage, NewDoc, ReturnMsg)
    End Sub

    Private Sub btnJoinDocument_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnJoinDocument.Click
        Dim ReturnMsg As String = ""
        DocumentMerge(ReturnMsg)
    End Sub
    Private Sub btnCutDocumentKeepFields_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCutDocumentKeepFields.Click
        Dim SelectedPage As ThDocumentPage = GetSelectedPage()
        Dim NewDoc As Boolean = True
        Dim ReturnMsg As String = ""
        DocumentCut(SelectedPage, NewDoc, ReturnMsg)
    End Sub

    Private Sub MenuRecognizePage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRecognizePage.Click
        Try

            ' The control is disabled while recognition runs so no further input is taken, and
            ' Finally enables it again even after an error.
            Enabled = False

            If GetSelectedPage Is Nothing = False Then
                ThImgOps.ThGdip.UiCommonRecognizeDoc(GetSelectedPage, _RecognitionLibraryPath, oThBatch.oThBatchReleaseInstructions.FieldsList, oThBatch.oImageRecognitionLibrary, True)
            End If

        Catch ex As Exception
            ckConfig.TrackEx(ex, 1)
        Finally
            Enabled = True
        End Try
    End Sub

End Class
