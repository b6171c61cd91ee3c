<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ThDocumentViewer
    Inherits System.Windows.Forms.UserControl

    'UserControl invalida a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ThDocumentViewer))
        Me.scDocumentViewerSplitter = New System.Windows.Forms.SplitContainer()
        Me.oWebBrowser = New System.Windows.Forms.WebBrowser()
        Me.lblRequestMsg = New System.Windows.Forms.Label()
        Me.btnSpecialButton = New System.Windows.Forms.Button()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.tsDocumentToolbar = New System.Windows.Forms.ToolStrip()
        Me.btnCloseDoc = New System.Windows.Forms.ToolStripButton()
        Me.SeparatorPageNavigation = New System.Windows.Forms.ToolStripSeparator()
        Me.btnPageFirst = New System.Windows.Forms.ToolStripButton()
        Me.btnPagePrev = New System.Windows.Forms.ToolStripButton()
        Me.lblCurrentPage = New System.Windows.Forms.ToolStripLabel()
        Me.btnPageNext = New System.Windows.Forms.ToolStripButton()
        Me.btnPageLast = New System.Windows.Forms.ToolStripButton()
        Me.SeparatorZoom = New System.Windows.Forms.ToolStripSeparator()
        Me.btnImageFitToPage = New System.Windows.Forms.ToolStripButton()
        Me.btnImageFitToOriginalSize = New System.Windows.Forms.ToolStripButton()
        Me.btnImageZoomIn = New System.Windows.Forms.ToolStripButton()
        Me.btnImageZoomOut = New System.Windows.Forms.ToolStripButton()
        Me.SeparatorImageOperations = New System.Windows.Forms.ToolStripSeparator()
        Me.btnDocNotes = New System.Windows.Forms.ToolStripButton()
        Me.btnDocClone = New System.Windows.Forms.ToolStripButton()
        Me.btnDocMergePrevious = New System.Windows.Forms.ToolStripButton()
        Me.btnDocCutFromHere = New System.Windows.Forms.ToolStripButton()
        Me.SeparatorDocRecognition = New System.Windows.Forms.ToolStripSeparator()
        Me.btnPageRotate = New System.Windows.Forms.ToolStripButton()
        Me.btnPageDelete = New System.Windows.Forms.ToolStripButton()
        Me.btnScan = New System.Windows.Forms.ToolStripDropDownButton()
        Me.btnScanReplace = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnScanInsert = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnPageUseAlternateImage = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnPageZoneClone = New System.Windows.Forms.ToolStripButton()
        Me.btnPageZoneCrop = New System.Windows.Forms.ToolStripButton()
        Me.btnPageZoneDelete = New System.Windows.Forms.ToolStripButton()
        Me.btn_ConfigExtractionStart = New System.Windows.Forms.ToolStripButton()
        Me.btn_ConfigExtractionStrategy = New System.Windows.Forms.ToolStripButton()
        Me.lblRecognizedPage = New System.Windows.Forms.ToolStripLabel()
        Me.SeparatorOCR = New System.Windows.Forms.ToolStripSeparator()
        Me.btnOCRExtractField = New System.Windows.Forms.ToolStripButton()
        Me.SeparatorPaneView = New System.Windows.Forms.ToolStripSeparator()
        Me.btnFieldPaneView = New System.Windows.Forms.ToolStripDropDownButton()
        Me.btnFieldRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnFieldDown = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnFieldHide = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.scDocumentViewerSplitter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scDocumentViewerSplitter.Panel1.SuspendLayout()
        Me.scDocumentViewerSplitter.SuspendLayout()
        Me.tsDocumentToolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'scDocumentViewerSplitter
        '
        Me.scDocumentViewerSplitter.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        resources.ApplyResources(Me.scDocumentViewerSplitter, "scDocumentViewerSplitter")
        Me.scDocumentViewerSplitter.Name = "scDocumentViewerSplitter"
        '
        'scDocumentViewerSplitter.Panel1
        '
        resources.ApplyResources(Me.scDocumentViewerSplitter.Panel1, "scDocumentViewerSplitter.Panel1")
        Me.scDocumentViewerSplitter.Panel1.BackColor = System.Drawing.Color.Silver
        Me.scDocumentViewerSplitter.Panel1.Controls.Add(Me.oWebBrowser)
        '
        'scDocumentViewerSplitter.Panel2
        '
        resources.ApplyResources(Me.scDocumentViewerSplitter.Panel2, "scDocumentViewerSplitter.Panel2")
        Me.scDocumentViewerSplitter.TabStop = False
        '
        'oWebBrowser
        '
        Me.oWebBrowser.AllowWebBrowserDrop = False
        resources.ApplyResources(Me.oWebBrowser, "oWebBrowser")
        Me.oWebBrowser.Name = "oWebBrowser"
        '
        'lblRequestMsg
        '
        Me.lblRequestMsg.BackColor = System.Drawing.Color.DarkRed
        resources.ApplyResources(Me.lblRequestMsg, "lblRequestMsg")
        Me.lblRequestMsg.ForeColor = System.Drawing.Color.White
        Me.lblRequestMsg.Name = "lblRequestMsg"
        '
        'btnSpecialButton
        '
        Me.btnSpecialButton.BackColor = System.Drawing.Color.Red
        resources.ApplyResources(Me.btnSpecialButton, "btnSpecialButton")
        Me.btnSpecialButton.ForeColor = System.Drawing.Color.White
        Me.btnSpecialButton.Name = "btnSpecialButton"
        Me.btnSpecialButton.TabStop = False
        Me.btnSpecialButton.UseVisualStyleBackColor = False
        '
        'tsDocumentToolbar
        '
        Me.tsDocumentToolbar.BackgroundImage = My.Resources.Resources.Fondos_03
        Me.tsDocumentToolbar.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsDocumentToolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnCloseDoc, Me.SeparatorPageNavigation, Me.btnPageFirst, Me.btnPagePrev, Me.lblCurrentPage, Me.btnPageNext, Me.btnPageLast, Me.SeparatorZoom, Me.btnImageFitToPage, Me.btnImageFitToOriginalSize, Me.btnImageZoomIn, Me.btnImageZoomOut, Me.SeparatorImageOperations, Me.btnDocNotes, Me.btnDocClone, Me.btnDocMergePrevious, Me.btnDocCutFromHere, Me.SeparatorDocRecognition, Me.btnPageRotate, Me.btnPageDelete, Me.btnScan, Me.btnPageUseAlternateImage, Me.ToolStripSeparator1, Me.btnPageZoneClone, Me.btnPageZoneCrop, Me.btnPageZoneDelete, Me.btn_ConfigExtractionStart, Me.btn_ConfigExtractionStrategy, Me.lblRecognizedPage, Me.SeparatorOCR, Me.btnOCRExtractField, Me.SeparatorPaneView, Me.btnFieldPaneView})
        Me.tsDocumentToolbar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        resources.ApplyResources(Me.tsDocumentToolbar, "tsDocumentToolbar")
        Me.tsDocumentToolbar.Name = "tsDocumentToolbar"
        '
        'btnCloseDoc
        '
        Me.btnCloseDoc.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnCloseDoc.Image = My.Resources.Resources.Boton_cerrar_documento
        resources.ApplyResources(Me.btnCloseDoc, "btnCloseDoc")
        Me.btnCloseDoc.Name = "btnCloseDoc"
        '
        'SeparatorPageNavigation
        '
        Me.SeparatorPageNavigation.Name = "SeparatorPageNavigation"
        resources.ApplyResources(Me.SeparatorPageNavigation, "SeparatorPageNavigation")
        '
        'btnPageFirst
        '
        Me.btnPageFirst.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPageFirst.Image = My.Resources.Resources.Boton_volver_al_primer_doc___Copy
        resources.ApplyResources(Me.btnPageFirst, "btnPageFirst")
        Me.btnPageFirst.Name = "btnPageFirst"
        '
        'btnPagePrev
        '
        Me.btnPagePrev.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPagePrev.Image = My.Resources.Resources.Boton_doc_anterior
        resources.ApplyResources(Me.btnPagePrev, "btnPagePrev")
        Me.btnPagePrev.Name = "btnPagePrev"
        '
        'lblCurrentPage
        '
        Me.lblCurrentPage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblCurrentPage.DoubleClickEnabled = True
        resources.ApplyResources(Me.lblCurrentPage, "lblCurrentPage")
        Me.lblCurrentPage.Margin = New System.Windows.Forms.Padding(0, 6, 0, 2)
        Me.lblCurrentPage.Name = "lblCurrentPage"
        '
        'btnPageNext
        '
        Me.btnPageNext.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPageNext.Image = My.Resources.Resources.Boton_doc_posterior
        resources.ApplyResources(Me.btnPageNext, "btnPageNext")
        Me.btnPageNext.Name = "btnPageNext"
        '
        'btnPageLast
        '
        Me.btnPageLast.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPageLast.Image = My.Resources.Resources.Boton_ir_al_último_doc
        resources.ApplyResources(Me.btnPageLast, "btnPageLast")
        Me.btnPageLast.Name = "btnPageLast"
        '
        'SeparatorZoom
        '
        Me.SeparatorZoom.Name = "SeparatorZoom"
        resources.ApplyResources(Me.SeparatorZoom, "SeparatorZoom")
        '
        'btnImageFitToPage
        '
        Me.btnImageFitToPage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnImageFitToPage.Image = My.Resources.Resources.Boton_ajustar_tamaño_imagen
        resources.ApplyResources(Me.btnImageFitToPage, "btnImageFitToPage")
        Me.btnImageFitToPage.Name = "btnImageFitToPage"
        '
        'btnImageFitToOriginalSize
        '
        Me.btnImageFitToOriginalSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnImageFitToOriginalSize, "btnImageFitToOriginalSize")
        Me.btnImageFitToOriginalSize.Image = My.Resources.Resources.Boton_ajustar_a_tamaño_real
        Me.btnImageFitToOriginalSize.Name = "btnImageFitToOriginalSize"
        '
        'btnImageZoomIn
        '
        resources.ApplyResources(Me.btnImageZoomIn, "btnImageZoomIn")
        Me.btnImageZoomIn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnImageZoomIn.Image = My.Resources.Resources.Boton_acercar_imagen
        Me.btnImageZoomIn.Name = "btnImageZoomIn"
        '
        'btnImageZoomOut
        '
        Me.btnImageZoomOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnImageZoomOut.Image = My.Resources.Resources.Boton_alejar_imagen
        resources.ApplyResources(Me.btnImageZoomOut, "btnImageZoomOut")
        Me.btnImageZoomOut.Name = "btnImageZoomOut"
        '
        'SeparatorImageOperations
        '
        Me.SeparatorImageOperations.Name = "SeparatorImageOperations"
        resources.ApplyResources(Me.SeparatorImageOperations, "SeparatorImageOperations")
        '
        'btnDocNotes
        '
        Me.btnDocNotes.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDocNotes.Image = My.Resources.Resources.note_2_128
        resources.ApplyResources(Me.btnDocNotes, "btnDocNotes")
        Me.btnDocNotes.Name = "btnDocNotes"
        '
        'btnDocClone
        '
        Me.btnDocClone.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDocClone.Image = My.Resources.Resources.btnCopyAllPages
        resources.ApplyResources(Me.btnDocClone, "btnDocClone")
        Me.btnDocClone.Name = "btnDocClone"
        '
        'btnDocMergePrevious
        '
        Me.btnDocMergePrevious.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDocMergePrevious.Image = My.Resources.Resources.btnMerge
        resources.ApplyResources(Me.btnDocMergePrevious, "btnDocMergePrevious")
        Me.btnDocMergePrevious.Name = "btnDocMergePrevious"
        '
        'btnDocCutFromHere
        '
        Me.btnDocCutFromHere.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDocCutFromHere.Image = My.Resources.Resources.edit_cut_6
        resources.ApplyResources(Me.btnDocCutFromHere, "btnDocCutFromHere")
        Me.btnDocCutFromHere.Name = "btnDocCutFromHere"
        '
        'SeparatorDocRecognition
        '
        Me.SeparatorDocRecognition.Name = "SeparatorDocRecognition"
        resources.ApplyResources(Me.SeparatorDocRecognition, "SeparatorDocRecognition")
        '
        'btnPageRotate
        '
        Me.btnPageRotate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPageRotate.Image = My.Resources.Resources.btnRotateRight
        resources.ApplyResources(Me.btnPageRotate, "btnPageRotate")
        Me.btnPageRotate.Name = "btnPageRotate"
        '
        'btnPageDelete
        '
        Me.btnPageDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnPageDelete, "btnPageDelete")
        Me.btnPageDelete.Name = "btnPageDelete"
        '
        'btnScan
        '
        Me.btnScan.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnScan.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnScanReplace, Me.btnScanInsert})
        Me.btnScan.Image = My.Resources.Resources._601823_scanner_128
        resources.ApplyResources(Me.btnScan, "btnScan")
        Me.btnScan.Name = "btnScan"
        '
        'btnScanReplace
        '
        Me.btnScanReplace.Name = "btnScanReplace"
        resources.ApplyResources(Me.btnScanReplace, "btnScanReplace")
        '
        'btnScanInsert
        '
        Me.btnScanInsert.Name = "btnScanInsert"
        resources.ApplyResources(Me.btnScanInsert, "btnScanInsert")
        '
        'btnPageUseAlternateImage
        '
        Me.btnPageUseAlternateImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPageUseAlternateImage.Image = My.Resources.Resources.btnUseAlternateImage1
        resources.ApplyResources(Me.btnPageUseAlternateImage, "btnPageUseAlternateImage")
        Me.btnPageUseAlternateImage.Name = "btnPageUseAlternateImage"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'btnPageZoneClone
        '
        Me.btnPageZoneClone.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPageZoneClone.Image = My.Resources.Resources.Boton_crear_nueva_imagen
        Me.btnPageZoneClone.Name = "btnPageZoneClone"
        resources.ApplyResources(Me.btnPageZoneClone, "btnPageZoneClone")
        '
        'btnPageZoneCrop
        '
        Me.btnPageZoneCrop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPageZoneCrop.Image = My.Resources.Resources.Boton_cropear_imagen
        resources.ApplyResources(Me.btnPageZoneCrop, "btnPageZoneCrop")
        Me.btnPageZoneCrop.Name = "btnPageZoneCrop"
        '
        'btnPageZoneDelete
        '
        Me.btnPageZoneDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPageZoneDelete.Image = My.Resources.Resources.Boton_borrar
        Me.btnPageZoneDelete.Name = "btnPageZoneDelete"
        resources.ApplyResources(Me.btnPageZoneDelete, "btnPageZoneDelete")
        '
        'btn_ConfigExtractionStart
        '
        Me.btn_ConfigExtractionStart.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btn_ConfigExtractionStart.Image = My.Resources.Resources.kghostview_4
        resources.ApplyResources(Me.btn_ConfigExtractionStart, "btn_ConfigExtractionStart")
        Me.btn_ConfigExtractionStart.Name = "btn_ConfigExtractionStart"
        '
        'btn_ConfigExtractionStrategy
        '
        Me.btn_ConfigExtractionStrategy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btn_ConfigExtractionStrategy.Image = My.Resources.Resources.Boton_reconocer_y_extraer_datos_del_lote
        Me.btn_ConfigExtractionStrategy.Name = "btn_ConfigExtractionStrategy"
        resources.ApplyResources(Me.btn_ConfigExtractionStrategy, "btn_ConfigExtractionStrategy")
        '
        'lblRecognizedPage
        '
        Me.lblRecognizedPage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        resources.ApplyResources(Me.lblRecognizedPage, "lblRecognizedPage")
        Me.lblRecognizedPage.Margin = New System.Windows.Forms.Padding(0, 5, 0, 2)
        Me.lblRecognizedPage.Name = "lblRecognizedPage"
        '
        'SeparatorOCR
        '
        Me.SeparatorOCR.Name = "SeparatorOCR"
        resources.ApplyResources(Me.SeparatorOCR, "SeparatorOCR")
        '
        'btnOCRExtractField
        '
        Me.btnOCRExtractField.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnOCRExtractField, "btnOCRExtractField")
        Me.btnOCRExtractField.Image = My.Resources.Resources.botonText
        Me.btnOCRExtractField.Name = "btnOCRExtractField"
        '
        'SeparatorPaneView
        '
        Me.SeparatorPaneView.Name = "SeparatorPaneView"
        resources.ApplyResources(Me.SeparatorPaneView, "SeparatorPaneView")
        '
        'btnFieldPaneView
        '
        Me.btnFieldPaneView.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFieldPaneView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnFieldRight, Me.btnFieldDown, Me.btnFieldHide})
        Me.btnFieldPaneView.Image = My.Resources.Resources.botonViewRightLeft
        Me.btnFieldPaneView.Name = "btnFieldPaneView"
        resources.ApplyResources(Me.btnFieldPaneView, "btnFieldPaneView")
        '
        'btnFieldRight
        '
        Me.btnFieldRight.Image = My.Resources.Resources.botonViewRightLeft
        Me.btnFieldRight.Name = "btnFieldRight"
        resources.ApplyResources(Me.btnFieldRight, "btnFieldRight")
        '
        'btnFieldDown
        '
        Me.btnFieldDown.Image = My.Resources.Resources.botonViewTopBottom
        Me.btnFieldDown.Name = "btnFieldDown"
        resources.ApplyResources(Me.btnFieldDown, "btnFieldDown")
        '
        'btnFieldHide
        '
        Me.btnFieldHide.Image = My.Resources.Resources.botonViewNone
        Me.btnFieldHide.Name = "btnFieldHide"
        resources.ApplyResources(Me.btnFieldHide, "btnFieldHide")
        '
        'ThDocumentViewer
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.btnSpecialButton)
        Me.Controls.Add(Me.lblRequestMsg)
        Me.Controls.Add(Me.tsDocumentToolbar)
        Me.Controls.Add(Me.scDocumentViewerSplitter)
        Me.DoubleBuffered = True
        Me.Name = "ThDocumentViewer"
        Me.scDocumentViewerSplitter.Panel1.ResumeLayout(False)
        CType(Me.scDocumentViewerSplitter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scDocumentViewerSplitter.ResumeLayout(False)
        Me.tsDocumentToolbar.ResumeLayout(False)
        Me.tsDocumentToolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents scDocumentViewerSplitter As System.Windows.Forms.SplitContainer
    Friend WithEvents tsDocumentToolbar As System.Windows.Forms.ToolStrip
    Friend WithEvents btnCloseDoc As System.Windows.Forms.ToolStripButton
    Friend WithEvents SeparatorPageNavigation As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SeparatorImageOperations As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SeparatorDocRecognition As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btn_ConfigExtractionStrategy As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblRequestMsg As System.Windows.Forms.Label
    Friend WithEvents btnSpecialButton As System.Windows.Forms.Button
    Friend WithEvents btnDocMergePrevious As System.Windows.Forms.ToolStripButton
    Friend WithEvents SeparatorOCR As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblRecognizedPage As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnImageFitToPage As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnPagePrev As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblCurrentPage As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnPageNext As System.Windows.Forms.ToolStripButton
    Friend WithEvents SeparatorZoom As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnImageFitToOriginalSize As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnOCRExtractField As System.Windows.Forms.ToolStripButton
    Friend WithEvents SeparatorPaneView As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnDocCutFromHere As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnImageZoomIn As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnImageZoomOut As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnFieldRight As ToolStripMenuItem
    Friend WithEvents btnFieldDown As ToolStripMenuItem
    Friend WithEvents btnFieldHide As ToolStripMenuItem
    Friend WithEvents btnPageZoneClone As ToolStripButton
    Friend WithEvents btnPageZoneDelete As ToolStripButton
    Friend WithEvents btnPageUseAlternateImage As ToolStripButton
    Friend WithEvents btnPageZoneCrop As ToolStripButton
    Public WithEvents btnFieldPaneView As ToolStripDropDownButton
    Friend WithEvents oWebBrowser As WebBrowser
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents btnDocNotes As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btnDocClone As ToolStripButton
    Friend WithEvents btnPageRotate As ToolStripButton
    Friend WithEvents btnPageDelete As ToolStripButton
    Friend WithEvents btnScan As ToolStripDropDownButton
    Friend WithEvents btnScanReplace As ToolStripMenuItem
    Friend WithEvents btnScanInsert As ToolStripMenuItem
    Friend WithEvents btn_ConfigExtractionStart As ToolStripButton
    Friend WithEvents btnPageFirst As ToolStripButton
    Friend WithEvents btnPageLast As ToolStripButton
End Class
