' Shuts down any running asynchronous workset processing when the form is disposed, waiting for it
' to settle before the designer components and the base form are released.
Option Compare Text
Imports MelnoRo.clsUtility
Imports MelnoRo.pfx
Imports DraviVo
Imports DralanexWorkspace
Imports DralanexWorkspace.mdlNetSql
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports DraviVo.clsThDatafieldDefinitions
Imports POD
Imports DralanexWorkspace.mdlHelper
Imports slf
Imports System.Configuration.ConfigurationManager
Imports Microsoft.Win32
Imports System.ComponentModel

Partial Public Class ObdeRo
  Inherits System.Windows.Forms.Form

  '-- Required by the Windows Form Designer

  Public Shared LastLayoutIDApplied As String = ""

  ''' <summary>
  ''' Uses an ordinal comparer, so lookups stay case-sensitive even though Option Compare Text makes
  ''' plain string comparisons in this file ignore case.
  ''' </summary>
  Private Shared ReadOnly SecretFieldNames As New HashSet(Of String)(StringComparer.Ordinal)


  '--------------------------------------------------------
  '-- This subroutine is called when the form closes.
  '-- Just cleaning up the objects.
  '--------------------------------------------------------
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(disposing As Boolean)
    Try
      ' Close process if it exists and also stop the scaning process
      Try
        If oAsyncWorksetProcessing IsNot Nothing Then
          oAsyncWorksetProcessing.WorksetProcessStop("Stop requested by user")
          ' Polls every two seconds until the state reads "Stopped" or "Idle", compared without
          ' regard to case under Option Compare Text.
          While oAsyncWorksetProcessing IsNot Nothing AndAlso Not (oAsyncWorksetProcessing.WorksetProcessingState = "Stopped" OrElse oAsyncWorksetProcessing.WorksetProcessingState = "Idle")
            Threading.Thread.Sleep(2000)
          End While
        End If
      Catch ex As Exception
        ' A failure here is shown to the user and not rethrown, so disposal continues.
        ShowMsg("DralanexDestopDispose.AsyncProcessingClose: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
      End Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      ' Inside Finally, so the base form is disposed even if the cleanup above throws.
      MyBase.Dispose(disposing)
    End Try
  End Sub
End Class
