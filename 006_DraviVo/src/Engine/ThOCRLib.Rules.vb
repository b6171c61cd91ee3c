Option Strict Off

Partial Public Class ThOCRLib

    ''' <summary>
    ''' Clean-up rule "ExecuteScripting": runs functionName (default ProcessText) of the workset's clean-up script
    ''' with oTextStreamIn (the text) and oDralanexDocumentPage; the script's oTextStreamOut becomes the text.
    ''' </summary>
    Private Shared Function ScriptingExecute(ByRef textStream As String, oPage As ThDocumentPage, functionName As String,
                                             cleanUpScripting As String, ByRef errMsg As String, ByRef errLineNumber As Integer) As Boolean
        If functionName = "" Then functionName = "ProcessText"
        Dim names As New List(Of String) From {"oTextStreamIn", "oDralanexDocumentPage", "oTextStreamOut"}
        Dim values As New List(Of Object) From {textStream, oPage, ""}
        Dim bHalt As Boolean = False
        Dim sHaltMsg As String = ""
        Dim haltDoc, haltPage As Long
        Dim haltField As String = ""
        If Not ckScripting.DralanexScripting.ExecuteScripting(cleanUpScripting, functionName, names, values, bHalt, sHaltMsg,
                                                               haltDoc, haltPage, haltField, errMsg, errLineNumber) Then
            If errMsg = "" Then errMsg = sHaltMsg
            Return False
        End If
        textStream = CStr(values(2))
        Return True
    End Function

    ''' <summary>
    ''' Checks a Chilean RUT ("12.345.678-5", "12345678-K"): the verifier is the modulo 11 digit of the body.
    ''' rut gets the normalised form "12345678-5".
    ''' </summary>
    Private Shared Function StringCustomChileanRUT2(value As String, ByRef rut As String) As Boolean
        Dim clean As String = UCase(value).Replace(".", "").Replace(" ", "").Replace("-", "")
        If clean.Length < 2 Then Return False
        Dim body As String = clean.Substring(0, clean.Length - 1)
        Dim dv As String = clean.Substring(clean.Length - 1)
        If Not System.Text.RegularExpressions.Regex.IsMatch(body, "^\d{1,8}$") Then Return False
        Dim sum As Integer = 0, factor As Integer = 2
        For i As Integer = body.Length - 1 To 0 Step -1
            sum += (AscW(body(i)) - 48) * factor
            factor = If(factor = 7, 2, factor + 1)
        Next
        Dim r As Integer = 11 - (sum Mod 11)
        Dim expected As String = If(r = 11, "0", If(r = 10, "K", r.ToString()))
        If dv <> expected Then Return False
        rut = body & "-" & dv
        Return True
    End Function

    ''' <summary>
    ''' Checks an Argentine CUIT/CUIL ("20-12345678-3" or 11 digits): the last digit is the modulo 11 check digit
    ''' with weights 5,4,3,2,7,6,5,4,3,2. cuit gets the form "20-12345678-3".
    ''' </summary>
    Private Shared Function StringCustomArgentineCUIT(value As String, ByRef cuit As String) As Boolean
        Dim clean As String = value.Replace("-", "").Replace(".", "").Replace(" ", "").Replace("/", "")
        If Not System.Text.RegularExpressions.Regex.IsMatch(clean, "^\d{11}$") Then Return False
        Dim weights() As Integer = {5, 4, 3, 2, 7, 6, 5, 4, 3, 2}
        Dim sum As Integer = 0
        For i As Integer = 0 To 9
            sum += (AscW(clean(i)) - 48) * weights(i)
        Next
        Dim r As Integer = 11 - (sum Mod 11)
        If r = 11 Then r = 0
        If r = 10 OrElse r <> AscW(clean(10)) - 48 Then Return False
        cuit = clean.Substring(0, 2) & "-" & clean.Substring(2, 8) & "-" & clean.Substring(10)
        Return True
    End Function
End Class
