<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRuleEdit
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRuleEdit))
        Me.cmbRulePicketer = New DraviVo.ThCombobox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnAceptar = New System.Windows.Forms.Button()
        Me.rtRuleDefinition = New System.Windows.Forms.RichTextBox()
        Me.ToolStrip_RuleNavigate = New System.Windows.Forms.ToolStrip()
        Me.btnRuleFirst = New System.Windows.Forms.ToolStripButton()
        Me.btnRulePrev = New System.Windows.Forms.ToolStripButton()
        Me.btnRuleNext = New System.Windows.Forms.ToolStripButton()
        Me.btnRuleLast = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRuleDelete = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRulePlay = New System.Windows.Forms.ToolStripButton()
        Me.btnRuleInsert = New System.Windows.Forms.ToolStripButton()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.ToolStrip_RuleEdit = New System.Windows.Forms.ToolStrip()
        Me.btnRuleReplace = New System.Windows.Forms.ToolStripButton()
        Me.btnRuleInsert2 = New System.Windows.Forms.ToolStripButton()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Panel1.SuspendLayout()
        Me.ToolStrip_RuleNavigate.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.ToolStrip_RuleEdit.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbRulePicketer
        '
        Me.cmbRulePicketer.FilterRule = Nothing
        Me.cmbRulePicketer.FormattingEnabled = True
        resources.ApplyResources(Me.cmbRulePicketer, "cmbRulePicketer")
        Me.cmbRulePicketer.Name = "cmbRulePicketer"
        Me.cmbRulePicketer.PropertySelector = Nothing
        Me.cmbRulePicketer.SuggestBoxHeight = 96
        Me.cmbRulePicketer.SuggestListOrderRule = Nothing
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnAceptar)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'btnAceptar
        '
        resources.ApplyResources(Me.btnAceptar, "btnAceptar")
        Me.btnAceptar.Name = "btnAceptar"
        Me.btnAceptar.UseVisualStyleBackColor = True
        '
        'rtRuleDefinition
        '
        Me.rtRuleDefinition.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        resources.ApplyResources(Me.rtRuleDefinition, "rtRuleDefinition")
        Me.rtRuleDefinition.Name = "rtRuleDefinition"
        '
        'ToolStrip_RuleNavigate
        '
        Me.ToolStrip_RuleNavigate.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnRuleFirst, Me.btnRulePrev, Me.btnRuleNext, Me.btnRuleLast, Me.ToolStripSeparator2, Me.btnRuleDelete, Me.ToolStripSeparator1, Me.btnRulePlay})
        resources.ApplyResources(Me.ToolStrip_RuleNavigate, "ToolStrip_RuleNavigate")
        Me.ToolStrip_RuleNavigate.Name = "ToolStrip_RuleNavigate"
        '
        'btnRuleFirst
        '
        Me.btnRuleFirst.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleFirst, "btnRuleFirst")
        Me.btnRuleFirst.Name = "btnRuleFirst"
        '
        'btnRulePrev
        '
        Me.btnRulePrev.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRulePrev, "btnRulePrev")
        Me.btnRulePrev.Name = "btnRulePrev"
        '
        'btnRuleNext
        '
        Me.btnRuleNext.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleNext, "btnRuleNext")
        Me.btnRuleNext.Name = "btnRuleNext"
        '
        'btnRuleLast
        '
        Me.btnRuleLast.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleLast, "btnRuleLast")
        Me.btnRuleLast.Name = "btnRuleLast"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'btnRuleDelete
        '
        Me.btnRuleDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleDelete, "btnRuleDelete")
        Me.btnRuleDelete.Name = "btnRuleDelete"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'btnRulePlay
        '
        Me.btnRulePlay.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRulePlay, "btnRulePlay")
        Me.btnRulePlay.Name = "btnRulePlay"
        '
        'btnRuleInsert
        '
        Me.btnRuleInsert.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleInsert, "btnRuleInsert")
        Me.btnRuleInsert.Name = "btnRuleInsert"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.TextBox1)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.TextBox1, "TextBox1")
        Me.TextBox1.Name = "TextBox1"
        '
        'ToolStrip_RuleEdit
        '
        resources.ApplyResources(Me.ToolStrip_RuleEdit, "ToolStrip_RuleEdit")
        Me.ToolStrip_RuleEdit.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnRuleReplace, Me.btnRuleInsert2})
        Me.ToolStrip_RuleEdit.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.ToolStrip_RuleEdit.Name = "ToolStrip_RuleEdit"
        '
        'btnRuleReplace
        '
        Me.btnRuleReplace.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleReplace, "btnRuleReplace")
        Me.btnRuleReplace.Name = "btnRuleReplace"
        '
        'btnRuleInsert2
        '
        Me.btnRuleInsert2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btnRuleInsert2, "btnRuleInsert2")
        Me.btnRuleInsert2.Name = "btnRuleInsert2"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.ToolStrip_RuleNavigate)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.ToolStrip_RuleEdit)
        Me.Panel5.Controls.Add(Me.rtRuleDefinition)
        Me.Panel5.Controls.Add(Me.cmbRulePicketer)
        resources.ApplyResources(Me.Panel5, "Panel5")
        Me.Panel5.Name = "Panel5"
        '
        'frmRuleEdit
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel5)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRuleEdit"
        Me.Panel1.ResumeLayout(False)
        Me.ToolStrip_RuleNavigate.ResumeLayout(False)
        Me.ToolStrip_RuleNavigate.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ToolStrip_RuleEdit.ResumeLayout(False)
        Me.ToolStrip_RuleEdit.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmbRulePicketer As ThCombobox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btnAceptar As Button
    Friend WithEvents ToolStripContainer1 As ToolStripContainer
    Friend WithEvents rtRuleDefinition As RichTextBox
    Friend WithEvents ToolStrip_RuleNavigate As ToolStrip
    Friend WithEvents ToolStripButton1 As ToolStripButton
    Friend WithEvents btnRuleFirst As ToolStripButton
    Friend WithEvents btnRulePrev As ToolStripButton
    Friend WithEvents btnRuleReplace2 As ToolStripButton
    Friend WithEvents btnRuleNext As ToolStripButton
    Friend WithEvents btnRuleLast As ToolStripButton
    Friend WithEvents btnRuleDelete As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents btnRulePlay As ToolStripButton
    Friend WithEvents btnRuleInsert As ToolStripButton
    Friend WithEvents ToolStripButton2 As ToolStripButton
    Friend WithEvents Panel2 As Panel
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents ToolStrip_RuleEdit As ToolStrip
    Friend WithEvents btnRuleReplace As ToolStripButton
    Friend WithEvents btnRuleInsert2 As ToolStripButton
End Class
