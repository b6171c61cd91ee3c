' Declares the form's callback delegate signatures, an edge-based rectangle and two small helpers.
' CancelFormCloser closes a held cancel dialog, logging rather than throwing on failure.
' StopOperationInvoker stores a workset name and the form so that a later parameterless call stops
' that workset.
Imports Newtonsoft.Json.Linq


Imports DraviVo
Imports DraviVo.Functions
Imports SharepointCrud
Imports System.Windows.Forms.Form
Imports System.Diagnostics.Process
Imports Captika
Imports DraviVo.CaptikaApp

Partial Public Class ObdeRo
    Inherits Form

    Public Delegate Sub SetStateCallback(ByVal state As String, ByVal stateMsg As String, ByVal sColor As Color, ByVal sImage As Image)

    Public Delegate Sub AsyncScanning_CloseCallback()

    Public Delegate Sub AsyncScanning_PageScannedCallback(ByVal image As System.Drawing.Bitmap, ByVal bIsDualStream As Boolean)

    Public Delegate Sub AsyncWorksetProcessingCallBack(ByVal worksetName As String, ByVal worksetProcessingState As String, ByVal worksetMessage As String)

    Public Delegate Sub UI_UpdateBatchesCallBack(ByVal worksetName As String, ByVal batchName As String)

    ''' <summary>
    ''' The fields follow Left, Top, Right, Bottom order, so the rectangle is stored by its edges
    ''' rather than as a position plus a size.
    ''' </summary>
    Private Structure WindowRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Partial Friend NotInheritable Class CancelFormCloser

        Public CancelForm As frmCancelacion

        Friend Sub CloseCancelForm()
            Try
                ' The disposed check skips a form that is already closed. Any exception, including
                ' one from an unset CancelForm, is logged at level 1 and swallowed.
                If Not CancelForm.IsDisposed Then
                    CancelForm.Close()
                End If
            Catch ex As Exception
                Functions.ckConfig.TrackLog("ckDesktop", 1, String.Format("ScanActionWindows.CloseErr: {0}", ex.Message))
            End Try
        End Sub

    End Class

    Friend NotInheritable Class StopOperationInvoker

        Public WorksetName As String
        Public Desktop As ObdeRo

        ''' <summary>
        ''' Both WorksetName and Desktop must be set before this call, because it takes no arguments
        ''' of its own.
        ''' </summary>
        Friend Sub RunForceStop()
            Desktop.ForceStopOperation(WorksetName)
        End Sub

    End Class

End Class
