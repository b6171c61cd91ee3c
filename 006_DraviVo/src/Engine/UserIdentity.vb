Option Strict Off

''' <summary>
''' Who is working: the user signed in to the program (ThGdip.oUserCredential.UserName), else the user of the
''' operating system. Installed as ckConfig.UserNameProvider so the logs carry the user name.
''' </summary>
Public Class UserIdentity
    Public Shared ReadOnly Property Current As New UserIdentity

    Public Function GetUserName() As String
        Dim oCred As ThUserCredentials = ThImgOps.ThGdip.oUserCredential
        If oCred IsNot Nothing AndAlso Not String.IsNullOrEmpty(oCred.UserName) Then Return oCred.UserName
        Return Environment.UserName
    End Function
End Class
