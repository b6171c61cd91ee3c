Option Explicit On
Imports DraviVo
Namespace DralanexScripting
Public Class DralanexScriptCleanUpRules
    ''Use the next properties to stop the script operation
    ''Set bHalt = True and sHaltMSG = "Script halted!!"
    Public bHalt As Boolean
    Public sHaltMsg As String

    Public oTextStreamOut As String

    ''' <summary>
    ''' The result text goes out through oTextStreamOut, not the return value, which only reports
    ''' success or failure.
    ''' </summary>
    Public Function ProcessText(
        oTextStreamIn As String,
        ByRef oDralanexDocumentPage As ThDocumentPage) As Object
        Try
            oTextStreamOut = "Hello world!"
            Return True

        Catch ex As System.Exception
            bHalt = True
            sHaltMsg = ex.Message
            Return False
        End Try
    End Function

End Class
End Namespace
