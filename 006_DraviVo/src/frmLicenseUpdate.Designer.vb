<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLicenseUpdate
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmLicenseUpdate))
        Me.btn_Exit = New System.Windows.Forms.Button()
        Me.PanelActivationForm = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblClientName = New System.Windows.Forms.Label()
        Me.lblPhone = New System.Windows.Forms.Label()
        Me.lblClientAddress = New System.Windows.Forms.Label()
        Me.lblCustomerCountry = New System.Windows.Forms.Label()
        Me.lblClientMail = New System.Windows.Forms.Label()
        Me.lblClientCompany = New System.Windows.Forms.Label()
        Me.ThPictureBox2 = New DraviVo.ThPictureBox()
        Me.txtClientName = New System.Windows.Forms.TextBox()
        Me.txtClientPhone = New System.Windows.Forms.TextBox()
        Me.cmbClientCountry = New System.Windows.Forms.ComboBox()
        Me.txtClientMail = New System.Windows.Forms.TextBox()
        Me.txtClientCompany = New System.Windows.Forms.TextBox()
        Me.txtPurchaseCode = New System.Windows.Forms.TextBox()
        Me.txtClientAddress = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtClientMailEmailNotice = New System.Windows.Forms.Label()
        Me.PanelActions = New System.Windows.Forms.Panel()
        Me.btnActivateManual = New System.Windows.Forms.Button()
        Me.btnActivatePro = New System.Windows.Forms.Button()
        Me.btnActivateCommunity = New System.Windows.Forms.Button()
        Me.btnBuyProduct = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lbl_LicenseError = New System.Windows.Forms.Label()
        Me.PanelActivationForm.SuspendLayout()
        CType(Me.ThPictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelActions.SuspendLayout()
        Me.SuspendLayout()
        '
        'btn_Exit
        '
        Me.btn_Exit.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.btn_Exit, "btn_Exit")
        Me.btn_Exit.Name = "btn_Exit"
        Me.btn_Exit.UseVisualStyleBackColor = False
        '
        'PanelActivationForm
        '
        Me.PanelActivationForm.BackgroundImage = My.Resources.Resources.Login_Back_Recortado1
        resources.ApplyResources(Me.PanelActivationForm, "PanelActivationForm")
        Me.PanelActivationForm.Controls.Add(Me.Label4)
        Me.PanelActivationForm.Controls.Add(Me.Label3)
        Me.PanelActivationForm.Controls.Add(Me.lblClientName)
        Me.PanelActivationForm.Controls.Add(Me.lblPhone)
        Me.PanelActivationForm.Controls.Add(Me.lblClientAddress)
        Me.PanelActivationForm.Controls.Add(Me.lblCustomerCountry)
        Me.PanelActivationForm.Controls.Add(Me.lblClientMail)
        Me.PanelActivationForm.Controls.Add(Me.lblClientCompany)
        Me.PanelActivationForm.Controls.Add(Me.ThPictureBox2)
        Me.PanelActivationForm.Controls.Add(Me.txtClientName)
        Me.PanelActivationForm.Controls.Add(Me.txtClientPhone)
        Me.PanelActivationForm.Controls.Add(Me.cmbClientCountry)
        Me.PanelActivationForm.Controls.Add(Me.txtClientMail)
        Me.PanelActivationForm.Controls.Add(Me.txtClientCompany)
        Me.PanelActivationForm.Controls.Add(Me.txtPurchaseCode)
        Me.PanelActivationForm.Controls.Add(Me.txtClientAddress)
        Me.PanelActivationForm.Controls.Add(Me.Label2)
        Me.PanelActivationForm.Controls.Add(Me.txtClientMailEmailNotice)
        Me.PanelActivationForm.Name = "PanelActivationForm"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.ForeColor = System.Drawing.Color.OliveDrab
        Me.Label3.Name = "Label3"
        '
        'lblClientName
        '
        Me.lblClientName.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblClientName, "lblClientName")
        Me.lblClientName.Name = "lblClientName"
        '
        'lblPhone
        '
        Me.lblPhone.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblPhone, "lblPhone")
        Me.lblPhone.Name = "lblPhone"
        '
        'lblClientAddress
        '
        Me.lblClientAddress.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblClientAddress, "lblClientAddress")
        Me.lblClientAddress.Name = "lblClientAddress"
        '
        'lblCustomerCountry
        '
        Me.lblCustomerCountry.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblCustomerCountry, "lblCustomerCountry")
        Me.lblCustomerCountry.Name = "lblCustomerCountry"
        '
        'lblClientMail
        '
        Me.lblClientMail.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblClientMail, "lblClientMail")
        Me.lblClientMail.Name = "lblClientMail"
        '
        'lblClientCompany
        '
        Me.lblClientCompany.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lblClientCompany, "lblClientCompany")
        Me.lblClientCompany.Name = "lblClientCompany"
        '
        'ThPictureBox2
        '
        Me.ThPictureBox2.BackColor = System.Drawing.Color.Transparent
        Me.ThPictureBox2.BackgroundImage = My.Resources.Resources.Dralanex_NewLogo
        resources.ApplyResources(Me.ThPictureBox2, "ThPictureBox2")
        Me.ThPictureBox2.Name = "ThPictureBox2"
        Me.ThPictureBox2.TabStop = False
        Me.ThPictureBox2.ZoomValue = CType(0, Decimal)
        '
        'txtClientName
        '
        Me.txtClientName.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtClientName.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        resources.ApplyResources(Me.txtClientName, "txtClientName")
        Me.txtClientName.ForeColor = System.Drawing.Color.Black
        Me.txtClientName.Name = "txtClientName"
        '
        'txtClientPhone
        '
        Me.txtClientPhone.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtClientPhone.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        resources.ApplyResources(Me.txtClientPhone, "txtClientPhone")
        Me.txtClientPhone.Name = "txtClientPhone"
        '
        'cmbClientCountry
        '
        Me.cmbClientCountry.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmbClientCountry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbClientCountry, "cmbClientCountry")
        Me.cmbClientCountry.FormattingEnabled = True
        Me.cmbClientCountry.Name = "cmbClientCountry"
        '
        'txtClientMail
        '
        Me.txtClientMail.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtClientMail.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        resources.ApplyResources(Me.txtClientMail, "txtClientMail")
        Me.txtClientMail.Name = "txtClientMail"
        '
        'txtClientCompany
        '
        Me.txtClientCompany.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtClientCompany.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        resources.ApplyResources(Me.txtClientCompany, "txtClientCompany")
        Me.txtClientCompany.ForeColor = System.Drawing.Color.Black
        Me.txtClientCompany.Name = "txtClientCompany"
        '
        'txtPurchaseCode
        '
        Me.txtPurchaseCode.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.txtPurchaseCode, "txtPurchaseCode")
        Me.txtPurchaseCode.Name = "txtPurchaseCode"
        '
        'txtClientAddress
        '
        Me.txtClientAddress.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtClientAddress.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        resources.ApplyResources(Me.txtClientAddress, "txtClientAddress")
        Me.txtClientAddress.Name = "txtClientAddress"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.ForeColor = System.Drawing.Color.OliveDrab
        Me.Label2.Name = "Label2"
        '
        'txtClientMailEmailNotice
        '
        Me.txtClientMailEmailNotice.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.txtClientMailEmailNotice, "txtClientMailEmailNotice")
        Me.txtClientMailEmailNotice.Name = "txtClientMailEmailNotice"
        '
        'PanelActions
        '
        Me.PanelActions.BackColor = System.Drawing.Color.DarkGray
        Me.PanelActions.Controls.Add(Me.btnActivateManual)
        Me.PanelActions.Controls.Add(Me.btnActivatePro)
        Me.PanelActions.Controls.Add(Me.btnActivateCommunity)
        Me.PanelActions.Controls.Add(Me.btnBuyProduct)
        resources.ApplyResources(Me.PanelActions, "PanelActions")
        Me.PanelActions.Name = "PanelActions"
        '
        'btnActivateManual
        '
        Me.btnActivateManual.BackColor = System.Drawing.Color.Honeydew
        resources.ApplyResources(Me.btnActivateManual, "btnActivateManual")
        Me.btnActivateManual.Name = "btnActivateManual"
        Me.btnActivateManual.UseVisualStyleBackColor = False
        '
        'btnActivatePro
        '
        Me.btnActivatePro.BackColor = System.Drawing.Color.Honeydew
        resources.ApplyResources(Me.btnActivatePro, "btnActivatePro")
        Me.btnActivatePro.Name = "btnActivatePro"
        Me.btnActivatePro.UseVisualStyleBackColor = False
        '
        'btnActivateCommunity
        '
        resources.ApplyResources(Me.btnActivateCommunity, "btnActivateCommunity")
        Me.btnActivateCommunity.BackColor = System.Drawing.Color.White
        Me.btnActivateCommunity.Name = "btnActivateCommunity"
        Me.btnActivateCommunity.UseVisualStyleBackColor = False
        '
        'btnBuyProduct
        '
        Me.btnBuyProduct.BackColor = System.Drawing.Color.OliveDrab
        resources.ApplyResources(Me.btnBuyProduct, "btnBuyProduct")
        Me.btnBuyProduct.ForeColor = System.Drawing.Color.White
        Me.btnBuyProduct.Name = "btnBuyProduct"
        Me.btnBuyProduct.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'lbl_LicenseError
        '
        Me.lbl_LicenseError.BackColor = System.Drawing.Color.Gainsboro
        resources.ApplyResources(Me.lbl_LicenseError, "lbl_LicenseError")
        Me.lbl_LicenseError.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lbl_LicenseError.Name = "lbl_LicenseError"
        '
        'FrmLicenseUpdate
        '
        Me.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.btn_Exit)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.PanelActions)
        Me.Controls.Add(Me.lbl_LicenseError)
        Me.Controls.Add(Me.PanelActivationForm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FrmLicenseUpdate"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.PanelActivationForm.ResumeLayout(False)
        Me.PanelActivationForm.PerformLayout()
        CType(Me.ThPictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelActions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btn_Exit As System.Windows.Forms.Button

    Friend WithEvents txtClientName As System.Windows.Forms.TextBox
    Friend WithEvents lblClientName As System.Windows.Forms.Label
    Friend WithEvents lblPhone As System.Windows.Forms.Label
    Friend WithEvents txtClientAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtClientPhone As System.Windows.Forms.TextBox
    Friend WithEvents cmbClientCountry As System.Windows.Forms.ComboBox
    Friend WithEvents lblClientAddress As System.Windows.Forms.Label
    Friend WithEvents lblCustomerCountry As System.Windows.Forms.Label
    Friend WithEvents txtClientMail As System.Windows.Forms.TextBox
    Friend WithEvents lblClientMail As System.Windows.Forms.Label
    Friend WithEvents lblClientCompany As System.Windows.Forms.Label
    Friend WithEvents txtClientCompany As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtClientMailEmailNotice As System.Windows.Forms.Label
    Friend WithEvents ThPictureBox2 As ThPictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PanelActivationForm As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPurchaseCode As System.Windows.Forms.TextBox
    Friend WithEvents PanelActions As System.Windows.Forms.Panel
    Friend WithEvents btnActivateManual As System.Windows.Forms.Button
    Friend WithEvents btnActivatePro As System.Windows.Forms.Button
    Friend WithEvents btnActivateCommunity As System.Windows.Forms.Button
    Friend WithEvents btnBuyProduct As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lbl_LicenseError As System.Windows.Forms.Label
End Class
