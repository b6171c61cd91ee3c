' Holds a rectangle's position and size together with its border color, dash style, border width
' and fill color. ThPictureBox reads these values when painting its selection box. Coordinates are
' kept unscaled, and the picture box multiplies them by its zoom. X, Y, Width and Height read and
' write the same RectangleF that the RectangleF property exposes, so a change through either path
' shows up in the other.
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design
Imports System.Drawing.Drawing2D

Public Class ThRectangle
    ''' <summary>
    ''' The default border is opaque, while the fill uses the same RGB with alpha 40 of 255, so the
    ''' filled area stays see-through.
    ''' </summary>
    Private m_BorderLineColor As Color = Color.FromArgb(255, 51, 153, 255)
    ''' <summary>
    ''' This public field and the FillColor property share the same storage.
    ''' </summary>
    Public m_FillColor As Color = Color.FromArgb(40, 51, 153, 255)
    Private m_BorderLineType As DashStyle = DashStyle.Solid
    ''' <summary>
    ''' Passed straight to the Pen width when painted, so 1 gives a one-pixel outline.
    ''' </summary>
    Private m_BorderLineWidth As Integer = 1
    Private m_X As Single
    Private m_Y As Single
    Private m_Width As Single
    Private m_Height As Single
    ''' <summary>
    ''' A new instance has position and size all at zero, so ThPictureBox draws nothing until Width
    ''' and Height are set positive.
    ''' </summary>
    Private m_RectangleF As RectangleF

    Public Property BorderLineWidth() As Integer
        Get
            Return Me.m_BorderLineWidth
        End Get
        Set(ByVal Value As Integer)
            Me.m_BorderLineWidth = Value
        End Set
    End Property

    Public Property BorderLineType() As DashStyle
        Get
            Return Me.m_BorderLineType
        End Get
        Set(ByVal Value As DashStyle)
            Me.m_BorderLineType = Value
        End Set
    End Property

    Public Property BorderLineColor() As Color
        Get
            Return Me.m_BorderLineColor
        End Get
        Set(ByVal Value As Color)
            Me.m_BorderLineColor = Value
        End Set
    End Property

    Public Property FillColor() As Color
        Get
            Return Me.m_FillColor
        End Get
        Set(ByVal Value As Color)
            Me.m_FillColor = Value
        End Set
    End Property
    'define rectangle reference objects
    Public Property X() As Single
        Get
            Return Me.m_RectangleF.X
        End Get
        Set(ByVal Value As Single)
            Me.m_RectangleF.X = Value
        End Set
    End Property
    Public Property Y() As Single
        Get
            Return Me.m_RectangleF.Y
        End Get
        Set(ByVal Value As Single)
            Me.m_RectangleF.Y = Value
        End Set
    End Property
    Public Property Width() As Single
        Get
            Return Me.m_RectangleF.Width
        End Get
        Set(ByVal Value As Single)
            Me.m_RectangleF.Width = Value
        End Set
    End Property
    Public Property Height() As Single
        Get
            Return Me.m_RectangleF.Height
        End Get
        Set(ByVal Value As Single)
            Me.m_RectangleF.Height = Value
        End Set
    End Property
    Public Property RectangleF() As RectangleF
        Get
            Return Me.m_RectangleF
        End Get
        Set(ByVal Value As RectangleF)
            Me.m_RectangleF = Value
        End Set
    End Property
End Class
