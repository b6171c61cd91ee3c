' Shows one document page image in a scrolling panel with zoom modes, a selection rectangle drawn
' with the mouse, and actions that run on that rectangle when the mouse is released. Assigning
' ThPage runs LoadPage, then LoadImageFromFilePath, then LoadImageFromBitmap, which reapplies the
' current zoom mode; the ImageZoomScale setter passes the scale to the picture box and refreshes
' the navigation labels. Selection and anchor coordinates are kept in image pixels by dividing
' mouse positions by the zoom scale. A caller arms a selection with SelectionStartUserSelection,
' the user drags with the left button, and MouseUp runs the stored post action and then disarms.
' Option Compare Text makes the string comparisons and Select Case tests case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Drawing.Imaging
Imports DraviVo.ThImgOps
Imports System.Math
Imports SoftekInf.Web.Print
Imports Functions.ckConfig
Imports MelnoRo.Localizations.ckLocalizations
Imports Dralanex
Imports ckDf
Imports ckDbConnection
Imports ckImageAcquisition
Imports alreTra
Imports ckMosaicOps
Imports ckFaceDetectionline
Imports ckImgOps
Imports ckFileUtilities

Public Class ThPageViewer

    ''' <summary>
    ''' Anchor point in image pixels, set on left MouseDown. During a selection drag it is the fixed
    ''' corner; during panning it is reset after each move, so each move measures only the distance
    ''' since the last one.
    ''' </summary>
    Public SelectedObjPoint As Point
    Public IsMouseIn As Boolean = False
    ''' <summary>
    ''' Set on left-button down and cleared at the end of every MouseUp; MouseMove draws or pans
    ''' only while it is True.
    ''' </summary>
    Public IsMouseDown As Boolean = False
    ''' <summary>
    ''' When True, a drag resizes the selection box; when False, a drag pans the panel. MouseUp
    ''' clears it only after a post action has run on a selection with nonzero width and height.
    ''' </summary>
    Public SelectingArea As Boolean
    ''' <summary>
    ''' MouseUp recognises "OCR_TO_FIELD", "OCR_TO_MSG", "IMG_DELETE_ZONE", "IMG_CROP_ZONE",
    ''' "IMG_CLONE_ZONE" and "COORDINATES_TO_FIELD"; any other value does nothing, but the selection
    ''' is still disarmed.
    ''' </summary>
    Public SelectingPostAction As String
    Public SelectingOCRTesseractLanguage As String
    Public SelectingOCRTessarctPageMode As String
    Public SelectingOCRConfigFiles As String
    Public SelectingOCREnhanceImageFilters As List(Of String)
    Public SelectingOCRCleanUpRules As List(Of String)
    ''' <summary>
    ''' SelectionStartUserSelection does not set this one; whatever value it holds is passed to the
    ''' OCR call at MouseUp.
    ''' </summary>
    Public SelectingOCRCleanUpScripting As String
    ''' <summary>
    ''' Late-bound target of the post action. The OCR and coordinate actions read and write its
    ''' text, the clone action calls its PageAddFromImage, and the delete and crop actions only
    ''' require it to be non-Nothing.
    ''' </summary>
    Public SelectingPostDestObj As Object

    ''' <summary>
    ''' When set, its text receives the selection as "X,Y,W,H" in rounded image pixels on every
    ''' mouse move over the picture.
    ''' </summary>
    Public oFieldCoordinate As Object
    Public oFieldOCR As Object

    ''' <summary>
    ''' Labels created by OCRLinesDraw; OCRLinesClear disposes them and empties the list.
    ''' </summary>
    Private OCRZones As New List(Of Label)
    ''' <summary>
    ''' Ratio of displayed pixels to image pixels, so 0.5 shows a 2000-pixel-wide page 1000 pixels
    ''' wide. Mouse positions and scroll values are divided by it in many places, and the setter
    ''' keeps it at 0.01 or more.
    ''' </summary>
    Private _ImageZoomScale As Decimal = 0.5
    Private _ZoomType As ZoomType

    ''' <summary>
    ''' Raised after the OCR post action has run at MouseUp, including when no destination object
    ''' was set.
    ''' </summary>
    Public Event OCRToFieldCompleted()

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Releases the displayed bitmap through ImageClose when the control is disposed.
    ''' </summary>
    Private Sub ThImageViewer_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ImageClose()
    End Sub

#Region " ThPageViewer Properties "

    Public Property ImageZoomScale As Decimal
        Get
            Return _ImageZoomScale
        End Get
        Set(ByVal Value As Decimal)
            ' For example, ImageZoomOut from 0.05 asks for -0.05, which is stored as 0.01.
            If Value < 0.01 Then Value = 0.01

            ' The field is stored before UpdateNavigation runs, so the labels it writes show the
            ' new scale.
            If Value <> _ImageZoomScale Then
                oThPictureBox.ZoomValue = Value
                oThPictureBox.Refresh()
                _ImageZoomScale = Value
                Me.UpdateNavigation()
            End If
        End Set

    End Property

    ''' <summary>
    ''' Setting a fit type does not store it here. The fit method computes the scale and stores the
    ''' type itself, and only when an image is loaded, so with no image the type stays as it was.
    ''' Assigning the current value does nothing, which is why Resize calls the fit methods
    ''' directly.
    ''' </summary>
    Public Property ZoomType As ZoomType
        Get
            Return _ZoomType
        End Get
        Set(ByVal value As ZoomType)

            If value <> _ZoomType Then
                Select Case value
                    Case ZoomType.ZoomCustom
                        _ZoomType = value
                    Case ZoomType.ZoomFit
                        Me.ImageFit()
                    Case ZoomType.ZoomFitHeight
                        Me.ImageFitHeight()
                    Case ZoomType.ZoomFitWidth
                        Me.ImageFitWidth()
                    Case ZoomType.ZoomReal
                        ' Going through the setter keeps the scroll position, unlike
                        ' ImageFitRealSize, which also resets scrolling to the origin.
                        Me.ImageZoomScale = 1
                        _ZoomType = value
                End Select
            End If
        End Set
    End Property
    Private _ThPage As ThDocumentPage
    ''' <summary>
    ''' If LoadPage fails, the previous page reference is kept. Assigning Nothing clears only the
    ''' reference, and the displayed image stays until ImageClose.
    ''' </summary>
    Public Property ThPage As ThDocumentPage
        Get
            Return _ThPage
        End Get
        Set(value As ThDocumentPage)
            If value Is Nothing Then
                _ThPage = Nothing
            Else
                If LoadPage(value) Then
                    _ThPage = value
                End If
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' _ThPage is assigned only after this returns True, so the SelectionSetFromString("") call
    ''' inside LoadImageFromBitmap sees the previous page. When there is none, that call returns
    ''' without clearing the selection box.
    ''' </summary>
    Public Function LoadPage(oThPage As ThDocumentPage, Optional ByRef errMsg As String = "") As Boolean
        Try
            Me.SuspendLayout()
            Dim pagePath As String = oThPage.PagePath
            If LoadImageFromFilePath(pagePath, errMsg) Then
                ' PostRotation is used as a RotateFlipType, where 0 means no rotation or flip. The
                ' rotation happens after LoadImageFromBitmap has fitted the zoom, so the fit used
                ' the unrotated width and height. Only the displayed bitmap is rotated.
                If oThPage.PostRotation <> 0 Then
                    oThPictureBox.Image.RotateFlip(oThPage.PostRotation)
                End If
                oThPictureBox.Refresh()

                ' When the loader reports failure, control falls past this block and the function
                ' returns the Boolean default, False, with errMsg filled in by the loader.
                Return True
            End If

        Catch ex As Exception
            errMsg = "ThPageViewer-LoadPage: " & ex.Message
            Return False
        Finally
            Me.ResumeLayout()
        End Try
    End Function

    ''' <summary>
    ''' A missing file is not treated as an error: the current image is closed and True is returned,
    ''' so the caller still accepts the page and the viewer shows nothing.
    ''' </summary>
    Public Function LoadImageFromFilePath(filePath As String, Optional ByRef errMsg As String = "") As Boolean
        Try
            If File.Exists(filePath) Then
                Dim oImage As Bitmap = ThGdip.ImgOpsGetReadOnlyBitmapFromFile(filePath, "FromStream")
                Return LoadImageFromBitmap(oImage, errMsg)
            Else
                ImageClose()
                Return True
            End If
        Catch ex As Exception
            errMsg = "ThPageViewer-LoadPageFromFileSystem: " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The bitmap passed in becomes the picture box image and is disposed on the next load or by
    ''' ImageClose. The return type is undeclared, but only True or False is returned.
    ''' </summary>
    Public Function LoadImageFromBitmap(ByVal oImage As Bitmap, Optional ByRef errMsg As String = "")
        Try
            ' Disarms any pending selection and resets the selection rectangle, so a zone from the
            ' previous page does not carry over (subject to the ThPage check in
            ' SelectionSetFromString).
            SelectionCancelUserSelection()
            SelectionSetFromString("")

            ' The picture box is undocked and stretches the image to its own size, so it can grow
            ' beyond the panel and be scrolled.
            oThPictureBox.Top = 0
            oThPictureBox.Dock = DockStyle.None
            oThPictureBox.SizeMode = PictureBoxSizeMode.StretchImage
            oThPictureBox.BackColor = Color.Silver

            If oThPictureBox.Image IsNot Nothing Then oThPictureBox.Image.Dispose()
            oThPictureBox.Image = oImage
            ' A type not listed here falls to Case Else and is refitted as a whole page, which
            ' switches ZoomType to ZoomFit.
            Select Case Me.ZoomType
                Case ZoomType.ZoomReal
                    Me.ImageFitRealSize()
                Case ZoomType.ZoomFitHeight
                    Me.ImageFitHeight()
                Case ZoomType.ZoomFit
                    Me.ImageFit()
                Case ZoomType.ZoomFitWidth
                    Me.ImageFitWidth()
                Case ZoomType.ZoomCustom
                    'no changes  in zoom factor--> keep zoom%
                Case Else
                    Me.ImageFit()
            End Select

            Return True
        Catch ex As Exception
            errMsg = "ThPageViewer-LoadImageFromBitmap: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The ImageFilter is built on the bitmap that is already displayed, and no new image is
    ''' assigned afterwards, so only changes made to that same bitmap become visible. The page file
    ''' and ThPage are not touched. With no image loaded, the exception is caught and reported in
    ''' errMsg.
    ''' </summary>
    Public Sub ImageApplyFilterList(applyFilterList As List(Of String), Optional ByRef errMsg As String = "")
        Try
            Dim oImage As Bitmap = oThPictureBox.Image
            Dim oImageFilter = New ThImgFilters.ImageFilter(oImage)
            oImageFilter.ApplyFiltersList(applyFilterList, errMsg)
            Me.Refresh()
        Catch ex As Exception
            errMsg = "ThPageViewer-ImageApplyFilterList: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The picture box's own OcrLinesClear is called here; the labels in OCRZones are not disposed
    ''' by this method. Every exception is swallowed, and nothing is returned.
    ''' </summary>
    Public Function ImageClose()
        Try
            oThPictureBox.OcrLinesClear(True)
            If Not oThPictureBox.Image Is Nothing Then oThPictureBox.Image.Dispose()
            ' After Dispose the property still holds the disposed bitmap, so this second check is
            ' True and the reference is cleared.
            If Not oThPictureBox.Image Is Nothing Then oThPictureBox.Image = Nothing
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Uses the smaller of the width and height ratios so the whole page fits. For an 800x600
    ''' control and a 1600x2000 image, the ratios are 0.5 and 0.3, so the scale is 0.3 and the page
    ''' is shown at 480x600.
    ''' </summary>
    Public Sub ImageFit()
        Try
            If oThPictureBox.Image IsNot Nothing Then
                Dim fitscale As Decimal
                Dim aW As Integer = oThPictureBox.Image.Width
                Dim aH As Integer = oThPictureBox.Image.Height

                If (Me.Width / aW) > (Me.Height / aH) Then
                    fitscale = Me.Height / aH
                Else
                    fitscale = Me.Width / aW
                End If

                ' The setter updates the picture box and the labels first; the scroll values are
                ' reset after that because the scrollable size has just changed.
                Me.ImageZoomScale = fitscale
                oPanel.VerticalScroll.Value = 0
                oPanel.HorizontalScroll.Value = 0
                oThPictureBox.Top = 0
                ' Stored in the field, not through ZoomType, whose setter would call the fit
                ' method again.
                _ZoomType = ZoomType.ZoomFit
            End If
        Catch ex As Exception
            ' Errors are only logged here, never shown to the user.
            DralanexTrackLog("DRALANEX", "CkPageViewer.FitWidth", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the control width only. For example, an 800-pixel-wide control and a 2480-pixel-wide
    ''' image give about 0.3226, and a tall page then scrolls vertically.
    ''' </summary>
    Public Sub ImageFitWidth()
        Try
            If oThPictureBox.Image IsNot Nothing Then
                Dim fitscale As Decimal
                Dim aW As Integer = oThPictureBox.Image.Width
                Dim aH As Integer = oThPictureBox.Image.Height

                fitscale = Me.Width / aW
                Me.ImageZoomScale = fitscale
                oPanel.VerticalScroll.Value = 0
                oPanel.HorizontalScroll.Value = 0
                oThPictureBox.Top = 0
                _ZoomType = ZoomType.ZoomFitWidth
            End If
        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "CkPageViewer.ImageFitWidth", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the control height only, so a wide image may scroll horizontally.
    ''' </summary>
    Public Sub ImageFitHeight()
        Try
            If oThPictureBox.Image IsNot Nothing Then
                Dim fitscale As Decimal
                Dim aW As Integer = oThPictureBox.Image.Width
                Dim aH As Integer = oThPictureBox.Image.Height

                fitscale = Me.Height / aH
                Me.ImageZoomScale = fitscale
                oPanel.VerticalScroll.Value = 0
                oPanel.HorizontalScroll.Value = 0
                oThPictureBox.Top = 0
                _ZoomType = ZoomType.ZoomFitHeight
            End If
        Catch ex As Exception
            DralanexTrackLog("DRALANEX", "CkPageViewer.ImageFitHeight", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Scale 1 shows one screen pixel per image pixel; scrolling returns to the origin, and any
    ''' exception is swallowed.
    ''' </summary>
    Public Sub ImageFitRealSize()
        Try
            If oThPictureBox.Image IsNot Nothing Then
                Me.ImageZoomScale = 1.0
                oPanel.VerticalScroll.Value = 0
                oPanel.HorizontalScroll.Value = 0
                oThPictureBox.Top = 0
                Me.Refresh()

                _ZoomType = ZoomType.ZoomReal
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Adds a fixed 0.1 to the scale, so 0.5 becomes 0.6. Each scroll value is multiplied by 1.1
    ''' only when the result stays within its Maximum, and the assignment rounds it to an integer.
    ''' </summary>
    Public Sub ImageZoomIn()

        Try
            If oThPictureBox.Image IsNot Nothing Then
                Dim newZoom As Decimal = Me.ImageZoomScale + 0.1
                Me.ImageZoomScale = newZoom
                If oPanel.VerticalScroll.Value * 1.1 <= oPanel.VerticalScroll.Maximum Then oPanel.VerticalScroll.Value *= 1.1
                If oPanel.HorizontalScroll.Value * 1.1 <= oPanel.HorizontalScroll.Maximum Then oPanel.HorizontalScroll.Value *= 1.1
                Me.ZoomType = ZoomType.ZoomCustom
                Me.UpdateNavigation()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Subtracts 0.1, with the setter's lower limit of 0.01 applying, and shrinks both scroll
    ''' values by a factor of 0.9.
    ''' </summary>
    Public Sub ImageZoomOut()

        Try
            If oThPictureBox.Image IsNot Nothing Then
                Dim newZoom As Decimal = Me.ImageZoomScale - 0.1
                Me.ImageZoomScale = newZoom
                oPanel.VerticalScroll.Value *= 0.9
                oPanel.HorizontalScroll.Value *= 0.9
                Me.UpdateNavigation()
                Me.ZoomType = ZoomType.ZoomCustom
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' zoomTo is in image pixels. A 10% margin is added, and the side that overflows the control by
    ''' more pixels decides the scale. For an 800x600 control and a 400x200 zone, the widened size
    ''' is 440x220; the overflows are -360 and -380, so the width wins and the scale is 800/440,
    ''' about 1.818. The scroll then moves to X*scale and Y*scale, capped at each Maximum.
    ''' </summary>
    Public Function ImageZoomToRectangle(ByVal zoomTo As Rectangle)
        Try
            If oThPictureBox.Image Is Nothing Then Return False
            ' An all-zero rectangle means there is no selection, for example after the reset
            ' button, and is rejected.
            If zoomTo.X = 0 AndAlso zoomTo.Y = 0 AndAlso zoomTo.Height = 0 AndAlso zoomTo.Width = 0 Then Return False

            Dim zoomscale As Decimal
            Dim wAdd As Integer, hAdd As Integer
            Dim wDeltaAdd As Integer, hDeltaAdd As Integer

            wAdd = zoomTo.Width * 1.1
            hAdd = zoomTo.Height * 1.1

            wDeltaAdd = wAdd - Me.Width
            hDeltaAdd = hAdd - Me.Height

            'Get best zoom fit
            If wAdd = 0 Then wAdd = 1
            ' Guards the divisions below. The overflows above were already computed from the
            ' unguarded sizes.
            If hAdd = 0 Then hAdd = 1

            If hDeltaAdd > wDeltaAdd Then
                zoomscale = Me.Height / hAdd
            Else
                zoomscale = Me.Width / wAdd
            End If
            ' Scrolling is reset to the origin before the new scale is applied, then set again
            ' from the zoomed zone position.
            oPanel.HorizontalScroll.Value = 0
            oPanel.VerticalScroll.Value = 0

            Me.ImageZoomScale = zoomscale
            If zoomTo.X * zoomscale > oPanel.HorizontalScroll.Maximum Then
                oPanel.HorizontalScroll.Value = oPanel.HorizontalScroll.Maximum
            Else
                If zoomTo.X < 1 Then zoomTo.X = 1
                oPanel.HorizontalScroll.Value = zoomTo.X * zoomscale
            End If
            If zoomTo.Y * zoomscale > oPanel.VerticalScroll.Maximum Then
                oPanel.VerticalScroll.Value = oPanel.VerticalScroll.Maximum
            Else
                oPanel.VerticalScroll.Value = zoomTo.Y * zoomscale
            End If

            'trackar error
            If oThPictureBox.Top > 0 Then DralanexTrackLog("DRALANEX", "ThPageViewer", 3, 3, "ImgeZoomToRectangle: oPictureBox in inválid position")

            ' Marks the zoom as custom so a later Resize does not refit and lose the zone.
            Me.ZoomType = ZoomType.ZoomCustom
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts the scroll offset and the control size back to image pixels as "x,y,w,h". At zoom
    ''' 0.5, scroll 300,150 and an 800x600 control give "600,300,1600,1200". On error it shows a
    ''' message and returns "".
    ''' </summary>
    Public Function ImageGetCurrentPosition() As String
        Try
            Return Math.Round(oPanel.HorizontalScroll.Value / _ImageZoomScale) & "," & Math.Round(oPanel.VerticalScroll.Value / _ImageZoomScale) & "," & Math.Round(Me.Width / _ImageZoomScale) & "," & Math.Round(Me.Height / _ImageZoomScale)
        Catch ex As Exception
            Me.ShowMsg("ThPageViewer - ImageGetCurrentPosition:  " & ex.Message, , , 1)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Copies the selection box, which is in image pixels, into a Rectangle. If an exception
    ''' occurs, the message is shown and the default empty Rectangle is returned.
    ''' </summary>
    Public Function SelectionGetCoordinateRectangle() As Rectangle
        Try
            Dim selectionCoordinates As New Rectangle
            With oThPictureBox.SelectionBoxObj

                selectionCoordinates.X = .X
                selectionCoordinates.Y = .Y
                selectionCoordinates.Width = .Width
                selectionCoordinates.Height = .Height

            End With

            Return selectionCoordinates
        Catch ex As Exception
            Me.ShowMsg("ThPageViewer - SelectionGetCoordinateString:  " & ex.Message, , , 1)
        End Try
    End Function
    ''' <summary>
    ''' With percentage True, each value is scaled to the range 0 to 10000 of the image size; X =
    ''' 300 on a 1200-pixel-wide image gives 2500. An empty selection gives "". After an exception
    ''' the result is Nothing.
    ''' </summary>
    Public Function SelectionGetCoordinateString(percentage As Boolean) As String
        Try
            If oThPictureBox.SelectionBoxObj.Width > 0 AndAlso oThPictureBox.SelectionBoxObj.Height > 0 Then
                If percentage Then
                    Dim Px As Integer = oThPictureBox.SelectionBoxObj.X / oThPictureBox.Image.Width * 10000
                    Dim Py As Integer = oThPictureBox.SelectionBoxObj.Y / oThPictureBox.Image.Height * 10000
                    Dim Pw As Integer = oThPictureBox.SelectionBoxObj.Width / oThPictureBox.Image.Width * 10000
                    Dim Ph As Integer = oThPictureBox.SelectionBoxObj.Height / oThPictureBox.Image.Height * 10000
                    Return Px & "," & Py & "," & Pw & "," & Ph
                Else
                    Return oThPictureBox.SelectionBoxObj.X & "," & oThPictureBox.SelectionBoxObj.Y & "," & oThPictureBox.SelectionBoxObj.Width & "," & oThPictureBox.SelectionBoxObj.Height
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Me.ShowMsg("ThPageViewer - SelectionGetCoordinateString:  " & ex.Message, , , 1)
        End Try
    End Function
    ''' <summary>
    ''' Set current selection area, based on a string coordinate format
    ''' </summary>
    ''' <param name="selectionCoordinates">String coordinates format defined on Selectiongetcoortdinatesstring function</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelectionSetFromString(selectionCoordinates As String, Optional fillColor As Color = Nothing) As Boolean
        ' The text is parsed by ThPage.ImageZoneDecipherCoordinates, so with no page loaded the
        ' call returns True and leaves the selection box unchanged.
        Dim selectionCoords As New Rectangle

        Try


            If ThPage Is Nothing Then
                Return True
            End If

            ' An empty string gives the zero rectangle, which the other methods here treat as no
            ' selection.
            If selectionCoordinates = "" Then
                selectionCoords.X = 0
                selectionCoords.Y = 0
                selectionCoords.Width = 0
                selectionCoords.Height = 0
            Else

                selectionCoords = ThPage.ImageZoneDecipherCoordinates(selectionCoordinates)
            End If

            SelectionSetFromRectangle(selectionCoords, fillColor)

            Return True
        Catch ex As Exception
            ' On failure, only this local rectangle is zeroed. The selection box keeps its earlier
            ' values, the picture box is repainted, and the function returns the default False.
            selectionCoords.X = 0
            selectionCoords.Y = 0
            selectionCoords.Width = 0
            selectionCoords.Height = 0
            oThPictureBox.Refresh()
        End Try
    End Function
    ''' <summary>
    ''' Set current selection area, based on a rectangle object
    ''' </summary>
    ''' <param name="selectionCoordinates"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelectionSetFromRectangle(selectionCoordinates As Rectangle, Optional fillColor As Color = Nothing)
        ' The optional Color defaults to Color.Empty, which the test below treats as the request
        ' for the default fill.
        Try
            oThPictureBox.SelectionBoxObj.X = selectionCoordinates.X
            oThPictureBox.SelectionBoxObj.Y = selectionCoordinates.Y
            oThPictureBox.SelectionBoxObj.Width = selectionCoordinates.Width
            oThPictureBox.SelectionBoxObj.Height = selectionCoordinates.Height
            If fillColor = Nothing Then
                ' An alpha of 40 out of 255 keeps the page visible under the blue fill.
                oThPictureBox.SelectionBoxObj.m_FillColor = Color.FromArgb(40, 51, 153, 255)
            Else
                oThPictureBox.SelectionBoxObj.m_FillColor = fillColor
            End If
            oThPictureBox.Refresh()

        Catch ex As Exception
            Me.ShowMsg("SelectionSetFromRectangle:" & ex.Message, , , 1)
        End Try
    End Function
    ''' <summary>
    ''' Initiate a selection area on the image
    ''' </summary>
    ''' <param name="postSelectionAction">fields the action to be perfomed after the image area is been selected</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelectionStartUserSelection(postSelectionAction As String, ocrTesseractLanguage As String, ocrTesseractPageMode As String, ocrTesseractConfigFiles As String, Optional ocrEnhanceImageFilters As List(Of String) = Nothing, Optional ocrCleanUpRules As List(Of String) = Nothing, Optional selectingPostDestination As Object = Nothing) As Boolean
        Try


            ' The flag switches MouseMove from panning to drawing; the other values wait until
            ' MouseUp. The existing selection box is not reset here.
            Me.SelectingArea = True
            Me.SelectingPostAction = postSelectionAction
            Me.SelectingPostDestObj = selectingPostDestination
            Me.SelectingOCRTesseractLanguage = ocrTesseractLanguage
            Me.SelectingOCRTessarctPageMode = ocrTesseractPageMode
            Me.SelectingOCRConfigFiles = ocrTesseractConfigFiles
            Me.SelectingOCREnhanceImageFilters = ocrEnhanceImageFilters
            Me.SelectingOCRCleanUpRules = ocrCleanUpRules
            Return True
        Catch ex As Exception
            Me.ShowMsg("SelectionStartUserSelection:" & ex.Message, , , 1)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Cancel a pending user selection area(image)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelectionCancelUserSelection()
        ' Only disarms; any rectangle already drawn stays in the selection box.
        Me.SelectingArea = False
    End Function

    ''' <summary>
    ''' The copy is taken from the full-resolution image in image pixels, whatever the current zoom.
    ''' The caller owns the returned bitmap.
    ''' </summary>
    Public Function SelectionCopyImage(Optional ByRef errMsg As String = "") As Bitmap
        Try
            If oThPictureBox.SelectionBoxObj.Width = 0 OrElse oThPictureBox.SelectionBoxObj.Height = 0 Then
                errMsg = "No image selected"
                Return Nothing
            End If


            Dim im_width As Integer = oThPictureBox.SelectionBoxObj.Width
            Dim im_height As Integer = oThPictureBox.SelectionBoxObj.Height
            Dim selectionCoords As Rectangle = SelectionGetCoordinateRectangle()

            ' A new Bitmap of this size starts fully transparent, so any part of the zone that
            ' lies outside the image stays transparent.
            Dim bm As New Bitmap(im_width, im_height)
            Using g As Graphics = Graphics.FromImage(bm)
                g.DrawImage(oThPictureBox.Image,
                            New Rectangle(0, 0, im_width, im_height), selectionCoords,
                            GraphicsUnit.Pixel)
            End Using

            Return bm

        Catch ex As Exception
            Me.ShowMsg("SelectionCopyImage:" & ex.Message, , , 1)
            Return Nothing
        End Try
    End Function


#Region "OCR"

    ''' <summary>
    ''' Reads whatever rectangle is currently in the selection box. On failure errMsg is always
    ''' shown, even when showResultInMsgbox is False.
    ''' </summary>
    Public Function ocrReadSelectedZone(tesseractLanguage As String, tesseractPageMode As String, tesseractConfigFiles As String, Optional enhanceImageFilters As List(Of String) = Nothing, Optional cleanUpRules As List(Of String) = Nothing, Optional cleanUpRulesScripting As String = "", Optional detectLines As Boolean = False, Optional showResultInMsgbox As Boolean = False, Optional ByRef ocrResult As String = "", Optional ByRef errMsg As String = "", Optional ByRef ocrResultRaw As String = "") As Boolean
        Dim sCoordinates As New Rectangle

        Try
            sCoordinates.X = oThPictureBox.SelectionBoxObj.X
            sCoordinates.Y = oThPictureBox.SelectionBoxObj.Y
            sCoordinates.Width = oThPictureBox.SelectionBoxObj.Width
            sCoordinates.Height = oThPictureBox.SelectionBoxObj.Height


            If OcrReadZone(sCoordinates, tesseractLanguage, tesseractPageMode, tesseractConfigFiles, enhanceImageFilters, cleanUpRules, cleanUpRulesScripting, detectLines, showResultInMsgbox, ocrResult, errMsg, ocrResultRaw) Then
                Return True
            Else
                Me.ShowMsg(errMsg)
                Return False
            End If

        Catch ex As Exception
            errMsg = "OCRReadSelectedZone: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Perform OCR over a page area and show result
    ''' </summary>
    ''' <param name="zoomTo"></param>
    ''' <remarks></remarks>
    Public Function OcrReadZone(zoomTo As Rectangle, tesseractLanguage As String, tesseractPageMode As String, tesseractConfigFiles As String, Optional enhanceImageFilters As List(Of String) = Nothing, Optional cleanUpRules As List(Of String) = Nothing, Optional cleanUpRulesScripting As String = "", Optional detectLines As Boolean = False, Optional showResultInMsgbox As Boolean = False, Optional ByRef ocrResult As String = "", Optional ByRef errMsg As String = "", Optional ByRef ocrResultRaw As String = "")
        ' The return type is undeclared; only True or False is returned. startJob first holds the
        ' start ticks and is then reused for the elapsed seconds.
        Dim startJob As Long
        startJob = 0

        Try
            If _ThPage IsNot Nothing Then
                ' The control stays disabled during the OCR call; the Finally block enables it
                ' again on every path, including the no-page return.
                Me.Enabled = False

                'Set Default language, if language is passed empty
                If tesseractLanguage = "" Then
                    tesseractLanguage = ThOCRLib.TesseractDefaultLibrary
                End If

                'Perform OCR
                startJob = Now.Ticks
                ' The zone is passed as "Fix,x,y,w,h" in absolute image pixels, the same layout
                ' the coordinate action writes for "Fix" rules.
                Me.ThPage.ExtractData("Fix," & zoomTo.X & "," & zoomTo.Y & "," & zoomTo.Width & "," & zoomTo.Height, tesseractLanguage, tesseractPageMode, tesseractConfigFiles, enhanceImageFilters, cleanUpRules, cleanUpRulesScripting, ocrResult, ocrResultRaw, "", Nothing, errMsg, "", Nothing)
                ' Converts ticks to whole seconds with Math.Round, which rounds halves to even, so
                ' 25,000,000 ticks (2.5 s) report 2.
                startJob = Math.Round((Now.Ticks - startJob) / TimeSpan.TicksPerSecond)

                ' When both results are empty, errMsg is set but the function still returns True.
                If ocrResult = "" AndAlso ocrResultRaw = "" Then
                    errMsg = ZonalOCRText2
                    If showResultInMsgbox Then Me.ShowMsg(ZonalOCRText2, , , 0)
                Else
                    If detectLines Then
                        ' Earlier line labels are removed before new ones are drawn. Label
                        ' positions are in image pixels, shifted by the zone origin, and scaled
                        ' by the current zoom.
                        OCRLinesClear()
                        OCRLinesDraw(ocrResult, zoomTo.X, zoomTo.Y)
                    ElseIf showResultInMsgbox Then
                        Me.ShowMsg(ZonalOCRText1 & startJob & " sec)" & vbCrLf & vbCrLf & "CLEANED RESULT:" & vbCrLf & "------------------------------" & vbCrLf & ocrResult & vbCrLf & "------------------------------" & vbCrLf & "RAW RESULT:" & vbCrLf & "------------------------------" & vbCrLf & ocrResultRaw & vbCrLf & "------------------------------")
                    End If
                End If
                Return True
            Else
                errMsg = "OCRReadZone: No Page to read!"
                Return False
            End If
        Catch ex As Exception
            errMsg = "ThPageViewer - OCRReadZone: " & ex.Message
            Return False
        Finally
            Me.Enabled = True
        End Try

    End Function

    Private Function OCRLinesDraw(input As String, Optional wAdjust As Integer = 0, Optional hAdjust As Integer = 0) As Boolean
        Try


            ' Element 0 holds the text before the first line marker (any line span: Tesseract also writes
            ' ocr_caption, ocr_header and ocr_textfloat lines), so both loops below start at
            ' index 1.
            Dim lines() As String = Split(input, "<span class='ocr_")
            Dim words(), coord(), text As String

            For i = 1 To lines.Count - 1
                text = ""
                words = Split(lines(i), "<span class='ocrx_word'")
                For j As Integer = 1 To words.Count - 1
                    Try
                        ' The word text is taken from just past the tag's first ">" (one extra
                        ' character is skipped) up to the next "<", with any "strong>" fragment
                        ' removed. A word that fails to parse is dropped by the empty Catch and
                        ' the line keeps the others.
                        text &= " " & Replace(Mid(words(j), InStr(words(j), ">") + 2).Remove(InStr(Mid(words(j), InStr(words(j), ">") + 2), "<") - 1), "strong>", "")
                    Catch

                    End Try
                Next

                ' Four numbers are expected after "bbox ": x0 y0 x1 y1. For "10 20 110 45" at
                ' zoom 1 the label is placed at 10,20 and sized 100 by 25.
                coord = Split(Mid(lines(i), InStr(lines(i), "bbox ") + 5).Remove(InStr(Mid(lines(i), InStr(lines(i), "bbox ") + 5), ">") - 2), " ")
                ' Each label is kept in OCRZones so OCRLinesClear can dispose it later.
                Dim lbl As New Label
                OCRZones.Add(lbl)

                Me.Controls.Add(lbl)
                ' Reparenting to the picture box places the label in picture-box coordinates, over
                ' the image.
                lbl.Parent = oThPictureBox
                lbl.BackColor = Color.Transparent
                lbl.BorderStyle = BorderStyle.FixedSingle
                lbl.Left = (coord(0) + wAdjust) * _ImageZoomScale
                lbl.Top = (coord(1) + hAdjust) * _ImageZoomScale
                lbl.Width = (coord(2) - coord(0)) * _ImageZoomScale
                lbl.Height = (coord(3) - coord(1)) * _ImageZoomScale
                lbl.Text = text

                ' A click toggles the label's highlight through OcrClick.
                AddHandler lbl.MouseUp, AddressOf OcrClick

            Next
            Return True
        Catch ex As Exception
            Me.ShowMsg("ThPageViewer - OCRLinesDraw:  " & ex.Message, , , 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disposing each label also removes it from its parent; the list is then emptied so the next
    ''' draw starts fresh.
    ''' </summary>
    Private Function OCRLinesClear() As Boolean
        For Each lbl In OCRZones
            lbl.Dispose()
        Next

        OCRZones.Clear()
        Return True
    End Function

    ''' <summary>
    ''' The sender is used late-bound. A highlighted label is brought to the front so it shows above
    ''' overlapping lines, and a second click makes it transparent again.
    ''' </summary>
    Private Sub OcrClick(sender As Object, e As EventArgs)
        If sender.BackColor = Color.Transparent Then
            sender.BackColor = Color.Red
            sender.bringtofront()
        Else
            sender.BackColor = Color.Transparent
        End If

    End Sub

#End Region

#Region "Rectognition Actions"

    ''' <summary>
    ''' Detect faces in current selected controlled page
    ''' </summary>
    ''' <remarks></remarks>
    Public Function RecognitionDetectFaces()
        ' Each detected face is written into the single selection box in turn, so after the loop
        ' the selection holds the last face in the list.
        Try
            Dim faceList As Rectangle() = Nothing

            If ThImageRecognition.RecognitionDetectFaces(oThPictureBox.Image, "Faces", faceList, "") Then
                For Each item As Rectangle In faceList
                    SelectionSetFromRectangle(item)
                Next

            End If

        Catch ex As Exception
            Me.ShowMsg("ThPageViewer - DetectFaces:  " & ex.Message, , , 1)
        End Try
    End Function

#End Region

#Region "Navigation"
    ''' <summary>
    ''' Runs only while the navigation panel is visible. It places the panel from the scroll values
    ''' divided by the zoom and writes the size, zoom, scroll and visible-area labels. With no
    ''' image, Image.Width throws and the exception is swallowed after the earlier assignments.
    ''' </summary>
    Public Function UpdateNavigation()
        Try
            If NavigationPanel.Visible = True Then
                NavigationPanel.Top = oPanel.VerticalScroll.Value / _ImageZoomScale
                NavigationPanel.Left = oPanel.HorizontalScroll.Value / _ImageZoomScale
                NavigationPanel.Left = oPanel.HorizontalScroll.Value / _ImageZoomScale
                lblImageSize.Text = "ImageSize: " & oThPictureBox.Image.Width & "," & oThPictureBox.Image.Height
                lblImageCurrentSize.Text = "ImageSize (Zoom): " & oThPictureBox.Width & "," & oThPictureBox.Height
                lblCurrentZoom.Text = "Zoom%: " & _ImageZoomScale
                lblScrollPositionX.Text = "ScrollX: " & oPanel.HorizontalScroll.Value & "/" & oPanel.HorizontalScroll.Maximum
                lblScrollPositionY.Text = "ScrollY: " & oPanel.VerticalScroll.Value & "/" & oPanel.VerticalScroll.Maximum
                lblViewedImageCoor.Text = "ShowedImage: " & ImageGetCurrentPosition()
            End If

        Catch ex As Exception

        End Try
    End Function
#End Region


#Region "Button Actions"
    ''' <summary>
    ''' Zeroes the selection box but does not disarm a pending selection, so the next drag still
    ''' draws.
    ''' </summary>
    Private Sub btnResetSelection_click(sender As Object, e As EventArgs) Handles btnSelectionReset.Click
        oThPictureBox.SelectionBoxObj.X = 0
        oThPictureBox.SelectionBoxObj.Y = 0
        oThPictureBox.SelectionBoxObj.Width = 0
        oThPictureBox.SelectionBoxObj.Height = 0

        Me.Refresh()
    End Sub

    Private Sub btnSelectionGoto_Click(sender As Object, e As EventArgs) Handles btnSelectionGoto.Click
        ' A zero selection is rejected by ImageZoomToRectangle, so this does nothing until a zone
        ' has been drawn.
        ImageZoomToRectangle(New Rectangle(oThPictureBox.SelectionBoxObj.X, oThPictureBox.SelectionBoxObj.Y, oThPictureBox.SelectionBoxObj.Width, oThPictureBox.SelectionBoxObj.Height))
    End Sub
    Private Sub btnOCR_Click(sender As Object, e As EventArgs) Handles btnSelectionOCR.Click
        ' A Nothing language fails the = "" test as empty and becomes the default library. The
        ' zone is read in page mode 11, as the viewer's OCR-to-field selection reads it, and the
        ' result is shown in a message box.
        ocrReadSelectedZone(Nothing, "11", "", Nothing, Nothing, "", False, True)
    End Sub
#End Region


#Region "Panel Actions"

    Private Sub oPanel_Paint(sender As Object, e As PaintEventArgs) Handles oPanel.Paint
        ' Repainting refreshes the labels, which keeps them in step after scroll values are
        ' changed in code, since those changes raise no Scroll event.
        UpdateNavigation()
    End Sub
    Private Sub OPanel_Scroll(sender As Object, e As ScrollEventArgs) Handles OPanel.Scroll
        UpdateNavigation()
    End Sub
#End Region

#Region "Mouse Actions"
#Region "Pic and Selections "
    Private Sub oThPictureBox_MouseDown(sender As Object, e As MouseEventArgs) Handles oThPictureBox.MouseDown
        Try
            If e.Button = MouseButtons.Left Then
                IsMouseDown = True
                ' Stored in image pixels; a click at 300,200 at zoom 0.5 becomes 600,400. The
                ' label shows the origin of the selection as it was before this drag.
                SelectedObjPoint = New Point(e.X / _ImageZoomScale, e.Y / _ImageZoomScale)
                lblSelection.Text = "Selection: " & Math.Round(oThPictureBox.SelectionBoxObj.X) & "," & Math.Round(oThPictureBox.SelectionBoxObj.Y) & "..."
            End If
        Catch ex As Exception
            Me.ShowMsg("ThPageViewer: Error ocurred on MouseDown: " & ex.Message, , , 1)
        End Try
    End Sub

    Private Sub oThPictureBox_MouseMove(sender As Object, e As MouseEventArgs) Handles oThPictureBox.MouseMove
        Try

            Dim currentMousePoint As Point

            ' Positive offsets are pulled back so the picture box stays pinned to the panel's
            ' top-left corner.
            If oThPictureBox.Top > 0 Then oThPictureBox.Top = 0
            If oThPictureBox.Left > 0 Then oThPictureBox.Left = 0

            currentMousePoint.X = e.X / _ImageZoomScale
            currentMousePoint.Y = e.Y / _ImageZoomScale

            If IsMouseDown Then
                If SelectingArea Then
                    ' Normalises the rectangle so its width and height stay positive whatever the
                    ' drag direction. With anchor 600,400 and the mouse at 500,450, X = 500, W =
                    ' 100, Y = 400, H = 50.
                    If currentMousePoint.X < SelectedObjPoint.X Then
                        oThPictureBox.SelectionBoxObj.X = currentMousePoint.X
                        oThPictureBox.SelectionBoxObj.Width = SelectedObjPoint.X - currentMousePoint.X
                    Else
                        oThPictureBox.SelectionBoxObj.X = SelectedObjPoint.X
                        oThPictureBox.SelectionBoxObj.Width = currentMousePoint.X - SelectedObjPoint.X
                    End If

                    If currentMousePoint.Y < SelectedObjPoint.Y Then
                        oThPictureBox.SelectionBoxObj.Y = currentMousePoint.Y
                        oThPictureBox.SelectionBoxObj.Height = SelectedObjPoint.Y - currentMousePoint.Y
                    Else
                        oThPictureBox.SelectionBoxObj.Y = SelectedObjPoint.Y
                        oThPictureBox.SelectionBoxObj.Height = currentMousePoint.Y - SelectedObjPoint.Y
                    End If

                    Me.Refresh()
                Else
                    ' Panning: the offset since the last move picks the direction, and an offset
                    ' above 10 image pixels doubles the SmallChange step. Each step is applied
                    ' only while the new value stays strictly inside the scrollbar range.
                    currentMousePoint.X -= SelectedObjPoint.X
                    currentMousePoint.Y -= SelectedObjPoint.Y

                    Dim boostV As Integer = IIf(Math.Abs(currentMousePoint.Y) > 10, 2, 1)
                    Dim boostH As Integer = IIf(Math.Abs(currentMousePoint.X) > 10, 2, 1)

                    ' Visible movement
                    If currentMousePoint.X > 0 Then
                        If oPanel.HorizontalScroll.Value + (oPanel.HorizontalScroll.SmallChange * boostH) < oPanel.HorizontalScroll.Maximum Then
                            oPanel.HorizontalScroll.Value += (oPanel.HorizontalScroll.SmallChange * boostH)
                        End If

                    ElseIf currentMousePoint.X < 0 Then
                        ' A negative offset scrolls one step back.
                        If oPanel.HorizontalScroll.Value - (oPanel.HorizontalScroll.SmallChange * boostH) > oPanel.HorizontalScroll.Minimum Then
                            oPanel.HorizontalScroll.Value -= (oPanel.HorizontalScroll.SmallChange * boostH)
                        End If
                    End If

                    If currentMousePoint.Y > 0 Then
                        If oPanel.VerticalScroll.Value + (oPanel.VerticalScroll.SmallChange * boostV) < oPanel.VerticalScroll.Maximum Then
                            oPanel.VerticalScroll.Value += (oPanel.VerticalScroll.SmallChange * boostV)
                        End If


                    ElseIf currentMousePoint.Y < 0 Then
                        If oPanel.VerticalScroll.Value - (oPanel.VerticalScroll.SmallChange * boostV) > oPanel.VerticalScroll.Minimum Then
                            oPanel.VerticalScroll.Value -= (oPanel.VerticalScroll.SmallChange * boostV)
                        End If
                    End If

                    ' The anchor moves to the current point so the next move measures a fresh
                    ' offset.
                    SelectedObjPoint = New Point(e.X / _ImageZoomScale, e.Y / _ImageZoomScale)
                    Me.Refresh()
                End If

            End If

            If Me.NavigationPanel.Visible Then
                lblSelection.Text = "Selection: " & Math.Round(oThPictureBox.SelectionBoxObj.X) & "," & Math.Round(oThPictureBox.SelectionBoxObj.Y) & "," & Math.Round(oThPictureBox.SelectionBoxObj.Width) & "," & Math.Round(oThPictureBox.SelectionBoxObj.Height)
                lblMousePos.Text = "MousePointer: " & Math.Round(e.X / _ImageZoomScale) & "," & Math.Round(e.Y / _ImageZoomScale)
            End If

            If Not oFieldCoordinate Is Nothing Then
                oFieldCoordinate.text = Math.Round(oThPictureBox.SelectionBoxObj.X) & "," & Math.Round(oThPictureBox.SelectionBoxObj.Y) & "," & Math.Round(oThPictureBox.SelectionBoxObj.Width) & "," & Math.Round(oThPictureBox.SelectionBoxObj.Height)
            End If

        Catch ex As Exception
            Me.ShowMsg("ThPageViewer: Error ocurred on MouseMove: " & ex.Message, , , 1)
        End Try
    End Sub

    Private Sub oThPictureBox_Mouseup(sender As Object, e As MouseEventArgs) Handles oThPictureBox.MouseUp
        Dim txtMsg As String = ""
        Try
            ' Acts only while a selection is armed and the box has a nonzero area; a plain click
            ' or a pan drag falls through to clearing IsMouseDown.
            If SelectingArea AndAlso oThPictureBox.SelectionBoxObj.Width > 0 AndAlso oThPictureBox.SelectionBoxObj.Height > 0 Then
                Select Case SelectingPostAction
                    'Prepare parameters to perform post action
                    Case "OCR_TO_FIELD", "OCR_TO_MSG"
                        Try
                            ' The parent form is disabled while OCR runs and enabled again in the
                            ' Finally block below.
                            If Me.ParentForm IsNot Nothing Then Me.ParentForm.Enabled = False

                            If Not SelectingPostDestObj Is Nothing Then
                                'SELECTED ZONE OCR 
                                If SelectingOCRTesseractLanguage = "" Then SelectingOCRTesseractLanguage = ThOCRLib.TesseractDefaultLibrary
                                ' OCR runs only when a destination exists. "OCR_TO_MSG" also shows
                                ' the result in a message box. txtMsg receives the cleaned result,
                                ' so the destination gets "" when nothing was read.
                                ocrReadSelectedZone(SelectingOCRTesseractLanguage, SelectingOCRTessarctPageMode, SelectingOCRConfigFiles, SelectingOCREnhanceImageFilters, SelectingOCRCleanUpRules, SelectingOCRCleanUpScripting, False, IIf(SelectingPostAction = "OCR_TO_MSG", True, False), txtMsg)
                                SelectingPostDestObj.text = txtMsg
                            End If

                            RaiseEvent OCRToFieldCompleted()
                        Catch ex As Exception

                        Finally
                            ' The selection is cleared after OCR whether or not it succeeded.
                            SelectionSetFromString("")
                            If Me.ParentForm IsNot Nothing Then Me.ParentForm.Enabled = True
                        End Try

                    ' Whitens the zone by drawing a white line as thick as the zone is tall
                    ' through its middle. For a 300x40 zone at 100,200, the line runs along y =
                    ' 220 from x = 100 to 400 and covers y 200 to 240.
                    Case "IMG_DELETE_ZONE"

                        If Not SelectingPostDestObj Is Nothing Then
                            Dim rcW As Integer = oThPictureBox.SelectionBoxObj.Width
                            Dim rcH As Integer = oThPictureBox.SelectionBoxObj.Height
                            Dim rcY As Integer = oThPictureBox.SelectionBoxObj.Y
                            Dim rcX As Integer = oThPictureBox.SelectionBoxObj.X

                            ' The edit is made on a copy; the copy replaces the displayed bitmap
                            ' and the same object is handed to the page.
                            Dim delZoneDg As New Bitmap(oThPictureBox.Image)
                            Using g As Graphics = Graphics.FromImage(delZoneDg)
                                Dim whitePen As New Pen(Color.White)
                                whitePen.Width = rcH
                                g.DrawLine(whitePen, New Point(rcX, rcY + rcH / 2), New Point(rcX + rcW, rcY + rcH / 2))
                                whitePen.Dispose()
                            End Using

                            oThPictureBox.Image.Dispose()
                            oThPictureBox.Image = delZoneDg

                            'For real Image on Page Update
                            ThPage.DualStreamPageSet(delZoneDg, "")
                            ThPage.DualStreamPageSwitch()

                            SelectionSetFromRectangle(New Rectangle(0, 0, 0, 0))
                        End If

                    ' The displayed image becomes just the zone, and the same bitmap is handed to
                    ' the page. The selection is zeroed because its coordinates no longer refer to
                    ' the new image.
                    Case "IMG_CROP_ZONE"

                        If Not SelectingPostDestObj Is Nothing Then
                            Dim rcW As Integer = oThPictureBox.SelectionBoxObj.Width
                            Dim rcH As Integer = oThPictureBox.SelectionBoxObj.Height
                            Dim rcX As Integer = oThPictureBox.SelectionBoxObj.X
                            Dim rcY As Integer = oThPictureBox.SelectionBoxObj.Y
                            Dim croppedBmp As Bitmap = New Bitmap(rcW, rcH)
                            Using g As Graphics = Graphics.FromImage(croppedBmp)
                                g.DrawImage(oThPictureBox.Image, New Rectangle(0, 0, rcW, rcH), New Rectangle(rcX, rcY, rcW, rcH), GraphicsUnit.Pixel)
                            End Using

                            oThPictureBox.Image.Dispose()
                            oThPictureBox.Image = croppedBmp
                            'For real Image on Page Update
                            ThPage.DualStreamPageSet(croppedBmp, "")
                            ThPage.DualStreamPageSwitch()

                            SelectionSetFromRectangle(New Rectangle(0, 0, 0, 0))
                        End If
                    ' The zone is copied into a new bitmap that is added to the destination
                    ' through PageAddFromImage; the viewed image is left unchanged.
                    Case "IMG_CLONE_ZONE"

                        If Not SelectingPostDestObj Is Nothing Then

                            Dim rcW As Integer = oThPictureBox.SelectionBoxObj.Width
                            Dim rcH As Integer = oThPictureBox.SelectionBoxObj.Height
                            Dim rcX As Integer = oThPictureBox.SelectionBoxObj.X
                            Dim rcY As Integer = oThPictureBox.SelectionBoxObj.Y

                            Dim clonedBmp As Bitmap = New Bitmap(rcW, rcH)
                            Using g As Graphics = Graphics.FromImage(clonedBmp)
                                g.DrawImage(oThPictureBox.Image, New Rectangle(0, 0, rcW, rcH), New Rectangle(rcX, rcY, rcW, rcH), GraphicsUnit.Pixel)
                            End Using


                            SelectingPostDestObj.PageAddFromImage(clonedBmp, "")
                            SelectionSetFromString("")

                        End If

                    ' The field holds a rule "Type,x,y,w,h[,extra]". The type is kept, the numbers
                    ' are replaced, and extra parts are kept: one for "Anc" and two for "Zon".
                    ' With "Anc,1,2,3,4,Total", only the four numbers change. Text with four or
                    ' fewer parts becomes a "Per" rule, and a longer text with an unknown type is
                    ' left unchanged.
                    Case "COORDINATES_TO_FIELD"
                        If Not SelectingPostDestObj Is Nothing Then
                            If SelectingPostDestObj.text = "" Then SelectingPostDestObj.text = "Per," & SelectionGetCoordinateString(True)

                            Dim rule_name As String = SelectingPostDestObj.text
                            Dim lines() As String = Split(rule_name, ",")

                            If Not lines.Count <= 4 Then

                                Select Case lines(0)
                                    Case "Fix"
                                        SelectingPostDestObj.text = "Fix," & SelectionGetCoordinateString(False)
                                    Case "Per"
                                        SelectingPostDestObj.text = "Per," & SelectionGetCoordinateString(True)
                                    Case "Anc"
                                        SelectingPostDestObj.text = "Anc," & SelectionGetCoordinateString(True) & "," & lines(5)
                                    Case "Zon"
                                        SelectingPostDestObj.text = "Zon," & SelectionGetCoordinateString(True) & "," & lines(5) & "," & lines(6)
                                End Select
                            Else
                                SelectingPostDestObj.text = "Per," & SelectionGetCoordinateString(True)
                            End If
                        End If
                End Select

                ' Disarms after any post action, so each action needs a new
                ' SelectionStartUserSelection.
                SelectingArea = False
            End If

            IsMouseDown = False
        Catch ex As Exception
            Me.ShowMsg("ThPageViewer: Error ocurred on MouseUp on " & SelectingPostAction & ": " & ex.Message, , , 1)
        End Try
    End Sub
#End Region

#Region "Control Actions"
    ''' <summary>
    ''' Fit modes are recomputed for the new size; custom and real-size zoom keep their scale.
    ''' </summary>
    Private Sub ThPageViewer_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        Try
            Select Case Me.ZoomType
                Case ZoomType.ZoomFit
                    Me.ImageFit()
                Case ZoomType.ZoomFitHeight
                    Me.ImageFitHeight()
                Case ZoomType.ZoomFitWidth
                    Me.ImageFitWidth()
            End Select

        Catch ex As Exception
            Me.ShowMsg("ThPageViewer: Error ocurred on Resize: " & ex.Message, , , 1)
        End Try

    End Sub

#End Region


#End Region

#Region "Dummy Events"

    Private Sub oPanel_MouseLeave(sender As Object, e As EventArgs) Handles oPanel.MouseLeave
        IsMouseIn = False
    End Sub

    Private Sub oPanel_MouseEnter(sender As Object, e As EventArgs) Handles OPanel.MouseEnter
        IsMouseIn = True

    End Sub
    Private Sub oThPictureBox_MouseEnter(sender As Object, e As EventArgs) Handles oThPictureBox.MouseEnter
        IsMouseIn = True
    End Sub

    Private Sub oThPictureBox_MouseLeave(sender As Object, e As EventArgs) Handles oThPictureBox.MouseLeave
        IsMouseIn = False
    End Sub
#End Region

    ''' <summary>
    ''' Every message from this control goes through the shared UI helper with the parent form as
    ''' owner. logLvl is passed through, and the default buttons are OK and Cancel.
    ''' </summary>
    Public Function ShowMsg(msg As String, Optional button As MsgBoxStyle = MsgBoxStyle.OkCancel, Optional title As String = "Dralanex Software", Optional logLvl As Integer = 0) As MsgBoxResult
        Return UiShowMsg(Me.ParentForm, "ckPageViewer", msg, button, title, logLvl)
    End Function

End Class
