' Part of the thumbnail control that builds its child viewers and forwards toolbar clicks to the
' class's page routines. The constructor embeds one document viewer in the right panel of the
' split container and gives it a back reference to this control. A separate simple page viewer and
' its close button sit over the control: SimpleViewerShow rebuilds the viewer on each call and
' brings both to the front, and SimpleViewerHide hides them again. Failures are shown through
' ShowMsg, or returned as False with the text in errMsg.
Imports NTwain.Data
Imports Newtonsoft.Json.Linq
Imports System.Drawing.Drawing2D
Imports System.Net.NetworkInformation
Imports System.Drawing.Imaging

Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl

    Public Delegate Sub BatchLoadInvalidEventHandler(ByVal BatchName As String)
    Public Delegate Sub CurrentDocumentChangedEventHandler(ByVal DocCount As Integer, ByVal CurrentDocNum As Integer, ByVal DocumentPageCount As Integer)
    Public Delegate Sub ShowCriteriaChangedEventHandler(ByVal NewCriteria As String)
    Public Delegate Sub ThThumbsKeyUpEventHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
    Public Delegate Sub ThumbsDocumentViewChangeEventHandler(ViewApplied As ThumbsDocumentView)

    ''' <summary>
    ''' Thumbnail picture boxes; each Tag holds a page object whose pageorder is read when pages are
    ''' added.
    ''' </summary>
    Private WithEvents MyFrames As New List(Of PictureBox)
    Public MyFramesLabels As New List(Of Label)
    Public _NoFramesX As Integer = 6
    Public _NoFramesY As Integer = 2
    Public _DoThumbnails As Boolean = True

    Private MouseIsDown As Boolean = False

    Public UseDotNetThumbMode As Boolean = False

    Public WithEvents oThBatch As New ThBatch
    Public WithEvents oThBatchReleaser As New ThBatchReleaser
    Public WithEvents oThDocumentViewer As New ThDocumentViewer
    Public WithEvents oThSimpleViewer As New ThPageViewer
    Public WithEvents oThSimpleViewerButton As New Windows.Forms.Button

    Public _CurrentDocument As Integer = 0
    Public _LastCurrentPage As Integer = 0
    Public bValidateDblBlankPage As Boolean = False
    Public bSelectingMultiplePages As Boolean = False

    ''' <summary>
    ''' These colour fields have no As clause, so they are typed Object and hold boxed Color values.
    ''' </summary>
    Public UIFrameColor = Color.WhiteSmoke
    Public UIFrameNoImageColor = Color.Gray
    Public UIFrameAlternateColor = Color.BurlyWood
    Public UIFrameLabelColor = Color.LightGray
    Public UIFrameLabelNoImageColor = Color.DarkGray
    Public UIFrameLabelAlternateColor = Color.Chocolate
    Public UIFrameSelected = Color.Blue
    Public UIFrameSelectedLabel = Color.CadetBlue

    Public UIFrameReview = Color.Red
    Public UIFrameReviewLabel = Color.PaleVioletRed

    Public UIFrameLabelName As String = ""

    Public dDeleteBlankPagesBytesPerPixel As Decimal = 0

    Public iSeparateEachNPages As Integer = 0

    Public _ShowCriteria As String = ""
    Public ShowCriteriaFieldName As String = ""
    Public ShowCriteriaFieldValue As String = ""

    ''' <summary>
    ''' Starts with the document shown to the right of the thumbnails.
    ''' </summary>
    Private _ThumbsDocumentView As ThumbsDocumentView = ThumbsDocumentView.ShowDocumentRight

    Sub New()
        'IMPORTANTE
        InitializeComponent()
        MenuButtonCreator()

        ' Adds the viewer only when the panel is still empty, so it is never embedded twice.
        If scThumbsContainer.Panel2.Controls.Count = 0 Then
            ' Back reference that lets the viewer reach this control and its members.
            oThDocumentViewer.oThThumbs = Me
            oThDocumentViewer.bAutoSaveChanges = True
            oThDocumentViewer.Dock = DockStyle.Fill
            oThDocumentViewer.Top = 0
            scThumbsContainer.Panel2.Controls.Add(oThDocumentViewer)
            oThDocumentViewer.oThThumbs.oThDocumentViewer.tsDocumentToolbar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
            oThDocumentViewer.tsDocumentToolbar.ImageScalingSize = New System.Drawing.Size(32, 32)
            oThDocumentViewer.tsDocumentToolbar.PerformLayout()
            ' Changing the width twice makes the flow toolbar lay itself out again; it ends one
            ' pixel narrower than the viewer.
            oThDocumentViewer.tsDocumentToolbar.Width = oThDocumentViewer.Width + 1
            oThDocumentViewer.tsDocumentToolbar.Width = oThDocumentViewer.Width - 1
        End If

    End Sub

    'Se agrego la verificacion aqui para evitar errores del Cintillo
    Private Sub oThCurrentDocument_PageAdded(iPagePos As Integer) Handles oThCurrentDocument.PageAdded
        ' Any exception is swallowed, so a missing frame or tag leaves the display as it was.
        Try
            Dim PageCount As Integer
            ' PageCount stays 0 when the last frame has no page, meaning the grid still has room
            ' for more pages.
            If MyFrames(_TotalFrames - 1).Tag IsNot Nothing Then PageCount = MyFrames(_TotalFrames - 1).Tag.pageorder
            ' For example, with 12 frames and only 5 filled, frame 11 has no Tag, so the view is
            ' redrawn and the new page can appear in an empty frame.
            If PageCount = 0 Then
                ' Redraws from the first frame's page order, so the grid keeps its current
                ' starting position.
                ShowDoc(oThCurrentDocument.DocumentOrder, True, MyFrames(0).Tag.pageorder, 0)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnPageCopy_Click(sender As Object, e As EventArgs) Handles btnPageCopy.Click
        PagesCopy()
    End Sub

    Private Sub btnPagePaste_Click(sender As Object, e As EventArgs) Handles btnPagePaste.Click
        Dim errMsg = ""
        ' PagesPaste returns False and fills errMsg when the paste cannot be done.
        If PagesPaste(errMsg) = False Then ShowMsg(errMsg, MsgBoxStyle.Information)

    End Sub

    Private Sub btnPageSelectAll_Click(sender As Object, e As EventArgs) Handles btnPageSelectAll.Click
        PagesCopyAll()
    End Sub

    Private Sub oThBatch_DocumentCloned(iDocPosOnBatch As Object) Handles oThBatch.DocumentCloned
        Try
            Dim errMsg As String = ""
            ' Loads the cloned document into the viewer at its first visible page, using the
            ' batch's field definitions.
            If oThDocumentViewer.DocumentLoad(oThBatch.DocumentGet(iDocPosOnBatch), oThBatch.GetElvenixFieldsDefinitions, oThBatch.DocumentGet(iDocPosOnBatch).PageGetVisibleFirst, errMsg) = False Then
                ShowMsg(errMsg, MsgBoxStyle.Information)
            End If
            ' Tells listeners that the current document changed, so counters can refresh.
            RaiseEvent CurrentDocumentChanged(BatchDocumentsCount(), Me.CurrentDocument, BatchDocumentsCount())
        Catch ex As Exception
            ShowMsg("ThThumbs.DocumentClonedEvent: " & ex.Message, MsgBoxStyle.Information, , 1)
        End Try
    End Sub

    ''' <summary>
    ''' Show a simple viewer with the specified ThDocumentPage
    ''' </summary>
    ''' <param name="oPage"></param>
    ''' <param name="errMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SimpleViewerShow(ByVal oPage As ThDocumentPage, ByRef errMsg As String) As Boolean
        Try
            'Reinicio el visor singleton para evitar problemas de desbordamiento de memoria
            'y pérdida de los eventos en el runtime
            oThSimpleViewer.Dispose()
            oThSimpleViewer = New ThPageViewer
            ' The new instance is never in Controls yet, so this adds it on each call; the check
            ' stops a double add.
            If Controls.Contains(oThSimpleViewer) = False Then Controls.Add(oThSimpleViewer)
            If Controls.Contains(oThSimpleViewerButton) = False Then Controls.Add(oThSimpleViewerButton)

            oThSimpleViewerButton.Dock = DockStyle.Top
            oThSimpleViewerButton.Text = "Cerrar"
            ' The button is brought forward before the viewer, so the viewer ends up front-most
            ' and is docked last.
            oThSimpleViewerButton.BringToFront()

            If oThSimpleViewer.oThPictureBox.Image IsNot Nothing Then oThSimpleViewer.oThPictureBox.Image.Dispose()
            oThSimpleViewer.ThPage = oPage
            oThSimpleViewer.Dock = DockStyle.Fill
            ' Because it is docked last, Fill takes only the space left below the button docked at
            ' the top.
            oThSimpleViewer.BringToFront()

            oThSimpleViewerButton.Visible = True
            oThSimpleViewer.Visible = True

            Return True
        Catch ex As Exception
            ' The function then returns False, the default Boolean, with the message in errMsg.
            errMsg = "ThThumbs.PageSimpleViewerShow: " & ex.Message
            Functions.ckConfig.TrackEx(ex, 1, "")
        End Try
    End Function

    Public Function SimpleViewerHide(ByRef errMsg As String) As Boolean
        Try
            ' Hides the viewer, releases its image and clears its page so that no bitmap stays
            ' referenced.
            oThSimpleViewer.Hide()
            oThSimpleViewer.Visible = False
            If oThSimpleViewer.oThPictureBox.Image IsNot Nothing Then oThSimpleViewer.oThPictureBox.Image.Dispose()
            oThSimpleViewer.ThPage = Nothing
            oThSimpleViewerButton.Visible = False
            Return True
        Catch ex As Exception
            ' Unlike SimpleViewerShow, this path does not log the exception; it returns False with
            ' the message.
            errMsg = "ThThumbs.SimpleViewerHide: " & ex.Message
        End Try
    End Function

    Private Sub oThSimpleViewerButton_Click(sender As Object, e As EventArgs) Handles oThSimpleViewerButton.Click
        Dim errMsg As String = ""
        SimpleViewerHide(errMsg)
    End Sub

    Private Sub btnPageInsert_Click(sender As Object, e As EventArgs) Handles btnPageInsert.Click
        PageScanInsert()
    End Sub

    Private Sub btnPageRescan_Click(sender As Object, e As EventArgs) Handles btnPageRescan.Click
        PageRescan()
    End Sub

    Public Function ShowMsg(ByVal msg As String, Optional ByVal button As MessageBoxButtons = Nothing, Optional ByVal title As String = "Dralanex Software", Optional ByVal logLvl As Integer = 0) As MsgBoxResult
        ' Passes the parent form and the "ckThumbs" source name, so the shared helper can show and
        ' log the message.
        Return Functions.ckConfig.UiShowMsg(ParentForm, "ckThumbs", msg, button, title, logLvl)
    End Function

    Private Sub oVScrollBar_Scroll(sender As Object, e As EventArgs) Handles oVScrollBar.Scroll, oVScrollBar.ValueChanged

    End Sub

    ''' <summary>
    ''' Write-only; the value is converted with CStr and handed to the field-pane change handler,
    ''' which applies the view.
    ''' </summary>
    Private WriteOnly Property FieldPaneView As ThDocumentViewerFieldPaneView
        Set(value As ThDocumentViewerFieldPaneView)
            Me.DocumentViewer_FieldPaneViewChanged(CStr(value))
        End Set
    End Property
End Class
