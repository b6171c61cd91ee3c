<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ThStats
    Inherits System.Windows.Forms.UserControl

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.picDefaultImage = New System.Windows.Forms.PictureBox()
        CType(Me.picDefaultImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picDefaultImage
        '
        Me.picDefaultImage.BackColor = System.Drawing.Color.Transparent
        Me.picDefaultImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picDefaultImage.Location = New System.Drawing.Point(0, 0)
        Me.picDefaultImage.Name = "picDefaultImage"
        Me.picDefaultImage.Size = New System.Drawing.Size(127, 48)
        Me.picDefaultImage.TabIndex = 0
        Me.picDefaultImage.TabStop = False
        '
        'ThStats
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImage = My.Resources.Resources.Separador5
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Controls.Add(Me.picDefaultImage)
        Me.Name = "ThStats"
        Me.Size = New System.Drawing.Size(127, 48)
        CType(Me.picDefaultImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents picDefaultImage As System.Windows.Forms.PictureBox

End Class
