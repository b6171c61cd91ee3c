' Declares the controls and the runtime state of a Windows Forms window that inherits Form, as one
' part of a partial class. Each control field is WithEvents, so handlers in the same class can
' bind to it with Handles clauses. The remaining fields hold state shared across those handlers:
' scan progress, background thread handles, cached tasks and cancellation. Two separate
' CancellationTokenSource fields exist, one for scanning and one for the cancel-dialog path.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Reflection
Imports DraviVo
Imports DraviVo.ThImgOps
Imports Functions.Scanning.Native

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ObdeRo
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers attach through Handles clauses; assigning a new instance to one of
    ''' these fields moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents colorFrame As System.Windows.Forms.Button
    Friend WithEvents lblDocumentName As System.Windows.Forms.Label
    Friend WithEvents Label51 As System.Windows.Forms.Label
    Friend WithEvents cmbFrameLabelName As System.Windows.Forms.ComboBox
    Friend WithEvents chkViewAllowCustomFieldView As System.Windows.Forms.CheckBox
    Friend WithEvents cmbViewCustomFieldView As System.Windows.Forms.ComboBox
    Friend WithEvents Label54 As System.Windows.Forms.Label
    Friend WithEvents cmbViewCustomPreviewDoc As System.Windows.Forms.ComboBox
    Friend WithEvents Label55 As System.Windows.Forms.Label
    Friend WithEvents chkViewAllowCustomPreviewDoc As System.Windows.Forms.CheckBox
    Friend WithEvents Label52 As System.Windows.Forms.Label
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents btnDocSearch As ToolStripButton
    Friend WithEvents ContextMenuSearchDocs As ContextMenuStrip
    Friend WithEvents btnThubanCheckHttpConnection As Button
    Friend WithEvents btnBatchRecognize As ToolStripButton
    Friend WithEvents Label62 As Label
    Friend WithEvents cmbInputFieldName As ComboBox
    Friend WithEvents chkInputDeleteOnImport As CheckBox
    Friend WithEvents lblInputAcceptedFiles As Label
    Friend WithEvents clbInputAcceptedFiles As CheckedListBox
    Friend WithEvents chkInputCutEachDocument As CheckBox
    Friend WithEvents Label61 As Label
    Friend WithEvents cmbInputFieldNameSeparatorOrder As ComboBox
    Friend WithEvents cmbInputFieldNameSeparatorList As ComboBox
    Friend WithEvents WorksetOutputSQL As TabPage
    Friend WithEvents txtOutputSQLCommand As TextBox
    Friend WithEvents Label63 As Label
    Friend WithEvents btnOutputSQLTestConnection As Button
    Friend WithEvents cmbOutputSQLCommand As ComboBox
    Friend WithEvents btnOutputSQLTestCommand As Button
    Friend WithEvents cb_ReleaseSQL As CheckBox
    Friend WithEvents chk_HaltIfTwoBlankPagesDetected As CheckBox
    Friend WithEvents Label67 As Label
    Friend WithEvents Label65 As Label
    Friend WithEvents nup_OutputResolutionY As NumericUpDown
    Friend WithEvents nup_OutputResolutionX As NumericUpDown
    Friend WithEvents Label66 As Label
    Friend WithEvents chk_SQLValidate As CheckBox
    Friend WithEvents chk_OutputReformat As CheckBox
    Friend WithEvents cmb_OutputCompressionType As ComboBox
    Friend WithEvents Label68 As Label
    Friend WithEvents Label70 As Label
    Friend WithEvents cmb_InputCompressionType As ComboBox
    Friend WithEvents lblInputResolutionY As Label
    Friend WithEvents nup_InputResolutionY As NumericUpDown
    Friend WithEvents nup_InputResolutionX As NumericUpDown
    Friend WithEvents lblInputResolutionX As Label
    Friend WithEvents tbDeleteBlankPagesCriteria As TrackBar
    Friend WithEvents txt_UserDeleteBlankPagesCriteria As TextBox
    Friend WithEvents chkUserDeleteBlankPagesCriteria As CheckBox
    Friend WithEvents chkAllowCustomDeleteBlankPagesCriteria As CheckBox
    Friend WithEvents btn_ConfigZoneBarcode As Button
    Friend WithEvents ColumnHeader8 As ColumnHeader
    ''' <summary>
    ''' BackgroundWorker runs its DoWork handler on a thread-pool thread, so that handler cannot
    ''' touch these controls directly and must report back through ProgressChanged or
    ''' RunWorkerCompleted.
    ''' </summary>
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker



    ''' <summary>
    ''' Index -8 is the Win32 GWL_HWNDPARENT slot, used with GetWindowLong or SetWindowLong to read
    ''' or change a window's owner handle.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Integer = -8
    Private Const SQL_SECFILE_PREFIX As String = "[SecFile]:"

    Dim ofrmShortcuts As frmKeyboardShortcuts

    Public oThubanWorkflow As ThMonitorStep

    ''' <summary>
    ''' DynamoForm and _scanQueue are typed Object, so their members can only be reached by late
    ''' binding or a cast. DynamoAssembly holds a reflected Assembly.
    ''' </summary>
    Private DynamoForm As Object
    Private DynamoAssembly As Assembly
    Private _scanQueue As Object

    Private _BitmapStresstesterPocessed As Integer

    Private _scanCts As CancellationTokenSource ' For scan cancel

    Public oLastScannedPage As ThDocumentPage
    Private sScanAction As String ' Indicates if user is scanning a new BATCH/DOCUMENT or PAGES 

    Public bThthumbsPlaced As Boolean

    Private bResizing As Boolean 'For frames resize event
    Private itsToolbarHeight As Integer

    'Global Path for app and resources
    Public RootPath As String
    ''' <summary>
    ''' Monitor, batch and workset processing each get their own thread handle. This lets them run
    ''' apart from the UI thread, and each field stays Nothing until a thread is assigned.
    ''' </summary>
    Private trdAsyncMonitorProcessing As Thread
    Private trdAsyncBatchProcessing As Thread
    Private trdAsyncWorksetProcessing As Thread

    ''' <summary>
    ''' Keys map to at most one Task each. Dictionary is not synchronized, so writers on several
    ''' threads would need outside locking.
    ''' </summary>
    Public oThubanWorksetCacheRobot As System.Collections.Generic.Dictionary(Of String, System.Threading.Tasks.Task)

    ' Cancel method with threading
    ''' <summary>
    ''' Kept separate from _scanCts, so cancelling one source does not cancel the other.
    ''' </summary>
    Private cancelTokenSource As CancellationTokenSource
    ''' <summary>
    ''' The cancel dialog gets its own thread field so it can run apart from the UI thread.
    ''' cancelAction and cancelMsg hold string state that goes with it.
    ''' </summary>
    Private cancelFormThread As Thread
    Private cancelForm As frmCancelacion
    Private cancelAction As String
    Private cancelMsg As String

    'Licensing

    'Vault
End Class
