<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ThFieldPane
    Inherits System.Windows.Forms.UserControl

    'UserControl reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim componentResourceManager As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ThFieldPane))
        Me.gbBatchFields = New System.Windows.Forms.GroupBox()
        Me.lblFieldsBatch = New System.Windows.Forms.Label()
        Me.gbDocsFields = New System.Windows.Forms.GroupBox()
        Me.lblFieldsDocs = New System.Windows.Forms.Label()
        Me.gbPageFields = New System.Windows.Forms.GroupBox()
        Me.lblFieldsPage = New System.Windows.Forms.Label()
        Me.lblErrorDescription = New System.Windows.Forms.Label()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.gbBatchFields.SuspendLayout()
        Me.gbDocsFields.SuspendLayout()
        Me.gbPageFields.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbBatchFields
        '
        Me.gbBatchFields.BackColor = System.Drawing.Color.WhiteSmoke
        componentResourceManager.ApplyResources(Me.gbBatchFields, "gbBatchFields")
        Me.gbBatchFields.Controls.Add(Me.lblFieldsBatch)
        Me.gbBatchFields.Name = "gbBatchFields"
        Me.gbBatchFields.TabStop = False
        '
        'lblFieldsBatch
        '
        Me.lblFieldsBatch.BackColor = System.Drawing.Color.DarkGray
        componentResourceManager.ApplyResources(Me.lblFieldsBatch, "lblFieldsBatch")
        Me.lblFieldsBatch.Name = "lblFieldsBatch"
        '
        'gbDocsFields
        '
        Me.gbDocsFields.BackColor = System.Drawing.Color.WhiteSmoke
        componentResourceManager.ApplyResources(Me.gbDocsFields, "gbDocsFields")
        Me.gbDocsFields.Controls.Add(Me.lblFieldsDocs)
        Me.gbDocsFields.Name = "gbDocsFields"
        Me.gbDocsFields.TabStop = False
        '
        'lblFieldsDocs
        '
        Me.lblFieldsDocs.BackColor = System.Drawing.Color.DarkGray
        componentResourceManager.ApplyResources(Me.lblFieldsDocs, "lblFieldsDocs")
        Me.lblFieldsDocs.Name = "lblFieldsDocs"
        '
        'gbPageFields
        '
        Me.gbPageFields.BackColor = System.Drawing.Color.WhiteSmoke
        componentResourceManager.ApplyResources(Me.gbPageFields, "gbPageFields")
        Me.gbPageFields.Controls.Add(Me.lblFieldsPage)
        Me.gbPageFields.Name = "gbPageFields"
        Me.gbPageFields.TabStop = False
        '
        'lblFieldsPage
        '
        Me.lblFieldsPage.BackColor = System.Drawing.Color.DarkGray
        componentResourceManager.ApplyResources(Me.lblFieldsPage, "lblFieldsPage")
        Me.lblFieldsPage.Name = "lblFieldsPage"
        '
        'lblErrorDescription
        '
        Me.lblErrorDescription.BackColor = System.Drawing.Color.Snow
        componentResourceManager.ApplyResources(Me.lblErrorDescription, "lblErrorDescription")
        Me.lblErrorDescription.ForeColor = System.Drawing.Color.DarkRed
        Me.lblErrorDescription.Name = "lblErrorDescription"
        '
        'ThFieldPane
        '
        componentResourceManager.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Controls.Add(Me.gbPageFields)
        Me.Controls.Add(Me.gbDocsFields)
        Me.Controls.Add(Me.gbBatchFields)
        Me.Controls.Add(Me.lblErrorDescription)
        Me.DoubleBuffered = True
        Me.Name = "ThFieldPane"
        Me.gbBatchFields.ResumeLayout(False)
        Me.gbDocsFields.ResumeLayout(False)
        Me.gbPageFields.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gbBatchFields As System.Windows.Forms.GroupBox
    Friend WithEvents gbDocsFields As System.Windows.Forms.GroupBox
    Friend WithEvents gbPageFields As System.Windows.Forms.GroupBox
    Friend WithEvents lblFieldsBatch As System.Windows.Forms.Label
    Friend WithEvents lblFieldsDocs As System.Windows.Forms.Label
    Friend WithEvents lblFieldsPage As System.Windows.Forms.Label
    Friend WithEvents lblErrorDescription As System.Windows.Forms.Label
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
End Class
