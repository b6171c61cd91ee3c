' Gives a batch its release-time helpers: SQL queries, running a validation script, checks that
' each chosen export target can be reached, the current user's credentials and a message box.
' Option Compare Text makes every string comparison here case-insensitive, so "thuban" matches
' "Thuban" and "[integrated]" matches "[Integrated]". CheckPublishDestinations calls the
' per-target checks in a fixed order and stops at the first failure. All of them read the class
' field oThBatchReleaseInstructions. ScriptingFire hands the batch, document and page to the
' script and reports back through its ByRef halt arguments.
Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports Functions
Imports talvaTia
Imports MelnoRo.Localizations
Imports ckScripting
Imports MelnoRo.Functions
Partial Public Class ThBatch
    Inherits ckBatch

#Region "From ckCustomImage"

    ''' <summary>
    ''' The Object overload and the DataSet overload have the same body. Which one runs depends on
    ''' the declared type of the caller's result variable. Both pass an empty string as the second
    ''' argument to the shared recordset call.
    ''' </summary>
    Public Overloads Function SqlExecuteQuery(secFileName As String, queryCommand As String, ByRef oResultData As Object, ByRef errMsg As String) As Boolean
        ' Este Metodo carga los datos a un listado
        Try
            ' In Visual Basic string comparison, Nothing equals "", so a null command is also
            ' rejected here. A command made only of spaces is not rejected and goes on to the
            ' call.
            If queryCommand = "" Then
                errMsg = "No SQLCommand to execute"
                Return False
            End If
            Return ThImgOps.ThGdip.SqlGenericConnectAndGetRecordSet(secFileName, "", queryCommand, oResultData, errMsg)
        Catch ex As Exception

            ' Any exception is logged and then turned into False, with errMsg set to
            ' "SQL_ExecuteQuery: " plus the exception text.
            ckConfig.TrackEx(ex, 1, "", "SqlExecuteQuery", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")
            errMsg = "SQL_ExecuteQuery: " & ex.Message()
            Return False
        End Try
    End Function

    Public Overloads Function SqlExecuteQuery(secFileName As String, queryCommand As String, ByRef oResultData As DataSet, ByRef errMsg As String) As Boolean
        ' Este Metodo carga los datos a un listado
        Try
            If queryCommand = "" Then
                errMsg = "No SQLCommand to execute"
                Return False
            End If
            Return ThImgOps.ThGdip.SqlGenericConnectAndGetRecordSet(secFileName, "", queryCommand, oResultData, errMsg)
        Catch ex As Exception

            ckConfig.TrackEx(ex, 1, "", "SqlExecuteQuery", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")
            errMsg = "SQL_ExecuteQuery: " & ex.Message()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The script source comes from the class field's ValidateVBScripting. If that field is Nothing
    ''' or the script is empty, nothing runs and the result is True.
    ''' </summary>
    Public Overloads Function ScriptingFire(functionName As String, Optional ByRef oThDocument As ThDocument = Nothing, Optional ByRef oThDocumentPage As ThDocumentPage = Nothing, Optional ByRef bHalt As Boolean = False, Optional ByRef sHaltMsg As String = "", Optional ByRef iHaltOnDocument As Integer = 0, Optional ByRef iHaltOnPage As Integer = 0, Optional ByRef sHaltOnField As String = "") As Boolean
        Try

            Dim errMsg As String = ""
            Dim haltOndocumentNumber As Integer = 0

            ' These ByRef outputs are reset first, so a caller that reuses its variables never
            ' sees a halt left over from an earlier call.
            bHalt = False
            sHaltMsg = ""

            If Not oThBatchReleaseInstructions Is Nothing Then
                '+1 Validar Scripting
                If oThBatchReleaseInstructions.ValidateVBScripting <> "" Then
                    ' The two lists are parallel: the name at index i labels the object at index
                    ' i. The batch itself is always first, and the document and page are added
                    ' only when they are supplied.
                    Dim scriptingVariableNames As New List(Of String)
                    Dim scriptingVariableContents As New List(Of Object)

                    scriptingVariableNames.Add("oDralanexBatch")
                    scriptingVariableContents.Add(Me)
                    If Not oThDocument Is Nothing Then
                        scriptingVariableNames.Add("oDralanexDocument")
                        scriptingVariableContents.Add(oThDocument)
                    End If

                    If Not oThDocumentPage Is Nothing Then
                        scriptingVariableNames.Add("oDralanexDocumentPage")
                        scriptingVariableContents.Add(oThDocumentPage)
                    End If


                    ' When execution fails, the localized scripting-error prefix is put in front
                    ' of the error. The ScriptingError event is raised with the failing document
                    ' number, and the same text and number are copied into sHaltMsg and
                    ' iHaltOnDocument.
                    If Not DralanexScripting.ExecuteScripting(oThBatchReleaseInstructions.ValidateVBScripting, functionName, scriptingVariableNames, scriptingVariableContents, bHalt, sHaltMsg, iHaltOnDocument, iHaltOnPage, sHaltOnField, errMsg, haltOndocumentNumber) Then
                        errMsg = ckLocalizations.ThThumbs_ScriptingError & vbCrLf & errMsg
                        RaiseEvent ScriptingError(haltOndocumentNumber, errMsg)
                        sHaltMsg = errMsg
                        iHaltOnDocument = haltOndocumentNumber
                        Return False
                    End If
                    ' A halt with an empty message does not stop anything: control falls through
                    ' and the method returns True.
                    If bHalt Then
                        If sHaltMsg <> "" Then
                            Return False
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "ScriptingFire", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")
            sHaltMsg = ckLocalizations.ThThumbs_ScriptingError & vbCrLf & ex.Message()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The instructions parameter hides the class member of the same name, so the script runs
    ''' against the passed configuration and also receives it as oDralanexReleaseInstructions.
    ''' </summary>
    Public Overloads Function ScriptingFire(functionName As String, ByRef oThDocument As ThDocument, ByRef oThDocumentPage As ThDocumentPage, oThBatchReleaseInstructions As ckWorksetConfig, ByRef bHalt As Boolean, ByRef sHaltMsg As String, ByRef iHaltOnDocument As Integer, ByRef iHaltOnPage As Integer, ByRef sHaltOnField As String) As Boolean
        Try


            ' This overload reads the script from the configuration passed in. It adds that
            ' configuration as a fourth script variable, oDralanexReleaseInstructions.
            Dim errMsg As String = ""
            Dim haltOndocumentNumber As Integer = 0

            bHalt = False
            sHaltMsg = ""

            If Not oThBatchReleaseInstructions Is Nothing Then
                '+1 Validar Scripting
                If oThBatchReleaseInstructions.ValidateVBScripting <> "" Then
                    Dim scriptingVariableNames As New List(Of String)
                    Dim scriptingVariableContents As New List(Of Object)

                    scriptingVariableNames.Add("oDralanexBatch")
                    scriptingVariableContents.Add(Me)
                    If Not oThDocument Is Nothing Then
                        scriptingVariableNames.Add("oDralanexDocument")
                        scriptingVariableContents.Add(oThDocument)
                    End If

                    If Not oThDocumentPage Is Nothing Then
                        scriptingVariableNames.Add("oDralanexDocumentPage")
                        scriptingVariableContents.Add(oThDocumentPage)
                    End If
                    If Not oThBatchReleaseInstructions Is Nothing Then
                        scriptingVariableNames.Add("oDralanexReleaseInstructions")
                        scriptingVariableContents.Add(oThBatchReleaseInstructions)
                    End If

                    ' Unlike the other overload, a failure here raises no ScriptingError event.
                    ' The error reaches the caller only through sHaltMsg and iHaltOnDocument.
                    If Not DralanexScripting.ExecuteScripting(oThBatchReleaseInstructions.ValidateVBScripting, functionName, scriptingVariableNames, scriptingVariableContents, bHalt, sHaltMsg, iHaltOnDocument, iHaltOnPage, sHaltOnField, errMsg, haltOndocumentNumber) Then
                        errMsg = ckLocalizations.ThThumbs_ScriptingError & vbCrLf & errMsg
                        sHaltMsg = errMsg
                        iHaltOnDocument = haltOndocumentNumber
                        Return False
                    End If
                    ' Here any halt returns False, even when the script set no halt message.
                    If bHalt Then
                        Return False
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "ScriptingFire", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")
            sHaltMsg = ckLocalizations.ThThumbs_ScriptingError & vbCrLf & ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' There is no Try here, so if oThBatchReleaseInstructions is Nothing, the property read throws
    ''' straight to the caller. errMsg is shared by all the checks, so it holds the message of the
    ''' first one that fails.
    ''' </summary>
    Public Function CheckPublishDestinations(originItem As String, ByRef errMsg As String) As Boolean
        Dim op = oThBatchReleaseInstructions
        If Not op.ExportToFileSystem AndAlso Not op.ExportToFileSystemReleaseBatchComplete AndAlso Not op.ExportToFTP AndAlso Not op.ExportToThuban AndAlso Not op.ExportToSharepoint AndAlso Not op.ExportToSQL AndAlso Not op.ExportToAmazon AndAlso Not op.ExportToEmail Then
            errMsg = ckLocalizations.BatchReleaseNoOutput
            Return False
        End If

        ' Clearing the local only drops this reference. Each check below reads the class field
        ' again.
        op = Nothing

        If Not CheckPublishFSAvailable(errMsg) Then
            Return False
        End If

        ' The target the caller came from is skipped. For example, originItem "FTP" still checks
        ' the file system, Thuban and SQL, but not FTP.
        If originItem <> "Thuban" AndAlso Not CheckPublishThubanAvailable(errMsg) Then
            Return False
        End If
        If originItem <> "FTP" AndAlso Not CheckPublishFTPAvailable(errMsg) Then
            Return False
        End If

        If Not CheckPublishSQLAvailable(errMsg) Then
            Return False
        End If
        Return True
    End Function
    Public Function CheckPublishThubanAvailable(ByRef errMsg As String) As Boolean
        Try
            Dim op = oThBatchReleaseInstructions
            Dim classesCollection As New List(Of String)
            If op.ExportToThuban Then
                ' A blank secure-file name fails without any server call. "[Integrated]" is passed
                ' unchanged, and any other name gets a prefix, so "conn.sec" becomes
                ' "[SecFile]:conn.sec".
                If String.IsNullOrWhiteSpace(op.ExportToThuban_SecFile) OrElse Not ThubanJsonServices.ThubanUserGetClasses("", "", If(op.ExportToThuban_SecFile = "[Integrated]", "[Integrated]", "[SecFile]:" & op.ExportToThuban_SecFile), "", "", "search", classesCollection, 3, errMsg) Then
                    ' The error text from the call is kept and appended after " Err: ".
                    errMsg = ckLocalizations.Thuban_CheckConectionFailed & " Err: " & errMsg
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception

            ckConfig.TrackEx(ex, 1, "", "CheckPublishThubanAvailable", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")
            errMsg = "ckBatch.CheckThubanAvailable: " & ex.Message()
            Return False
        End Try
    End Function

    Public Function CheckPublishFSAvailable(ByRef errMsg As String) As Boolean
        Try
            Dim op = oThBatchReleaseInstructions
            If op.ExportToFileSystem Then
                ' Directory.Exists returns False for an empty or null path, a missing folder, or
                ' one the process cannot access. All of these give the same localized message.
                If Not System.IO.Directory.Exists(op.ExportToFileSystemPath) Then
                    errMsg = ckLocalizations.TelmerenScanDesktopText15
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception

            ckConfig.TrackEx(ex, 1, "", "CheckPublishFSAvailable", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")
            errMsg = "ckBatch.CheckThubanAvailable: " & ex.Message()
            Return False
        End Try
    End Function

    Public Function CheckPublishFTPAvailable(ByRef errMsg As String) As Boolean
        ' This is declared outside the Try so the Finally block can reach it. It is late-bound, so
        ' close is resolved at run time.
        Dim oFtp As Object = Nothing
        Try
            Dim op = oThBatchReleaseInstructions
            If op.ExportToFTP Then
                ' On failure, the error text from the check is replaced by the localized message.
                If MelnoRo.Functions.ckSftp.CheckFtpServer(op.ExportToFTP_SecFile, oFtp, errMsg) = False Then
                    errMsg = ckLocalizations.TelmerenScanDesktopText15
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "", "CheckPublishFTPAvailable", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")
            errMsg = "ckBatch.CheckThubanAvailable: " & ex.Message()
            Return False
        Finally
            ' The Finally block runs on success, on failure and on exception. It closes the
            ' connection only when the check produced one.
            oFtp?.close()

        End Try
    End Function

    ''' <summary>
    ''' There is no Try here, so an exception from the connection test reaches the caller.
    ''' </summary>
    Public Function CheckPublishSQLAvailable(ByRef errMsg As String) As Boolean

        Dim op = oThBatchReleaseInstructions

        If op.ExportToSQL Then
            If Not ThImgOps.ThGdip.SqlGenericTestConnection(op.ExportToSQL_SecFile, "", True, Nothing, errMsg) Then
                ' The localized prefix is joined directly to "Err " and then to the test's own
                ' error text.
                errMsg = ckLocalizations.SQL_TestConnectionErr & "Err " & errMsg
                Return False
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' If a shared credential is set, that same object is returned. Otherwise a new, unstored
    ''' ThUserCredentials is made on each call, so changes to it are not kept.
    ''' </summary>
    Public Function UserCredentialsGet() As ThUserCredentials

        Try

            If Not ThImgOps.ThGdip.oUserCredential Is Nothing Then
                Return ThImgOps.ThGdip.oUserCredential
            End If
            Dim newuser As New ThUserCredentials

            Return newuser


        Catch ex As Exception


            ' After logging, the function ends without a Return, so it yields Nothing.
            ckConfig.TrackEx(ex, 1, "", "UserCredentialsGet", "C:\LocalSourceCodes\DralanexNet10\DraviVoNET\talvaTiaComponents\ThBatch.vb")
        End Try

    End Function
#End Region

    ''' <summary>
    ''' The result of the dialog is ignored, so this always returns True.
    ''' </summary>
    Public Function ShowMessage(message As String, messageTitle As String) As Boolean
        ShowMessageModal(message, MessageBoxButtons.OK, messageTitle, 0)
        Return True
    End Function
    Private Function ShowMessageModal(msg As String, Optional btn As MessageBoxButtons = MessageBoxButtons.OK, Optional caption As String = "Dralanex Software", Optional icon As Integer = 0) As DialogResult
        ' The dialog is shown with no owner window, the fixed source label "ckDoc" and the given
        ' buttons, caption and icon value. The result comes from ckConfig.UiShowMsg.
        Return ckConfig.UiShowMsg(Nothing, "ckDoc", msg, btn, caption, icon)
    End Function
End Class
