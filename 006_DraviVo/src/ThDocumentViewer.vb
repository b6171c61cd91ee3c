' Provides a document-indexing control that shows one page of a batch document next to an editable
' field pane. The page appears either as an image in the page viewer or as a PDF in the embedded
' web browser. Toolbar actions (page navigation, zone editing, cut, merge, delete, scan,
' recognition) are passed to the batch, document and page objects. Almost every action that
' changes the displayed page ends in DocumentLoad. DocumentLoad checks for unsaved field values
' and template learning, raises cancellable scripting events, swaps the current batch, document
' and page, and rewires the field pane. The bBusy flag guards DocumentLoad against re-entry, and
' bResizingControls guards layout against feedback from splitter events. Option Compare Text makes
' the = and <> string comparisons and InStr in this class case-insensitive.
Option Compare Text

Imports MelnoRo
Imports MelnoRo.Localizations
Imports DraviVo.ThImgOps
Imports DraviVo.ThImgOps.ThGdip
Imports DralanexOCR
Imports System.IO

Public Class ThDocumentViewer

#Region "Control Management"

    ''' <summary>
    ''' Set for the whole of DocumentLoad and cleared in its Finally. While it is True, a second
    ''' DocumentLoad call fails with a busy message and FieldsZoomToIndexZoneOnFocus returns at
    ''' once. The splitter-distance and pane-view setters still apply layout but do not raise their
    ''' change events.
    ''' </summary>
    Public bBusy As Boolean
    ''' <summary>
    ''' Re-entry flag for ResizeControls. Setting SplitterDistance inside it fires SplitterMoved,
    ''' and that handler ignores the event while this flag is True, so layout set in code is not
    ''' read back as a user drag.
    ''' </summary>
    Public bResizingControls As Boolean
    ''' <summary>
    ''' Last toolbar height seen by the SizeChanged handler, which re-runs the layout only when the
    ''' height really changed.
    ''' </summary>
    Public iMainToolbarHeight As Integer
    ''' <summary>
    ''' When True, DocumentCheckChanges saves changed field values without asking the user.
    ''' </summary>
    Public bAutoSaveChanges As Boolean
    ''' <summary>
    ''' Passed unchanged to every page-count, rewind and forward query on the document. The page
    ''' counter label, the prev/next buttons and the first/prev/next/last navigation therefore all
    ''' work over the same set of pages.
    ''' </summary>
    Public dDeleteBlankPagesBytesPerPixel As Decimal
    ''' <summary>
    ''' Toolbar item names that ShowHideButtons hides after first making every item visible. The
    ''' names are matched with = under Option Compare Text, so case does not matter; Nothing hides
    ''' nothing by name.
    ''' </summary>
    Public HideDocumentViewerButtons As List(Of String)


    ''' <summary>
    ''' Releases the displayed page image and moves the browser off the PDF when the control is
    ''' disposed. Any error is swallowed so disposal always completes.
    ''' </summary>
    Private Sub DocumentViewerDispose(sender As Object, e As EventArgs) Handles MyBase.Disposed
        Try
            oThPageViewer.ImageClose()
            If oWebBrowser IsNot Nothing Then
                If oWebBrowser.Url IsNot Nothing Then
                    oWebBrowser.Navigate("blank")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Document Buttons Display & configuration"

    Public oItemContainer As Object
    'Puntero al Thumbs que se mostró la última vez
    Public oThThumbs As ThThumbs

    ''' <summary>
    ''' Created with the control. DocumentLoad docks it into splitter panel 1 when the page is shown
    ''' as an image; its KeyUp and OCRToFieldCompleted events are handled in this class.
    ''' </summary>
    Public WithEvents oThPageViewer As New ThPageViewer
    ''' <summary>
    ''' Built in the constructor and placed in splitter panel 2. Because it is WithEvents, that
    ''' assignment connects every Handles oThFieldPane clause below.
    ''' </summary>
    Public WithEvents oThFieldPane As ThFieldPane
    ''' <summary>
    ''' When True, a page added anywhere in the current batch is loaded into this viewer at once
    ''' (see oThCurrentBatch_PageAdded).
    ''' </summary>
    Public bActivateBatchEvents As Boolean = False

    ''' <summary>
    ''' Folder prefix joined directly to a config name and ".XML", with no separator added, so it
    ''' must end with one. When it is empty, RecoGetConfigAndTemplate loads nothing.
    ''' </summary>
    Public TemplatePath As String
    ''' <summary>
    ''' All recognition configs. Template learning on page close scans it, RecognizePageWithLibrary
    ''' checks conflicts against it, and ConfigExtractionStrategy reloads it from TemplatePath.
    ''' </summary>
    Public oImageRecognitionLibrary As New List(Of ThImgRecognitionConfig)
    ''' <summary>
    ''' Config of the current page. It is replaced by RecoGetConfigAndTemplate or by a newly learned
    ''' template, and saved when a field's zoom zone is remembered.
    ''' </summary>
    Public oImageRecognitionConfig As New ThImgRecognitionConfig
    ''' <summary>
    ''' Template of the current page; its field extraction rules supply zoom zones on field focus. A
    ''' failed load in RecoGetConfigAndTemplate leaves the previous page's template here.
    ''' </summary>
    Public oImageRecognitionTemplate As ThImgRecognitionTemplate

#End Region

#Region "Ui Events"

    ''' <summary>
    ''' This event and the next are raised only when a document is loaded, the control is visible
    ''' and bBusy is False, so layout changes made during a load stay silent.
    ''' </summary>
    Public Event DocumentViewerFieldPaneViewChanged(ByVal ViewApplied As ThDocumentViewerFieldPaneView)
    Public Event DocumentViewerSplitterDistanceChanged(ByVal iSplitterDistance As Decimal)
    Public Event DocumentViewerVisibleChanged()

    Public Event ItemSelected(ByRef oThDocumentViewer As Object)
    Public Event ItemRenamed(ByVal sNewStepName As String)
#End Region

#Region "Document Events"

    ''' <summary>
    ''' Raised before switching to a different document. A handler that sets bCancel stops the load,
    ''' and DocumentLoad returns its message with "Scripting: " in front.
    ''' </summary>
    Public Event Document_Load(ByVal oThDocument As ThDocument, ByRef bCancel As Boolean, ByRef oErrMsg As String)

    ''' <summary>
    ''' Raised from DocumentLoad's Finally after a new document was shown, followed at once by
    ''' PageLoaded.
    ''' </summary>
    Public Event DocumentLoaded(oThDocument As ThDocument)

    ''' <summary>
    ''' Raised first in DocumentClose; setting bCancel keeps the document open and returns the
    ''' handler's message to the caller.
    ''' </summary>
    Public Event Document_Close(ByVal oThDocument As ThDocument, ByRef bCancel As Boolean, ByRef oErrMsg As String)

    ''' <summary>
    ''' Receives the order of the closed document, or 0 when DocumentClose ran with no document
    ''' open.
    ''' </summary>
    Public Event DocumentClosed(ByVal iDocumentOrder As Integer)


    Public Event DocumentCutted()
    Public Event DocumentMerged()

#End Region

#Region "Page Events"

    ''' <summary>
    ''' Raised when DocumentLoad moves to another page of the same document; cancelling works as for
    ''' Document_Load.
    ''' </summary>
    Public Event PageLoad(ByVal oThPage As ThDocumentPage, ByRef bCancel As Boolean, ByRef oErrMsg As String)
    ''' <summary>
    ''' Raised only after a load that really changed the page. A request for the page already shown,
    ''' or a failed load, raises nothing.
    ''' </summary>
    Public Event PageLoaded(ByVal oThPage As ThDocumentPage)

    ''' <summary>
    ''' Raised after every rotate click, whatever PageRotate reported in its message.
    ''' </summary>
    Public Event PageRotated(oThPage As ThDocumentPage)
    ''' <summary>
    ''' Carries the 1-based order the page had before it was deleted, and is raised after the
    ''' document was reloaded.
    ''' </summary>
    Public Event PageDeleted(ByVal iPageNo As Integer)

#End Region

#Region "Button Pressed Events"

    ''' <summary>
    ''' Raised by btnSpecialButton, and by btnCloseDoc when ShowEspecialButton has given it a
    ''' colour.
    ''' </summary>
    Public Event SpecialButtonPressed()
    ''' <summary>
    ''' CustomButtonPressed passes the full tag (for example "VBScript3") and the number after its
    ''' first eight characters (3).
    ''' </summary>
    Public Event CustomButtonPressed(ByVal CustomButtonID As String, ByVal CustomButtonIndex As Integer)

#End Region

#Region "Field Events"
    Public Event FieldValueChanged(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object)
    ''' <summary>
    ''' Also raised with Nothing for the field and the UI object when a key is released on the
    ''' control itself, on the page viewer or on the field pane.
    ''' </summary>
    Public Event FieldKeyUp(oThField As ThField, FieldUIObj As Object, e As KeyEventArgs)

    Public Event FieldGotFocus(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object)
    Public Event FieldLostFocus(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object)
#End Region

    ''' <summary>
    ''' WithEvents: assigning a new batch, document or page moves the PageAdded and PageChanged
    ''' handlers to the new object automatically.
    ''' </summary>
    Public WithEvents oThCurrentBatch As ThBatch

    Public WithEvents oThCurrentDocument As ThDocument

    'Página que se está visualizando actualmente
    Public WithEvents oThCurrentPage As ThDocumentPage

    Private _ThCurrentUIField As ThField

#Region "Public Currently selected configuration"

    ''' <summary>
    ''' Setting a different field stores it and tries to zoom to its zone. Setting the same field
    ''' only re-enables the OCR button. Setting Nothing hides the OCR button but keeps the stored
    ''' field, so the getter goes on returning the last field assigned.
    ''' </summary>
    Public Property oThCurrentUIField As ThField
        Get
            Return _ThCurrentUIField
        End Get
        Set(value As ThField)
            If value Is Nothing Then
                btnOCRExtractField.Visible = False
            Else
                If Not _ThCurrentUIField Is value Then
                    _ThCurrentUIField = value
                    FieldsZoomToIndexZoneOnFocus()
                End If
                btnOCRExtractField.Visible = True
                btnOCRExtractField.Enabled = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position of the splitter as a fraction of the control's width (side panes) or height
    ''' (top/bottom panes).
    ''' </summary>
    Private _DocumentViewerSplitterDistance As Decimal
    Public Property DocumentViewerSplitterDistance As Decimal
        Get
            Return _DocumentViewerSplitterDistance
        End Get
        Set(value As Decimal)
            Try
                ' Changes of 0.02 or less are ignored to avoid layout churn. From 0.50, a new
                ' value of 0.51 does nothing, while 0.53 is applied.
                If Math.Abs(_DocumentViewerSplitterDistance - value) > 0.02 Then
                    ' Clamps the value: exactly 0 becomes 0.1 and anything above 0.95 becomes
                    ' 0.95. For example 0.97 is stored as 0.95 and then applied through
                    ' ResizeControls.
                    If value = 0 Then
                        value = 0.1D
                    ElseIf value > 0.95 Then
                        value = 0.95D
                    End If
                    _DocumentViewerSplitterDistance = value
                    ResizeControls()
                    If oThCurrentDocument IsNot Nothing AndAlso Visible AndAlso bBusy = False Then
                        RaiseEvent DocumentViewerSplitterDistanceChanged(value)

                    End If
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private _DocumentViewerFieldPaneView As ThDocumentViewerFieldPaneView = ThDocumentViewerFieldPaneView.FieldPanelRight

    Public Property DocumentViewerFieldPaneView As ThDocumentViewerFieldPaneView
        Get
            Return _DocumentViewerFieldPaneView
        End Get
        Set(value As ThDocumentViewerFieldPaneView)
            Try
                ' Applies layout and raises the change event only on a real change of pane
                ' position.
                If _DocumentViewerFieldPaneView <> value Then
                    _DocumentViewerFieldPaneView = value
                    ResizeControls()
                    If oThCurrentDocument IsNot Nothing AndAlso Visible AndAlso bBusy = False Then
                        RaiseEvent DocumentViewerFieldPaneViewChanged(value)
                    End If
                End If
            Catch ex As Exception
                TrackLog("DocumentViewerFieldPaneView: " + ex.Message, 1)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Passes through to the page viewer's own zoom setting, which this class does not keep.
    ''' </summary>
    Public Property ImageZoomScale As ZoomType
        Get
            Return oThPageViewer.ImageZoomScale
        End Get
        Set(value As ZoomType)
            oThPageViewer.ImageZoomScale = value
        End Set
    End Property

    ''' <summary>
    ''' Read by DocumentLoad: when True and the page's PDF file exists, the page is shown in the web
    ''' browser instead of the image viewer.
    ''' </summary>
    Public _PriorizeBrowserDisplay As Boolean = False

    Public Property PriorizeBrowserDisplay As Boolean
        Get
            Return _PriorizeBrowserDisplay
        End Get
        Set(value As Boolean)
            _PriorizeBrowserDisplay = value
        End Set
    End Property

#End Region

#Region "Public Document Methods"

    ''' <summary>
    ''' Applies the same font description to the toolbar, request label, special button and field
    ''' pane through ThGdip.FontGetFromString. The first failure stops the rest and is logged.
    ''' </summary>
    Public Sub SetFont(ByVal sNewFont As String)
        Try
            ThGdip.FontGetFromString(tsDocumentToolbar.Font, sNewFont)
            ThGdip.FontGetFromString(lblRequestMsg.Font, sNewFont)
            ThGdip.FontGetFromString(btnSpecialButton.Font, sNewFont)
            ThGdip.FontGetFromString(oThFieldPane.Font, sNewFont)
        Catch ex As Exception
            TrackLog(String.Format("SetFont: {0}", ex.Message), 1)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the background from the "Workbenches" folder under the configured root. The previous
    ''' image is disposed before it is replaced so its bitmap does not linger.
    ''' </summary>
    Public Sub SetBackground(ByVal sNewBackground As String)
        Try
            If sNewBackground <> "" AndAlso File.Exists(Functions.ckConfig.RootPathGet() + "\Workbenches\" + sNewBackground) Then
                If oThFieldPane.BackgroundImage IsNot Nothing Then
                    oThFieldPane.BackgroundImage.Dispose()
                End If
                oThFieldPane.BackgroundImage = ImgOpsGetReadOnlyBitmapFromFile(Functions.ckConfig.RootPathGet() + "\Workbenches\" + sNewBackground, "FromStream")
                oThFieldPane.BackgroundImageLayout = ImageLayout.Stretch
            Else
                If oThFieldPane.BackgroundImage IsNot Nothing Then
                    oThFieldPane.BackgroundImage.Dispose()
                    oThFieldPane.BackgroundImage = Nothing
                End If
                oThFieldPane.BackColor = Nothing
            End If
        Catch ex As Exception
            TrackLog(String.Format("SetBackground: {0}", ex.Message), 1)
        End Try
    End Sub

    ''' <summary>
    ''' The strings are converted implicitly to integers and read as packed ARGB values, so
    ''' "-16777216" gives opaque black. Text that is not a number throws, and the error is logged.
    ''' </summary>
    Public Sub SetColors(ByVal BackColor As String, ByVal ForeColor As String)
        Try
            oThFieldPane.ForeColor = Color.FromArgb(ForeColor)
            oThFieldPane.BackColor = Color.FromArgb(BackColor)
        Catch ex As Exception
            TrackLog(String.Format("SetColors: {0}", ex.Message), 1)
        End Try
    End Sub

    ''' <summary>
    ''' Runs in two phases. First it disposes the control, pane and picture-box images; errors there
    ''' are logged and do not stop the second phase. Then it detaches the event handlers. The
    ''' function returns True only when the detaching finishes, and GC.Collect runs in either case.
    ''' </summary>
    Public Function releaseObject(ByRef errMsg As String) As Boolean
        Try
            If Me.BackgroundImage IsNot Nothing Then
                Me.BackgroundImage.Dispose()
            End If

            If oThFieldPane.BackgroundImage IsNot Nothing Then
                oThFieldPane.BackgroundImage.Dispose()
                oThFieldPane.BackColor = Nothing
            End If

            If oThPageViewer.oThPictureBox.Image IsNot Nothing Then
                ' The image is detached from the picture box before it is disposed, so the box
                ' never paints a disposed bitmap.
                Dim oldImage As Image = oThPageViewer.oThPictureBox.Image
                oThPageViewer.oThPictureBox.Image = Nothing
                oldImage.Dispose()
            End If
        Catch ex As Exception
            TrackLog(String.Format("ReleaseObjectHandlers {0}", ex.Message), 1)
        End Try

        Try
            ' Detaching these handlers stops the batch, document, page, viewer and pane from
            ' calling back into this control.
            If Me.oThCurrentBatch IsNot Nothing Then
                RemoveHandler Me.oThCurrentBatch.PageAdded, AddressOf oThCurrentBatch_PageAdded
            End If
            If Me.oThCurrentDocument IsNot Nothing Then
                RemoveHandler Me.oThCurrentDocument.PageAdded, AddressOf oThCurrentDocument_PageAdded
            End If
            If Me.oThCurrentPage IsNot Nothing Then
                RemoveHandler Me.oThCurrentPage.PageChanged, AddressOf oThCurrentPage_PageChanged
            End If
            If oThPageViewer IsNot Nothing Then
                RemoveHandler oThPageViewer.KeyUp, AddressOf oThPageViewer_onKeyUp
            End If

            If Me.oThFieldPane IsNot Nothing Then
                RemoveHandler Me.oThFieldPane.FieldGotFocus, AddressOf oThFieldPane_GotFocus
            End If

            If Me.oThFieldPane IsNot Nothing Then
                RemoveHandler Me.oThFieldPane.FieldInvalidValueDetected, AddressOf oThFieldPane_InvalidValueDetected
            End If

            If Me.oThFieldPane IsNot Nothing Then
                RemoveHandler Me.oThFieldPane.FieldKeyUp, AddressOf oThFieldPane_KeyUp
            End If

            If Me.oThFieldPane IsNot Nothing Then
                RemoveHandler Me.oThFieldPane.FieldLostFocus, AddressOf oThFieldPane_LostFocus
            End If

            If Me.oThFieldPane IsNot Nothing Then
                RemoveHandler Me.oThFieldPane.FieldValueChanged, AddressOf oThFieldsPane_FieldValueChanged
            End If
            Return True
        Catch ex As Exception
            TrackLog(String.Format("ReleaseObjectHandlers {0}", ex.Message), 1)
        Finally
            GC.Collect()
        End Try
    End Function

    ''' <summary>
    ''' Only sets the flag. The browser is used from the next DocumentLoad on, and the page now on
    ''' screen does not change.
    ''' </summary>
    Public Function ImageShowInBrowser() As Boolean
        Try
            PriorizeBrowserDisplay = True
        Catch ex As Exception
            ShowMsg("ImageShowInBroser:" & ex.Message, MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Applies a selection rectangle given as text. Without a current page nothing happens and the
    ''' result stays False.
    ''' </summary>
    Public Function ImageSelectZone(SelectionCoordinates As String) As Boolean
        If oThCurrentPage Is Nothing = False Then
            ImageSelectZone = oThPageViewer.SelectionSetFromString(SelectionCoordinates, Nothing)
        End If
    End Function
    ''' <summary>
    ''' Same as the overload above, but also passes a fill colour to the viewer.
    ''' </summary>
    Public Function ImageSelectZone(SelectionCoordinates As String, Optional FillColor As Color = Nothing) As Boolean
        If oThCurrentPage Is Nothing = False Then
            ImageSelectZone = oThPageViewer.SelectionSetFromString(SelectionCoordinates, FillColor)
        End If
    End Function


    ''' <summary>
    ''' Clears any selection, then puts the viewer into a user-selection mode tagged
    ''' "IMG_CLONE_ZONE" with the current document as target. The viewer applies the edit once the
    ''' user has drawn the zone; crop and delete below differ only in the tag.
    ''' </summary>
    Public Function ImageCloneZone()
        If oThCurrentDocument Is Nothing = False Then
            'Inicia estado estado selección
            oThPageViewer.SelectionSetFromString("", Nothing)
            oThPageViewer.SelectionStartUserSelection("IMG_CLONE_ZONE", "eng", "11", "", Nothing, Nothing, oThCurrentDocument)
        End If
    End Function
    Public Function ImageCropZone()
        If oThCurrentDocument Is Nothing = False Then
            'Inicia estado estado selección
            oThPageViewer.SelectionSetFromString("", Nothing)
            oThPageViewer.SelectionStartUserSelection("IMG_CROP_ZONE", "eng", "11", "", Nothing, Nothing, oThCurrentDocument)
        End If
    End Function
    Public Function ImageDeleteZone()
        If oThCurrentDocument Is Nothing = False Then
            'Inicia estado estado selección
            oThPageViewer.SelectionSetFromString("", Nothing)
            oThPageViewer.SelectionStartUserSelection("IMG_DELETE_ZONE", "eng", "11", "", Nothing, Nothing, oThCurrentDocument)
        End If
    End Function

    ''' <summary>
    ''' Lays out the control. The splitter's visibility is set even while the control is hidden. The
    ''' flag stops nested calls made by the splitter events this method itself causes.
    ''' </summary>
    Public Sub ResizeControls()
        If bResizingControls = False Then
            bResizingControls = True
            Me.SuspendLayout()
            Try
                If oThCurrentDocument Is Nothing Then
                    scDocumentViewerSplitter.Visible = False
                Else
                    scDocumentViewerSplitter.Visible = True
                End If

                ' Exit Sub inside the Try still runs the Finally, so ResumeLayout and the reset of
                ' bResizingControls are never skipped.
                If Me.Visible = False Then
                    Exit Sub
                End If

                ResizeSpliter()

                ' Keeps the special button flush with the right edge at any width.
                btnSpecialButton.Left = Me.Width - btnSpecialButton.Width

                ' NoFieldPanel collapses the field pane. Up/Down use a horizontal splitter sized
                ' from the height; Right/Left use a vertical splitter sized from the width, and
                ' the viewer stays in panel 1 for both members of each pair. At 0.4 and a height
                ' of 600, the distance is 240 px.
                Select Case _DocumentViewerFieldPaneView
                    Case ThDocumentViewerFieldPaneView.NoFieldPanel
                        scDocumentViewerSplitter.Panel2Collapsed = True
                    Case ThDocumentViewerFieldPaneView.FieldPanelUp,
                     ThDocumentViewerFieldPaneView.FieldPanelDown
                        scDocumentViewerSplitter.Panel2Collapsed = False
                        scDocumentViewerSplitter.Orientation = Orientation.Horizontal
                        Try
                            ' SplitterDistance throws when the value breaks the panels' minimum
                            ' sizes, as on a very small control. The error is only tracked, so the
                            ' rest of the layout still runs.
                            scDocumentViewerSplitter.SplitterDistance = _DocumentViewerSplitterDistance * Me.Height
                        Catch ex As Exception
                            Functions.ckConfig.TrackEx(ex, 4)
                        End Try

                    Case ThDocumentViewerFieldPaneView.FieldPanelRight,
                     ThDocumentViewerFieldPaneView.FieldPanelLeft
                        scDocumentViewerSplitter.Panel2Collapsed = False
                        scDocumentViewerSplitter.Orientation = Orientation.Vertical
                        Try
                            scDocumentViewerSplitter.SplitterDistance = _DocumentViewerSplitterDistance * Me.Width
                        Catch ex As Exception
                            Functions.ckConfig.TrackEx(ex, 4)
                        End Try
                End Select

                ' When the special button or the label is visible, the label ends at the button's
                ' left edge; otherwise it runs to the right edge.
                If btnSpecialButton.Visible = True OrElse lblRequestMsg.Visible = True Then
                    lblRequestMsg.Width = btnSpecialButton.Left - lblRequestMsg.Left
                Else
                    lblRequestMsg.Width = Me.Width - lblRequestMsg.Left
                End If


            Catch ex As Exception
                ShowMsg(String.Format("DocumentViewerSizeChange: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
            Finally
                Me.ResumeLayout()
                bResizingControls = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Places the splitter below the lowest visible header element: the request label if it is
    ''' visible, else the special button, else the toolbar. It stretches the splitter to full width
    ''' and gives it the remaining height. With a height of 500 and a label bottom at 60, the
    ''' splitter gets top 60 and height 440; Math.Abs keeps the height positive if the top passes
    ''' the bottom.
    ''' </summary>
    Public Function ResizeSpliter()
        Try
            Dim iMsgHeight As Object = IIf(lblRequestMsg.Visible, lblRequestMsg.Top + lblRequestMsg.Height, IIf(btnSpecialButton.Visible, btnSpecialButton.Top + btnSpecialButton.Height, tsDocumentToolbar.Height))
            If iMsgHeight <> scDocumentViewerSplitter.Top Then
                scDocumentViewerSplitter.Top = iMsgHeight
            End If

            If scDocumentViewerSplitter.Width <> Me.Width Then
                scDocumentViewerSplitter.Width = Me.Width
            End If

            If scDocumentViewerSplitter.Height <> Math.Abs(Me.Height - scDocumentViewerSplitter.Top) Then
                scDocumentViewerSplitter.Height = Math.Abs(Me.Height - scDocumentViewerSplitter.Top)
            End If
        Catch ex As Exception
        End Try

    End Function
#End Region

#Region "Document Methods"

    ''' <summary>
    ''' Shows page showPage of the document with the given fields. It returns False when the
    ''' document is null, when the viewer is busy, when unsaved changes are cancelled, when a script
    ''' cancels, or when the page image is missing, and True when the page is shown or was already
    ''' shown.
    ''' </summary>
    Public Function DocumentLoad(ByVal oThDocument As ThDocument, ByVal oThFieldList As List(Of ThField), Optional ByVal showPage As Integer = 1, Optional ByRef errMsg As String = "") As Boolean
        Dim bDocumentChanged As Boolean = False
        Dim bPageChanged As Boolean
        Dim bCancel As Boolean
        Dim bBeforeExitedFromSamePage As Boolean = False

        If oThDocument Is Nothing Then
            errMsg = "Document is null..."
            Return False
        End If

        ' Re-entrant calls, such as a handler of PageLoad or DocumentLoaded calling back in, are
        ' refused here. bBusy is still True while those events run.
        If bBusy Then
            errMsg = "Dralanex ThDocumentViewer busy..."
            Return False
        End If
        ' From here on, every Return goes through the Finally, which re-enables the control and
        ' clears bBusy.
        bBusy = True

        Me.SuspendLayout()

        Try
            ' May learn a recognition template, save field values or ask the user. Cancel stops
            ' the load and leaves the current document in place.
            If DocumentCheckChanges(errMsg) = False Then
                Return False
            End If
            ' An empty document falls back to page 1, and a number past the end goes to the last
            ' page: 3 pages with showPage 5 shows page 3. Values below 1 are passed on unchanged.
            If oThDocument.Pages.Count = 0 Then
                showPage = 1
            ElseIf oThDocument.Pages.Count < showPage Then
                showPage = oThDocument.Pages.Count
            End If

            ' A new, empty ThField is stored as the current field because its reference differs
            ' from the old one, so the previous page's field is no longer current. The zoom this
            ' triggers stops at the bBusy check. The Nothing assignment further down only hides
            ' the OCR button.
            oThCurrentUIField = New ThField

            If oThDocument Is oThCurrentDocument Then
                bDocumentChanged = False
                ' Asking for the page already shown returns True at once. The flag stops the
                ' Finally from raising load events, but it still resets the messages, buttons and
                ' layout.
                If oThDocument.PageGet(showPage) Is oThCurrentPage Then
                    bBeforeExitedFromSamePage = True
                    bPageChanged = True
                    Return True
                Else
                    RaiseEvent PageLoad(oThDocument.PageGet(showPage), bCancel, errMsg)
                    If bCancel Then
                        errMsg = "Scripting: " + errMsg
                        Return False
                    End If
                End If
            Else
                RaiseEvent Document_Load(oThDocument, bCancel, errMsg)
                If bCancel Then
                    errMsg = "Scripting: " + errMsg
                    Return False
                End If

                bDocumentChanged = True
            End If

            ' The control stays disabled while the current objects are swapped; the Finally
            ' enables it again whenever a document is current.
            Me.Enabled = False

            ' These WithEvents assignments move the PageAdded and PageChanged handlers to the new
            ' batch, document and page. On a later failure (a missing image), the new document and
            ' page stay current.
            oThCurrentDocument = oThDocument
            oThCurrentBatch = oThDocument.BatchParentGet()
            oThCurrentPage = oThDocument.PageGet(showPage)

            ' Both display surfaces are hidden first, and exactly one is shown again below.
            oThPageViewer.Visible = False
            oWebBrowser.Visible = False

            If oThCurrentPage IsNot Nothing Then
                If PriorizeBrowserDisplay AndAlso File.Exists(oThCurrentPage.PagePDFPath) Then
                    oWebBrowser.Dock = DockStyle.Fill
                    ' Replace collapses every "\\" into "\", which would also shorten a UNC
                    ' prefix, so one "\" is put back in front when the path started with "\\". For
                    ' example "\\srv\share\\a.pdf" becomes "\srv\share\a.pdf" and then
                    ' "\\srv\share\a.pdf".
                    oWebBrowser.Navigate(If(oThCurrentPage.PagePDFPath.StartsWith("\\"), "\", "") & Replace(oThCurrentPage.PagePDFPath, "\\", "\"))
                    ResizeSpliter()
                    oWebBrowser.Visible = True
                Else
                    If File.Exists(oThCurrentPage.PagePath) Then
                        scDocumentViewerSplitter.Panel1.Controls.Add(oThPageViewer)
                        oThPageViewer.Dock = DockStyle.Fill

                        oThPageViewer.ThPage = oThCurrentPage
                        oThPageViewer.ImageFit()
                        oThPageViewer.Visible = True
                    Else
                        errMsg = "Image not found!"
                        Return False
                    End If
                End If
            End If

            ' The pane receives this viewer, the current batch, document and page, and the field
            ' list, and then reloads its values from the document. Clearing sLastValidationDone
            ' keeps the previous page's validation state from carrying over.
            oThFieldPane.oThDocumentViewer = Me
            oThFieldPane.oCurrentBatch = oThDocument.BatchParentGet()
            oThFieldPane.oCurrentDocument = oThDocument
            oThFieldPane.oCurrentPage = oThCurrentPage
            oThFieldPane.Fields = oThFieldList
            oThFieldPane.FieldsRefreshValues("")
            oThFieldPane.sLastValidationDone = ""
            oThFieldPane.Dock = DockStyle.Fill

            oThCurrentUIField = Nothing


            ' Both refresh calls read the current document, so they must run after the assignments
            ' above.
            PageNavigationRefresh()


            NoteColorRefresh()

            If oThCurrentPage IsNot Nothing Then
                lblRecognizedPage.Text = oThCurrentPage.PageRecognizedTemplate
            End If
            ' A failure here only leaves errMsg set; it does not fail the load, and the previous
            ' config and template stay in the fields.
            RecoGetConfigAndTemplate(errMsg)

            FieldsShowReadyToIndex(False)

            ' This still runs while bBusy is True, so it returns at its busy check.
            FieldsZoomToIndexZoneOnFocus()

            bPageChanged = True

            Return True
        Catch ex As Exception
            errMsg = String.Format("Document Load failed: {0} Err: {1}", oThDocument.DocumentOrder, ex.Message)

            ShowMsg(errMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 1)
            Return False
        Finally
            ' A current document (even after a failure late in the load) gets a cleared request
            ' message, the default close button, recomputed toolbar buttons and layout. Without
            ' one, the control is disabled and hidden.
            If oThCurrentDocument IsNot Nothing Then
                ShowRequestMsg("", Color.DarkRed)
                ShowEspecialButton("", Color.Red)
                ShowHideButtons()
                ResizeControls()
                Me.Enabled = True
                Me.Visible = True
            Else
                Me.Enabled = False
                Me.Visible = False
            End If

            ' A new document raises DocumentLoaded and then PageLoaded; a page change within the
            ' same document raises only PageLoaded. Failed loads and same-page requests raise
            ' neither.
            If bBeforeExitedFromSamePage = False Then
                If bPageChanged Then
                    If bDocumentChanged Then
                        RaiseEvent DocumentLoaded(oThCurrentDocument)
                        RaiseEvent PageLoaded(oThCurrentPage)
                    Else
                        RaiseEvent PageLoaded(oThCurrentPage)
                    End If
                End If
            End If

            Me.ResumeLayout()

            ' The browser is refreshed after ResumeLayout so it renders at the final panel size.
            If oWebBrowser.Visible Then
                oWebBrowser.Dock = DockStyle.Fill
                oWebBrowser.Refresh()
            End If

            bBusy = False
        End Try
    End Function

    ''' <summary>
    ''' Needs a current document; the click handler checks this and confirms with the user first.
    ''' Only documents after the first can merge. When the batch merges the current order into the
    ''' previous one, the previous order is loaded with the same field list and DocumentMerged is
    ''' raised.
    ''' </summary>
    Public Function DocumentMergeWithPrev(Optional errMsg As String = "") As Boolean

        If oThCurrentDocument.DocumentOrder > 1 Then
            If oThCurrentBatch.DocumentMerge(oThCurrentDocument.DocumentOrder, oThCurrentDocument.DocumentOrder - 1, errMsg) Then
                DocumentLoad(oThCurrentBatch.DocumentGet(oThCurrentDocument.DocumentOrder - 1), oThFieldPane.Fields)
                RaiseEvent DocumentMerged()
                DocumentMergeWithPrev = True
            Else
                ShowMsg(errMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Splits the current document at the current page; the first page cannot be a cut point. Yes
    ''' in the prompt asks the batch to keep the field values in the new part. After a successful
    ''' cut, the document that now follows the current one in the batch is loaded and DocumentCutted
    ''' is raised.
    ''' </summary>
    Public Function DocumentCutFromHere()
        Dim bKeepYN As Boolean
        Dim YesNo As MsgBoxResult

        Try
            If oThCurrentDocument IsNot Nothing AndAlso oThCurrentPage.PageOrder > 1 Then
                YesNo = ShowMsg(MelnoRo.Localizations.ckLocalizations.DocumentViewer_ConfirmCutKeepValues, MsgBoxStyle.YesNo, "Dralanex Software", 0)
                If YesNo = MsgBoxResult.Yes Then
                    bKeepYN = True
                End If
                Dim errMsg As String = ""
                If oThCurrentBatch.DocumentCut(oThCurrentDocument.DocumentOrder, oThCurrentPage.PageOrder, bKeepYN, errMsg) Then
                    DocumentLoad(oThCurrentBatch.DocumentGet(oThCurrentDocument.DocumentOrder + 1), oThFieldPane.Fields)
                    RaiseEvent DocumentCutted()
                End If
            End If
        Catch ex As Exception
            ShowMsg(String.Format("DocumentCutFromHere: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Steps, in order: the cancellable Document_Close script, the unsaved-change check, releasing
    ''' the page image, moving the browser to "blank", clearing the field values, and dropping the
    ''' document reference. With no document open it skips these steps and still clears the pane's
    ''' references, raises DocumentClosed(0) and returns True.
    ''' </summary>
    Public Function DocumentClose(ByRef errMsg As String) As Boolean
        Dim DocOrder As Integer
        Dim bCancel As Boolean
        Try
            If Not oThCurrentDocument Is Nothing Then
                DocOrder = oThCurrentDocument.DocumentOrder

                bCancel = False

                RaiseEvent Document_Close(oThCurrentDocument, bCancel, errMsg)
                If bCancel Then
                    Return False
                End If

                If DocumentCheckChanges(errMsg) = False Then
                    Return False
                End If
                oThPageViewer.ImageClose()

                Try
                    If oWebBrowser.Url IsNot Nothing Then
                        oWebBrowser.Navigate("blank")
                    End If
                Catch ex As Exception

                End Try

                oThFieldPane.FieldsClearValues()

                ' Only the document reference is cleared here; oThCurrentBatch and oThCurrentPage
                ' keep their objects.
                oThCurrentDocument = Nothing
            End If
            oThFieldPane.oCurrentBatch = Nothing
            oThFieldPane.oCurrentDocument = Nothing
            oThFieldPane.oCurrentPage = Nothing

            RaiseEvent DocumentClosed(DocOrder)
            Me.Enabled = False
            Return True

        Catch ex As Exception
            ShowMsg(String.Format("DocumentClose: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the batch to clone the current document by its order and shows the batch's message when
    ''' the clone fails. The viewer is not reloaded afterwards.
    ''' </summary>
    Public Function DocumentClone() As Boolean
        Dim errMsg As String = ""
        Try
            If oThCurrentDocument Is Nothing Then
                Return False
            End If
            If oThCurrentBatch.DocumentClone(oThCurrentDocument.DocumentOrder, errMsg) = False Then
                ShowMsg(errMsg)
            End If
        Catch ex As Exception
            ShowMsg(String.Format("DocumentClone: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Runs before a document or page is left. It first runs template learning, then handles
    ''' changed field values: auto-save flushes silently; otherwise Yes flushes, No continues
    ''' without flushing, and Cancel returns False so the load or close is abandoned. With no
    ''' document it returns True; an exception returns False.
    ''' </summary>
    Public Function DocumentCheckChanges(ByRef errMsg As String) As Boolean
        Dim YesNo As MsgBoxResult

        Try
            If oThCurrentDocument IsNot Nothing Then
                If RecoLearningTemplateOnPageClose(errMsg) = False Then
                    Return False
                End If
                If oThFieldPane.FieldsCheckIfValueChanged() Then
                    If bAutoSaveChanges Then
                        oThFieldPane.FieldsFlush(False)
                    Else
                        YesNo = ShowMsg(ckLocalizations.DocumentViewer_ConfirmFieldValueChange, MsgBoxStyle.YesNoCancel, "Dralanex Software")
                        If YesNo = MsgBoxResult.No Then
                            'pass no quiero guardar
                        ElseIf YesNo = MsgBoxResult.Yes Then
                            oThFieldPane.FieldsFlush(False)
                        ElseIf YesNo = MsgBoxResult.Cancel Then
                            Return False
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ShowMsg(String.Format("DocumentClone: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Writes to the field pane's error label: an empty message shows a blank light-green bar, and
    ''' any other text shows on light pink.
    ''' </summary>
    Public Function ShowRequestMsg(ByVal requestMsg As String, ByVal msgColor As Color) As Boolean
        With oThFieldPane.lblErrorDescription
            If Not .Visible Then
                .Visible = True
            End If
            .TextAlign = ContentAlignment.MiddleCenter
            If requestMsg = "" Then
                .Text = ""
                .BackColor = Color.LightGreen
            Else
                .Text = requestMsg
                .BackColor = Color.LightPink
            End If
        End With
    End Function

    ''' <summary>
    ''' The close button also serves as the special button. Empty text makes it transparent with the
    ''' close tooltip, so a click closes the document. Any text colours it and uses the text as
    ''' tooltip, so a click raises SpecialButtonPressed instead. A Transparent buttonColor would
    ''' therefore still close the document.
    ''' </summary>
    Public Function ShowEspecialButton(ByVal buttonTxt As String, ByVal buttonColor As Color) As Boolean
        btnCloseDoc.Visible = True
        btnSpecialButton.Visible = False
        If buttonTxt = "" Then
            btnCloseDoc.BackColor = Color.Transparent
            btnCloseDoc.ToolTipText = "Cerrar documento"
        Else
            btnCloseDoc.BackColor = buttonColor
            btnCloseDoc.ToolTipText = buttonTxt
        End If
    End Function

    ''' <summary>
    ''' Starts from all toolbar items visible and hides the configured names. It then hides the
    ''' page-editing buttons when there is no page or document, or the document is protected. For
    ''' PDF-backed pages it also hides the zone and alternate-image buttons. On an exception, it
    ''' logs the error, hides the editing set and returns False.
    ''' </summary>
    Public Function ShowHideButtons() As Boolean
        Try
            For Each oItem As ToolStripItem In tsDocumentToolbar.Items
                oItem.Visible = True
                If HideDocumentViewerButtons IsNot Nothing Then
                    For Each sButtonName As String In HideDocumentViewerButtons
                        If oItem.Name = sButtonName Then
                            oItem.Visible = False
                        End If
                    Next
                End If
            Next

            If oThCurrentPage Is Nothing OrElse oThCurrentDocument Is Nothing OrElse oThCurrentDocument.DocumentProtected Then
                btnDocCutFromHere.Visible = False
                btnScan.Visible = False
                btnPageDelete.Visible = False
                btnPageRotate.Visible = False
                btnPageUseAlternateImage.Visible = False
                btnPageZoneClone.Visible = False
                btnPageZoneDelete.Visible = False
                btnPageZoneCrop.Visible = False
                btnDocMergePrevious.Visible = False
                btnDocNotes.Visible = False
            End If

            If oThCurrentPage IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(oThCurrentPage.PagePDFPath) Then
                btnPageZoneClone.Visible = False
                btnPageZoneDelete.Visible = False
                btnPageZoneCrop.Visible = False
                btnPageUseAlternateImage.Visible = False
            End If
            Return True
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1)
            btnDocCutFromHere.Visible = False
            btnScan.Visible = False
            btnPageDelete.Visible = False
            btnPageRotate.Visible = False
            btnPageUseAlternateImage.Visible = False
            btnPageZoneClone.Visible = False
            btnPageZoneDelete.Visible = False
            btnPageZoneCrop.Visible = False
            btnDocMergePrevious.Visible = False
            btnDocNotes.Visible = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes one "VBScript"-tagged button per pass and restarts the scan. Removing an item inside
    ''' For Each would invalidate the enumerator, so the loop repeats until a pass removes nothing.
    ''' </summary>
    Public Function CustomButtonsClear()
        Dim bRemoved As Boolean
        Do
            bRemoved = False
            For Each oButton As ToolStripButton In tsDocumentToolbar.Items.OfType(Of ToolStripButton)()
                If oButton.Tag IsNot Nothing AndAlso Mid(CStr(oButton.Tag), 1, 8) = "VBScript" Then
                    tsDocumentToolbar.Items.Remove(oButton)
                    bRemoved = True
                    Exit For
                End If
            Next
        Loop While bRemoved
    End Function

    ''' <summary>
    ''' Adds the button to the toolbar of the viewer that oThThumbs points to, and tags it
    ''' "VBScript" followed by the index (index 3 gives "VBScript3"). Without oThThumbs the error is
    ''' shown in a message.
    ''' </summary>
    Public Function CustomButtonsAdd(ByVal buttonName As String, ByVal buttonIndex As Integer)
        Try
            Dim oButton As ToolStripButton = oThThumbs.oThDocumentViewer.tsDocumentToolbar.Items.Add(buttonName)
            oButton.Tag = "VBScript" & CStr(buttonIndex)
            oButton.Anchor = AnchorStyles.None
        Catch ex As Exception
            ShowMsg(String.Format("CustomButtonsAdd: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Function

    ''' <summary>
    ''' Items without a tag become "" through CStr and raise nothing. For "VBScript3" the number is
    ''' taken from the ninth character on, giving index 3. A tag with that prefix but no number
    ''' after it would make CInt throw.
    ''' </summary>
    Private Sub tsDocumentToolbar_ItemClicked(t As Object, u As ToolStripItemClickedEventArgs) Handles tsDocumentToolbar.ItemClicked
        If Mid(CStr(u.ClickedItem.Tag), 1, 8) = "VBScript" Then
            RaiseEvent CustomButtonPressed(CStr(u.ClickedItem.Tag), CInt(Mid(CStr(u.ClickedItem.Tag), 9)))
        End If
    End Sub

#End Region

#Region "Document Navigation Methods & Properties"

    ''' <summary>
    ''' Shows "position/total" using the same threshold as navigation. Prev is enabled only if a
    ''' page exists before the current order, and Next only if one exists after it. On page 1, for
    ''' example, the rewind from order 0 finds nothing, so Prev is disabled. Needs a current
    ''' document; errors are swallowed.
    ''' </summary>
    Private Function PageNavigationRefresh()
        Try
            If oThCurrentDocument.PagesCount > 0 Then
                Dim oThPages As New List(Of ThDocumentPage)

                lblCurrentPage.Text = oThCurrentDocument.PagesGetRewindCount(dDeleteBlankPagesBytesPerPixel, oThCurrentPage.PageOrder) & "/" & oThCurrentDocument.PagesCount(dDeleteBlankPagesBytesPerPixel)
                oThPages = oThCurrentDocument.PagesGetRewind(dDeleteBlankPagesBytesPerPixel, oThCurrentPage.PageOrder - 1, 1)

                If oThPages Is Nothing Then
                    btnPagePrev.Enabled = False
                ElseIf oThPages.Count > 0 Then
                    btnPagePrev.Enabled = True
                Else
                    btnPagePrev.Enabled = False
                End If


                oThPages = oThCurrentDocument.PagesGetForward(dDeleteBlankPagesBytesPerPixel, oThCurrentPage.PageOrder + 1, 1)

                If oThPages.Count > 0 Then
                    btnPageNext.Enabled = True
                Else
                    btnPageNext.Enabled = False
                End If


                Dim sClb As String = ""
                Dim sClbKeys As String = ""
                ' Reads the workset setting that lists buttons to hide. Any failure leaves both
                ' strings empty, so the buttons then depend only on the page and document order.
                Try 'No excepciones
                    If oThCurrentBatch IsNot Nothing Then
                        oThCurrentBatch.BatchGetConfig(oThCurrentBatch.WorksetName, "clbVisualCustomizationDocumentButtons", sClbKeys, sClb)
                    End If
                Catch ex As Exception
                End Try
                ' String.Contains is an ordinal, case-sensitive substring test; Option Compare
                ' Text does not apply to it. Cut is also hidden on page 1 and merge on document 1,
                ' where neither operation applies.
                If sClbKeys.Contains("btnDocCutFromHere") OrElse oThCurrentPage.PageOrder = 1 Then
                    btnDocCutFromHere.Visible = False
                Else
                    btnDocCutFromHere.Visible = True
                End If
                If sClbKeys.Contains("btnDocMergePrevious") OrElse oThCurrentDocument.DocumentOrder = 1 Then
                    btnDocMergePrevious.Visible = False
                Else
                    btnDocMergePrevious.Visible = True
                End If

            Else
                btnPageNext.Enabled = False
                btnPagePrev.Enabled = False

                btnDocCutFromHere.Visible = False
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Loads whatever page the document returns when rewinding one page from order 1. With the
    ''' threshold applied, that may be a later order than 1.
    ''' </summary>
    Public Sub PageFirst()
        Try
            If oThCurrentDocument IsNot Nothing Then
                Dim oThPages As New List(Of ThDocumentPage)

                oThPages = oThCurrentDocument.PagesGetRewind(dDeleteBlankPagesBytesPerPixel, 1, 1)
                If oThPages IsNot Nothing AndAlso oThPages.Count > 0 Then
                    DocumentLoad(oThCurrentDocument, oThFieldPane.Fields, oThPages(0).PageOrder)
                End If
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for one page at or before the previous order. The page loaded can be more than one
    ''' order back when pages are skipped for the threshold.
    ''' </summary>
    Public Sub PagePrev()
        Try
            If oThCurrentDocument IsNot Nothing Then
                Dim oThPages As New List(Of ThDocumentPage)

                oThPages = oThCurrentDocument.PagesGetRewind(dDeleteBlankPagesBytesPerPixel, oThCurrentPage.PageOrder - 1, 1)
                If oThPages IsNot Nothing AndAlso oThPages.Count > 0 Then
                    DocumentLoad(oThCurrentDocument, oThFieldPane.Fields, oThPages(0).PageOrder)
                End If
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub

    ''' <summary>
    ''' Same as PagePrev but forward from the next order. With no page found, nothing changes.
    ''' </summary>
    Public Sub PageNext()
        Try
            If oThCurrentDocument IsNot Nothing Then
                Dim oThPages As New List(Of ThDocumentPage)


                oThPages = oThCurrentDocument.PagesGetForward(dDeleteBlankPagesBytesPerPixel, oThCurrentPage.PageOrder + 1, 1)
                If oThPages.Count > 0 Then
                    DocumentLoad(oThCurrentDocument, oThFieldPane.Fields, oThPages(0).PageOrder)
                End If
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub

    ''' <summary>
    ''' When thumbnails are shown in any mode other than ShowDocumentOnDoubleClick, the thumbs
    ''' control shows the last page. Otherwise the viewer rewinds from the document's total page
    ''' count and loads the page found.
    ''' </summary>
    Public Sub PageLast()
        Try
            If oThCurrentDocument IsNot Nothing Then
                If oThThumbs IsNot Nothing AndAlso oThThumbs.ThumbsDocumentView <> ThumbsDocumentView.ShowDocumentOnDoubleClick Then
                    oThThumbs.ShowDoc(oThCurrentDocument.DocumentOrder, True, 1, oThThumbs.oThBatch.DocumentGet(oThCurrentDocument.DocumentOrder).PagesCount)
                Else

                    Dim oThPages As New List(Of ThDocumentPage)

                    oThPages = oThCurrentDocument.PagesGetRewind(dDeleteBlankPagesBytesPerPixel, oThCurrentDocument.PagesAllCount, 1)
                    If oThPages.Count > 0 Then
                        DocumentLoad(oThCurrentDocument, oThFieldPane.Fields, oThPages(0).PageOrder)
                    End If
                End If
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub

#End Region

#Region "Document Image Methods & Properties"

    ''' <summary>
    ''' This and the next fit helpers pass straight to the page viewer and only track errors.
    ''' </summary>
    Public Sub ImageFitToPage()
        Try
            oThPageViewer.ImageFit()
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub

    Public Sub ImageFitRealSize()
        Try
            oThPageViewer.ImageFitRealSize()
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub


    Public Sub ImageFitWidth()
        Try
            oThPageViewer.ImageFitWidth()
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub

    Public Sub ImageFitHeight()
        Try
            oThPageViewer.ImageFitHeight()
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub

    ''' <summary>
    ''' The viewer is hidden while it zooms and shown again in Finally, even when the zoom fails.
    ''' </summary>
    Public Sub ImageZoomToRectangle(ZoomTo As Rectangle)
        Try
            oThPageViewer.Visible = False
            oThPageViewer.ImageZoomToRectangle(ZoomTo)
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        Finally
            oThPageViewer.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Hands the current page to the viewer again and refits it; this runs when a page is added to
    ''' the document or the page reports a change.
    ''' </summary>
    Public Sub ImageRefreshPage()
        Try
            If Not oThCurrentPage Is Nothing Then
                oThPageViewer.ThPage = oThCurrentPage
                oThPageViewer.ImageFit()
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub
#End Region

#Region "Document Recognition Methods & Properties"

#Region "Reco Configuration & Load"
    ''' <summary>
    ''' Loads the config named by the page from TemplatePath + name + ".XML" and picks the template
    ''' by name. It returns True only on success; a missing file or failed parse returns False and
    ''' leaves the previous config and template in place.
    ''' </summary>
    Public Function RecoGetConfigAndTemplate(ByRef errMsg As String) As Boolean
        Try
            If Not oThCurrentPage Is Nothing AndAlso oThCurrentPage.PageRecognizedTemplate <> "" AndAlso TemplatePath <> "" Then
                If File.Exists(TemplatePath + oThCurrentPage.PageRecognizedConfig + ".XML") Then
                    If ImgOpsCreateObjectFromXml(TemplatePath + oThCurrentPage.PageRecognizedConfig + ".XML", oImageRecognitionConfig, errMsg) Then
                        oImageRecognitionTemplate = oImageRecognitionConfig.TemplateGetByName(oThCurrentPage.PageRecognizedTemplate)
                        Return True
                    End If


                End If
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the shared recognition UI for the current page with the template folder, the pane's
    ''' fields and the library.
    ''' </summary>
    Public Sub RecoConfigureRecognition(Optional ByVal RecognitionTemplate As String = "")
        UiCommonRecognizeDoc(oThCurrentPage, TemplatePath, oThFieldPane.Fields, oImageRecognitionLibrary, True)
    End Sub

    ''' <summary>
    ''' Puts the viewer into "OCR_TO_FIELD" selection with the active field's control as target. The
    ''' viewer is enabled first because selection needs it; when the user finishes,
    ''' OCRToFieldCompleted flushes the fields.
    ''' </summary>
    Public Sub OCRExtractToActiveField()
        Dim oObject As Object
        Try
            Dim errMsg As String = ""
            If oThCurrentUIField IsNot Nothing Then
                oThPageViewer.SelectionSetFromString("", Nothing)
                If oThPageViewer.Enabled = False Then
                    oThPageViewer.Enabled = True
                End If
                If oThFieldPane.FieldGetControl(oThCurrentUIField.FieldName, oObject, errMsg) Then
                    oThPageViewer.SelectionStartUserSelection("OCR_TO_FIELD", "eng", "11", "", Nothing, Nothing, oObject)
                End If
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 4)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' On every field value change on a recognized page, this stores the viewer's current position
    ''' as the zoom zone of each matching auto-adjust rule and saves the config. The next focus on
    ''' that field then zooms to where the user was looking. It shares the event with the plain
    ''' relay handler below.
    ''' </summary>
    Private Function RecognizeMemTemplateonFieldChange(ByVal oThField As ThField, sFieldNewValue As String, ByVal FieldUIObj As Object) Handles oThFieldPane.FieldValueChanged
        If oThCurrentPage.PageRecognizedConfig <> "" OrElse oThCurrentPage.PageRecognizedTemplate <> "" Then
            If oImageRecognitionTemplate IsNot Nothing Then
                For Each oThFieldExtractionRules As ThImgRecognitionFieldExtractionRules In oImageRecognitionTemplate.FieldExtractionRules

                    If oThFieldExtractionRules.FieldName = oThField.FieldName AndAlso oThFieldExtractionRules.FieldZoomAutoAdjust Then
                        oThFieldExtractionRules.FieldZoomImage = oThPageViewer.ImageGetCurrentPosition()
                        oImageRecognitionConfig.ConfigSave()
                    End If
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Learns a recognition template from the page being left when it has none yet. Pages outside
    ''' the document's range, or pages that already carry a config or template name, return True
    ''' without learning.
    ''' </summary>
    Private Function RecoLearningTemplateOnPageClose(ByVal errMsg As String) As Boolean
        Dim oThTemplateRef As ThImgRecognitionTemplate = Nothing
        Dim oFieldValues As String

        Try
            If oThCurrentDocument Is Nothing Then
                Return True
            End If

            If oThCurrentPage Is Nothing Then
                Return True
            End If

            If oThCurrentDocument.Pages.Count < oThCurrentPage.PageOrder Then
                Return True
            End If

            If oThCurrentPage.PageRecognizedTemplate <> "" OrElse oThCurrentPage.PageRecognizedConfig <> "" Then
                Return True
            End If


            If oThCurrentPage.PageRecognizedTemplate <> "" Then
                Return True
            End If

            '------------------------------------------------------------------
            '----- Memory Template Recognition ----------------------------------
            '1) Analizamos que si alguna de las configuraciones es memory learning & autoreco
            '2) Analizamos si el indice el similar al que ya tenemos para acelerar el acceso
            '3) Si no es similar debemos reconocer el documento contra todas las configuraciones de memory learning disponibles
            '4) Si en algun momento la aplicación tuvo configuraciones de memory learning en ese caso aprenderá del documento actual

            For Each oConfig As ThImgRecognitionConfig In oImageRecognitionLibrary
                Dim bAlreadyExistsTemplate As Boolean
                If oConfig.AutoGenarateTemplates Then
                    ' Builds a pattern such as "[Invoice][Date]" from the auto fields and lets the
                    ' document replace the placeholders with the page's values. Learning goes on
                    ' only when the result contains no "[" or no ">", and is not empty.
                    oFieldValues = ""
                    For Each fldVal As ThFieldValue In oConfig.AutoFields
                        oFieldValues &= "[" + fldVal.FieldName + "]"
                    Next
                    oFieldValues = oThCurrentDocument.FieldDecipherString(oFieldValues, oThCurrentPage.PageOrder)
                    If InStr(oFieldValues, "[") = 0 OrElse InStr(oFieldValues, ">") = 0 Then
                        If oFieldValues <> "" Then
                            For Each oImgRecoTemplate As ThImgRecognitionTemplate In oConfig.TemplateList
                                ' A template matches when every rule has a fixed value and every
                                ' FIXVALUE rule equals the document's current value, compared
                                ' without case. A template with no rules therefore counts as a
                                ' match.
                                bAlreadyExistsTemplate = True
                                For Each oThImgRecognitionFieldExtractionRules As ThImgRecognitionFieldExtractionRules In oImgRecoTemplate.FieldExtractionRules
                                    If oThImgRecognitionFieldExtractionRules.FieldFixValue Is Nothing Then
                                        bAlreadyExistsTemplate = False
                                    ElseIf oThImgRecognitionFieldExtractionRules.FieldExtractionType = "FIXVALUE" AndAlso
                                        oThImgRecognitionFieldExtractionRules.FieldFixValue <> oThCurrentDocument.FieldGetValue(oThImgRecognitionFieldExtractionRules.FieldName, oThCurrentPage.PageOrder) Then
                                        bAlreadyExistsTemplate = False
                                    End If
                                Next
                                If bAlreadyExistsTemplate Then
                                    Dim sRecoErrMsg As String = ""
                                    Dim oNewPageImg As Bitmap = Nothing
                                    ' When the matching template recognizes the page, the page is
                                    ' tagged with it and nothing new is learned.
                                    If oThCurrentPage.RecognizePageWithTemplate(oImgRecoTemplate, sRecoErrMsg, oNewPageImg, "") Then
                                        oThCurrentPage.PageRecognizedConfig = oConfig.ConfigName
                                        oThCurrentPage.PageRecognizedTemplate = oImgRecoTemplate.TemplateName
                                        Return True
                                    Else
                                        Dim oImageRecognitionConfigFlt As ThImgRecognitionConfig = Nothing
                                        Dim oImageRecognitionTemplateFlt As ThImgRecognitionTemplate = Nothing
                                        oNewPageImg = Nothing
                                        ' When a different template in the library recognizes the
                                        ' page, the conflict is reported and the page is left as
                                        ' it is.
                                        If oThCurrentPage.RecognizePageWithLibrary(oImageRecognitionLibrary, "", oImageRecognitionConfigFlt, oImageRecognitionTemplateFlt, sRecoErrMsg, False, oNewPageImg, "") Then
                                            ShowMsg("Incompatibilidad de Templates de reconocimiento! " + vbCrLf + vbCrLf +
                                                    "El documento actual es reconocido como: " & oImageRecognitionConfigFlt.ConfigName & "-" + oImageRecognitionTemplateFlt.TemplateName + vbCrLf +
                                                    "Y por templates automáticos debería asginarse al template: " & oConfig.ConfigName & "-" + oImgRecoTemplate.TemplateName)
                                            Return True
                                        Else


                                            ' Yes stops checking this config's templates and
                                            ' learns a new one. Cancel returns False, so
                                            ' DocumentCheckChanges aborts the load or close. No
                                            ' leaves without learning.
                                            Select Case ShowMsg(ckLocalizations.RecognitionTemplates_LearningTemplateExist + vbCrLf +
                                                                "Config: " & oConfig.ConfigName & vbCrLf +
                                                                "Template: " & oImgRecoTemplate.TemplateName & vbCrLf +
                                                                "Template Value: " & oFieldValues & vbCrLf + vbCrLf +
                                                                ckLocalizations.RecognitionTemplates_Learning, MsgBoxStyle.YesNoCancel)
                                                Case MsgBoxResult.Yes
                                                    Exit For
                                                Case MsgBoxResult.Cancel
                                                    Return False
                                                Case MsgBoxResult.No
                                                    Return True
                                            End Select
                                        End If
                                    End If
                                End If
                            Next

                            ' Creates the template from the page image or PDF. For each auto field
                            ' it adds a FIXVALUE rule holding the current value and the viewer's
                            ' current position as zoom zone, then tags the page, makes the new
                            ' template current and saves the config.
                            If oConfig.TemplateAddFromImage2(oFieldValues, True, oThCurrentPage.PagePath, oThCurrentPage.PagePDFPath, Nothing, oThTemplateRef, errMsg) Then
                                'All autofields clued in the template
                                For Each oField As ThFieldValue In oConfig.AutoFields
                                    'Adds Fix Extraction Rules
                                    oConfig.AddFieldExtractionRules(oThTemplateRef.TemplateName,
                                                                    oField.FieldName,
                                                                    "FIXVALUE",
                                                                    oThCurrentDocument.FieldGetValue(oField.FieldName, oThCurrentPage.PageOrder),
                                                                    "", Nothing, Nothing, "", "", "", "",
                                                                    oThPageViewer.ImageGetCurrentPosition(), True, 0,
                                                                    "", "", "", "", "", "")
                                Next
                                oThCurrentPage.PageRecognizedConfig = oConfig.ConfigName
                                oThCurrentPage.PageRecognizedTemplate = oThTemplateRef.TemplateName
                                oImageRecognitionConfig = oConfig
                                oImageRecognitionTemplate = oThTemplateRef
                                lblRecognizedPage.Text = oThCurrentPage.PageRecognizedTemplate
                                oConfig.ConfigSave()
                            End If


                        End If
                    End If
                End If
            Next
            ' The remaining configs are still processed after one has learned a template. An
            ' exception shows a message and returns False, which blocks leaving the page.
            Return True
        Catch ex As Exception
            ShowMsg(String.Format("RecoLearningTemplateOnPageClose: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Re-applies the layout so a changed pane view takes effect; it returns Nothing.
    ''' </summary>
    Public Function FieldsPaneShowHide()
        ResizeControls()
        Return Nothing
    End Function

    ''' <summary>
    ''' Moves focus to the next field only when the control is visible and forceAnyway is True; with
    ''' False it does nothing.
    ''' </summary>
    Public Function FieldsShowReadyToIndex(Optional ByVal forceAnyway As Boolean = False)
        If Visible Then
            If forceAnyway Then
                oThFieldPane.FieldsFocusOnNextField()
            End If

        End If
    End Function

    'Coloca el campo actualmente con el foco en el thCurrentUIField
    Private Sub oThFieldPane_GotFocusPrev(ByVal oThField As ThField, ByVal FieldNewValue As String, ByVal FieldUIObj As Object) Handles oThFieldPane.FieldGotFocus
        ' Takes the ThField from the focused control's Tag through late binding. It replaces the
        ' current field only when none is stored or the name differs, and ignores any error, such
        ' as a Tag that is not a field.
        Try
            If oThCurrentUIField Is Nothing Then
                oThCurrentUIField = FieldUIObj.TAG
            ElseIf oThCurrentUIField.FieldName <> FieldUIObj.tag.FieldName Then
                oThCurrentUIField = FieldUIObj.tag
            End If
        Catch ex As Exception
        End Try
    End Sub

    'Alerta el foco sobre un campo que está en la lista de campos para resaltar
    Public Function FieldsZoomToIndexZoneOnFocus(Optional ByRef errMsg As String = "") As Boolean
        Dim bSetZoom As Boolean
        Dim oZoomTo As Rectangle
        Dim oImageRecoFieldExtractionRules As ThImgRecognitionFieldExtractionRules
        Try
            ' Needs a page and a current field, and does nothing during DocumentLoad.
            If oThCurrentPage Is Nothing Then
                Return False
            End If
            If oThCurrentUIField Is Nothing Then
                Return False
            End If
            If bBusy Then
                Return False
            End If
            ' Uses the zone of the first template rule with the field's name. The search stops at
            ' that rule even when its zoom zone is empty.
            If oImageRecognitionTemplate IsNot Nothing AndAlso oThCurrentPage.PageRecognizedTemplate <> "" Then
                For Each oImageRecoFieldExtractionRules In oImageRecognitionTemplate.FieldExtractionRules
                    If oImageRecoFieldExtractionRules.FieldName = oThCurrentUIField.FieldName Then
                        If oImageRecoFieldExtractionRules.FieldZoomImage <> "" Then
                            oZoomTo = oThCurrentPage.ImageZoneDecipherCoordinates(oImageRecoFieldExtractionRules.FieldZoomImage)
                            bSetZoom = True
                        End If

                        Exit For
                    End If

                Next
            End If
            ' A non-empty field configuration zone replaces any template zone: a rule zone X with
            ' FieldConfig Y zooms to Y.
            If oThCurrentUIField.FieldConfig <> "" Then
                oZoomTo = oThCurrentPage.ImageZoneDecipherCoordinates(oThCurrentUIField.FieldConfig)
                bSetZoom = True
            End If
            If bSetZoom Then
                ImageZoomToRectangle(oZoomTo)
                Return True
            Else
                ' With no zone the result stays False, and the field is handed to the viewer for
                ' OCR instead of zooming.
                oThPageViewer.oFieldOCR = Me.oThCurrentUIField
            End If
        Catch ex As Exception
            Functions.ckConfig.TrackEx(ex, 1)
        End Try

    End Function

#Region "Field Management"

    ''' <summary>
    ''' Reads the value through the field pane into FieldValue by reference; errMsg receives the
    ''' pane's message.
    ''' </summary>
    Public Function FieldGetValue(ByVal FieldName As String, ByRef FieldValue As String, Optional ByRef errMsg As String = "") As String

        If oThFieldPane.FieldGetValue(FieldName, FieldValue, errMsg) Then
            FieldGetValue = True
        End If

    End Function

    Public Function FieldSetValue(ByVal FieldName As String, ByVal FieldValue As String, Optional Force As Boolean = False, Optional ByRef errMsg As String = "") As Boolean

        ' Force is passed to the pane unchanged, along with the error message.
        If oThFieldPane.FieldSetValue(FieldName, FieldValue, Force, errMsg) Then
            FieldSetValue = True
        End If

    End Function

    Public Function FieldSetEnabled(ByVal FieldName As String, ByVal bEnabled As Boolean) As Boolean
        Return oThFieldPane.FieldSetEnabled(FieldName, bEnabled)
    End Function

    Public Function FieldSetVisible(ByVal FieldName As String, ByVal bVisible As Boolean) As Boolean
        ' Always passes True as the pane's third argument.
        Return oThFieldPane.FieldSetVisible(FieldName, bVisible, True)
    End Function

    Public Sub FieldSetFocus(ByVal FieldName As String)
        oThFieldPane.FieldsFocusOnField(FieldName)

    End Sub

#End Region

#Region "Ui Events Handlers"
    ''' <summary>
    ''' Key releases on the control itself are relayed with no field attached.
    ''' </summary>
    Private Sub DocumentViewer_KeyUp(ByVal t As Object, ByVal u As KeyEventArgs) Handles MyBase.KeyUp
        RaiseEvent FieldKeyUp(Nothing, Nothing, u)
    End Sub

    ''' <summary>
    ''' A transparent close button closes the document and shows the error on failure; a coloured
    ''' one raises SpecialButtonPressed. Exceptions are ignored.
    ''' </summary>
    Private Sub SpecialButtonClick(t As Object, u As EventArgs) Handles btnCloseDoc.Click

        Try
            If btnCloseDoc.BackColor = Color.Transparent Then
                Dim errMsg As String = ""
                If DocumentClose(errMsg) = False Then
                    ShowMsg(errMsg, MsgBoxStyle.OkCancel, "Dralanex Software")
                End If
            Else
                RaiseEvent SpecialButtonPressed()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub FieldsPaneShowHide(t As Object, u As EventArgs)
        FieldsPaneShowHide()
    End Sub


    ''' <summary>
    ''' The control is disabled while the page is recognized again; Exit Sub still reaches the
    ''' Finally, which refreshes the fields and re-enables it.
    ''' </summary>
    Private Sub ConfigExtractionStart(t As Object, u As EventArgs) Handles btn_ConfigExtractionStart.Click
        Try
            Me.Enabled = False

            Dim errMsg As String
            Dim oPage As ThDocumentPage

            errMsg = ""

            oPage = oThCurrentPage

            If oPage Is Nothing Then
                Exit Sub
            End If

            ' Field values are flushed before recognition so it works on the latest values.
            oThFieldPane.FieldsFlush(True)

            If oPage.PageRecognizedTemplate <> "" Then
                ' Clearing the template name makes RecognizeStage treat the page as not yet
                ' recognized.
                oPage.PageRecognizedTemplate = ""
            End If

            'Asume que la página se desconoce actualmente
            If oPage.RecognizeStage("", "", errMsg) Then
                lblRecognizedPage.Text = oPage.PageRecognizedTemplate
            Else
                If errMsg <> "" Then
                    ShowMsg("DocumentViewer.Recognize(2): " + errMsg, MsgBoxStyle.OkCancel, "Dralanex Software")
                End If
                ' On failure the label shows the remaining template name with "*" appended.
                lblRecognizedPage.Text = oPage.PageRecognizedTemplate & "*"

            End If
        Catch ex As Exception
            TrackLog(String.Format("ckDocViewer.ConfigExtractionStart: {0}", ex.Message), 1)
        Finally
            oThFieldPane.FieldsRefreshValues("")
            Me.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' After the recognition UI closes, the library is reloaded from TemplatePath so learning and
    ''' conflict checks see configs edited there.
    ''' </summary>
    Private Sub ConfigExtractionStrategy(t As Object, u As EventArgs) Handles btn_ConfigExtractionStrategy.Click
        Try
            Me.Enabled = False
            RecoConfigureRecognition("")
            Dim errMsg As String = ""
            'Graba cambios realizados por el processScript
            oThFieldPane.FieldsFlush(True)
            ThGdip.RecoLoadLibraryFromPath(TemplatePath, oImageRecognitionLibrary, errMsg)

            oThFieldPane.FieldsRefreshValues("")
        Catch ex As Exception
            TrackLog(String.Format("ConfigExtractionStrategy: {0}", ex.Message), 1)
        Finally
            Me.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Clicking the template label opens the recognition configuration.
    ''' </summary>
    Private Sub lblRecognizedPage_Click(t As Object, u As EventArgs) Handles lblRecognizedPage.Click
        RecoConfigureRecognition(lblRecognizedPage.Text)
    End Sub

    Private Sub oThFieldsPane_FieldValueChanged(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object) Handles oThFieldPane.FieldValueChanged
        RaiseEvent FieldValueChanged(oThField, sFieldNewValue, FieldUIObj)
    End Sub

    ''' <summary>
    ''' Validation failures from the pane appear as a pink request message.
    ''' </summary>
    Private Sub oThFieldPane_InvalidValueDetected(oThField As ThField, sInvalidValue As String, sErrorMsg As String) Handles oThFieldPane.FieldInvalidValueDetected
        ShowRequestMsg(sErrorMsg, Color.DarkRed)
    End Sub

    Private Sub oThFieldPane_KeyUp(oThField As ThField, FieldUIObj As Object, e As KeyEventArgs) Handles oThFieldPane.FieldKeyUp
        RaiseEvent FieldKeyUp(oThField, FieldUIObj, e)
    End Sub

    ''' <summary>
    ''' Assigning the property also zooms to the field's zone before FieldGotFocus is raised.
    ''' </summary>
    Private Sub oThFieldPane_GotFocus(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object) Handles oThFieldPane.FieldGotFocus
        Try
            oThCurrentUIField = oThField
            RaiseEvent FieldGotFocus(oThField, sFieldNewValue, FieldUIObj)
        Catch ex As Exception
            TrackLog(String.Format("ckDocViewer.FieldPane_GotFocus: {0}", ex.Message), 1)
        End Try
    End Sub

    Private Sub oThFieldPane_LostFocus(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object) Handles oThFieldPane.FieldLostFocus
        RaiseEvent FieldLostFocus(oThField, sFieldNewValue, FieldUIObj)
    End Sub

    Private Sub SpecialButton_Click(t As Object, u As EventArgs) Handles btnSpecialButton.Click
        RaiseEvent SpecialButtonPressed()
    End Sub

    ''' <summary>
    ''' Merges only on Yes; No and Cancel both leave the document as it is.
    ''' </summary>
    Private Sub MergeWithPrev_click(t As Object, u As EventArgs) Handles btnDocMergePrevious.Click
        If oThCurrentDocument IsNot Nothing AndAlso ShowMsg(MelnoRo.Localizations.ckLocalizations.DocumentViewer_ConfirmMerge, MsgBoxStyle.YesNoCancel, "Dralanex Software") = MsgBoxResult.Yes Then
            DocumentMergeWithPrev()
        End If
    End Sub

    Private Sub CutFromHere_Click(t As Object, u As EventArgs) Handles btnDocCutFromHere.Click
        DocumentCutFromHere()
    End Sub

    ''' <summary>
    ''' The field pane is created in code after InitializeComponent and added to panel 2. Assigning
    ''' the WithEvents field connects its handlers.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        oThFieldPane = New ThFieldPane
        scDocumentViewerSplitter.Panel2.Controls.Add(oThFieldPane)
        Me.oThFieldPane.BackColor = Color.FromArgb(224, 224, 224)
        Me.oThFieldPane.Name = "oThFieldPane"
    End Sub

    Private Sub PagePrev_click(t As Object, u As EventArgs) Handles btnPagePrev.Click
        PagePrev()
    End Sub

    Private Sub PageNext_click(t As Object, u As EventArgs) Handles btnPageNext.Click
        PageNext()
    End Sub

    Private Sub ImageFitToPage_click(t As Object, u As EventArgs) Handles btnImageFitToPage.Click
        ImageFitToPage()
    End Sub

    Private Sub ImageFitRealSize_click(t As Object, u As EventArgs) Handles btnImageFitToOriginalSize.Click
        ImageFitRealSize()
    End Sub

    Private Sub OCRExtractToActiveField_click(t As Object, u As EventArgs) Handles btnOCRExtractField.Click
        OCRExtractToActiveField()
    End Sub

    Private Sub btnOCRExtractField_Click(t As Object, u As EventArgs)
        OCRExtractToActiveField()
    End Sub

    Private Sub ImageZoomIn_Click(t As Object, u As EventArgs) Handles btnImageZoomIn.Click
        oThPageViewer.ImageZoomIn()
    End Sub

    Private Sub ImageZoomOut_Click(t As Object, u As EventArgs) Handles btnImageZoomOut.Click
        oThPageViewer.ImageZoomOut()
    End Sub

    Private Sub ImageShowInBrowser_Click(t As Object, u As EventArgs)
        ImageShowInBrowser()
    End Sub

    ''' <summary>
    ''' Key releases on the pane itself, outside a field, are relayed with no field attached.
    ''' </summary>
    Private Sub oThFieldPane_KeyUp(t As Object, u As KeyEventArgs) Handles oThFieldPane.KeyUp

        RaiseEvent FieldKeyUp(Nothing, Nothing, u)

    End Sub

    Private Sub oThPageViewer_onKeyUp(ByVal t As Object, ByVal u As KeyEventArgs) Handles oThPageViewer.KeyUp
        RaiseEvent FieldKeyUp(Nothing, Nothing, u)
    End Sub

    ''' <summary>
    ''' Updates the view button image, then sets the property, which applies the layout and raises
    ''' the view event.
    ''' </summary>
    Private Sub FieldPaneHide_Click(t As Object, u As EventArgs) Handles btnFieldHide.Click
        Try
            btnFieldPaneView.Image = My.Resources.Resources.botonViewNone
            DocumentViewerFieldPaneView = ThDocumentViewerFieldPaneView.NoFieldPanel
        Catch ex As Exception
            TrackLog("FieldPaneHide: " + ex.Message, 1)
        End Try
    End Sub

    Private Sub FieldBottomClick(t As Object, u As EventArgs) Handles btnFieldDown.Click
        Try
            btnFieldPaneView.Image = My.Resources.Resources.botonViewTopBottom
            DocumentViewerFieldPaneView = ThDocumentViewerFieldPaneView.FieldPanelDown
        Catch ex As Exception
            TrackLog(String.Format("FieldPaneHide: {0}", ex.Message), 1)
        End Try
    End Sub

    Private Sub FieldRightClick(t As Object, u As EventArgs) Handles btnFieldRight.Click
        Try
            btnFieldPaneView.Image = My.Resources.Resources.botonViewRightLeft
            DocumentViewerFieldPaneView = ThDocumentViewerFieldPaneView.FieldPanelRight
        Catch ex As Exception
            TrackLog(String.Format("FieldRightClick: {0}", ex.Message), 1)
        End Try
    End Sub


#End Region

#Region "Ui Events Management"

    ''' <summary>
    ''' Turns the pixel position of a user drag into a fraction: SplitX 560 on a width of 800 gives
    ''' 0.7. Drags are ignored on tiny or hidden controls and during ResizeControls, so layout set
    ''' in code is not fed back.
    ''' </summary>
    Private Sub scDocumentViewerSplitter_SplitterMoved(t As Object, E As SplitterEventArgs) Handles scDocumentViewerSplitter.SplitterMoved
        If Me.Height > 10 AndAlso Me.Width > 10 AndAlso Me.Visible AndAlso bResizingControls = False Then
            Select Case _DocumentViewerFieldPaneView
                Case ThDocumentViewerFieldPaneView.FieldPanelRight,
                         ThDocumentViewerFieldPaneView.FieldPanelLeft
                    DocumentViewerSplitterDistance = E.SplitX / Me.Width
                Case ThDocumentViewerFieldPaneView.FieldPanelUp,
                         ThDocumentViewerFieldPaneView.FieldPanelDown
                    DocumentViewerSplitterDistance = E.SplitY / Me.Height

            End Select

        End If
    End Sub

    ''' <summary>
    ''' ResizeControls skips layout while the control is hidden, so it runs again once the control
    ''' becomes visible.
    ''' </summary>
    Private Sub ThDocumentViewer_VisibleChanged(t As Object, e As EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible Then
            ResizeControls()
            FieldsShowReadyToIndex(False)
        End If
    End Sub

    Public Function KeyPressFocusFieldCheck() As Boolean
        Return oThFieldPane.FieldsFocusCheck(Nothing)
    End Function

    ''' <summary>
    ''' The only page of a document cannot be deleted on its own, so the whole document is removed
    ''' through the thumbs. Otherwise the page is deleted and the same order is reloaded: deleting
    ''' page 2 of 3 shows the old page 3, and deleting page 3 of 3 is clamped by DocumentLoad to
    ''' page 2.
    ''' </summary>
    Private Sub DeletePage_Click(t As Object, u As EventArgs) Handles btnPageDelete.Click
        Try
            If oThCurrentDocument IsNot Nothing AndAlso
             oThCurrentPage IsNot Nothing Then
                Dim ThisPageNo As Integer
                Dim errMsg As String = ""

                If oThCurrentDocument.PagesCount = 1 Then
                    oThThumbs.DocumentDelete(errMsg)
                    Exit Sub
                End If

                ThisPageNo = oThCurrentPage.PageOrder
                errMsg = ""

                If oThCurrentDocument.PageDeleteRefObj(oThCurrentPage, errMsg) = False Then
                    ShowMsg(errMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 1)
                    Exit Sub
                End If

                DocumentLoad(oThCurrentDocument, oThFieldPane.Fields, ThisPageNo)

                RaiseEvent PageDeleted(ThisPageNo)
            End If
        Catch ex As Exception
            ShowMsg(String.Format("Delete Page: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Sub

    Private Sub KeepPage_Click(t As Object, u As EventArgs)
        Try
            If oThCurrentDocument IsNot Nothing AndAlso
             oThCurrentPage IsNot Nothing Then

                oThCurrentPage.PageMakeVisible()

                oThThumbs.ShowDoc(oThThumbs.CurrentDocument, True, oThThumbs.FrameGetFirstPageOrder, 0)

            End If
        Catch ex As Exception
            ShowMsg(String.Format("Keep Page: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Rotates by 90 degrees; PageRotated is raised whatever PageRotate wrote to errMsg.
    ''' </summary>
    Private Sub RotatePage_Click(t As Object, u As EventArgs) Handles btnPageRotate.Click
        If oThCurrentDocument IsNot Nothing AndAlso oThCurrentPage IsNot Nothing Then
            Dim errMsg As String = ""
            oThCurrentPage.PageRotate(90, errMsg)
            RaiseEvent PageRotated(oThCurrentPage)
        End If
    End Sub

    ''' <summary>
    ''' Re-runs the layout only when the toolbar's height changes, since the splitter's top depends
    ''' on it.
    ''' </summary>
    Private Sub ckDocumentToolbarInvalidated(t As Object, u As EventArgs) Handles tsDocumentToolbar.SizeChanged
        If iMainToolbarHeight <> tsDocumentToolbar.Height Then
            iMainToolbarHeight = tsDocumentToolbar.Height
            ResizeControls()
        End If
    End Sub

    Private Sub btnPageZoneClone_Click(t As Object, u As EventArgs) Handles btnPageZoneClone.Click
        ImageCloneZone()
    End Sub

    Private Sub btnPageZoneCrop_Click(t As Object, u As EventArgs) Handles btnPageZoneCrop.Click
        ImageCropZone()
    End Sub

    Private Sub btnPageZoneDelete_Click(t As Object, u As EventArgs) Handles btnPageZoneDelete.Click
        ImageDeleteZone()
    End Sub

    ''' <summary>
    ''' Switches the current page to its alternate image; it needs a current page.
    ''' </summary>
    Private Sub btnDualViewSwitch_Click(t As Object, u As EventArgs) Handles btnPageUseAlternateImage.Click
        oThCurrentPage.DualStreamPageSwitch()
    End Sub
#End Region

#Region "Object Events"

    ''' <summary>
    ''' A new page changes the page counter and the prev/next buttons, so both the navigation and
    ''' the image are refreshed.
    ''' </summary>
    Private Sub oThCurrentDocument_PageAdded(t As Integer) Handles oThCurrentDocument.PageAdded
        PageNavigationRefresh()
        ImageRefreshPage()
    End Sub

    Private Sub oThCurrentPage_PageChanged(t As Integer) Handles oThCurrentPage.PageChanged
        ImageRefreshPage()
    End Sub

    ''' <summary>
    ''' When batch events are active, the new page's document is loaded at the new page's order,
    ''' with the field list from the batch's release instructions. A load already in progress
    ''' rejects it as busy.
    ''' </summary>
    Private Sub oThCurrentBatch_PageAdded(oPageImage As Bitmap, iDocumentOrder As Integer, iPageOrder As Integer, oThNewPage As ThDocumentPage) Handles oThCurrentBatch.PageAdded
        If bActivateBatchEvents Then
            DocumentLoad(oThNewPage.DocumentParentGet, oThNewPage.DocumentParentGet.BatchParentGet.oThBatchReleaseInstructions.FieldsList, oThNewPage.PageOrder)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Opens the notes dialog modally, disposes it, and then recolours the notes button to reflect
    ''' any added notes.
    ''' </summary>
    Private Sub ShowNotes(t As Object, u As EventArgs) Handles btnDocNotes.Click
        Dim frm As frmDocumentNote
        frm = New frmDocumentNote(oThCurrentDocument)
        frm.ShowDialog(Me)
        frm.Dispose()
        NoteColorRefresh()

    End Sub

    ''' <summary>
    ''' Needs a current document: with notes the button turns orange-red and shows the count,
    ''' otherwise it is transparent.
    ''' </summary>
    Public Function NoteColorRefresh()
        If oThCurrentDocument.Notes.Count > 0 Then
            btnDocNotes.BackColor = Color.OrangeRed
            btnDocNotes.ToolTipText = oThCurrentDocument.Notes.Count.ToString & " Notas"
        Else
            btnDocNotes.BackColor = Color.Transparent
            btnDocNotes.ToolTipText = "Documento sin notas"
        End If

        Return Nothing
    End Function

    Private Sub CloneDocument_Click(t As Object, u As EventArgs) Handles btnDocClone.Click
        DocumentClone()
    End Sub

    Private Sub btnScanNext_Click(t As Object, u As EventArgs)
        Try
            If oThCurrentDocument Is Nothing OrElse oThCurrentPage Is Nothing Then
                Exit Sub
            End If
            Call CObj(ParentForm).Scanning_Start("Append")
        Catch ex As Exception
            ShowMsg(String.Format("Page Append: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Calls Scanning_Start on the parent form through late binding. A parent without that method
    ''' throws, and the error is shown as a message.
    ''' </summary>
    Private Sub btnScanRescan_Click(t As Object, u As EventArgs) Handles btnScanReplace.Click
        Try
            If oThCurrentDocument Is Nothing OrElse oThCurrentPage Is Nothing Then
                Exit Sub
            End If
            Call CObj(ParentForm).Scanning_Start("Rescan")
        Catch ex As Exception
            ShowMsg(String.Format("Page Rescan: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Sub
    ''' <summary>
    ''' Starts an append scan on the parent form, with the same late-bound call and error handling
    ''' as rescan.
    ''' </summary>
    Private Sub btnScanAdd_Click(t As Object, u As EventArgs) Handles btnScanInsert.Click
        Try
            If oThCurrentDocument Is Nothing OrElse oThCurrentPage Is Nothing Then
                Exit Sub
            End If
            Call CObj(ParentForm).Scanning_Start("Append")
        Catch ex As Exception
            ShowMsg(String.Format("Page Scan Append: {0}", ex.Message), MsgBoxStyle.OkCancel, "Dralanex Software", 1)
        End Try
    End Sub

    ''' <summary>
    ''' When OCR has filled a field, the pane's values are flushed.
    ''' </summary>
    Private Sub FieldsValidateAndFlush() Handles oThPageViewer.OCRToFieldCompleted
        oThFieldPane.FieldsFlush(True)
    End Sub

    ''' <summary>
    ''' Replaces the web browser with a fresh one docked into panel 1 and brings it to the front.
    ''' The existing browser must not be Nothing, since it is disposed first.
    ''' </summary>
    Public Function PDFWebBrowserCreate()

        oWebBrowser.Dispose()

        oWebBrowser = New WebBrowser
        scDocumentViewerSplitter.Panel1.Controls.Add(oWebBrowser)

        oWebBrowser.Dock = DockStyle.Fill

        oWebBrowser.Refresh()
        oWebBrowser.BringToFront()
    End Function

    Private Sub ThDocumentViewer_Resize(t As Object, u As EventArgs) Handles Me.Resize
        ResizeControls()
    End Sub

    ''' <summary>
    ''' Logs under this control's name; the same level is passed for both level arguments.
    ''' </summary>
    Public Function TrackLog(ByVal msg As String, ByVal logLvl As Integer)
        ThGdip.DralanexTrackLog("DRALANEX", "ckDocViewer", logLvl, logLvl, msg)
    End Function

    ''' <summary>
    ''' Shows the message owned by the parent form, logs it at the given level, and returns the
    ''' user's choice.
    ''' </summary>
    Public Function ShowMsg(ByVal msg As String, Optional ByVal button As MsgBoxStyle = MsgBoxStyle.OkCancel, Optional ByVal title As String = "Dralanex Software", Optional ByVal logLvl As Integer = 0) As MsgBoxResult
        Return Functions.ckConfig.UiShowMsg(ParentForm, "ckDocViewer", msg, button, title, logLvl)
    End Function

    Private Sub btnPageFirst_click(t As Object, u As EventArgs) Handles btnPageFirst.Click
        PageFirst()
    End Sub

    Private Sub btnPageLast_click(t As Object, u As EventArgs) Handles btnPageLast.Click
        PageLast()
    End Sub
End Class
