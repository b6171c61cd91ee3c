' Declares the designer-side fields of a configuration form: a panel with a save button, and a
' pattern accepting API client ids of 1 to 64 letters, digits, dots, underscores or hyphens.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmConfigApp
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents PanelConfigEngineCaptikaCloud As System.Windows.Forms.Panel
    ''' <summary>
    ''' WithEvents lets handler methods attach to this button's events through Handles clauses.
    ''' </summary>
    Friend WithEvents btnConfigEngineCaptikaCloudSave As System.Windows.Forms.Button

    ' Patron del id del cliente API.
    Private Const API_CLIENT_ID_PATTERN As String = "^[A-Za-z0-9._\-]{1,64}$"

End Class
