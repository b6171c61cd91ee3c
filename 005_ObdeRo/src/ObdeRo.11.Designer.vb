Imports System.Security.Cryptography
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports System.Net.WebRequestMethods

Imports Microsoft.Win32
Imports File = System.IO.File
Imports Path = System.IO.Path
Imports Newtonsoft.Json
Imports DraviVo.Common
Imports Functions.Common

Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form

    Friend WithEvents nupServiceReprocessTimer As System.Windows.Forms.NumericUpDown
    Friend WithEvents WorksetOutputEmail As System.Windows.Forms.TabPage

    Friend WithEvents cmbExportToFTPSecFile As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOutputEmailSecFile As System.Windows.Forms.ComboBox
    Friend WithEvents lblOutputEmailSecFile As System.Windows.Forms.Label
    Friend WithEvents btnOutputEmailCheck As System.Windows.Forms.Button
    Friend WithEvents cbReleaseEmail As System.Windows.Forms.CheckBox
    Friend WithEvents lblOutputEmailMailbox As System.Windows.Forms.Label
    Public WithEvents txtOutputEmailMailbox As System.Windows.Forms.TextBox
    Friend WithEvents rtOutputEmailBody As System.Windows.Forms.RichTextBox
    Friend WithEvents lblOutputEmailBody As System.Windows.Forms.Label
    Friend WithEvents lblOutputEmailSubject As System.Windows.Forms.Label
    Public WithEvents txtOutputEmailSubject As System.Windows.Forms.TextBox
    Friend WithEvents lblOutputEmailBcc As System.Windows.Forms.Label
    Public WithEvents txtOutputEmailBcc As System.Windows.Forms.TextBox
    Friend WithEvents lblOutputEmailCc As System.Windows.Forms.Label
    Public WithEvents txtOutputEmailCc As System.Windows.Forms.TextBox
    Friend WithEvents lblOutputEmailTo As System.Windows.Forms.Label
    Public WithEvents txtOutputEmailTo As System.Windows.Forms.TextBox
    Friend WithEvents chkOutputEmailAddFile As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOutputEmailHtmlFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents btnShowKeyHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents btnThubanInputMode As System.Windows.Forms.Button
    Friend WithEvents btnSharepointInputSecFile As System.Windows.Forms.Button
    Friend WithEvents btnInputFtpSecFile As System.Windows.Forms.Button
    Friend WithEvents cmbInputFtpSecFile As System.Windows.Forms.ComboBox
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents btnEmailInputSecFile As System.Windows.Forms.Button
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents btn_SQLSeverType As System.Windows.Forms.Button
    Friend WithEvents btnExportToFTPSecFile As System.Windows.Forms.Button
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents btnThubanPublishMode As System.Windows.Forms.Button
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents cmbOutputSharepointSecFile As System.Windows.Forms.ComboBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents btnOutputEmailSecFile As System.Windows.Forms.Button

    Friend WithEvents btnOutputSQLCommand As System.Windows.Forms.Button
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents btnOutputRestSecFile As System.Windows.Forms.Button
    Friend WithEvents cmbOutputRestSecFile As System.Windows.Forms.ComboBox
    Friend WithEvents btnOutputRestSecFileTest As System.Windows.Forms.Button
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents btnOutputSharepointSecFile As System.Windows.Forms.Button
    Private WithEvents oThTwain As DraviVo.TwainLib.ThTwain
    Private WithEvents oNTwain As DraviVo.TwainLib.oNTwain
    Private WithEvents oNTwainNew As Functions.Scanning.ckNTwainSession
    Private WithEvents oNTwainBeta As Functions.Scanning.ckNTwain4Session
    Private WithEvents twainNaps2 As Functions.Scanning.ckNTwainNAPS2
    Public WithEvents oUserCredentials As DraviVo.ThUserCredentials
    Public WithEvents oAsyncWorksetProcessing As DraviVo.ThUserCredentials

End Class
