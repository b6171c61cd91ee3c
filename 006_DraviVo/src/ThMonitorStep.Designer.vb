<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ThMonitorStep
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        PanelGrid = New Panel()
        oListView = New ListView()
        PanelChart = New Panel()
        SaveFileDialog1 = New SaveFileDialog()
        tsMonitorToolbar = New ToolStrip()
        txtMonitorName = New ToolStripTextBox()
        btnMonitorRefresh = New ToolStripButton()
        ToolStripSeparator = New ToolStripSeparator()
        btnExportExcel = New ToolStripButton()
        PanelGrid.SuspendLayout()
        PanelChart.SuspendLayout()
        tsMonitorToolbar.SuspendLayout()
        SuspendLayout()
        ' 
        ' PanelGrid
        ' 
        PanelGrid.AutoScroll = True
        PanelGrid.Controls.Add(oListView)
        PanelGrid.Location = New Point(4, 36)
        PanelGrid.Margin = New Padding(4, 5, 4, 5)
        PanelGrid.Name = "PanelGrid"
        PanelGrid.Size = New Size(207, 192)
        PanelGrid.TabIndex = 78
        ' 
        ' oListView
        ' 
        oListView.Dock = DockStyle.Fill
        oListView.Location = New Point(0, 0)
        oListView.Margin = New Padding(4, 5, 4, 5)
        oListView.Name = "oListView"
        oListView.Size = New Size(207, 192)
        oListView.TabIndex = 2
        oListView.UseCompatibleStateImageBehavior = False
        oListView.View = View.Details
        ' 
        ' PanelChart
        ' 
        PanelChart.Location = New Point(219, 36)
        PanelChart.Margin = New Padding(4, 5, 4, 5)
        PanelChart.Name = "PanelChart"
        PanelChart.Size = New Size(225, 192)
        PanelChart.TabIndex = 79
        ' 
        ' tsMonitorToolbar
        ' 
        tsMonitorToolbar.ImageScalingSize = New Size(24, 24)
        tsMonitorToolbar.Items.AddRange(New ToolStripItem() {txtMonitorName, btnMonitorRefresh, ToolStripSeparator, btnExportExcel})
        tsMonitorToolbar.Location = New Point(0, 0)
        tsMonitorToolbar.Name = "tsMonitorToolbar"
        tsMonitorToolbar.Padding = New Padding(0, 0, 2, 0)
        tsMonitorToolbar.Size = New Size(448, 31)
        tsMonitorToolbar.TabIndex = 1
        tsMonitorToolbar.Text = "ToolStrip1"
        ' 
        ' txtMonitorName
        ' 
        txtMonitorName.Enabled = False
        txtMonitorName.Font = New Font("Arial Rounded MT Bold", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        txtMonitorName.Name = "txtMonitorName"
        txtMonitorName.Size = New Size(223, 31)
        txtMonitorName.TextBoxTextAlign = HorizontalAlignment.Center
        ' 
        ' btnMonitorRefresh
        ' 
        btnMonitorRefresh.DisplayStyle = ToolStripItemDisplayStyle.Image
        btnMonitorRefresh.Image = My.Resources.Resources.botonRefresh
        btnMonitorRefresh.ImageTransparentColor = Color.Magenta
        btnMonitorRefresh.Name = "btnMonitorRefresh"
        btnMonitorRefresh.Size = New Size(28, 28)
        btnMonitorRefresh.Text = "Actualizar Monitor"
        ' 
        ' ToolStripSeparator
        ' 
        ToolStripSeparator.Name = "ToolStripSeparator"
        ToolStripSeparator.Size = New Size(6, 31)
        ' 
        ' btnExportExcel
        ' 
        btnExportExcel.DisplayStyle = ToolStripItemDisplayStyle.Image
        btnExportExcel.Image = My.Resources.Resources.gnumeric
        btnExportExcel.ImageTransparentColor = Color.Magenta
        btnExportExcel.Name = "btnExportExcel"
        btnExportExcel.Size = New Size(28, 28)
        btnExportExcel.Text = "Exportar a excel"
        ' 
        ' ThMonitorStep
        ' 
        AutoScaleDimensions = New SizeF(9F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(tsMonitorToolbar)
        Controls.Add(PanelChart)
        Controls.Add(PanelGrid)
        Margin = New Padding(4, 5, 4, 5)
        Name = "ThMonitorStep"
        Size = New Size(448, 248)
        PanelGrid.ResumeLayout(False)
        PanelChart.ResumeLayout(False)
        tsMonitorToolbar.ResumeLayout(False)
        tsMonitorToolbar.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents PanelGrid As Panel
    Friend WithEvents oListView As ListView
    Friend WithEvents PanelChart As Panel
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents tsMonitorToolbar As ToolStrip
    Friend WithEvents txtMonitorName As ToolStripTextBox
    Friend WithEvents btnMonitorRefresh As ToolStripButton
    Friend WithEvents ToolStripSeparator As ToolStripSeparator
    Friend WithEvents btnExportExcel As ToolStripButton
End Class
