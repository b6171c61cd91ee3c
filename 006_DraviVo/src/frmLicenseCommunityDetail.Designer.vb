<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLicenseCommunityDetail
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLicenseCommunityDetail))
        Me.lblCommunityTitle = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblRestrictions = New System.Windows.Forms.Label()
        Me.btnAccept = New System.Windows.Forms.Button()
        Me.ThPictureBox2 = New DraviVo.ThPictureBox()
        CType(Me.ThPictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblCommunityTitle
        '
        Me.lblCommunityTitle.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblCommunityTitle, "lblCommunityTitle")
        Me.lblCommunityTitle.ForeColor = System.Drawing.Color.OliveDrab
        Me.lblCommunityTitle.Name = "lblCommunityTitle"
        Me.lblCommunityTitle.Tag = ""
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.OliveDrab
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.ForeColor = System.Drawing.Color.White
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'lblRestrictions
        '
        resources.ApplyResources(Me.lblRestrictions, "lblRestrictions")
        Me.lblRestrictions.BackColor = System.Drawing.Color.Transparent
        Me.lblRestrictions.ForeColor = System.Drawing.Color.OliveDrab
        Me.lblRestrictions.Name = "lblRestrictions"
        '
        'btnAccept
        '
        Me.btnAccept.BackColor = System.Drawing.Color.OliveDrab
        resources.ApplyResources(Me.btnAccept, "btnAccept")
        Me.btnAccept.ForeColor = System.Drawing.Color.White
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.UseVisualStyleBackColor = False
        '
        'ThPictureBox2
        '
        Me.ThPictureBox2.BackColor = System.Drawing.Color.Transparent
        Me.ThPictureBox2.BackgroundImage = My.Resources.Resources.Dralanex_NewLogo
        resources.ApplyResources(Me.ThPictureBox2, "ThPictureBox2")
        Me.ThPictureBox2.Name = "ThPictureBox2"
        Me.ThPictureBox2.TabStop = False
        Me.ThPictureBox2.ZoomValue = CType(0D,Decimal)
        '
        'frmLicenseCommunityDetail
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = Global.System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.Login_Back_Recortado2
        Me.Controls.Add(Me.btnAccept)
        Me.Controls.Add(Me.lblCommunityTitle)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.ThPictureBox2)
        Me.Controls.Add(Me.lblRestrictions)
        Me.DoubleBuffered = true
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmLicenseCommunityDetail"
        CType(Me.ThPictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents lblCommunityTitle As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ThPictureBox2 As ThPictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnAccept As System.Windows.Forms.Button
    Friend WithEvents lblRestrictions As System.Windows.Forms.Label
End Class
