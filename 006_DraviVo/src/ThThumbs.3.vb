' Drives a thumbnail control for a batch of documents that sits beside a document viewer. Setting
' BatchName closes the viewer and saves the outgoing batch. It then starts a new ThBatch and
' selects its first document through CurrentDocument, which either reuses or closes the viewer,
' shows the chosen document and raises CurrentDocumentChanged. VisualCustomization styles the
' thumbs toolbar, its context menu and the viewer toolbar, and RefreshToolbars lists their button
' names. The Resize handler lays out the split container from ThumbsDocumentView and
' ThumbsSplitterDistance (a fraction of width or height), and SplitterContainerMoved stores that
' fraction back, with the shared bResizingControls flag keeping the two from feeding each other.
Option Compare Text

Imports System.Drawing.Imaging
Imports DraviVo.ThImgOps
Imports System.IO
Imports System.Windows.Forms
Imports Functions.ckConfig
Imports DraviVo.ThImgOps.ThGdip


Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl

#Region "Dravivo Properties"

    ''' <summary>
    ''' Nothing happens unless WorkingPath and WorkSet are both non-empty and the new name differs
    ''' from the current one. Option Compare Text makes that comparison case-insensitive, so a name
    ''' that differs only in case is ignored.
    ''' </summary>
    Public Property BatchName() As String
        Get
            Return _BatchName
        End Get
        Set(ByVal Value As String)

            Dim sErrMsg As String = ""

            If Me.WorkingPath <> "" AndAlso Me.WorkSet <> "" Then
                If _BatchName <> Value Then
                    ' A failed close is only reported, and the batch switch carries on.
                    If Me.oThDocumentViewer.DocumentClose(sErrMsg) Then
                    Else
                        ShowMsg("ThThumbs.Failed closing documentViewer: " & sErrMsg, MessageBoxIcon.Information, "Dralanex Software", 0)
                    End If
                    If Not Me.oThBatch Is Nothing Then
                        ' The outgoing batch is saved only if its BatchDefinition.xml already
                        ' exists. The file name is appended directly to the batch's WorkingPath.
                        If System.IO.File.Exists(Me.oThBatch.WorkingPath & "BatchDefinition.xml") Then Me.oThBatch.BatchSave(True)
                    End If
                    ' Maximized and validate-all state are cleared so that PrepareControlUi does
                    ' not keep taking its maximized branch for the new batch.
                    bIsValidatingAllBatch = False
                    bShowDocumentMaximized = False
                    FramePrepare(False)
                    ' _BatchName is set before CurrentDocument is assigned because the
                    ' CurrentDocument setter resets to no document whenever _BatchName is empty.
                    _BatchName = Value
                    If _BatchName <> "" Then
                        ShowNothing()
                        oThBatch = New ThBatch
                        ' On failure BatchStartup leaves its reason in sErrMsg, which is then
                        ' shown to the user.
                        If oThBatch.BatchStartup(WorkSet, "", _BatchName, sErrMsg) Then
                            If BatchDocumentsCount() > 0 Then
                                ' Assigning 1 runs the CurrentDocument setter, which shows the
                                ' first document and raises CurrentDocumentChanged.
                                CurrentDocument = 1
                            Else
                                CurrentDocument = 0
                            End If
                        Else
                            ShowMsg(sErrMsg, MessageBoxButtons.OK, "Dralanex Software", 0)
                            ' A fresh empty ThBatch replaces the failed one, so oThBatch stays
                            ' non-null. The name is cleared only after BatchLoadInvalid, so
                            ' handlers still receive the name that failed.
                            oThBatch = New ThBatch
                            RaiseEvent BatchLoadInvalid(_BatchName)
                            _BatchName = ""
                            ShowNothing()
                            ' With _BatchName now empty, this takes the reset branch of the
                            ' CurrentDocument setter.
                            CurrentDocument = 0
                        End If
                    Else
                        oThBatch = New ThBatch
                        CurrentDocument = 0
                    End If
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Holds the 1-based order of the shown document, where 0 means none.
    ''' </summary>
    Public Property CurrentDocument As Integer
        Get
            Return _CurrentDocument
        End Get
        Set(ByVal Value As Integer)

            Dim sErrMsg As String
            Dim sSuccessMsg As String
            Dim iPageNo As Integer
            Dim bIsMaximized As Boolean

            ' For example, Value = 0 or an empty batch name closes the viewer, drops both document
            ' references and prepares the frames. This branch runs even if the value was already
            ' 0, so it raises the event again.
            If _WorkingPath = "" OrElse _WorkSet = "" OrElse _BatchName = "" OrElse CDbl(Val(Value)) = 0 Then
                'el valor del documento no puede ser cero
                Me.oThDocumentViewer.DocumentClose(sErrMsg)
                oThCurrentDocument = Nothing
                Me.oThDocumentViewer.oThCurrentDocument = Nothing
                _CurrentDocument = 0
                FramePrepare(True)
            Else
                'el valor del documento no puede ser cero
                If _CurrentDocument <> Value Then
                    'el valor es !value puedo thumbsshow sin tener que cerrar luego mostrar el documento
                    If Not Me.oThDocumentViewer.oThCurrentDocument Is Nothing AndAlso scThumbsContainer.Panel1Collapsed AndAlso Not bReceivingPages AndAlso Not bShowingPages AndAlso _CurrentDocument > 0 Then

                        _CurrentDocument = Value
                        oThCurrentDocument = oThBatch.DocumentGet(_CurrentDocument)
                        iPageNo = 1
                        If Me.ShowCriteria <> "" Then iPageNo = PageGetFirstWCriteria(Value)
                        ShowDoc(Value, True, iPageNo, 0)
                        ' The maximized state is read from the close button's back colour:
                        ' Transparent means not maximized.
                        bIsMaximized = IIf(Me.oThDocumentViewer.btnCloseDoc.BackColor = Color.Transparent, False, True)
                        sSuccessMsg = ""
                        DocumentViewerShow(_CurrentDocument, iPageNo, "", "", bIsMaximized, sSuccessMsg)
                    Else
                        ' The viewer is closed only when it holds a document whose order differs
                        ' from the new value.
                        If Not Me.oThDocumentViewer.oThCurrentDocument Is Nothing AndAlso Not Me.oThDocumentViewer.oThCurrentDocument.DocumentOrder = Value Then
                            If Not Me.oThDocumentViewer.DocumentClose(sErrMsg) Then
                                ShowMsg("Thumbs.CurrentDocument: " & sErrMsg, MessageBoxIcon.Information, "Dralanex Software", 0)
                            End If
                        End If
                        _CurrentDocument = Value
                        oThCurrentDocument = oThBatch.DocumentGet(_CurrentDocument)
                        ' While pages are still being received, only the frames are prepared and
                        ' nothing is shown. While pages are being shown, neither step runs.
                        If Not bReceivingPages AndAlso Not bShowingPages AndAlso _CurrentDocument > 0 Then
                            'el valor es 1 document en zero user registre
                            FramePrepare(False)
                            iPageNo = 1
                            If Me.ShowCriteria <> "" Then iPageNo = PageGetFirstWCriteria(Value)
                            ShowDoc(Value, False, iPageNo, 0)
                        ElseIf bReceivingPages Then
                            FramePrepare(False)
                        End If
                    End If
                Else
                    ' Setting the same non-zero value returns here, without recounting pages or
                    ' raising the event.
                    Exit Property
                End If
            End If
            ' Every path except the unchanged-value exit recomputes the page count and notifies
            ' listeners with the document total, the current order and the page count.
            _CurrentDocumentPageCount = DocumentPageCount()
            RaiseEvent CurrentDocumentChanged(BatchDocumentsCount(), _CurrentDocument, _CurrentDocumentPageCount)

        End Set
    End Property

#End Region

    Public Function FramesGet() As List(Of PictureBox)

        ' Returns the MyFrames list itself, so callers and this control share one list.
        FramesGet = MyFrames

    End Function

    Public Function RefreshToolbars(ByVal ThumbsList As CheckedListBox, ByVal DocumentList As CheckedListBox) As Boolean

        '' ******************************************************************
        '' Fills thumbsToolbar and document buttons frm the context menus.
        '' ******************************************************************
        Try

            ' Each list is cleared and refilled with item names. If an exception occurs, the lists
            ' may be left partly filled and False is returned.
            ThumbsList.Items.Clear()
            For Each oTSBtn In cmsContextThumbsMenu.Items
                ThumbsList.Items.Add(oTSBtn.name)
            Next

            DocumentList.Items.Clear()
            For Each oTSBtn In Me.oThDocumentViewer.tsDocumentToolbar.Items
                DocumentList.Items.Add(oTSBtn.Name)
            Next

            RefreshToolbars = True

        Catch ex As Exception
            TrackEx(ex, 4, "")
            RefreshToolbars = False
        End Try

    End Function


    Public Function VisualCustomization(Optional oDralanexConfigVisualTemplate As ThDralanexConfigVisualTemplate = Nothing, _
                                        Optional HideThumbsButtons As List(Of String) = Nothing, _
                                        Optional HideDocumentViewerButtons As List(Of String) = Nothing, _
                                        Optional ByRef errMsg As String = "") As Boolean

        '' Customizes toolbars and font based on data from ckConfg.

        Try

            ' Although the template parameter is Optional, it is dereferenced below, so passing
            ' Nothing ends in the Catch block with errMsg set and False returned.
            Dim oCfg As ThDralanexConfigVisualTemplate
            oCfg = oDralanexConfigVisualTemplate

            MenuButtonCreator()
            Me.tsThumbsMenu.Visible = True

            ' 1.- Thumbs toolbar buttons.
            For Each oTSBtn In tsThumbsMenu.Items
                ' First make the buttons visible.
                oTSBtn.visible = True
                'set text if any
                Select Case oCfg.ToolbarThumbsButtonsDisplayStyle
                    ' Any unrecognised style falls back to ImageAndText, and this includes
                    ' "Contextual", which instead hides the whole toolbar further down. String
                    ' cases are matched case-insensitively.
                    Case "ImageAndText"
                        oTSBtn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                    Case "Text"
                        oTSBtn.DisplayStyle = ToolStripItemDisplayStyle.Text
                    Case "Image"
                        oTSBtn.DisplayStyle = ToolStripItemDisplayStyle.Image
                    Case Else
                        oTSBtn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                End Select

                'image to left or right of text if text only
                Select Case oCfg.ToolbarThumbsButtonsTextImageRelation
                    ' Any unrecognised relation falls back to ImageBeforeText.
                    Case "ImageBeforeText"
                        oTSBtn.TextImageRelation = TextImageRelation.ImageBeforeText
                    Case "ImageAboveText"
                        oTSBtn.TextImageRelation = TextImageRelation.ImageAboveText
                    Case "Overlay"
                        oTSBtn.TextImageRelation = TextImageRelation.Overlay
                    Case "TextAboveImage"
                        oTSBtn.TextImageRelation = TextImageRelation.TextAboveImage
                    Case "TextBeforeImage"
                        oTSBtn.TextImageRelation = TextImageRelation.TextBeforeImage
                    Case Else
                        oTSBtn.TextImageRelation = TextImageRelation.ImageBeforeText
                End Select

                ' if buttons were specified in VisualTemplate object, set their visibility to false.
                For Each ssBtn In oCfg.ToolbarThumbsButtons
                    ' Every button is first made visible and then hidden if its name is in the
                    ' template list or the parameter list. A button hidden by an earlier call
                    ' therefore reappears unless it is listed again.
                    If oTSBtn.Name = ssBtn Then oTSBtn.visible = False
                Next

                ' if buttons were specified in method parameter, set their visibility to false.
                If Not HideThumbsButtons Is Nothing Then
                    For Each ssBtn In HideThumbsButtons
                        If oTSBtn.Name = ssBtn Then oTSBtn.visible = False
                    Next
                End If

                ' The template's font string is applied to each toolbar button. Context menu items
                ' get no font or style.
                ThGdip.FontGetFromString(oTSBtn.font, oCfg.ToolbarThumbsButtonsFont)
            Next


            ' 2.- Thumbs contextmenu buttons.
            For Each oTSBtn In cmsContextThumbsMenu.Items

                ' The same two name lists hide context menu items, so one name hides both the
                ' toolbar button and the menu entry.
                oTSBtn.visible = True

                ' if buttons were specified in VisualTemplate object, set their visibility to false.
                For Each ssBtn In oCfg.ToolbarThumbsButtons
                    If oTSBtn.Name = ssBtn Then oTSBtn.visible = False
                Next

                ' if buttons were specified in method parameter, set their visibility to false.
                If Not HideThumbsButtons Is Nothing Then
                    For Each ssBtn In HideThumbsButtons
                        If oTSBtn.Name = ssBtn Then oTSBtn.visible = False
                    Next
                End If

            Next

            ' 3.- Set toolbar layout.
            If oCfg.ToolbarThumbsButtonsLayout = "Flow" Then
                ' Any layout other than "Flow" gives HorizontalStackWithOverflow. The same thumbs
                ' setting also drives the document toolbar below.
                Me.tsThumbsMenu.LayoutStyle = ToolStripLayoutStyle.Flow
            Else
                Me.tsThumbsMenu.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
            End If

            ' 4.- Set toolbar image size.
            Me.tsThumbsMenu.ImageScalingSize = New Size(oCfg.ToolbarThumbsButtonsSize, oCfg.ToolbarThumbsButtonsSize)
            Me.tsThumbsMenu.PerformLayout()

            'add visable
            If oCfg.ToolbarThumbsButtonsDisplayStyle = "Contextual" Then
                ' In "Contextual" mode the toolbar is hidden, leaving only the context menu.
                Me.tsThumbsMenu.Visible = False
            End If

            ' 1.1.- Document toolbar buttons.
            If oCfg.ToolbarThumbsButtonsLayout = "Flow" Then
                Me.oThDocumentViewer.tsDocumentToolbar.LayoutStyle = ToolStripLayoutStyle.Flow
            Else
                Me.oThDocumentViewer.tsDocumentToolbar.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
            End If

            ' Passed through as given, including Nothing.
            Me.oThDocumentViewer.HideDocumentViewerButtons = HideDocumentViewerButtons

            ' 1.1.3.- Set toolbar image size.
            Me.oThDocumentViewer.tsDocumentToolbar.ImageScalingSize = New Size(oCfg.ToolbarDocumentButtonsSize, oCfg.ToolbarDocumentButtonsSize)
            Me.oThDocumentViewer.tsDocumentToolbar.PerformLayout()
            ' The width is bumped up and then set back, so the toolbar goes through a resize even
            ' if it is already at Width - 1.
            Me.oThDocumentViewer.tsDocumentToolbar.Width = Me.oThDocumentViewer.Width + 1
            Me.oThDocumentViewer.tsDocumentToolbar.Width = Me.oThDocumentViewer.Width - 1

            'fields font
            ThGdip.FontGetFromString(Me.oThDocumentViewer.oThFieldPane.FieldFont, oCfg.FieldFont)

            oCfg = Nothing

            VisualCustomization = True

        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex, 4, "")
            VisualCustomization = False
        End Try

    End Function

    Private Function UserPrefSplitter(ByVal sUser As String) As Boolean

        'look at thstats and get user preferences
        Try
            ' Without stats, or when view changes are not allowed, the two split views get 0.5 and
            ' other views keep their distance. Otherwise a stored non-empty view preference is
            ' applied and the distance is read with 0.5 as default.
            If oThStats Is Nothing OrElse Not bAllowThumbsViewChange Then
                Select Case ThumbsDocumentView
                    Case ThumbsDocumentView.ShowDocumentRight, ThumbsDocumentView.ShowDocumentLeft
                        ThumbsSplitterDistance = 0.5
                    Case ThumbsDocumentView.ShowDocumentDown, ThumbsDocumentView.ShowDocumentUp
                        ThumbsSplitterDistance = 0.5
                End Select
            Else
                If oThStats.UserPreferenceGet(sUser, "ThumbsDocumentView") <> "" Then Me.ThumbsDocumentView = CInt(oThStats.UserPreferenceGet(sUser, "ThumbsDocumentView"))
                'thumbs container splitter distance
                ThumbsSplitterDistance = oThStats.UserPreferenceGetDecimal(sUser, "ThumbSplitterDistance", 0.5)
            End If
            UserPrefSplitter = True
        Catch ex As Exception
            ' Failures are logged and reported as False rather than rethrown.
            ThGdip.DralanexTrackLog("DRALANEX", "ckThumbs.UserPrefSplitter", 6, 6, "Problems setting splitter distance")
            UserPrefSplitter = False
        End Try

    End Function

    Public Sub PrepareControlUi(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize

        '' **********************************************************************************
        '' Size controls when main window is resized.
        '' **********************************************************************************

        ' 1) Basic size check.
        If bResizingControls Then Exit Sub
        ' Re-entry and near-zero sizes are ignored. bResizingControls also stops
        ' SplitterContainerMoved from overwriting ThumbsSplitterDistance while SplitterDistance is
        ' set here.
        If Me.Width < 10 OrElse Me.Height < 10 Then Exit Sub

        bResizingControls = True
        Me.SuspendLayout()

        Try

            ' 2) If showing document maximized (or validating all screen), new routine to resize.
            '    Only used when setting small screens.
            If bShowDocumentMaximized OrElse (bIsValidatingAllBatch AndAlso Me.ThumbsDocumentView = ThumbsDocumentView.ShowDocumentOnDoubleClick) Then
                ' While maximized, the viewer is hidden and normal layout resumes only if it holds
                ' no document. Otherwise the maximized state is kept and layout stops. That Exit
                ' Sub is inside Try, so Finally still resumes layout and clears the flag.
                If Not oThDocumentViewer Is Nothing AndAlso oThDocumentViewer.oThCurrentDocument Is Nothing Then
                    DocumentViewerHide()
                Else
                    bShowDocumentMaximized = True
                    Exit Sub
                End If
            End If

            Try

                Select Case Me.ThumbsDocumentView
                    Case ThumbsDocumentView.DonShowDocument, ThumbsDocumentView.ShowDocumentOnDoubleClick
                        ' show only thumbs
                        Me.scThumbsContainer.Panel2Collapsed = True
                    Case ThumbsDocumentView.ShowDocumentDown, ThumbsDocumentView.ShowDocumentUp ' order
                        Me.scThumbsContainer.Panel2Collapsed = False
                        Me.scThumbsContainer.Orientation = Orientation.Horizontal
                        ' The stored fraction is scaled by height: 0.5 with Height 600 gives a
                        ' splitter distance of 300.
                        Me.scThumbsContainer.SplitterDistance = Me.ThumbsSplitterDistance * Me.Height
                    Case ThumbsDocumentView.ShowDocumentRight, ThumbsDocumentView.ShowDocumentLeft
                        Me.scThumbsContainer.Panel2Collapsed = False
                        Me.scThumbsContainer.Orientation = Orientation.Vertical
                        ' Same scaling by width for side-by-side views.
                        Me.scThumbsContainer.SplitterDistance = Me.ThumbsSplitterDistance * Me.Width
                End Select

            Catch ex As Exception
                TrackEx(ex, 4, "")
            End Try

            If Not oThDocumentViewer Is Nothing Then
                oThDocumentViewer.Dock = DockStyle.Fill
            End If

            ' 5) Obtén el número de imágenes en x en uno de los frames.
            Dim iFrameY As Integer
            Dim iFrameX As Integer
            Dim iMenuHeight As Integer

            ' The usable thumbs width, minus a visible scrollbar, is split across the columns. For
            ' example, (820 - 20) / 4 = 200 per frame, and Math.Abs keeps the result non-negative.
            iFrameX = Math.Abs(scThumbsContainer.Panel1.Width - IIf(oVScrollBar.Visible, oVScrollBar.Width, 0)) / _NoFramesX
            iMenuHeight = IIf(tsThumbsMenu.Visible, tsThumbsMenu.Height, 0)
            iFrameY = CInt((scThumbsContainer.Panel1.Height - iMenuHeight) / _NoFramesY)

            ' 6) Process each Frame.
            Me.FramesReflow()

        Catch ex As Exception
            TrackEx(ex, 1, "")
        Finally
            ' Always runs, including after the early exit and after exceptions, so the guard flag
            ' never stays set.
            Me.ResumeLayout()
            bResizingControls = False
        End Try

    End Sub

    Private Sub SplitterContainerMoved(sender As Object, e As SplitterEventArgs) Handles scThumbsContainer.SplitterMoved
        ' Only user-driven moves are stored, as a fraction of the control's size. For example,
        ' SplitX 300 in Width 600 stores 0.5. Views without a split leave the value unchanged.
        If Not bResizingControls Then
            Select Case Me.ThumbsDocumentView
                Case ThumbsDocumentView.ShowDocumentLeft, ThumbsDocumentView.ShowDocumentRight
                    Me.ThumbsSplitterDistance = e.SplitX / Me.Width
                Case ThumbsDocumentView.ShowDocumentDown, ThumbsDocumentView.ShowDocumentUp
                    Me.ThumbsSplitterDistance = e.SplitY / Me.Height
            End Select
            ShowRefresh("")
        End If
    End Sub

End Class
