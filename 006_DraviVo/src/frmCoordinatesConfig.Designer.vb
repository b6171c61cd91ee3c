<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCoordinatesConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCoordinatesConfig))
        Me.lblCoordinateX = New System.Windows.Forms.Label()
        Me.lblCoordinateY = New System.Windows.Forms.Label()
        Me.lblCoordinateWidth = New System.Windows.Forms.Label()
        Me.lblCoordinateHeight = New System.Windows.Forms.Label()
        Me.nupCoordinateX = New System.Windows.Forms.NumericUpDown()
        Me.nupCoordinateY = New System.Windows.Forms.NumericUpDown()
        Me.nupCoordinateWidth = New System.Windows.Forms.NumericUpDown()
        Me.nupCoordinateHeight = New System.Windows.Forms.NumericUpDown()
        Me.cmbZoneRelative2 = New System.Windows.Forms.ComboBox()
        Me.rbCordinateAbsolute = New System.Windows.Forms.RadioButton()
        Me.rbCordinateSizeRelative = New System.Windows.Forms.RadioButton()
        Me.rbCordinateZonesRelative = New System.Windows.Forms.RadioButton()
        Me.cmbZoneRelative1 = New System.Windows.Forms.ComboBox()
        Me.gbCoordinateZoneBased = New System.Windows.Forms.GroupBox()
        Me.cmbZoneRelative4 = New System.Windows.Forms.ComboBox()
        Me.cmbZoneRelative3 = New System.Windows.Forms.ComboBox()
        Me.rbCordinateZoneAnchored = New System.Windows.Forms.RadioButton()
        Me.gbCoordinateZoneAnchored = New System.Windows.Forms.GroupBox()
        Me.cmbZoneAnchored = New System.Windows.Forms.ComboBox()
        Me.btn_ConfigZoneBarcode = New System.Windows.Forms.Button()
        CType(Me.nupCoordinateX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupCoordinateY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupCoordinateWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupCoordinateHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbCoordinateZoneBased.SuspendLayout()
        Me.gbCoordinateZoneAnchored.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblCoordinateX
        '
        resources.ApplyResources(Me.lblCoordinateX, "lblCoordinateX")
        Me.lblCoordinateX.BackColor = System.Drawing.Color.Transparent
        Me.lblCoordinateX.ForeColor = System.Drawing.Color.Teal
        Me.lblCoordinateX.Name = "lblCoordinateX"
        '
        'lblCoordinateY
        '
        resources.ApplyResources(Me.lblCoordinateY, "lblCoordinateY")
        Me.lblCoordinateY.BackColor = System.Drawing.Color.Transparent
        Me.lblCoordinateY.ForeColor = System.Drawing.Color.Teal
        Me.lblCoordinateY.Name = "lblCoordinateY"
        '
        'lblCoordinateWidth
        '
        resources.ApplyResources(Me.lblCoordinateWidth, "lblCoordinateWidth")
        Me.lblCoordinateWidth.BackColor = System.Drawing.Color.Transparent
        Me.lblCoordinateWidth.ForeColor = System.Drawing.Color.Teal
        Me.lblCoordinateWidth.Name = "lblCoordinateWidth"
        '
        'lblCoordinateHeight
        '
        resources.ApplyResources(Me.lblCoordinateHeight, "lblCoordinateHeight")
        Me.lblCoordinateHeight.BackColor = System.Drawing.Color.Transparent
        Me.lblCoordinateHeight.ForeColor = System.Drawing.Color.Teal
        Me.lblCoordinateHeight.Name = "lblCoordinateHeight"
        '
        'nupCoordinateX
        '
        resources.ApplyResources(Me.nupCoordinateX, "nupCoordinateX")
        Me.nupCoordinateX.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nupCoordinateX.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupCoordinateX.Name = "nupCoordinateX"
        Me.nupCoordinateX.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nupCoordinateY
        '
        resources.ApplyResources(Me.nupCoordinateY, "nupCoordinateY")
        Me.nupCoordinateY.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nupCoordinateY.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupCoordinateY.Name = "nupCoordinateY"
        Me.nupCoordinateY.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nupCoordinateWidth
        '
        resources.ApplyResources(Me.nupCoordinateWidth, "nupCoordinateWidth")
        Me.nupCoordinateWidth.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nupCoordinateWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupCoordinateWidth.Name = "nupCoordinateWidth"
        Me.nupCoordinateWidth.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nupCoordinateHeight
        '
        resources.ApplyResources(Me.nupCoordinateHeight, "nupCoordinateHeight")
        Me.nupCoordinateHeight.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nupCoordinateHeight.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupCoordinateHeight.Name = "nupCoordinateHeight"
        Me.nupCoordinateHeight.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'cmbZoneRelative2
        '
        resources.ApplyResources(Me.cmbZoneRelative2, "cmbZoneRelative2")
        Me.cmbZoneRelative2.FormattingEnabled = True
        Me.cmbZoneRelative2.Name = "cmbZoneRelative2"
        '
        'rbCordinateAbsolute
        '
        resources.ApplyResources(Me.rbCordinateAbsolute, "rbCordinateAbsolute")
        Me.rbCordinateAbsolute.BackColor = System.Drawing.Color.Transparent
        Me.rbCordinateAbsolute.Name = "rbCordinateAbsolute"
        Me.rbCordinateAbsolute.UseVisualStyleBackColor = False
        '
        'rbCordinateSizeRelative
        '
        resources.ApplyResources(Me.rbCordinateSizeRelative, "rbCordinateSizeRelative")
        Me.rbCordinateSizeRelative.BackColor = System.Drawing.Color.Transparent
        Me.rbCordinateSizeRelative.Checked = True
        Me.rbCordinateSizeRelative.Name = "rbCordinateSizeRelative"
        Me.rbCordinateSizeRelative.TabStop = True
        Me.rbCordinateSizeRelative.UseVisualStyleBackColor = False
        '
        'rbCordinateZonesRelative
        '
        resources.ApplyResources(Me.rbCordinateZonesRelative, "rbCordinateZonesRelative")
        Me.rbCordinateZonesRelative.BackColor = System.Drawing.Color.Transparent
        Me.rbCordinateZonesRelative.Name = "rbCordinateZonesRelative"
        Me.rbCordinateZonesRelative.UseVisualStyleBackColor = False
        '
        'cmbZoneRelative1
        '
        resources.ApplyResources(Me.cmbZoneRelative1, "cmbZoneRelative1")
        Me.cmbZoneRelative1.FormattingEnabled = True
        Me.cmbZoneRelative1.Name = "cmbZoneRelative1"
        '
        'gbCoordinateZoneBased
        '
        resources.ApplyResources(Me.gbCoordinateZoneBased, "gbCoordinateZoneBased")
        Me.gbCoordinateZoneBased.BackColor = System.Drawing.Color.Transparent
        Me.gbCoordinateZoneBased.Controls.Add(Me.cmbZoneRelative4)
        Me.gbCoordinateZoneBased.Controls.Add(Me.cmbZoneRelative3)
        Me.gbCoordinateZoneBased.Controls.Add(Me.cmbZoneRelative1)
        Me.gbCoordinateZoneBased.Controls.Add(Me.cmbZoneRelative2)
        Me.gbCoordinateZoneBased.Name = "gbCoordinateZoneBased"
        Me.gbCoordinateZoneBased.TabStop = False
        '
        'cmbZoneRelative4
        '
        resources.ApplyResources(Me.cmbZoneRelative4, "cmbZoneRelative4")
        Me.cmbZoneRelative4.FormattingEnabled = True
        Me.cmbZoneRelative4.Name = "cmbZoneRelative4"
        '
        'cmbZoneRelative3
        '
        resources.ApplyResources(Me.cmbZoneRelative3, "cmbZoneRelative3")
        Me.cmbZoneRelative3.FormattingEnabled = True
        Me.cmbZoneRelative3.Name = "cmbZoneRelative3"
        '
        'rbCordinateZoneAnchored
        '
        resources.ApplyResources(Me.rbCordinateZoneAnchored, "rbCordinateZoneAnchored")
        Me.rbCordinateZoneAnchored.BackColor = System.Drawing.Color.Transparent
        Me.rbCordinateZoneAnchored.Name = "rbCordinateZoneAnchored"
        Me.rbCordinateZoneAnchored.UseVisualStyleBackColor = False
        '
        'gbCoordinateZoneAnchored
        '
        resources.ApplyResources(Me.gbCoordinateZoneAnchored, "gbCoordinateZoneAnchored")
        Me.gbCoordinateZoneAnchored.BackColor = System.Drawing.Color.Transparent
        Me.gbCoordinateZoneAnchored.Controls.Add(Me.cmbZoneAnchored)
        Me.gbCoordinateZoneAnchored.Name = "gbCoordinateZoneAnchored"
        Me.gbCoordinateZoneAnchored.TabStop = False
        '
        'cmbZoneAnchored
        '
        resources.ApplyResources(Me.cmbZoneAnchored, "cmbZoneAnchored")
        Me.cmbZoneAnchored.FormattingEnabled = True
        Me.cmbZoneAnchored.Name = "cmbZoneAnchored"
        '
        'btn_ConfigZoneBarcode
        '
        resources.ApplyResources(Me.btn_ConfigZoneBarcode, "btn_ConfigZoneBarcode")
        Me.btn_ConfigZoneBarcode.BackColor = System.Drawing.Color.PaleGreen
        Me.btn_ConfigZoneBarcode.Name = "btn_ConfigZoneBarcode"
        Me.btn_ConfigZoneBarcode.UseVisualStyleBackColor = False
        '
        'frmCoordinatesConfig
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.Separador2
        Me.Controls.Add(Me.btn_ConfigZoneBarcode)
        Me.Controls.Add(Me.gbCoordinateZoneAnchored)
        Me.Controls.Add(Me.rbCordinateZoneAnchored)
        Me.Controls.Add(Me.gbCoordinateZoneBased)
        Me.Controls.Add(Me.rbCordinateZonesRelative)
        Me.Controls.Add(Me.rbCordinateSizeRelative)
        Me.Controls.Add(Me.rbCordinateAbsolute)
        Me.Controls.Add(Me.nupCoordinateHeight)
        Me.Controls.Add(Me.nupCoordinateWidth)
        Me.Controls.Add(Me.nupCoordinateY)
        Me.Controls.Add(Me.nupCoordinateX)
        Me.Controls.Add(Me.lblCoordinateHeight)
        Me.Controls.Add(Me.lblCoordinateWidth)
        Me.Controls.Add(Me.lblCoordinateY)
        Me.Controls.Add(Me.lblCoordinateX)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmCoordinatesConfig"
        CType(Me.nupCoordinateX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupCoordinateY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupCoordinateWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupCoordinateHeight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbCoordinateZoneBased.ResumeLayout(False)
        Me.gbCoordinateZoneAnchored.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblCoordinateX As Label
    Friend WithEvents lblCoordinateY As Label
    Friend WithEvents lblCoordinateWidth As Label
    Friend WithEvents lblCoordinateHeight As Label
    Friend WithEvents nupCoordinateX As NumericUpDown
    Friend WithEvents nupCoordinateY As NumericUpDown
    Friend WithEvents nupCoordinateWidth As NumericUpDown
    Friend WithEvents nupCoordinateHeight As NumericUpDown
    Friend WithEvents cmbZoneRelative2 As ComboBox
    Friend WithEvents rbCordinateAbsolute As RadioButton
    Friend WithEvents rbCordinateSizeRelative As RadioButton
    Friend WithEvents rbCordinateZonesRelative As RadioButton
    Friend WithEvents cmbZoneRelative1 As ComboBox
    Friend WithEvents gbCoordinateZoneBased As GroupBox
    Friend WithEvents cmbZoneRelative4 As ComboBox
    Friend WithEvents cmbZoneRelative3 As ComboBox
    Friend WithEvents rbCordinateZoneAnchored As RadioButton
    Friend WithEvents gbCoordinateZoneAnchored As GroupBox
    Friend WithEvents cmbZoneAnchored As ComboBox
    Friend WithEvents btn_ConfigZoneBarcode As Button
End Class
