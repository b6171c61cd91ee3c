' Extends PictureBox to show an image at an adjustable zoom. It paints a translucent selection box
' over the image and lays recognized page lines and words on top as Label child controls. Setting
' ZoomValue resizes the control from the image size, then rebuilds the labels through
' pageObjectsRefresh. That rebuild first disposes the previous labels via OcrLinesClear.
' setDralanexRecoPage stores the page and its display flags, then triggers the same rebuild. The
' selection box and label positions are kept in image or page units and multiplied by the zoom
' only when painted or placed, so ZoomValue must be set while an image is loaded.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design

Public Class ThPictureBox
    Inherits PictureBox
    'zoom value for image (1.0 is 100%)
    Private _ZoomValue As Decimal
    'selection rectangle
    Public SelectionBoxObj As New ThRectangle
    Public SelectionBoxColor As Color
    'dralanex page object
    Public DralanexPage As CkRecoPage
    Public DralanexPageShowLines As Boolean = False
    Public DralanexPageShowWords As Boolean = True
    ''' <summary>
    ''' Labels created by pageObjectsRefresh are tracked here, so OcrLinesClear disposes exactly
    ''' those children and no other controls.
    ''' </summary>
    Public DralanexPageObjectList As New List(Of Label)
    Public Sub New() 'constructor method
        MyBase.New()
        'paint everything in WM_PAINT to reduce image flickering
        Me.SetStyle(System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)
        'enable user paint
        Me.SetStyle(System.Windows.Forms.ControlStyles.UserPaint, True)
        'enable double buffer
        Me.SetStyle(System.Windows.Forms.ControlStyles.DoubleBuffer, True)
    End Sub
    'define zoom value
    Property ZoomValue As Decimal
        Get
            'return defined field
            Return _ZoomValue
        End Get
        Set(ByVal value As Decimal)
            ' Without an image the new value is dropped. The zoom keeps its old value and nothing
            ' is resized.
            If Not Me.Image Is Nothing Then
                'check changing value 
                If value <> _ZoomValue Then
                    'param value into defined field
                    _ZoomValue = value
                    'reset control size
                    Me.Height = Me.Image.Height * _ZoomValue
                    ' Example: a 400 x 300 image at zoom 1.5 gives a 600 x 450 control, which
                    ' StretchImage then fills. The labels are rebuilt afterwards because their
                    ' positions depend on the zoom.
                    Me.Width = Me.Image.Width * _ZoomValue
                    'set size mode to stretch image
                    Me.SizeMode = PictureBoxSizeMode.StretchImage
                    'reset page objects
                    pageObjectsRefresh()
                End If
            End If
        End Set
    End Property
    Private Sub ThPictureBox_Paint _
        (ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
        Handles Me.Paint

        'create selection box rectangle
        Dim RectangleF As New RectangleF
        'define selection box
        Try
            ' The box is drawn only when both sides are positive, so a zero-size ThRectangle hides
            ' it. Any exception while drawing is caught and ignored, so the paint pass still
            ' completes.
            If Me.SelectionBoxObj.Width > 0 AndAlso Me.SelectionBoxObj.Height > 0 Then
                'width and height
                RectangleF.X = Me.SelectionBoxObj.X * Me._ZoomValue
                RectangleF.Y = Me.SelectionBoxObj.Y * Me._ZoomValue
                RectangleF.Width = Me.SelectionBoxObj.Width * Me._ZoomValue
                RectangleF.Height = Me.SelectionBoxObj.Height * Me._ZoomValue
                'define object brush
                Dim Brush As Brush = New System.Drawing.Drawing2D.LinearGradientBrush(RectangleF, Me.SelectionBoxObj.FillColor, Me.SelectionBoxObj.FillColor, LinearGradientMode.Vertical)
                ' The fill is drawn before the border, so the outline stays visible over the
                ' translucent fill.
                e.Graphics.FillRectangle(Brush, RectangleF)
                'define pen
                Dim Pen As New Pen(Me.SelectionBoxObj.BorderLineColor, Me.SelectionBoxObj.BorderLineWidth)
                Pen.DashStyle = Me.SelectionBoxObj.BorderLineType
                e.Graphics.DrawRectangle(Pen, RectangleF.X, RectangleF.Y, RectangleF.Width, RectangleF.Height)
                Pen.Dispose()
                Brush.Dispose()
            End If
        Catch ex As Exception
        End Try

    End Sub
    'function to paint object selection rectangle
    Public Function ShowRectangle(ByVal oRectangle As Rectangle, _
                ByVal rectangleColor As Color) As Object

        'create selection box rectangle
        Dim RectangleF As New RectangleF
        'define selection box
        If oRectangle.Width > 0 AndAlso oRectangle.Height > 0 Then
            'width and height
            RectangleF.X = oRectangle.X * Me._ZoomValue
            ' The passed rectangle is in image coordinates and is scaled by the zoom, the same way
            ' as the selection box.
            RectangleF.Y = oRectangle.Y * Me._ZoomValue
            RectangleF.Width = oRectangle.Width * Me._ZoomValue
            RectangleF.Height = oRectangle.Height * Me._ZoomValue
            'define object brush
            Dim Brush As Brush = New System.Drawing.Drawing2D.LinearGradientBrush(RectangleF, rectangleColor, rectangleColor, LinearGradientMode.Vertical)
            'paint rectangle background
            Dim G As Graphics = Me.CreateGraphics()
            ' Drawing goes to a Graphics from CreateGraphics rather than through the Paint
            ' handler. The rectangle is therefore not redrawn and disappears on the next repaint
            ' of the control.
            G.FillRectangle(Brush, RectangleF)
            'define pen
            Dim Pen As New Pen(rectangleColor, 2)
            ' Uses the selection box's dash style, but a fixed 2-pixel width and the passed color
            ' for both fill and border.
            Pen.DashStyle = Me.SelectionBoxObj.BorderLineType
            G.DrawRectangle(Pen, RectangleF.X, RectangleF.Y, RectangleF.Width, RectangleF.Height)
            G.Dispose()
            Pen.Dispose()
            Brush.Dispose()
        End If

    End Function
    ''' <summary>
    ''' Disposes each tracked label, which also detaches it from this control's Controls collection,
    ''' then empties the list. With clearPage set it also drops the page reference, so later
    ''' refreshes build nothing.
    ''' </summary>
    Public Function OcrLinesClear(ByVal clearPage As Boolean) As Boolean
        'clear objectlist layer
        For Each Objx As System.ComponentModel.Component In Me.DralanexPageObjectList
            Objx.Dispose()
        Next
        Me.DralanexPageObjectList.Clear()
        If clearPage Then Me.DralanexPage = Nothing
        Return True
    End Function
    'function to refresh ctfocr control objects
    Public Function pageObjectsRefresh() As Object
        Try
            ' The control stays hidden while labels are removed and recreated. The Finally block
            ' shows it again even if building fails.
            Me.Visible = False
            'clear objectlist layer
            Call Me.OcrLinesClear(False)

            ' With no page the old labels are still cleared, leaving the image bare.
            If Not Me.DralanexPage Is Nothing Then
                If Me.DralanexPageShowLines Then
                    For Each CkRecoLine As CkRecoLine In DralanexPage.PageLines
                        Dim oLabel As New Label
                        Me.DralanexPageObjectList.Add(oLabel)

                        Me.Controls.Add(oLabel)
                        oLabel.Parent = Me
                        oLabel.BackColor = Color.AliceBlue
                        oLabel.BorderStyle = BorderStyle.FixedSingle
                        ' Page coordinates are in ten-thousandths of the image size. Example: Left
                        ' 2500 on an 800-pixel-wide image is 2500 * 800 / 10000 = 200, and at zoom
                        ' 1.5 that becomes 300 pixels.
                        oLabel.Left = (CkRecoLine.Left * Me.Image.Width / 10000) * Me.ZoomValue
                        oLabel.Top = (CkRecoLine.Top * Me.Image.Height / 10000) * Me.ZoomValue
                        oLabel.Width = (CkRecoLine.Width * Me.Image.Width / 10000) * Me.ZoomValue
                        oLabel.Height = (CkRecoLine.Height * Me.Image.Height / 10000) * Me.ZoomValue
                        oLabel.Text = CkRecoLine.ReadString
                        AddHandler oLabel.MouseUp, AddressOf labelobject_MouseUp
                    Next
                End If
                ' Word labels do not depend on line labels. With both flags set, each word gets
                ' its own label in addition to its line's filled label.
                If Me.DralanexPageShowWords Then
                    For Each CkRecoLine As CkRecoLine In DralanexPage.PageLines
                        For Each CkRecoWord As CkRecoWord In CkRecoLine.Words
                            Dim oLabel As New Label
                            Me.DralanexPageObjectList.Add(oLabel)

                            Me.Controls.Add(oLabel)
                            oLabel.Parent = Me
                            ' A transparent background lets the image show through, unlike the
                            ' AliceBlue line labels.
                            oLabel.BackColor = Color.Transparent
                            oLabel.BorderStyle = BorderStyle.FixedSingle
                            oLabel.Left = (CkRecoWord.Left * Me.Image.Width / 10000) * Me.ZoomValue
                            oLabel.Top = (CkRecoWord.Top * Me.Image.Height / 10000) * Me.ZoomValue
                            oLabel.Width = (CkRecoWord.Width * Me.Image.Width / 10000) * Me.ZoomValue
                            oLabel.Height = (CkRecoWord.Height * Me.Image.Height / 10000) * Me.ZoomValue
                            oLabel.Text = CkRecoWord.ReadString

                            AddHandler oLabel.MouseUp, AddressOf labelobject_MouseUp
                        Next
                    Next
                End If
            End If
            'refresh control
            Me.Refresh()
            Me.PerformLayout()
            ' On an exception the Catch leaves the return value as Nothing, which a CBool
            ' conversion reads as False.
            Return True
        Catch ex As Exception
        Finally
            Me.Visible = True
        End Try

    End Function
    'set dralanex object reference from page
    Public Function setDralanexRecoPage(ByVal recoPage As CkRecoPage _
                                       , ByVal showLines As Boolean _
                                       , ByVal showWords As Boolean _
                                       , Optional ByVal offSetx As Integer = 0 _
                                       , Optional ByVal offSety As Integer = 0 _
                                       , Optional ByRef errMsg As String = "") As Boolean

        'define reference into defined field 
        Me.DralanexPage = recoPage
        Me.DralanexPageShowLines = showLines
        Me.DralanexPageShowWords = showWords

        ' Returns True when the rebuild finished and False when pageObjectsRefresh caught an
        ' exception.
        Return CBool(Me.pageObjectsRefresh())

    End Function
    Private Sub labelobject_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub

End Class
