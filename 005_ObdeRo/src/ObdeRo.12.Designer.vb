Partial Class ObdeRo
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblUpgradeDralanex As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnConfigApp As System.Windows.Forms.ToolStripButton

End Class
