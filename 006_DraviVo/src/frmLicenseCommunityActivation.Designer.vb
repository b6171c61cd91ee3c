<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLicenseCommunityActivation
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLicenseCommunityActivation))
        Me.txtActivationCode = New System.Windows.Forms.TextBox()
        Me.btn_Exit = New System.Windows.Forms.Button()
        Me.btn_Activate = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblErrror = New System.Windows.Forms.Label()
        Me.ThPictureBox2 = New DraviVo.ThPictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.ThPictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtActivationCode
        '
        resources.ApplyResources(Me.txtActivationCode, "txtActivationCode")
        Me.txtActivationCode.Name = "txtActivationCode"
        '
        'btn_Exit
        '
        resources.ApplyResources(Me.btn_Exit, "btn_Exit")
        Me.btn_Exit.Name = "btn_Exit"
        Me.btn_Exit.UseVisualStyleBackColor = True
        '
        'btn_Activate
        '
        Me.btn_Activate.BackColor = System.Drawing.Color.OliveDrab
        resources.ApplyResources(Me.btn_Activate, "btn_Activate")
        Me.btn_Activate.ForeColor = System.Drawing.Color.White
        Me.btn_Activate.Name = "btn_Activate"
        Me.btn_Activate.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.ForeColor = System.Drawing.Color.OliveDrab
        Me.Label3.Name = "Label3"
        Me.Label3.Tag = ""
        '
        'lblErrror
        '
        Me.lblErrror.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblErrror, "lblErrror")
        Me.lblErrror.ForeColor = System.Drawing.Color.Firebrick
        Me.lblErrror.Name = "lblErrror"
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
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.ForeColor = System.Drawing.Color.DarkGreen
        Me.Label1.Name = "Label1"
        '
        'frmLicenseCommunityActivation
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = Global.System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackgroundImage = My.Resources.Resources.Login_Back_Recortado
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtActivationCode)
        Me.Controls.Add(Me.lblErrror)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btn_Activate)
        Me.Controls.Add(Me.btn_Exit)
        Me.Controls.Add(Me.ThPictureBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmLicenseCommunityActivation"
        CType(Me.ThPictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents txtActivationCode As TextBox
    Friend WithEvents btn_Exit As Button
    Friend WithEvents btn_Activate As Button
    Friend WithEvents ThPictureBox2 As ThPictureBox
    Friend WithEvents Label3 As Label
    Friend WithEvents lblErrror As Label
    Friend WithEvents Label1 As Label
End Class
