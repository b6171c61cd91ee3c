' Drives which batch pages the thumbnail control shows in its fixed set of picture-box frames
' (MyFrames, _TotalFrames), and builds a toolbar that mirrors the thumbnail context menu.
' ShowRefresh, NextImages and PrevImages read the page held in a frame's Tag and route to ShowDoc.
' ShowDoc hands off to ShowPages whenever a ShowCriteria filter is active, and otherwise pulls
' pages of a single document forward or backward. ShowPages walks a flattened list of every batch
' page, keeps the pages that match the criterion until the frames are full, and loads them. The
' methods share the ShowCriteria fields, ShowCriteriaPagesList, CurrentDocument and the
' bReceivingPages/bShowingPages flags, and Option Compare Text makes every string comparison here
' case-insensitive.
Option Compare Text
Imports System.Drawing.Imaging
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports SysAn = System.Threading
Imports SysAn1 = System.Threading.Tasks

Imports MelnoRo

Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl

#Region "Public Methods"

    'DRALANEX EVENT: Click de La Herramienta de OCR Zonal
    Private Sub btnReadOCR_Click(sender As Object, e As System.EventArgs) Handles btnReadOCR.Click
        Dim iSeconds As Long
        Try
            ' The control is disabled while OCR runs so no other action can start, and the Finally
            ' block turns it back on even after the early Return or an exception.
            Me.Enabled = False
            If (GetSelectedPage() IsNot Nothing) Then
                Dim strOcr As String = ""
                Dim strOcrFileName As String = String.Concat(Functions.ckConfig.RootPathGet(), "Temp\OCRs\", Guid.NewGuid().ToString(), ".tif")
                Dim oPage As ThDocumentPage = GetSelectedPage()
                ' A True result shows the text in strOcr; a False result falls through to the
                ' failure message below.
                If oPage.ExtractData("11-OCR", ThOCRLib.TesseractDefaultLibrary, "11-OCR", "", Nothing, Nothing, "", strOcr, "", "", Nothing, "", "", Nothing) Then
                    ShowMsg(Localizations.ckLocalizations.ZonalOCRText1 & iSeconds & " sec)" & vbCrLf & strOcr, MsgBoxStyle.Information, "Dralanex Software", 0)
                    Return
                End If
                ShowMsg(Localizations.ckLocalizations.ZonalOCRText2, MsgBoxStyle.Information, "Dralanex Software", 0)
            End If
        Catch ex As Exception
            ' Any exception shows the same failure text with the exception message appended.
            ShowMsg(Localizations.ckLocalizations.ZonalOCRText2 & vbCrLf & "Err: " & ex.Message, MessageBoxButtons.OKCancel, "Dralanex Software", 0)
        Finally
            Me.Enabled = True
        End Try
    End Sub

    'DRALANEX EVENT: Click en el Botón de Display Bytes/Px
    Private Sub btnShowPixesPerBytes_Click(sender As Object, e As System.EventArgs) Handles btnShowPixesPerBytes.Click
        ' Nothing is shown when no page is selected.
        If GetSelectedPage() Is Nothing Then Return
        ShowMsg(GetSelectedPage().PageBytesPerPixel & " bytes per pixel", MsgBoxStyle.Information, "Dralanex Software", 0)
    End Sub

    ''' <summary>
    ''' Forwards a toolbar button click to the context menu item with the same Name, so both share
    ''' one click handler; every item with a matching name is clicked.
    ''' </summary>
    Public Function MenuButtonDispacher(sender As ToolStripButton, e As EventArgs) As Object
        For Each oItem In Me.cmsContextThumbsMenu.Items
            If oItem.name = sender.Name Then
                oItem.performclick()
            End If
        Next
    End Function

    ''' <summary>
    ''' Rebuilds the toolbar from the context menu. Clearing first means repeated calls do not add
    ''' duplicate buttons; menu items become buttons that carry their text, name and image,
    ''' separators are skipped, and any other item type only shows its type name.
    ''' </summary>
    Public Function MenuButtonCreator() As Object
        Me.tsThumbsMenu.Items.Clear()
        For Each oItem In Me.cmsContextThumbsMenu.Items
            Const TIPO_TOOLBARMENU As String = "System.Windows.Forms.ToolStripMenuItem"
            Const TIPO_TOOLBARSEPARATOR As String = "System.Windows.Forms.ToolStripSeparator"
            ' The match is on the exact runtime type name, so a type derived from
            ' ToolStripMenuItem goes to Case Else.
            Select Case oItem.GetType.ToString
                Case TIPO_TOOLBARMENU
                    Dim oButtonMenu As New ToolStripButton
                    ' Items.Add(text) creates and returns the toolbar's default item, a
                    ' ToolStripButton, which replaces the instance made on the previous line.
                    oButtonMenu = Me.tsThumbsMenu.Items.Add(oItem.text)
                    oButtonMenu.Name = oItem.name
                    oButtonMenu.Image = oItem.image
                    Try
                        RemoveHandler oButtonMenu.Click, Sub(oSender As Object, oArgs As System.EventArgs) _
                        MenuButtonDispacher(oSender, oArgs)
                    Catch ex As Exception
                    End Try
                    ' The button itself is passed as sender, so MenuButtonDispacher can look up
                    ' the menu item by its Name.
                    AddHandler oButtonMenu.Click, Sub(oSender As Object, oArgs As System.EventArgs) _
                    MenuButtonDispacher(oSender, oArgs)
                Case TIPO_TOOLBARSEPARATOR
                    'Nothing
                Case Else
                    ShowMsg(oItem.GetType.ToString, MsgBoxStyle.Information, "Dralanex Software", 0)
            End Select
        Next

    End Function

    ''' <summary>
    ''' CurrentDocument only rises while it is below the document count. With 3 documents, 2 becomes
    ''' 3 and 3 stays 3.
    ''' </summary>
    Public Function GotoNextDoc() As Boolean
        If oThBatch.Documents.Count > CurrentDocument Then CurrentDocument += 1
    End Function

    ''' <summary>
    ''' CurrentDocument never drops below 1.
    ''' </summary>
    Public Function GotoPrevDoc() As Boolean
        If CurrentDocument > 1 Then CurrentDocument -= 1
    End Function

    ''' <summary>
    ''' Pages forward from the page in the last frame, moving into the next document when the
    ''' current one has no further visible page. Returns False at the end of the filtered list or of
    ''' the batch, or on error, and True otherwise, including when the guard below skips the move.
    ''' </summary>
    Public Function NextImages(Optional withinDoc As Boolean = False) As Boolean 'Go to next Image
        Try
            Dim oThDocumentPage As ThDocumentPage = FrameGetPageLastViewed()
            ' The move is skipped while pages are still being received, when the last frame is
            ' empty, or when its document order is outside 1 to the document count.
            If Not bReceivingPages AndAlso oThDocumentPage IsNot Nothing AndAlso oThDocumentPage.DocumentParentGet.DocumentOrder >= 1 AndAlso oThDocumentPage.DocumentParentGet.DocumentOrder <= BatchDocumentsCount() Then
                If ShowCriteria <> "" Then
                    ' The filtered page list is built lazily the first time a filter is navigated.
                    If ShowCriteriaPagesList Is Nothing OrElse ShowCriteriaPagesList.Count = 0 Then
                        Dim strError As String
                        If Not oThBatch.BatchPagesGetFilter(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, ShowCriteriaPagesList, strError) Then
                            ShowCriteriaPagesList = New List(Of ThDocumentPage)
                        End If
                    End If
                    ' Once the last filtered page is on screen there is nothing further to show.
                    If oThDocumentPage Is ShowCriteriaPagesList.Last Then Return False
                End If
                ' Asks for one visible page after the current one, using the bytes-per-pixel
                ' threshold also passed to PageisVisible; an empty result means the document has
                ' no further visible page.
                If oThDocumentPage.DocumentParentGet.PagesGetForward(CDec(dDeleteBlankPagesBytesPerPixel), oThDocumentPage.PageOrder + 1, 1).Count = 0 Then
                    If oThDocumentPage.DocumentParentGet.DocumentOrder = BatchDocumentsCount() Then Return False
                    ' Shows the next document starting from its page 1.
                    ShowDoc(oThDocumentPage.DocumentParentGet.DocumentOrder + 1, True, 1, 0)
                Else
                    ' The next screen starts right after the last shown page. If the last frame
                    ' holds page 4 of document 2, this calls ShowDoc(2, True, 5, 0).
                    ShowDoc(oThDocumentPage.DocumentParentGet.DocumentOrder, True, oThDocumentPage.PageOrder + 1, 0)
                End If
            End If
            Return True
        Catch ex As Exception
            ShowMsg("ThThumbs-NextImages: " & ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of NextImages that starts from the page in the first frame and fills the frames so
    ''' they end just before it; it stops at the first filtered page or at page 1 of document 1.
    ''' </summary>
    Public Function PrevImages(Optional withinDoc As Boolean = False)
        Try
            Dim oThDocumentPage As ThDocumentPage = MyFrames.Item(0).Tag
            If Not bReceivingPages AndAlso oThDocumentPage IsNot Nothing AndAlso oThDocumentPage.DocumentParentGet.DocumentOrder >= 1 AndAlso oThDocumentPage.DocumentParentGet.DocumentOrder <= BatchDocumentsCount() Then
                If ShowCriteria <> "" Then
                    If ShowCriteriaPagesList Is Nothing OrElse ShowCriteriaPagesList.Count = 0 Then
                        Dim strError As String
                        If Not oThBatch.BatchPagesGetFilter(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, ShowCriteriaPagesList, strError) Then
                            ShowCriteriaPagesList = New List(Of ThDocumentPage)
                        End If
                    End If
                    If oThDocumentPage Is ShowCriteriaPagesList.First Then Return Nothing
                End If
                ' Looks for one visible page before the first shown page.
                Dim ListOfPages As List(Of ThDocumentPage) = oThDocumentPage.DocumentParentGet.PagesGetRewind(CDec(dDeleteBlankPagesBytesPerPixel), oThDocumentPage.PageOrder - 1, 1)
                If ListOfPages Is Nothing OrElse ListOfPages.Count = 0 Then
                    If oThDocumentPage.DocumentParentGet.DocumentOrder = 1 Then Return Nothing
                    Dim oPreviousDoc As ThDocument = oThBatch.DocumentGet(oThDocumentPage.DocumentParentGet.DocumentOrder - 1)
                    ' With StartingOnPage 0 and EndingOnPage equal to its page count, the previous
                    ' document fills the frames ending on its last page.
                    ShowDoc(oPreviousDoc.DocumentOrder, True, 0, oPreviousDoc.Pages.Count)
                    ' The page in the last frame is selected, keeping the selection next to where
                    ' the user came from.
                    If FrameGetPageLastViewed() IsNot Nothing Then
                        PageSelect(FrameGetPageLastViewed, False)
                    End If
                Else
                    ' If the first frame holds page 6 of document 3, this calls ShowDoc(3, True,
                    ' 0, 5), so the frames end on page 5.
                    ShowDoc(oThDocumentPage.DocumentParentGet.DocumentOrder, True, 0, oThDocumentPage.PageOrder - 1)
                    If FrameGetPageLastViewed() IsNot Nothing Then
                        PageSelect(FrameGetPageLastViewed, False)
                    End If
                End If
            End If
        Catch ex As Exception
            ShowMsg("ThThumbs-PrevImages: " & ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Fills the frames with batch pages that match a criterion, starting at a document page
    ''' (StartingOnPage) or ending on one (EndingOnPage &gt; 0). It returns False with errMsg set on
    ''' failure, and saves the criterion into the ShowCriteria fields only after a list has been
    ''' built.
    ''' </summary>
    Public Function ShowPages(sShowCriteria As String, sShowCriteriaFieldName As String, sShowCriteriaFieldValue As String, ForceRefresh As Boolean, iDocNo As Integer, StartingOnPage As Integer, EndingOnPage As Integer, Optional ByRef errMsg As String = "") As Boolean
        Try

            ' "ByDocs" or an empty criterion clears the filter and falls back to per-document
            ' display. Document 0 becomes 1, and when both page numbers are 0 the display starts
            ' at page 1.
            If sShowCriteria = "ByDocs" OrElse sShowCriteria = "" Then
                ShowCriteria = ""
                sShowCriteriaFieldName = ""
                sShowCriteriaFieldValue = ""
                If iDocNo = 0 Then iDocNo = 1
                If StartingOnPage = 0 AndAlso EndingOnPage = 0 Then StartingOnPage = 1
                If oThBatch.DocumentsCount() > 0 Then
                    CurrentDocument = iDocNo
                    ShowDoc(iDocNo, True, StartingOnPage, EndingOnPage)
                    Return True
                Else
                    ' With no documents, the frames are emptied through ShowNothing.
                    ShowNothing()
                    Return True
                End If
            End If

            ' Without ForceRefresh, a target page that is already in a frame is just selected
            ' instead of reloading. EndingOnPage takes precedence over StartingOnPage.
            If Not ForceRefresh Then
                For Each sbThumbsPage As PictureBox In MyFrames
                    If sbThumbsPage.Tag IsNot Nothing AndAlso sbThumbsPage.Tag.documentparentget IsNot Nothing Then
                        If EndingOnPage > 0 Then
                            If sbThumbsPage.Tag.DocumentParentGet.documentorder = iDocNo And sbThumbsPage.Tag.pageorder = EndingOnPage Then
                                PageSelect(sbThumbsPage.Tag, False)
                                Return True
                            End If
                        Else
                            If sbThumbsPage.Tag.DocumentParentGet.documentorder = iDocNo And sbThumbsPage.Tag.pageorder = StartingOnPage Then
                                PageSelect(sbThumbsPage.Tag, False)
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
            Dim ListOfPages As List(Of ThDocumentPage)
            ' Flattened list of all pages in batch order; its zero-based index is the position
            ' computed below.
            If Not oThBatch.BatchPagesGetAll(ListOfPages, errMsg) Then Return False
            ' The filtered list is kept in ShowCriteriaPagesList, which NextImages and PrevImages
            ' also use.
            If Not oThBatch.BatchPagesGetFilter(sShowCriteria, sShowCriteriaFieldName, sShowCriteriaFieldValue, ShowCriteriaPagesList, errMsg) Then
                ShowCriteriaPagesList = New List(Of ThDocumentPage)
            End If
            Dim FirstPage, LastPage, Increment As Integer
            Dim bAlreadyScanned As Boolean
            Dim iPagePosition As Integer = 0
            Dim ListOfPagesToShow As New List(Of ThDocumentPage)
            ' Backward mode turns the document and page into an absolute position. With documents
            ' of 4 and 3 pages, iDocNo 2 and EndingOnPage 2 give position 6 and zero-based
            ' FirstPage 5.
            If EndingOnPage > 0 Then
                For iDoc As Integer = 1 To iDocNo - 1
                    iPagePosition = iPagePosition + oThBatch.DocumentGet(iDoc).Pages.Count
                Next
                iPagePosition = iPagePosition + EndingOnPage
                FirstPage = iPagePosition - 1
                LastPage = 0
                Increment = -1
                'Special Code to search Backwards
                'Solo corresponde al caso de Rewind donde solamente se conoce el documento y la página que viene siendo la última de la lista que se pasó
                For I As Integer = ShowCriteriaPagesList.Count - 1 To 0 Step -1
                    With ShowCriteriaPagesList.Item(I)
                        If (.DocumentParentGet.DocumentOrder = iDocNo AndAlso .PageOrder <= EndingOnPage) OrElse .DocumentParentGet.DocumentOrder < iDocNo Then
                            ListOfPagesToShow.Add(ShowCriteriaPagesList.Item(I))
                        End If
                    End With
                    If ListOfPagesToShow.Count >= _TotalFrames Then GoTo ShowList
                Next
                If ListOfPagesToShow.Count = _TotalFrames Then GoTo Rebuilder
                ' Fewer matches than frames exist before the target, so the search switches to
                ' forward mode from page 1 of document 1 to fill the screen from the batch start.
                ' EndingOnPage becomes 0, so the later reversal and last-page selection are
                ' skipped.
                iPagePosition = 0
                iDocNo = 1
                StartingOnPage = 1
                EndingOnPage = 0
                ListOfPagesToShow.Clear()
            End If
            ' Forward mode uses the same absolute position, clamped at 0.
            For iDoc As Integer = 1 To iDocNo - 1
                iPagePosition = iPagePosition + oThBatch.DocumentGet(iDoc).Pages.Count
            Next
            iPagePosition = iPagePosition + StartingOnPage
            FirstPage = iPagePosition - 1
            If FirstPage < 0 Then FirstPage = 0
            LastPage = ListOfPages.Count - 1
            Increment = 1
' Increment sets the scan direction. An unknown criterion is rejected on the first page examined,
' so an empty page list never raises that error.
Rebuilder:
            Do
                For iPage As Integer = FirstPage To LastPage Step Increment
                    Select Case sShowCriteria
                        ' BlankPages keeps the pages that are NOT visible under the threshold.
                        Case "BlankPages"
                            If Not ListOfPages.Item(iPage).PageisVisible(dDeleteBlankPagesBytesPerPixel) Then
                                ListOfPagesToShow.Add(ListOfPages.Item(iPage))
                            End If
                        Case "BlankPagesConsecutive"
                            ' Keeps pairs of adjacent non-visible pages in the same document. If
                            ' indices 3, 4 and 5 are blank, index 4 adds 3 and 4, and index 5 adds
                            ' only 5 because 4 is already listed.
                            If iPage > 0 AndAlso Not ListOfPages.Item(iPage - 1).PageisVisible(dDeleteBlankPagesBytesPerPixel) AndAlso Not ListOfPages.Item(iPage).PageisVisible(dDeleteBlankPagesBytesPerPixel) AndAlso ListOfPages.Item(iPage).DocumentParentGet() Is ListOfPages.Item(iPage - 1).DocumentParentGet() Then
                                If Not ListOfPagesToShow.Contains(ListOfPages.Item(iPage - 1)) Then ListOfPagesToShow.Add(ListOfPages.Item(iPage - 1))
                                ListOfPagesToShow.Add(ListOfPages.Item(iPage))
                            End If
                        Case "Field"
                            ' A page matches when the document field value for that page order
                            ' equals the requested value (case-insensitively) and the page is
                            ' visible.
                            If ListOfPages.Item(iPage).DocumentParentGet.FieldGetValue(sShowCriteriaFieldName, ListOfPages.Item(iPage).PageOrder) = sShowCriteriaFieldValue AndAlso ListOfPages.Item(iPage).PageisVisible(dDeleteBlankPagesBytesPerPixel) Then
                                ListOfPagesToShow.Add(ListOfPages.Item(iPage))
                            End If
                        Case "AllPages"
                            If ListOfPages.Item(iPage).PageisVisible(dDeleteBlankPagesBytesPerPixel) Then
                                ListOfPagesToShow.Add(ListOfPages.Item(iPage))
                            End If
                        Case Else
                            errMsg = "ThThumbs.ShowPages: Invalid criteria: " & sShowCriteria
                            Return False
                    End Select
                    ' Scanning stops as soon as every frame has a page.
                    If ListOfPagesToShow.Count >= _TotalFrames Then Exit For
                Next
                ' In backward mode, an unfilled screen gets one full forward rescan from index 0;
                ' bAlreadyScanned stops a second pass, and pages already collected are kept.
                If EndingOnPage > 0 AndAlso ListOfPagesToShow.Count <> _TotalFrames AndAlso bAlreadyScanned = False Then 'To make sure that always a _totalFrames is  displayed
                    FirstPage = 0
                    LastPage = ListOfPages.Count - 1
                    Increment = 1
                    bAlreadyScanned = True
                Else
                    Exit Do
                End If
            Loop
ShowList:
            ' The criterion is stored only here, so an early False return leaves the previous
            ' filter active.
            ShowCriteria = sShowCriteria
            ShowCriteriaFieldName = sShowCriteriaFieldName
            ShowCriteriaFieldValue = sShowCriteriaFieldValue
            ' Pages collected backward are in descending order, so they are reversed for display
            ' in ascending order.
            If EndingOnPage > 0 AndAlso Not bAlreadyScanned Then
                Dim ReversedList As New List(Of ThDocumentPage)
                For I As Integer = ListOfPagesToShow.Count - 1 To 0 Step -1
                    ReversedList.Add(ListOfPagesToShow.Item(I))
                Next
                LoadImagesFromListOfImages(ReversedList)
            Else
                LoadImagesFromListOfImages(ListOfPagesToShow)
            End If
            ScrollBarRefresh()
            ' A page is selected only when none is selected yet. In backward mode, the first
            ' collected page is the one nearest EndingOnPage, which ends up in the last frame
            ' after reversal.
            If GetSelectedPagesCount = 0 AndAlso ListOfPagesToShow.Count > 0 Then
                Dim oThDocumentPage As ThDocumentPage
                If EndingOnPage > 0 Then
                    oThDocumentPage = If(bAlreadyScanned, ListOfPagesToShow.Last, ListOfPagesToShow.First)
                Else
                    oThDocumentPage = ListOfPagesToShow.First
                End If
                If oThDocumentPage IsNot Nothing Then PageSelect(oThDocumentPage, False)
            End If
            Return True
        Catch ex As Exception
            ' Errors go to errMsg and TrackEx, and the function returns its default False.
            errMsg = "ThThumbs.ShowPages: " & ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "", "ShowPages", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\CkUserControlsCore\ThThumbs.vb")
        End Try

    End Function

    ''' <summary>
    ''' Shows one document's pages, setting bShowingPages for the duration and clearing it in
    ''' Finally. It delegates to ShowPages when a filter is active, and skips the reload when the
    ''' first frame already holds the same document and starting page and ForceRefresh is False.
    ''' </summary>
    Public Function ShowDoc(ByVal iDocNo As Integer, ByVal ForceRefresh As Boolean, ByVal StartingOnPage As Integer, ByVal EndingOnPage As Integer) As Boolean
        Try
            bShowingPages = True
            Dim oThDocumentPage As ThDocumentPage

            If ShowCriteria <> "" Then
                Return ShowPages(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, ForceRefresh, iDocNo, StartingOnPage, EndingOnPage)
            Else
                oThDocumentPage = MyFrames.Item(0).Tag
            End If
            If oThDocumentPage IsNot Nothing AndAlso iDocNo = oThDocumentPage.DocumentParentGet.DocumentOrder AndAlso StartingOnPage = oThDocumentPage.PageOrder AndAlso ForceRefresh = False Then
                Return True
            End If
            CurrentDocument = iDocNo
            oThCurrentDocument = oThBatch.DocumentGet(CurrentDocument)
            If oThCurrentDocument Is Nothing Then Return ShowNothing()

            Dim ListOfPages As List(Of ThDocumentPage)
            If EndingOnPage > 0 Then
                ' Backward mode rewinds up to _TotalFrames pages from EndingOnPage. If that does
                ' not fill the frames, it reloads forward from page 1 so the screen starts at the
                ' document's beginning.
                ListOfPages = oThCurrentDocument.PagesGetRewind(CDec(dDeleteBlankPagesBytesPerPixel), EndingOnPage, _TotalFrames)
                If ListOfPages IsNot Nothing AndAlso ListOfPages.Count < _TotalFrames Then ListOfPages = oThCurrentDocument.PagesGetForward(CDec(dDeleteBlankPagesBytesPerPixel), 1, 0)
            Else
                ListOfPages = oThCurrentDocument.PagesGetForward(CDec(dDeleteBlankPagesBytesPerPixel), StartingOnPage, _TotalFrames)
            End If
            LoadImagesFromListOfImages(ListOfPages)
            ScrollBarRefresh()
            ' A page is selected only when none is selected: the last returned page in backward
            ' mode, otherwise the first.
            If ListOfPages IsNot Nothing AndAlso GetSelectedPagesCount = 0 AndAlso ListOfPages.Count > 0 Then
                Dim oThDocumentPage2 As ThDocumentPage
                If EndingOnPage > 0 Then
                    oThDocumentPage2 = ListOfPages.Last
                Else
                    oThDocumentPage2 = ListOfPages.First
                End If
                If oThDocumentPage2 IsNot Nothing Then PageSelect(oThDocumentPage2, False)
            End If
            ' An empty document is still shown in the document viewer, with page 0.
            If oThCurrentDocument.Pages.Count = 0 Then
                DocumentViewerShow(oThCurrentDocument.DocumentOrder, 0, "", "", False, "")
            End If
            Return True
        Catch ex As Exception
            ShowMsg("ThThumbs-ShowDoc: " & ex.Message, MessageBoxButtons.OKCancel, "Dralanex Software", 1)
        Finally
            bShowingPages = False
        End Try
    End Function

    ''' <summary>
    ''' Clears the display: it resumes the parent form's layout (ignoring any error), sets
    ''' CurrentDocument to 0, then calls FramePrepare(True) and PrepareControlUi.
    ''' </summary>
    Public Function ShowNothing()
        Try
            Try
                If ParentForm IsNot Nothing Then ParentForm.ResumeLayout()
            Catch ex As Exception

            End Try

            CurrentDocument = 0
            FramePrepare(True)
            PrepareControlUi(Me, Nothing)
        Catch ex As Exception
            ShowMsg("ThThumbs-ShowNothing: " & ex.Message, MsgBoxStyle.Information, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Reloads with ForceRefresh from the page in the first frame, through ShowPages when a filter
    ''' is active or ShowDoc otherwise. An empty batch or an empty first frame shows nothing and
    ''' returns True.
    ''' </summary>
    Public Function ShowRefresh(Optional errMsg As String = "") As Boolean
        If BatchDocumentsCount() = 0 Then
            ShowNothing()
            Return True
        End If
        Dim oThDocumentPage As ThDocumentPage = MyFrames.Item(0).Tag
        If oThDocumentPage IsNot Nothing Then
            If ShowCriteria <> "" Then
                Return ShowPages(ShowCriteria, ShowCriteriaFieldName, ShowCriteriaFieldValue, True, oThDocumentPage.DocumentParentGet.DocumentOrder, oThDocumentPage.PageOrder, 0, errMsg)
            Else
                Return ShowDoc(oThDocumentPage.DocumentParentGet.DocumentOrder, True, oThDocumentPage.PageOrder, 0)
            End If
        Else
            ShowNothing()
            Return True
        End If
    End Function

#End Region

End Class
