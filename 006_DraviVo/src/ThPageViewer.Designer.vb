<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ThPageViewer
    Inherits System.Windows.Forms.UserControl

    'UserControl reemplaza a Dispose para limpiar la lista de componentes.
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
        Me.oPanel = New System.Windows.Forms.Panel()
        Me.NavigationPanel = New System.Windows.Forms.GroupBox()
        Me.lblImageCurrentSize = New System.Windows.Forms.Label()
        Me.lblViewedImageCoor = New System.Windows.Forms.Label()
        Me.btnSelectionGoto = New System.Windows.Forms.Button()
        Me.btnSelectionOCR = New System.Windows.Forms.Button()
        Me.lblMousePos = New System.Windows.Forms.Label()
        Me.btnSelectionReset = New System.Windows.Forms.Button()
        Me.lblCurrentZoom = New System.Windows.Forms.Label()
        Me.lblSelection = New System.Windows.Forms.Label()
        Me.lblImageSize = New System.Windows.Forms.Label()
        Me.lblScrollPositionX = New System.Windows.Forms.Label()
        Me.lblScrollPositionY = New System.Windows.Forms.Label()
        Me.oThPictureBox = New DraviVo.ThPictureBox()
        Me.oPanel.SuspendLayout()
        Me.NavigationPanel.SuspendLayout()
        CType(Me.oThPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'oPanel
        '
        Me.oPanel.AutoScroll = True
        Me.oPanel.Controls.Add(Me.NavigationPanel)
        Me.oPanel.Controls.Add(Me.oThPictureBox)
        Me.oPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.oPanel.Location = New System.Drawing.Point(0, 0)
        Me.oPanel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.oPanel.Name = "oPanel"
        Me.oPanel.Size = New System.Drawing.Size(555, 373)
        Me.oPanel.TabIndex = 1
        '
        'NavigationPanel
        '
        Me.NavigationPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.NavigationPanel.Controls.Add(Me.lblImageCurrentSize)
        Me.NavigationPanel.Controls.Add(Me.lblViewedImageCoor)
        Me.NavigationPanel.Controls.Add(Me.btnSelectionGoto)
        Me.NavigationPanel.Controls.Add(Me.btnSelectionOCR)
        Me.NavigationPanel.Controls.Add(Me.lblMousePos)
        Me.NavigationPanel.Controls.Add(Me.btnSelectionReset)
        Me.NavigationPanel.Controls.Add(Me.lblCurrentZoom)
        Me.NavigationPanel.Controls.Add(Me.lblSelection)
        Me.NavigationPanel.Controls.Add(Me.lblImageSize)
        Me.NavigationPanel.Controls.Add(Me.lblScrollPositionX)
        Me.NavigationPanel.Controls.Add(Me.lblScrollPositionY)
        Me.NavigationPanel.Location = New System.Drawing.Point(3, 4)
        Me.NavigationPanel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.NavigationPanel.Name = "NavigationPanel"
        Me.NavigationPanel.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.NavigationPanel.Size = New System.Drawing.Size(212, 236)
        Me.NavigationPanel.TabIndex = 18
        Me.NavigationPanel.TabStop = False
        Me.NavigationPanel.Text = "NavigationPane"
        Me.NavigationPanel.Visible = False
        '
        'lblImageCurrentSize
        '
        Me.lblImageCurrentSize.AutoSize = True
        Me.lblImageCurrentSize.Location = New System.Drawing.Point(7, 37)
        Me.lblImageCurrentSize.Name = "lblImageCurrentSize"
        Me.lblImageCurrentSize.Size = New System.Drawing.Size(124, 17)
        Me.lblImageCurrentSize.TabIndex = 28
        Me.lblImageCurrentSize.Text = "ImageCurrentSize:"
        '
        'lblViewedImageCoor
        '
        Me.lblViewedImageCoor.AutoSize = True
        Me.lblViewedImageCoor.Location = New System.Drawing.Point(8, 193)
        Me.lblViewedImageCoor.Name = "lblViewedImageCoor"
        Me.lblViewedImageCoor.Size = New System.Drawing.Size(121, 17)
        Me.lblViewedImageCoor.TabIndex = 27
        Me.lblViewedImageCoor.Text = "ViewedImageCoor"
        '
        'btnSelectionGoto
        '
        Me.btnSelectionGoto.ForeColor = System.Drawing.Color.Red
        Me.btnSelectionGoto.Location = New System.Drawing.Point(12, 143)
        Me.btnSelectionGoto.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSelectionGoto.Name = "btnSelectionGoto"
        Me.btnSelectionGoto.Size = New System.Drawing.Size(47, 29)
        Me.btnSelectionGoto.TabIndex = 24
        Me.btnSelectionGoto.TabStop = False
        Me.btnSelectionGoto.Text = "Go"
        Me.btnSelectionGoto.UseVisualStyleBackColor = True
        '
        'btnSelectionOCR
        '
        Me.btnSelectionOCR.ForeColor = System.Drawing.Color.Red
        Me.btnSelectionOCR.Location = New System.Drawing.Point(67, 143)
        Me.btnSelectionOCR.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSelectionOCR.Name = "btnSelectionOCR"
        Me.btnSelectionOCR.Size = New System.Drawing.Size(58, 29)
        Me.btnSelectionOCR.TabIndex = 26
        Me.btnSelectionOCR.TabStop = False
        Me.btnSelectionOCR.Text = "OCR"
        Me.btnSelectionOCR.UseVisualStyleBackColor = True
        '
        'lblMousePos
        '
        Me.lblMousePos.AutoSize = True
        Me.lblMousePos.ForeColor = System.Drawing.Color.Blue
        Me.lblMousePos.Location = New System.Drawing.Point(8, 215)
        Me.lblMousePos.Name = "lblMousePos"
        Me.lblMousePos.Size = New System.Drawing.Size(88, 17)
        Me.lblMousePos.TabIndex = 23
        Me.lblMousePos.Text = "lblMousePos"
        '
        'btnSelectionReset
        '
        Me.btnSelectionReset.ForeColor = System.Drawing.Color.Red
        Me.btnSelectionReset.Location = New System.Drawing.Point(132, 143)
        Me.btnSelectionReset.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSelectionReset.Name = "btnSelectionReset"
        Me.btnSelectionReset.Size = New System.Drawing.Size(57, 29)
        Me.btnSelectionReset.TabIndex = 22
        Me.btnSelectionReset.TabStop = False
        Me.btnSelectionReset.Text = "Reset"
        Me.btnSelectionReset.UseVisualStyleBackColor = True
        '
        'lblCurrentZoom
        '
        Me.lblCurrentZoom.AutoSize = True
        Me.lblCurrentZoom.Location = New System.Drawing.Point(8, 54)
        Me.lblCurrentZoom.Name = "lblCurrentZoom"
        Me.lblCurrentZoom.Size = New System.Drawing.Size(99, 17)
        Me.lblCurrentZoom.TabIndex = 21
        Me.lblCurrentZoom.Text = "CurrentZoom: "
        '
        'lblSelection
        '
        Me.lblSelection.AutoSize = True
        Me.lblSelection.ForeColor = System.Drawing.Color.Red
        Me.lblSelection.Location = New System.Drawing.Point(8, 123)
        Me.lblSelection.Name = "lblSelection"
        Me.lblSelection.Size = New System.Drawing.Size(74, 17)
        Me.lblSelection.TabIndex = 20
        Me.lblSelection.Text = "Selection: "
        '
        'lblImageSize
        '
        Me.lblImageSize.AutoSize = True
        Me.lblImageSize.BackColor = System.Drawing.Color.Transparent
        Me.lblImageSize.Location = New System.Drawing.Point(7, 21)
        Me.lblImageSize.Name = "lblImageSize"
        Me.lblImageSize.Size = New System.Drawing.Size(77, 17)
        Me.lblImageSize.TabIndex = 17
        Me.lblImageSize.Text = "ImageSize:"
        '
        'lblScrollPositionX
        '
        Me.lblScrollPositionX.AutoSize = True
        Me.lblScrollPositionX.ForeColor = System.Drawing.Color.Navy
        Me.lblScrollPositionX.Location = New System.Drawing.Point(8, 107)
        Me.lblScrollPositionX.Name = "lblScrollPositionX"
        Me.lblScrollPositionX.Size = New System.Drawing.Size(106, 17)
        Me.lblScrollPositionX.TabIndex = 19
        Me.lblScrollPositionX.Text = "ScrollPositionX:"
        '
        'lblScrollPositionY
        '
        Me.lblScrollPositionY.AutoSize = True
        Me.lblScrollPositionY.ForeColor = System.Drawing.Color.Navy
        Me.lblScrollPositionY.Location = New System.Drawing.Point(8, 90)
        Me.lblScrollPositionY.Name = "lblScrollPositionY"
        Me.lblScrollPositionY.Size = New System.Drawing.Size(106, 17)
        Me.lblScrollPositionY.TabIndex = 18
        Me.lblScrollPositionY.Text = "ScrollPositionY:"
        '
        'oThPictureBox
        '
        Me.oThPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.oThPictureBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.oThPictureBox.Location = New System.Drawing.Point(0, 0)
        Me.oThPictureBox.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.oThPictureBox.Name = "oThPictureBox"
        Me.oThPictureBox.Size = New System.Drawing.Size(555, 369)
        Me.oThPictureBox.TabIndex = 1
        Me.oThPictureBox.TabStop = False
        Me.oThPictureBox.ZoomValue = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'ThPageViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.oPanel)
        Me.DoubleBuffered = True
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "ThPageViewer"
        Me.Size = New System.Drawing.Size(555, 373)
        Me.oPanel.ResumeLayout(False)
        Me.NavigationPanel.ResumeLayout(False)
        Me.NavigationPanel.PerformLayout()
        CType(Me.oThPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents oPanel As Panel
    Friend WithEvents NavigationPanel As GroupBox
    Friend WithEvents lblSelection As Label
    Friend WithEvents lblImageSize As Label
    Friend WithEvents lblScrollPositionX As Label
    Friend WithEvents lblScrollPositionY As Label
    Friend WithEvents lblCurrentZoom As Label
    Friend WithEvents btnSelectionReset As Button
    Friend WithEvents lblMousePos As Label
    Friend WithEvents btnSelectionGoto As Button
    Friend WithEvents btnSelectionOCR As Button
    Friend WithEvents lblViewedImageCoor As Label
    Friend WithEvents lblImageCurrentSize As Label
    Public WithEvents oThPictureBox As DraviVo.ThPictureBox
End Class
