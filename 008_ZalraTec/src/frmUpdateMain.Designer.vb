<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdateMain
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdateMain))
        PictureBox1 = New PictureBox()
        lblUpdateData = New Label()
        pbUpdateData = New ProgressBar()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PictureBox1
        ' 
        PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), Image)
        PictureBox1.BackgroundImageLayout = ImageLayout.Stretch
        PictureBox1.Location = New Point(12, 9)
        PictureBox1.Margin = New Padding(3, 2, 3, 2)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(123, 54)
        PictureBox1.TabIndex = 1
        PictureBox1.TabStop = False
        ' 
        ' lblUpdateData
        ' 
        lblUpdateData.Font = New Font("Lucida Sans", 7.8F, FontStyle.Bold, GraphicsUnit.Point)
        lblUpdateData.ForeColor = Color.OliveDrab
        lblUpdateData.ImeMode = ImeMode.NoControl
        lblUpdateData.Location = New Point(141, 8)
        lblUpdateData.Name = "lblUpdateData"
        lblUpdateData.Size = New Size(219, 34)
        lblUpdateData.TabIndex = 17
        lblUpdateData.Text = "Actualizando..."
        lblUpdateData.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' pbUpdateData
        ' 
        pbUpdateData.Location = New Point(141, 44)
        pbUpdateData.Margin = New Padding(3, 2, 3, 2)
        pbUpdateData.Name = "pbUpdateData"
        pbUpdateData.Size = New Size(219, 12)
        pbUpdateData.TabIndex = 18
        ' 
        ' frmUpdateMain
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(368, 74)
        Controls.Add(pbUpdateData)
        Controls.Add(lblUpdateData)
        Controls.Add(PictureBox1)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(3, 2, 3, 2)
        Name = "frmUpdateMain"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Actualización de Dralanex"
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents lblUpdateData As Label
    Friend WithEvents pbUpdateData As ProgressBar
End Class
