Option Explicit On
Imports DraviVo
Namespace DralanexScripting
Public Class DralanexScriptTemplate
    ''Use the next properties to stop the script operation
    ''Set bHalt = True and sHaltMSG = "Script halted!!"
    Public bHalt As Boolean
    Public sHaltMsg As String

    Public Function TemplateRecognize(
           ByRef oDralanexDocumentPage As ThDocumentPage,
           oBitmap As Object,
           oRecoTemplate As ThImgRecognitionTemplate) As Object

        Try
            ' The last assignment wins, so bHalt is False on a normal return and processing goes
            ' on.
            bHalt = True
            bHalt = False
            Return True

        Catch ex As System.Exception
            bHalt = True
            sHaltMsg = ex.Message
            Return False
        End Try

    End Function
End Class
End Namespace
