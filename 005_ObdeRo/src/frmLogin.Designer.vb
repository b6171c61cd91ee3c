<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmLogin
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Friend WithEvents UsernameLabel As Label
    Friend WithEvents PasswordLabel As Label
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OK As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmLogin))
        lblLoginStatus = New Label()
        oImageList = New ImageList(components)
        OK = New Button()
        Cancel = New Button()
        PanelLogin = New Panel()
        UsernameTextBox = New ComboBox()
        DomainTextBox = New TextBox()
        UsernameLabel = New Label()
        PasswordTextBox = New TextBox()
        PictureBox1 = New PictureBox()
        PasswordLabel = New Label()
        DomainLabel = New Label()
        picElvenixCloud = New DraviVo.ThPictureBox()
        lblWellcome = New Label()
        lbl_CaptikaVersionNo = New Label()
        cmbLanguage = New ComboBox()
        btnUpdateSoftware = New Button()
        lblElvenixCloudUserAdmin = New Label()
        lblCopyRights = New Label()
        oImageListBackground = New ImageList(components)
        btnEnterWithoutLogin = New Button()
        PanelLogin.SuspendLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        CType(picElvenixCloud, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblLoginStatus
        ' 
        lblLoginStatus.BackColor = Color.Transparent
        lblLoginStatus.FlatStyle = FlatStyle.Popup
        lblLoginStatus.Font = New Font("Segoe UI", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblLoginStatus.ForeColor = Color.YellowGreen
        lblLoginStatus.ImageAlign = ContentAlignment.BottomLeft
        lblLoginStatus.Location = New Point(28, 459)
        lblLoginStatus.Name = "lblLoginStatus"
        lblLoginStatus.Size = New Size(316, 31)
        lblLoginStatus.TabIndex = 1
        lblLoginStatus.Text = "License Status"
        lblLoginStatus.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' oImageList
        ' 
        oImageList.ColorDepth = ColorDepth.Depth32Bit
        oImageList.ImageStream = CType(resources.GetObject("oImageList.ImageStream"), ImageListStreamer)
        oImageList.TransparentColor = Color.Transparent
        oImageList.Images.SetKeyName(0, "flag-es.ico")
        oImageList.Images.SetKeyName(1, "flag-gf.ico")
        oImageList.Images.SetKeyName(2, "flag-br.ico")
        oImageList.Images.SetKeyName(3, "flag-us.ico")
        oImageList.Images.SetKeyName(4, "flag-it.ico")
        oImageList.Images.SetKeyName(5, "flag-de.ico")
        oImageList.Images.SetKeyName(6, "flag-cn.ico")
        ' 
        ' OK
        ' 
        OK.BackColor = Color.Transparent
        OK.BackgroundImage = CType(resources.GetObject("OK.BackgroundImage"), Image)
        OK.FlatStyle = FlatStyle.Flat
        OK.Font = New Font("Segoe UI", 9.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        OK.ForeColor = Color.White
        OK.Location = New Point(19, 147)
        OK.Name = "OK"
        OK.Size = New Size(180, 33)
        OK.TabIndex = 13
        OK.Text = "Ingresar"
        OK.UseVisualStyleBackColor = False
        ' 
        ' Cancel
        ' 
        Cancel.BackColor = Color.Black
        Cancel.DialogResult = DialogResult.Cancel
        Cancel.Font = New Font("Segoe UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        Cancel.ForeColor = Color.Gainsboro
        Cancel.Location = New Point(836, 1)
        Cancel.Name = "Cancel"
        Cancel.Size = New Size(33, 30)
        Cancel.TabIndex = 3
        Cancel.Text = "X"
        Cancel.UseVisualStyleBackColor = False
        ' 
        ' PanelLogin
        ' 
        PanelLogin.BackColor = Color.Black
        PanelLogin.Controls.Add(UsernameTextBox)
        PanelLogin.Controls.Add(DomainTextBox)
        PanelLogin.Controls.Add(UsernameLabel)
        PanelLogin.Controls.Add(OK)
        PanelLogin.Controls.Add(PasswordTextBox)
        PanelLogin.Controls.Add(PictureBox1)
        PanelLogin.Controls.Add(PasswordLabel)
        PanelLogin.Controls.Add(DomainLabel)
        PanelLogin.Controls.Add(picElvenixCloud)
        PanelLogin.Location = New Point(100, 162)
        PanelLogin.Name = "PanelLogin"
        PanelLogin.Size = New Size(211, 206)
        PanelLogin.TabIndex = 0
        ' 
        ' UsernameTextBox
        ' 
        UsernameTextBox.Font = New Font("Segoe UI Semibold", 9.75F, FontStyle.Bold)
        UsernameTextBox.ForeColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        UsernameTextBox.FormattingEnabled = True
        UsernameTextBox.Location = New Point(19, 23)
        UsernameTextBox.Name = "UsernameTextBox"
        UsernameTextBox.Size = New Size(180, 25)
        UsernameTextBox.TabIndex = 6
        ' 
        ' DomainTextBox
        ' 
        DomainTextBox.Font = New Font("Segoe UI Semibold", 9.75F, FontStyle.Bold)
        DomainTextBox.ForeColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        DomainTextBox.Location = New Point(19, 113)
        DomainTextBox.Name = "DomainTextBox"
        DomainTextBox.Size = New Size(180, 25)
        DomainTextBox.TabIndex = 8
        ' 
        ' UsernameLabel
        ' 
        UsernameLabel.BackColor = Color.Transparent
        UsernameLabel.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold)
        UsernameLabel.ForeColor = Color.DimGray
        UsernameLabel.Location = New Point(16, 8)
        UsernameLabel.Name = "UsernameLabel"
        UsernameLabel.Size = New Size(180, 23)
        UsernameLabel.TabIndex = 7
        UsernameLabel.Text = "Usuario:"
        UsernameLabel.TextAlign = ContentAlignment.TopCenter
        ' 
        ' PasswordTextBox
        ' 
        PasswordTextBox.Font = New Font("Segoe UI Semibold", 9.75F, FontStyle.Bold)
        PasswordTextBox.ForeColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        PasswordTextBox.Location = New Point(19, 67)
        PasswordTextBox.Name = "PasswordTextBox"
        PasswordTextBox.PasswordChar = "*"c
        PasswordTextBox.Size = New Size(180, 25)
        PasswordTextBox.TabIndex = 9
        ' 
        ' PictureBox1
        ' 
        PictureBox1.BackColor = Color.Transparent
        PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), Image)
        PictureBox1.BackgroundImageLayout = ImageLayout.Zoom
        PictureBox1.Location = New Point(129, 0)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(67, 43)
        PictureBox1.TabIndex = 10
        PictureBox1.TabStop = False
        PictureBox1.UseWaitCursor = True
        PictureBox1.Visible = False
        ' 
        ' PasswordLabel
        ' 
        PasswordLabel.BackColor = Color.Transparent
        PasswordLabel.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold)
        PasswordLabel.ForeColor = Color.DimGray
        PasswordLabel.Location = New Point(19, 51)
        PasswordLabel.Name = "PasswordLabel"
        PasswordLabel.Size = New Size(180, 23)
        PasswordLabel.TabIndex = 14
        PasswordLabel.Text = "Contraseña"
        PasswordLabel.TextAlign = ContentAlignment.TopCenter
        ' 
        ' DomainLabel
        ' 
        DomainLabel.BackColor = Color.Transparent
        DomainLabel.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold)
        DomainLabel.ForeColor = Color.DimGray
        DomainLabel.Location = New Point(19, 97)
        DomainLabel.Name = "DomainLabel"
        DomainLabel.Size = New Size(180, 23)
        DomainLabel.TabIndex = 15
        DomainLabel.Text = "Dominio:"
        DomainLabel.TextAlign = ContentAlignment.TopCenter
        ' 
        ' picElvenixCloud
        ' 
        picElvenixCloud.BackColor = Color.Transparent
        picElvenixCloud.BackgroundImage = CType(resources.GetObject("picElvenixCloud.BackgroundImage"), Image)
        picElvenixCloud.BackgroundImageLayout = ImageLayout.Stretch
        picElvenixCloud.Location = New Point(161, 147)
        picElvenixCloud.Name = "picElvenixCloud"
        picElvenixCloud.Size = New Size(35, 33)
        picElvenixCloud.TabIndex = 1
        picElvenixCloud.TabStop = False
        picElvenixCloud.Visible = False
        picElvenixCloud.ZoomValue = New Decimal(New Integer() {0, 0, 0, 0})
        ' 
        ' lblWellcome
        ' 
        lblWellcome.BackColor = Color.Transparent
        lblWellcome.Font = New Font("Segoe UI", 15.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblWellcome.ForeColor = Color.White
        lblWellcome.Location = New Point(28, 419)
        lblWellcome.Name = "lblWellcome"
        lblWellcome.Size = New Size(316, 40)
        lblWellcome.TabIndex = 4
        lblWellcome.Text = "Bienvenido!"
        lblWellcome.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lbl_CaptikaVersionNo
        ' 
        lbl_CaptikaVersionNo.BackColor = Color.Transparent
        lbl_CaptikaVersionNo.Font = New Font("Segoe UI Semibold", 8.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lbl_CaptikaVersionNo.ForeColor = Color.White
        lbl_CaptikaVersionNo.Location = New Point(363, 432)
        lbl_CaptikaVersionNo.Name = "lbl_CaptikaVersionNo"
        lbl_CaptikaVersionNo.Size = New Size(278, 23)
        lbl_CaptikaVersionNo.TabIndex = 12
        lbl_CaptikaVersionNo.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' cmbLanguage
        ' 
        cmbLanguage.BackColor = Color.Black
        cmbLanguage.DrawMode = DrawMode.OwnerDrawVariable
        cmbLanguage.DropDownHeight = 400
        cmbLanguage.FlatStyle = FlatStyle.Flat
        cmbLanguage.Font = New Font("Segoe UI", 14.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cmbLanguage.FormattingEnabled = True
        cmbLanguage.IntegralHeight = False
        cmbLanguage.Location = New Point(3, 3)
        cmbLanguage.Name = "cmbLanguage"
        cmbLanguage.Size = New Size(71, 34)
        cmbLanguage.TabIndex = 5
        ' 
        ' btnUpdateSoftware
        ' 
        btnUpdateSoftware.BackColor = SystemColors.Control
        btnUpdateSoftware.Font = New Font("Segoe UI", 9.75F, FontStyle.Bold)
        btnUpdateSoftware.ForeColor = Color.OliveDrab
        btnUpdateSoftware.Location = New Point(130, 498)
        btnUpdateSoftware.Name = "btnUpdateSoftware"
        btnUpdateSoftware.Size = New Size(117, 26)
        btnUpdateSoftware.TabIndex = 11
        btnUpdateSoftware.Text = "Actualizar"
        btnUpdateSoftware.UseVisualStyleBackColor = False
        btnUpdateSoftware.Visible = False
        ' 
        ' lblElvenixCloudUserAdmin
        ' 
        lblElvenixCloudUserAdmin.BackColor = Color.Transparent
        lblElvenixCloudUserAdmin.ForeColor = Color.OliveDrab
        lblElvenixCloudUserAdmin.Location = New Point(747, 398)
        lblElvenixCloudUserAdmin.Name = "lblElvenixCloudUserAdmin"
        lblElvenixCloudUserAdmin.Size = New Size(180, 23)
        lblElvenixCloudUserAdmin.TabIndex = 2
        lblElvenixCloudUserAdmin.Text = "Desea registrarse?"
        lblElvenixCloudUserAdmin.TextAlign = ContentAlignment.MiddleCenter
        lblElvenixCloudUserAdmin.Visible = False
        ' 
        ' lblCopyRights
        ' 
        lblCopyRights.BackColor = Color.Transparent
        lblCopyRights.Font = New Font("Segoe UI Semibold", 6.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblCopyRights.ForeColor = Color.LightGray
        lblCopyRights.Location = New Point(363, 465)
        lblCopyRights.Name = "lblCopyRights"
        lblCopyRights.Size = New Size(289, 59)
        lblCopyRights.TabIndex = 0
        lblCopyRights.Text = "License CopyRights"
        lblCopyRights.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' oImageListBackground
        ' 
        oImageListBackground.ColorDepth = ColorDepth.Depth32Bit
        oImageListBackground.ImageSize = New Size(16, 16)
        oImageListBackground.TransparentColor = Color.Transparent
        ' 
        ' btnEnterWithoutLogin
        ' 
        btnEnterWithoutLogin.BackColor = Color.Transparent
        btnEnterWithoutLogin.BackgroundImage = CType(resources.GetObject("btnEnterWithoutLogin.BackgroundImage"), Image)
        btnEnterWithoutLogin.FlatStyle = FlatStyle.Flat
        btnEnterWithoutLogin.Font = New Font("Segoe UI", 9.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        btnEnterWithoutLogin.ForeColor = Color.White
        btnEnterWithoutLogin.Location = New Point(650, 369)
        btnEnterWithoutLogin.Name = "btnEnterWithoutLogin"
        btnEnterWithoutLogin.Size = New Size(208, 42)
        btnEnterWithoutLogin.TabIndex = 14
        btnEnterWithoutLogin.Text = "Ingresar"
        btnEnterWithoutLogin.UseVisualStyleBackColor = False
        btnEnterWithoutLogin.Visible = False
        ' 
        ' frmLogin
        ' 
        AcceptButton = OK
        AutoScaleMode = AutoScaleMode.None
        BackColor = Color.White
        BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), Image)
        BackgroundImageLayout = ImageLayout.Stretch
        CancelButton = Cancel
        ClientSize = New Size(867, 533)
        Controls.Add(btnEnterWithoutLogin)
        Controls.Add(lbl_CaptikaVersionNo)
        Controls.Add(lblLoginStatus)
        Controls.Add(PanelLogin)
        Controls.Add(lblCopyRights)
        Controls.Add(lblWellcome)
        Controls.Add(cmbLanguage)
        Controls.Add(Cancel)
        Controls.Add(lblElvenixCloudUserAdmin)
        Controls.Add(btnUpdateSoftware)
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmLogin"
        SizeGripStyle = SizeGripStyle.Hide
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        PanelLogin.ResumeLayout(False)
        PanelLogin.PerformLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        CType(picElvenixCloud, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents DomainTextBox As TextBox
    Friend WithEvents DomainLabel As Label
    Friend WithEvents UsernameTextBox As ComboBox
    Friend WithEvents PanelLogin As Panel
    Friend WithEvents lblLoginStatus As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents cmbLanguage As ComboBox
    Friend WithEvents oImageList As ImageList
    Friend WithEvents btnUpdateSoftware As Button
    Friend WithEvents lbl_CaptikaVersionNo As Label
    Friend WithEvents lblWellcome As Label
    Friend WithEvents lblElvenixCloudUserAdmin As Label
    Friend WithEvents picElvenixCloud As DraviVo.ThPictureBox
    Friend WithEvents lblCopyRights As Label
    Friend WithEvents oImageListBackground As ImageList
    Friend WithEvents btnEnterWithoutLogin As Button
End Class
