Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports MelnoRo.enums
Imports DraviVo.WinApi
Imports MelnoRo
Imports DraviVo.ThumbnailsCtrl
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ThThumbs
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base class release its resources even when disposing the component
        ' container throws.
        Try
            ' Managed members are released only on explicit disposal. On the finalizer path
            ' (disposing False) they are skipped, because they may already have been finalized.
            If disposing AndAlso components IsNot Nothing Then
                ' This container owns cmsContextThumbsMenu, because the menu is created with
                ' Me.components. Disposing the container therefore disposes the menu, which is
                ' never added to Controls.
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Its Name property is set to "ContextMenuStrip1", not the field name, so any lookup by Name
    ''' must use that string, while its resources still load under the key "cmsContextThumbsMenu".
    ''' Its items use 24x24 image scaling, the same as tsThumbsMenu.
    ''' </summary>
    Friend WithEvents cmsContextThumbsMenu As System.Windows.Forms.ContextMenuStrip
    ''' <summary>
    ''' The order these items appear in the context menu comes from the AddRange call in
    ''' InitializeComponent, not from the order they are declared here.
    ''' </summary>
    Friend WithEvents btnCutDocument As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRotateRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnPageDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnShowPixesPerBytes As ToolStripMenuItem
    Friend WithEvents btnReadOCR As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRecognizePage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRotateLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SeparatorRecognizeDocs As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnMovePageRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnMovePageLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnCutDocumentKeepFields As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SeparatorMovePages As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnJoinDocument As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Added to scThumbsContainer.Panel1 after tsThumbsMenu. Its position and size come only from
    ''' the resource file, because InitializeComponent sets nothing else on it.
    ''' </summary>
    Friend WithEvents oVScrollBar As VScrollBar
    ''' <summary>
    ''' InitializeComponent adds no items to this strip. It only sets 24x24 image scaling and a
    ''' resource-driven layout.
    ''' </summary>
    Friend WithEvents tsThumbsMenu As ToolStrip
    ''' <summary>
    ''' In the context menu this separator sits between btnJoinDocument and btnPageRescan.
    ''' ToolStripSeparator2 likewise sits between btnDualStreamPageSwitch and btnShowPixesPerBytes.
    ''' </summary>
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btnPageCopy As ToolStripMenuItem
    Friend WithEvents btnPagePaste As ToolStripMenuItem
    Friend WithEvents btnPageSelectAll As ToolStripMenuItem
    Friend WithEvents btnDualStreamPageSwitch As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    ''' <summary>
    ''' In the menu this item comes after btnMovePageRight and just before btnRotateRight and
    ''' btnRotateLeft.
    ''' </summary>
    Friend WithEvents btnRotateRightAll As ToolStripMenuItem
    ''' <summary>
    ''' Panel1 holds tsThumbsMenu and oVScrollBar. Panel2 gets no controls in InitializeComponent.
    ''' </summary>
    Public WithEvents scThumbsContainer As SplitContainer
    ''' <summary>
    ''' In menu order, btnPageRescan and btnPageInsert follow ToolStripSeparator1, and
    ''' btnPageDeleteFromHere follows btnPageDelete.
    ''' </summary>
    Friend WithEvents btnPageDeleteFromHere As ToolStripMenuItem
    Friend WithEvents btnPageRescan As ToolStripMenuItem
    Friend WithEvents btnPageInsert As ToolStripMenuItem

    ''' <summary>
    ''' None of the state fields below has an initializer. Integer and Decimal fields therefore
    ''' start at 0, and Boolean fields start at False, until they are assigned.
    ''' </summary>
    Private _LastFrame As Integer

    Public bResizingControls As Boolean

    Public _FrameWidth As Integer

    Public _FrameHeight As Integer

    Public _TotalFrames As Integer
    Private MouseLastClick As Integer

    ''' <summary>
    ''' Starts as Nothing, because InitializeComponent does not create a ThStats.
    ''' </summary>
    Public oThStats As ThStats

    Public _DocumentsCount As Integer
    Public _CurrentDocumentPageCount As Integer
    ''' <summary>
    ''' Typed Object, so member calls through it are late-bound and resolved only at run time.
    ''' </summary>
    Public oVBScriptingObj As Object
    Public bReceivingPages As Boolean
    Public bShowingPages As Boolean
    Public bShowingDocViewer As Boolean
    Public bDeletingMultiplePages As Boolean

    ''' <summary>
    ''' These strings start as Nothing, so code that reads them before they are set must allow for
    ''' Nothing.
    ''' </summary>
    Private _WorkingPath As String
    Private _TempPath As String
    Private _WorkSet As String
    Private _BatchName As String
    Public _RecognitionLibraryPath As String


    Private _bIsValidatingAllBatch As Boolean
    Private _bAllowThumbsViewChange As Boolean
    Private _bAllowDocumentViewChange As Boolean
    Private bThDocViewerRememberSplitConfig As Boolean
    Public _bShowDocumentMaximized As Boolean
    ''' <summary>
    ''' Declared Decimal, while SplitContainer.SplitterDistance is an Integer, so copying a value
    ''' between them needs a conversion.
    ''' </summary>
    Private _ThumbsSplitterDistance As Decimal

    ''' <summary>
    ''' Because this field is Shared, every ThThumbs instance uses the same value. It starts as
    ''' Nothing.
    ''' </summary>
    Private Shared _jpegCodecCached As ImageCodecInfo = Nothing

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ThThumbs))
        Me.scThumbsContainer = New SplitContainer()
        Me.tsThumbsMenu = New ToolStrip()
        Me.oVScrollBar = New VScrollBar()
        Me.cmsContextThumbsMenu = New ContextMenuStrip(Me.components)
        Me.btnCutDocument = New ToolStripMenuItem()
        Me.btnCutDocumentKeepFields = New ToolStripMenuItem()
        Me.btnJoinDocument = New ToolStripMenuItem()
        Me.ToolStripSeparator1 = New ToolStripSeparator()
        Me.btnPageRescan = New ToolStripMenuItem()
        Me.btnPageInsert = New ToolStripMenuItem()
        Me.btnPageSelectAll = New ToolStripMenuItem()
        Me.btnPageCopy = New ToolStripMenuItem()
        Me.btnPagePaste = New ToolStripMenuItem()
        Me.btnPageDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnPageDeleteFromHere = New ToolStripMenuItem()
        Me.SeparatorMovePages = New System.Windows.Forms.ToolStripSeparator()
        Me.btnMovePageLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnMovePageRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnRotateRightAll = New ToolStripMenuItem()
        Me.btnRotateRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnRotateLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.SeparatorRecognizeDocs = New System.Windows.Forms.ToolStripSeparator()
        Me.btnDualStreamPageSwitch = New ToolStripMenuItem()
        Me.ToolStripSeparator2 = New ToolStripSeparator()
        Me.btnShowPixesPerBytes = New ToolStripMenuItem()
        Me.btnReadOCR = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnRecognizePage = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.scThumbsContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scThumbsContainer.Panel1.SuspendLayout()
        Me.scThumbsContainer.SuspendLayout()
        Me.cmsContextThumbsMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'scThumbsContainer
        '
        resources.ApplyResources(Me.scThumbsContainer, "scThumbsContainer")
        Me.scThumbsContainer.Name = "scThumbsContainer"
        '
        'scThumbsContainer.Panel1
        '
        resources.ApplyResources(Me.scThumbsContainer.Panel1, "scThumbsContainer.Panel1")
        Me.scThumbsContainer.Panel1.Controls.Add(Me.tsThumbsMenu)
        Me.scThumbsContainer.Panel1.Controls.Add(Me.oVScrollBar)
        '
        'scThumbsContainer.Panel2
        '
        resources.ApplyResources(Me.scThumbsContainer.Panel2, "scThumbsContainer.Panel2")
        Me.scThumbsContainer.TabStop = False
        '
        'tsThumbsMenu
        '
        resources.ApplyResources(Me.tsThumbsMenu, "tsThumbsMenu")
        Me.tsThumbsMenu.ImageScalingSize = New Size(24, 24)
        Me.tsThumbsMenu.Name = "tsThumbsMenu"
        '
        'oVScrollBar
        '
        resources.ApplyResources(Me.oVScrollBar, "oVScrollBar")
        Me.oVScrollBar.Name = "oVScrollBar"
        '
        'cmsContextThumbsMenu
        '
        Me.cmsContextThumbsMenu.ImageScalingSize = New Size(24, 24)
        Me.cmsContextThumbsMenu.Items.AddRange(New ToolStripItem() {Me.btnCutDocument, Me.btnCutDocumentKeepFields, Me.btnJoinDocument, Me.ToolStripSeparator1, Me.btnPageRescan, Me.btnPageInsert, Me.btnPageSelectAll, Me.btnPageCopy, Me.btnPagePaste, Me.btnPageDelete, Me.btnPageDeleteFromHere, Me.SeparatorMovePages, Me.btnMovePageLeft, Me.btnMovePageRight, Me.btnRotateRightAll, Me.btnRotateRight, Me.btnRotateLeft, Me.SeparatorRecognizeDocs, Me.btnDualStreamPageSwitch, Me.ToolStripSeparator2, Me.btnShowPixesPerBytes, Me.btnReadOCR, Me.btnRecognizePage})
        Me.cmsContextThumbsMenu.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.cmsContextThumbsMenu, "cmsContextThumbsMenu")
        '
        'btnCutDocument
        '
        Me.btnCutDocument.Name = "btnCutDocument"
        resources.ApplyResources(Me.btnCutDocument, "btnCutDocument")
        '
        'btnCutDocumentKeepFields
        '
        Me.btnCutDocumentKeepFields.Name = "btnCutDocumentKeepFields"
        resources.ApplyResources(Me.btnCutDocumentKeepFields, "btnCutDocumentKeepFields")
        '
        'btnJoinDocument
        '
        Me.btnJoinDocument.Name = "btnJoinDocument"
        resources.ApplyResources(Me.btnJoinDocument, "btnJoinDocument")
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'btnPageRescan
        '
        Me.btnPageRescan.Name = "btnPageRescan"
        resources.ApplyResources(Me.btnPageRescan, "btnPageRescan")
        '
        'btnPageInsert
        '
        Me.btnPageInsert.Name = "btnPageInsert"
        resources.ApplyResources(Me.btnPageInsert, "btnPageInsert")
        '
        'btnPageSelectAll
        '
        Me.btnPageSelectAll.Name = "btnPageSelectAll"
        resources.ApplyResources(Me.btnPageSelectAll, "btnPageSelectAll")
        '
        'btnPageCopy
        '
        Me.btnPageCopy.Name = "btnPageCopy"
        resources.ApplyResources(Me.btnPageCopy, "btnPageCopy")
        '
        'btnPagePaste
        '
        Me.btnPagePaste.Name = "btnPagePaste"
        resources.ApplyResources(Me.btnPagePaste, "btnPagePaste")
        '
        'btnPageDelete
        '
        Me.btnPageDelete.Name = "btnPageDelete"
        resources.ApplyResources(Me.btnPageDelete, "btnPageDelete")
        '
        'btnPageDeleteFromHere
        '
        Me.btnPageDeleteFromHere.Name = "btnPageDeleteFromHere"
        resources.ApplyResources(Me.btnPageDeleteFromHere, "btnPageDeleteFromHere")
        '
        'SeparatorMovePages
        '
        Me.SeparatorMovePages.Name = "SeparatorMovePages"
        resources.ApplyResources(Me.SeparatorMovePages, "SeparatorMovePages")
        '
        'btnMovePageLeft
        '
        Me.btnMovePageLeft.Name = "btnMovePageLeft"
        resources.ApplyResources(Me.btnMovePageLeft, "btnMovePageLeft")
        '
        'btnMovePageRight
        '
        Me.btnMovePageRight.Name = "btnMovePageRight"
        resources.ApplyResources(Me.btnMovePageRight, "btnMovePageRight")
        '
        'btnRotateRightAll
        '
        Me.btnRotateRightAll.Name = "btnRotateRightAll"
        resources.ApplyResources(Me.btnRotateRightAll, "btnRotateRightAll")
        '
        'btnRotateRight
        '
        Me.btnRotateRight.Name = "btnRotateRight"
        resources.ApplyResources(Me.btnRotateRight, "btnRotateRight")
        '
        'btnRotateLeft
        '
        Me.btnRotateLeft.Name = "btnRotateLeft"
        resources.ApplyResources(Me.btnRotateLeft, "btnRotateLeft")
        '
        'SeparatorRecognizeDocs
        '
        Me.SeparatorRecognizeDocs.Name = "SeparatorRecognizeDocs"
        resources.ApplyResources(Me.SeparatorRecognizeDocs, "SeparatorRecognizeDocs")
        '
        'btnDualStreamPageSwitch
        '
        Me.btnDualStreamPageSwitch.Name = "btnDualStreamPageSwitch"
        resources.ApplyResources(Me.btnDualStreamPageSwitch, "btnDualStreamPageSwitch")
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'btnShowPixesPerBytes
        '
        Me.btnShowPixesPerBytes.Name = "btnShowPixesPerBytes"
        resources.ApplyResources(Me.btnShowPixesPerBytes, "btnShowPixesPerBytes")
        '
        'btnReadOCR
        '
        Me.btnReadOCR.Name = "btnReadOCR"
        resources.ApplyResources(Me.btnReadOCR, "btnReadOCR")
        '
        'btnRecognizePage
        '
        Me.btnRecognizePage.Name = "btnRecognizePage"
        resources.ApplyResources(Me.btnRecognizePage, "btnRecognizePage")
        '
        'ThThumbs
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.scThumbsContainer)
        Me.DoubleBuffered = True
        Me.Name = "ThThumbs"
        Me.scThumbsContainer.Panel1.ResumeLayout(False)
        Me.scThumbsContainer.Panel1.PerformLayout()
        CType(Me.scThumbsContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scThumbsContainer.ResumeLayout(False)
        Me.cmsContextThumbsMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
