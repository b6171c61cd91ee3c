' Runs page deletion, rotation, keep-visible and arrow-key navigation for a grid of page
' thumbnails inside a WinForms user control. Each thumbnail is a PictureBox in MyFrames whose Tag
' holds a ThDocumentPage. Selection is kept two ways that FrameSelectByObj sets together: the
' Selection list of pages, and a frame BackColor equal to UIFrameSelected. The counting and lookup
' helpers read the colour, while the delete and rotate methods walk the Selection list. The bulk
' methods disable the control and set bDeletingMultiplePages, and restore both in Finally so an
' exception still leaves the control usable; Option Compare Text makes string comparisons such as
' ShowCriteria = "" case-insensitive.
Option Compare Text

Imports System.Security.AccessControl
Imports MelnoRo.Localizations
Imports MelnoRo.CkExtensions
Imports MelnoRo
Imports MelnoRo.Utilities.Wia
Imports MelnoRo.Utilities

Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl

#Region "THUMBS"

#Region "WIDTH, HEIGHT"

#End Region

#Region "PROBS"

#End Region

#Region "THUMBS"

#Region "DELETE"

    ''' <summary>
    ''' Returns True both on success and when there is nothing to do or the user does not answer
    ''' Yes. It returns False only for a protected document, a failed page delete or an exception,
    ''' with errMsg filled in the first two cases.
    ''' </summary>
    Public Function PagesDeleteSelected(Optional ByRef errMsg As String = "") As Boolean
        Try

            If Me.Selection.Count = 0 Then Return True
            ' With no filter active, selecting as many frames as the current document has pages is
            ' treated as deleting the whole document, so DocumentDelete is offered instead of
            ' page-by-page removal.
            If ShowCriteria = "" AndAlso Me.GetSelectedPagesCount = oThBatch.DocumentGet(CurrentDocument).PagesCount(Me.dDeleteBlankPagesBytesPerPixel) Then
                Dim res As MsgBoxResult = ShowMsg(ckLocalizations.ThThumbsDeleteAllPages, MessageBoxButtons.YesNoCancel, "Dralanex Software", 0)
                If res = MsgBoxResult.Yes Then
                    Return DocumentDelete(errMsg)
                Else
                    Return True
                End If
            End If
            Dim result As MsgBoxResult = ShowMsg(ckLocalizations.ThThumbsText1 + " " + CStr(Me.Selection.Count) + " " + ckLocalizations.ThThumbsText2 + vbCrLf + ckLocalizations.ThThumbsText3, MessageBoxButtons.YesNoCancel, "Dralanex Software", 0)
            If result <> MsgBoxResult.Yes Then Return True

            ' Iterates a snapshot, so any change to Selection made during the deletes does not
            ' alter which pages are processed.
            Dim slstCP As List(Of ThDocumentPage) = Me.SelectionClone
            For Each CP As ThDocumentPage In slstCP
                ' Every selected page is checked before any is deleted, so one protected document
                ' aborts the call with nothing removed.
                If CP.DocumentParentGet.DocumentProtected Then
                    errMsg = "You have selected a protected document that cannot being modified"
                    Return False
                End If
            Next

            ' The viewer is closed before pages are removed, and input is blocked until Finally
            ' runs.
            Me.Enabled = False
            If oThDocumentViewer.oThCurrentDocument IsNot Nothing Then
                oThDocumentViewer.DocumentClose(errMsg)
            End If
            Me.bDeletingMultiplePages = True
            'obtengo la página a la cual hay que saltar antes de borrar las páginas
            Dim cpNextToLast As ThDocumentPage = Nothing
            Dim cpPrevToFirst As ThDocumentPage = Nothing
            Dim cpToGo As ThDocumentPage = Nothing
            ' Scans frames in display order: cpPrevToFirst becomes the first framed page that is
            ' selected, cpNextToLast the first framed page that is not selected. Frames with no
            ' Tag are skipped.
            For i As Integer = 0 To Me.MyFrames.Count - 1
                If Me.MyFrames(i).Tag IsNot Nothing Then
                    If cpPrevToFirst Is Nothing AndAlso Me.SelectionClone.Contains(Me.MyFrames(i).Tag) Then
                        cpPrevToFirst = Me.MyFrames(i).Tag
                    End If
                    If cpNextToLast Is Nothing AndAlso Not Me.SelectionClone.Contains(Me.MyFrames(i).Tag) Then
                        cpNextToLast = Me.MyFrames(i).Tag
                    End If
                End If
            Next
            ' Example: frames show pages 3,4,5,6 with 4 and 5 selected; the first selected is 4
            ' and the first unselected is 3, 4 < 3 is false, so the grid returns to page 3. With 3
            ' and 4 selected, 3 < 5 picks page 3.
            If cpNextToLast IsNot Nothing AndAlso cpPrevToFirst IsNot Nothing Then
                If cpPrevToFirst.PageOrder < cpNextToLast.PageOrder Then
                    cpToGo = cpPrevToFirst
                Else
                    cpToGo = cpNextToLast
                End If
            ElseIf cpNextToLast IsNot Nothing Then
                cpToGo = cpNextToLast
            ElseIf cpPrevToFirst IsNot Nothing Then
                cpToGo = cpPrevToFirst
            End If
            ' Stops at the first page that fails and returns False; pages deleted before it stay
            ' deleted.
            For Each c As ThDocumentPage In slstCP
                If c.DocumentParentGet.PageDeleteRefObj(c, errMsg) Then Continue For
                Return False
            Next
            ' A failed fusion is only reported to the user; it does not change the True result.
            If Not Me.oThBatch.DocumentsWithNoVisiblePagesFusion(errMsg) Then
                ShowMsg(errMsg, MsgBoxStyle.Information, "Dralanex Software", 0)
            End If

            ' When no framed page was found, nothing is shown after the delete.
            If cpToGo IsNot Nothing Then ShowDoc(cpToGo.DocumentParentGet.DocumentOrder, True, cpToGo.PageOrder, 0)

            Return True
        Catch ex As Exception
            ShowMsg("ThThumbs-PageDeleteSelected: " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        Finally
            Me.bDeletingMultiplePages = False
            Me.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Needs exactly one selected page, otherwise it returns False without asking. It deletes from
    ''' that page to the end of the batch through oThBatch.PagesDeleteFromPage.
    ''' </summary>
    Public Function PagesDeleteFromSelectedPage(Optional ByRef errMsg As String = "") As Boolean
        Try
            If Me.Selection.Count <> 1 Then Return False
            Dim result As MsgBoxResult = ShowMsg("Esta usted seguro de eliminar todas las paginas desde aquí hasta el final del lote?" + vbLf + "(ATENCION: Este cambio no podrá revertirse)", MessageBoxButtons.YesNoCancel, "Dralanex", 0)
            If result <> MsgBoxResult.Yes Then Return True
            Me.Enabled = False
            Me.bDeletingMultiplePages = True
            ' Captured before deleting: if the selected page sits in the first frame, every
            ' visible frame is removed, so afterwards the view jumps to the last document instead
            ' of refreshing.
            Dim showNextDoc As Boolean = Me.MyFrames(0).Tag Is Me.Selection(0)

            ' Errors from the delete and from the fusion are shown, but the method still goes on
            ' and returns True.
            If Not Me.oThBatch.PagesDeleteFromPage(Me.Selection(0), errMsg) Then
                ShowMsg(errMsg, MsgBoxStyle.Information, "Dralanex Software", 0)
            End If

            If Not Me.oThBatch.DocumentsWithNoVisiblePagesFusion(errMsg) Then
                ShowMsg(errMsg, MsgBoxStyle.Information, "Dralanex Software", 0)
            End If

            If showNextDoc Then
                ' Documents.Count is passed as the document order, which selects the last document
                ' when orders run from 1 to Count.
                Dim doc As ThDocument = Me.oThBatch.DocumentGet(Me.oThBatch.Documents.Count)
                ' A single remaining document with no pages resets the grid through
                ' FramePrepare(True); otherwise the last document is shown, passing its page
                ' count.
                If doc.DocumentOrder = 1 AndAlso doc.Pages.Count = 0 Then
                    FramePrepare(True)
                Else
                    ShowDoc(doc.DocumentOrder, True, 0, doc.Pages.Count)
                End If
            Else
                ShowRefresh("")
            End If

            Return True
        Catch ex As Exception
            ShowMsg("CkThumbs.DeleteFromPage: " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        Finally
            Me.Enabled = True
            Me.bDeletingMultiplePages = False
        End Try
    End Function

#End Region


#Region "DISPLAY"


#End Region

#Region "SELECTION"
    ''' <summary>
    ''' Shallow copy of Selection, so callers can loop over it while Selection itself changes. On an
    ''' exception it returns Nothing, not an empty list.
    ''' </summary>
    Public Function SelectionClone() As List(Of ThDocumentPage)
        Try
            Dim sl As New List(Of ThDocumentPage)
            For Each cp As ThDocumentPage In Me.Selection
                sl.Add(cp)
            Next
            Return sl
        Catch ex As Exception
            ShowMsg("ThThumbs.SelectionClone " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same copy pattern as SelectionClone, applied to SelectionClipboard.
    ''' </summary>
    Public Function SelectionClipboardClone() As List(Of ThDocumentPage)
        Try
            Dim sl As New List(Of ThDocumentPage)
            For Each cp As ThDocumentPage In Me.SelectionClipboard
                sl.Add(cp)
            Next
            Return sl
        Catch ex As Exception
            ShowMsg("ThThumbs.SelectionClipboardClone " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Rotates each selected page by the given degrees. It stops at the first failure and shows
    ''' that page's PageOrder; pages rotated before it keep their rotation.
    ''' </summary>
    Public Function PagesRotateSelected(degrees As Integer) As Boolean
        Try
            Dim errMsg As String = ""
            Me.Enabled = False
            For Each cp As ThDocumentPage In Me.Selection
                If Not cp.PageRotate(degrees, errMsg) Then
                    ShowMsg("Page: " + CStr(cp.PageOrder) + " Error: " + errMsg, MsgBoxStyle.Information, "Dralanex Software", 0)
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            ShowMsg("ThThumbs.PagesKeepSelected " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        Finally
            Me.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Calls PageMakeVisible on each selected page. ShowRefresh("") is called only when
    ''' ShowCriteria is non-empty.
    ''' </summary>
    Public Function PagesKeepSelected(Optional ByRef errMsg As String = "") As Boolean
        Try
            Me.bDeletingMultiplePages = True
            Me.Enabled = False

            For Each c As ThDocumentPage In Me.Selection
                c.PageMakeVisible()
            Next

            If ShowCriteria <> "" Then
                ShowRefresh("")
            End If
            Return True
        Catch ex As Exception
            ShowMsg("ThThumbs.PagesKeepSelected " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        Finally
            Me.Enabled = True
            Me.bDeletingMultiplePages = False
        End Try
    End Function

    ''' <summary>
    ''' Rotates every page of the current document, not just the selection, and ignores each page's
    ''' result. With no As clause the function returns Object, so the True and False results are
    ''' boxed.
    ''' </summary>
    Public Function PagesRotateAll(Degrees As Integer)
        Try
            Me.Enabled = False

            For Each c As ThDocumentPage In Me.oThCurrentDocument.Pages
                c.PageRotate(Degrees, "")
            Next
            Return True

        Catch ex As Exception
            ShowMsg("ThThumbs.PagesRotateAll " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        Finally
            Me.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Returns the Tag of the lowest-index highlighted frame, so with several selected only the
    ''' first is returned.
    ''' </summary>
    Public Function GetSelectedPage() As ThDocumentPage
        For i As Integer = 0 To Me.MyFrames.Count - 1
            If Me.MyFrames(i).BackColor = Me.UIFrameSelected Then
                Return Me.MyFrames(i).Tag
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts highlighted frames in the current grid only, not the Selection list, so pages
    ''' selected outside the visible frames are not counted.
    ''' </summary>
    Public Function GetSelectedPagesCount() As Integer
        Dim iSelected As Integer = 0
        For i As Integer = 0 To Me.MyFrames.Count - 1
            If Me.MyFrames(i).BackColor = Me.UIFrameSelected Then
                iSelected += 1
            End If
        Next
        Return iSelected
    End Function

    ''' <summary>
    ''' Indexes MyFrames directly, so an index outside 0 to Count-1 throws. It has no As clause and
    ''' returns Nothing.
    ''' </summary>
    Public Function FrameSelect(selectFrame As Integer, Optional keepSelection As Boolean = False)
        FrameSelectByObj(Me.MyFrames(selectFrame), keepSelection)
    End Function

    ''' <summary>
    ''' Does nothing while bSelectingMultiplePages is set. Otherwise it clears other selections
    ''' unless keepSelection is set, highlights the frame and its label, records the page, and may
    ''' open or switch the document.
    ''' </summary>
    Public Function FrameSelectByObj(frame As PictureBox, Optional keepSelection As Boolean = False) As Boolean
        Try
            If Me.bSelectingMultiplePages Then Return True
            If Not keepSelection Then PagesUnselectAll()
            'select frame
            frame.BackColor = Me.UIFrameSelected
            ' The label for a frame is the one at the same index in MyFramesLabels.
            For i As Integer = 0 To Me.MyFrames.Count - 1
                If Me.MyFrames(i) Is frame Then
                    Me.MyFramesLabels(i).BackColor = Me.UIFrameSelectedLabel
                    Exit For
                End If
            Next
            Dim b As Boolean = False
            For Each CP As ThDocumentPage In Me.Selection
                If CP Is frame.Tag Then b = True
            Next
            ' The reference check keeps Selection free of duplicates; empty frames are coloured
            ' but not added.
            If Not b AndAlso frame.Tag IsNot Nothing Then Me.Selection.Add(frame.Tag)

            Dim oCP As ThDocumentPage = frame.Tag
            If oCP Is Nothing Then Return True
            ' In double-click mode a single click only switches the current document and raises
            ' CurrentDocumentChanged, and opens the viewer only while the whole batch is being
            ' validated. In the click-driven modes the viewer opens unless keepSelection is set or
            ' the page is already showing.
            Select Case Me.ThumbsDocumentView
                Case ThumbsDocumentView.ShowDocumentOnDoubleClick
                    If Me.bIsValidatingAllBatch Then DocumentViewerShow(oCP.DocumentParentGet.DocumentOrder, oCP.PageOrder, "", "", False, "")
                    If keepSelection Then Return True
                    Me._CurrentDocument = oCP.DocumentParentGet.DocumentOrder
                    Me.oThCurrentDocument = Me.oThBatch.DocumentGet(Me._CurrentDocument)
                    RaiseEvent CurrentDocumentChanged(BatchDocumentsCount(), Me._CurrentDocument, DocumentPageCount())
                Case ThumbsDocumentView.ShowDocumentOnClick,
                     ThumbsDocumentView.ShowDocumentOnClickShowPreview,
                     ThumbsDocumentView.ShowDocumentOnPageSelected,
                     ThumbsDocumentView.ShowDocumentFramesOnPageSelected
                    If Not keepSelection AndAlso oThDocumentViewer.oThCurrentPage IsNot oCP Then
                        DocumentViewerShow(oCP.DocumentParentGet.DocumentOrder, oCP.PageOrder, "", "", False, "")
                    End If

            End Select
            Return True
        Catch ex As Exception
            ShowMsg("FrameSelectByObj: " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Callers first check GetSelectedPagesCount, because 0 alone cannot tell frame 0 from an empty
    ''' selection.
    ''' </summary>
    Public Function FrameGetSelected() As Integer
        Dim found As Boolean = False
        For i As Integer = 0 To Me.MyFrames.Count - 1
            If Me.MyFrames(i).BackColor = Me.UIFrameSelected Then
                ' For an Integer, Nothing is 0, so more than one selected frame gives 0. A result
                ' of 0 is also what comes back when no frame is selected.
                If Not found Then
                    found = True
                    FrameGetSelected = i
                Else
                    FrameGetSelected = Nothing
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Sets indexOrder by reference only when the frame is found. Otherwise it returns False and
    ''' leaves indexOrder unchanged.
    ''' </summary>
    Public Function FrameGetIndex(oFrame As PictureBox, ByRef indexOrder As Integer) As Boolean
        For i As Integer = 0 To Me.MyFrames.Count - 1
            If Me.MyFrames(i) Is oFrame Then
                indexOrder = i
                Return True
            End If
        Next
    End Function


    ''' <summary>
    ''' Moves the selection one row up, or pages back with PrevImages(True) when already on the top
    ''' row.
    ''' </summary>
    Public Function FrameSelectUp() As Boolean
        Try
            ' With nothing selected, the first frame is selected only if Val of its PageOrder is
            ' positive, meaning it holds a page.
            If GetSelectedPagesCount() = 0 AndAlso Me.CurrentDocument <> 0 Then
                If Val(Me.MyFrames(0).Tag.PageOrder) > 0 Then FrameSelect(0)
            Else
                Dim v As Integer = FrameGetSelected()
                ' True when v >= _NoFramesX. Example: with 4 columns, v=4 gives 1 > 0 and selects
                ' frame 0, while v=3 gives 0 and pages back.
                If v - Me._NoFramesX + 1 > 0 Then
                    FrameSelect(v - Me._NoFramesX)
                Else
                    PrevImages(True)
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves one row down, or advances with NextImages(True) and selects frame 0 when a lower row
    ''' is not available.
    ''' </summary>
    Public Function FrameSelectDown() As Boolean
        Try
            If Me.CurrentDocument = 0 Then Exit Function
            If GetSelectedPagesCount() = 0 Then
                If Val(Me.MyFrames(0).Tag.PageOrder) > 0 Then FrameSelect(0)
            Else
                Dim n As Integer = FrameGetSelected()
                ' The / operator yields a Double. Example with 4 columns and 3 rows: n=5 gives
                ' 2.25 < 3 and moves to frame 9; n=8 gives 3.0 and n=9 gives 3.25, so both advance
                ' to the next set. The move is also refused when the frame holds the last shown
                ' page.
                If n / Me._NoFramesX + 1 < Me._NoFramesY AndAlso Not Me.MyFrames(n).Tag Is FrameGetPageLastViewed() Then
                    If Me.MyFrames(n + Me._NoFramesX).Tag IsNot Nothing Then FrameSelect(n + Me._NoFramesX)
                Else
                    NextImages(True)
                    FrameSelect(0)
                End If
            End If
        Catch ex As Exception
            ShowMsg("FrameSelectDown-Err: " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
        End Try

    End Function

    ''' <summary>
    ''' Returns the page left of the selected frame without changing the selection. At frame 0 it
    ''' returns Nothing.
    ''' </summary>
    Public Function FrameGetPageSelectedLeft() As ThDocumentPage
        Try
            If GetSelectedPagesCount() = 0 Then
                If Me.MyFrames(0).Tag IsNot Nothing AndAlso Val(Me.MyFrames(0).Tag.PageOrder) > 0 Then
                    Return Me.MyFrames(0).Tag
                End If
            Else
                Dim i As Integer = FrameGetSelected()
                If i = 0 Then
                    Dim current As Double = Val(Me.MyFrames(0).Tag.PageOrder)
                    Dim previous As Double = Val(Me.oThBatch.DocumentGet(Me.CurrentDocument).PagesGetForward(Me.dDeleteBlankPagesBytesPerPixel, 1, 1).Item(0).PageOrder)
                    Return Nothing
                Else
                    If MyFrames(i - 1).Tag IsNot Nothing Then Return MyFrames(i - 1).Tag
                End If
            End If
            Return Nothing
        Catch ex As Exception
            ShowMsg("ThThumbs.FrameGetPageRight: " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the page right of the selected frame, or Nothing when the selected frame is the last
    ''' one (_TotalFrames - 1) or the next frame is empty.
    ''' </summary>
    Public Function FrameGetPageSelectedRight() As ThDocumentPage
        Try
            If GetSelectedPagesCount() = 0 Then
                If Me.MyFrames(0).Tag IsNot Nothing AndAlso Val(Me.MyFrames(0).Tag.PageOrder) > 0 Then
                    Return Me.MyFrames(0).Tag
                End If
            Else
                Dim i As Integer = FrameGetSelected()
                If i = _TotalFrames - 1 Then
                    Return Nothing
                Else
                    If MyFrames(i + 1).Tag IsNot Nothing Then Return MyFrames(i + 1).Tag
                End If
            End If
            Return Nothing
        Catch ex As Exception
            ShowMsg("ThThumbs.FrameGetPageRight: " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Keeps overwriting the result while scanning, so it ends with the Tag of the highest-index
    ''' filled frame, or Nothing if all frames are empty.
    ''' </summary>
    Public Function FrameGetPageLastViewed() As ThDocumentPage
        Try
            For i As Integer = 0 To Me.MyFrames.Count - 1
                If Me.MyFrames(i).Tag IsNot Nothing Then FrameGetPageLastViewed = Me.MyFrames(i).Tag
            Next
        Catch ex As Exception
            ShowMsg("ThThumbs.FrameGetPageLast: " + ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
        End Try

    End Function

    ''' <summary>
    ''' At frame 0 it pages back through PrevImages(True); otherwise it selects the frame to the
    ''' left.
    ''' </summary>
    Public Function FrameSelectLeft() As Boolean
        If GetSelectedPagesCount() = 0 Then
            If Me.MyFrames(0).Tag IsNot Nothing AndAlso Val(Me.MyFrames(0).Tag.PageOrder) > 0 Then FrameSelect(0)
        Else
            Dim v As Integer = FrameGetSelected()
            If v = 0 Then
                PrevImages(True)
            Else
                FrameSelect(v - 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' When the selected frame holds the last shown page, it loads the next set and selects frame
    ''' 0. Exceptions are caught with no message.
    ''' </summary>
    Public Function FrameSelectRight() As Boolean
        Try
            If GetSelectedPagesCount() = 0 Then
                If Val(Me.MyFrames(0).Tag.PageOrder) > 0 Then FrameSelect(0)
            Else
                Dim n As Integer = FrameGetSelected()
                If Me.MyFrames(n).Tag Is FrameGetPageLastViewed() Then
                    NextImages(True)
                    FrameSelect(0)
                Else
                    If Me.MyFrames(n + 1).Tag IsNot Nothing Then FrameSelect(n + 1)
                End If
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Passes keepSelection True so selections accumulate across frames. In double-click mode this
    ''' also makes FrameSelectByObj return before it switches the current document.
    ''' </summary>
    Public Function FrameSelectAll() As Boolean
        For i As Integer = 0 To Me.MyFrames.Count - 1
            If Me.MyFrames(i).Tag IsNot Nothing Then
                FrameSelect(i, True)
            End If
        Next
    End Function


#End Region

#Region "VARIABLES"
#End Region

#End Region


#End Region


End Class
