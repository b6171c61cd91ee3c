<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWelcomePage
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWelcomePage))
        Me.lblWellcome = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnWhatsNew = New System.Windows.Forms.Button()
        Me.btnDowloadDemos = New System.Windows.Forms.Button()
        Me.chkShowAgain = New System.Windows.Forms.CheckBox()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnDemoPrimary = New System.Windows.Forms.Button()
        Me.btnViewAllDemos = New System.Windows.Forms.Button()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.btnViewWiki = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblWellcome
        '
        resources.ApplyResources(Me.lblWellcome, "lblWellcome")
        Me.lblWellcome.BackColor = System.Drawing.Color.Transparent
        Me.lblWellcome.ForeColor = System.Drawing.Color.OliveDrab
        Me.lblWellcome.Name = "lblWellcome"
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.BackgroundImage = My.Resources.Resources.Captika_NewLogo
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.ForeColor = System.Drawing.Color.OliveDrab
        Me.Label1.Name = "Label1"
        '
        'btnWhatsNew
        '
        resources.ApplyResources(Me.btnWhatsNew, "btnWhatsNew")
        Me.btnWhatsNew.BackColor = System.Drawing.Color.MediumSeaGreen
        Me.btnWhatsNew.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.btnWhatsNew.Name = "btnWhatsNew"
        Me.btnWhatsNew.UseVisualStyleBackColor = False
        '
        'btnDowloadDemos
        '
        resources.ApplyResources(Me.btnDowloadDemos, "btnDowloadDemos")
        Me.btnDowloadDemos.BackColor = System.Drawing.Color.Honeydew
        Me.btnDowloadDemos.ForeColor = System.Drawing.Color.DimGray
        Me.btnDowloadDemos.Name = "btnDowloadDemos"
        Me.btnDowloadDemos.UseVisualStyleBackColor = False
        '
        'chkShowAgain
        '
        resources.ApplyResources(Me.chkShowAgain, "chkShowAgain")
        Me.chkShowAgain.BackColor = System.Drawing.Color.Transparent
        Me.chkShowAgain.Checked = True
        Me.chkShowAgain.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkShowAgain.Name = "chkShowAgain"
        Me.chkShowAgain.UseVisualStyleBackColor = False
        '
        'btnExit
        '
        resources.ApplyResources(Me.btnExit, "btnExit")
        Me.btnExit.BackColor = System.Drawing.Color.OliveDrab
        Me.btnExit.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.btnExit.Name = "btnExit"
        Me.btnExit.UseVisualStyleBackColor = False
        '
        'btnDemoPrimary
        '
        resources.ApplyResources(Me.btnDemoPrimary, "btnDemoPrimary")
        Me.btnDemoPrimary.BackColor = System.Drawing.Color.Honeydew
        Me.btnDemoPrimary.Name = "btnDemoPrimary"
        Me.btnDemoPrimary.UseVisualStyleBackColor = False
        '
        'btnViewAllDemos
        '
        resources.ApplyResources(Me.btnViewAllDemos, "btnViewAllDemos")
        Me.btnViewAllDemos.BackColor = System.Drawing.Color.Honeydew
        Me.btnViewAllDemos.Name = "btnViewAllDemos"
        Me.btnViewAllDemos.UseVisualStyleBackColor = False
        '
        'WebBrowser1
        '
        resources.ApplyResources(Me.WebBrowser1, "WebBrowser1")
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Url = New System.Uri("http://wiki-en.example/index.php?title=Main_Page", System.UriKind.Absolute)
        '
        'btnViewWiki
        '
        resources.ApplyResources(Me.btnViewWiki, "btnViewWiki")
        Me.btnViewWiki.BackColor = System.Drawing.Color.LightGreen
        Me.btnViewWiki.ForeColor = System.Drawing.Color.DimGray
        Me.btnViewWiki.Name = "btnViewWiki"
        Me.btnViewWiki.UseVisualStyleBackColor = False
        '
        'frmWelcomePage
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.Login_Back1
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.btnViewWiki)
        Me.Controls.Add(Me.btnWhatsNew)
        Me.Controls.Add(Me.btnViewAllDemos)
        Me.Controls.Add(Me.btnDemoPrimary)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.chkShowAgain)
        Me.Controls.Add(Me.btnDowloadDemos)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblWellcome)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmWelcomePage"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblWellcome As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnWhatsNew As System.Windows.Forms.Button
    Friend WithEvents btnDowloadDemos As Button
    Friend WithEvents chkShowAgain As CheckBox
    Friend WithEvents btnExit As Button
    Friend WithEvents btnDemoPrimary As Button
    Friend WithEvents btnViewAllDemos As Button
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents btnViewWiki As System.Windows.Forms.Button
End Class
