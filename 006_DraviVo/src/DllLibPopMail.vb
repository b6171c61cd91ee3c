' Wraps POP3 mailbox access through OpenPop so that the rest of the program can check a mailbox,
' pull accepted attachments into folders or into a ThBatch, export one message, or delete one.
' Every call opens its own Pop3Client session, connects, authenticates, does its work and
' disconnects, so no state survives between calls. The fetch paths walk message numbers from 1 to
' the count. For each message they fill a text template whose [MAIL_...] tags are replaced by
' header and body values. They write matching attachments under a temp folder, and the batch path
' then imports that folder. Results come back as a Boolean, with details in ByRef errMsg. Option
' Compare Text makes = comparisons such as the extension checks case-insensitive.
Option Compare Text
Imports Microsoft.VisualBasic
Imports System.IO
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports System.Text

Public Class DllLibPopMail
    ''' <summary>
    ''' Only tests reachability and credentials. On success errMsg carries a status text instead of
    ''' an error, for example 3 messages gives "... 3 mails in inbox!". The Using block disposes the
    ''' client after the Return.
    ''' </summary>
    Public Shared Function ServerConnect(ByVal HostName As String, ByVal Port As Integer, ByVal useSsl As Boolean, ByVal Username As String, ByVal Password As String, ByRef errMsg As String) As Boolean
        Try
            Using client As New OpenPop.Pop3.Pop3Client()

            ' Connect to the server
            client.Connect(HostName, Port, useSsl)

            ' Authenticate ourselves towards the server
            client.Authenticate(Username, Password)

            ' Fetch all the current uids seen
            Dim countMail As Integer = client.GetMessageCount()
            errMsg = "Conection to email successfull " & (countMail & " mails in inbox!")
            Return True
            End Using
        Catch ex As Exception
            errMsg = "MailPop.FetchAllMessages: " & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Saves attachments of the accepted types, plus an optional filled-in field file, into
    ''' FilesPath. FilesPath is ByRef: when it is empty, the first accepted attachment sets it to a
    ''' temp folder named after that message's prefix. Later messages then reuse that folder, and
    ''' the caller gets the path back. FilesName is a prefix template with the same tags; when it is
    ''' empty, each message gets a new GUID.
    ''' </summary>
    Public Shared Function ServerFetchMessages2FileSystem(ByVal HostName As String, ByVal Port As Integer, ByVal useSsl As Boolean, ByVal Username As String, ByVal Password As String, ByVal NoOfMails As Integer, ByRef FilesPath As String, ByRef FilesName As String, ByRef FieldsTextFile As String, ByRef errMsg As String) As Boolean
        Try
            ' The client disconnects from the server when being disposed
            Using client As New OpenPop.Pop3.Pop3Client()

                ' Connect to the server
                client.Connect(HostName, Port, useSsl)

                ' Authenticate ourselves towards the server
                client.Authenticate(Username, Password)

                ' Fetch all the current uids seen
                Dim countMail As Integer = client.GetMessageCount()
                Dim allMessages As New List(Of Message)(countMail)

                ' We want to download all messages
                Dim MailDownloaded As Integer
                ' POP3 message numbers are 1-based. With an empty mailbox the loop does not run
                ' and the result is True.
                For i As Integer = 1 To countMail
                    ' Only PopServerException is swallowed, so a server error on one message skips
                    ' it. Any other exception reaches the outer Catch and ends the run with False.
                    Try

                        Dim fieldsText As String = ""
                        Dim msgId As String = ""
                        Dim msgBody As String = ""
                        Dim msgHasAttach As Boolean = False
                        Dim oMessage As Message = client.GetMessage(i) ' Cambia a i en lugar de i - 1
                        fieldsText = FieldsTextFile
                        ' CompareMethod.Text matches tags case-insensitively, so "[mail_subject]"
                        ' is replaced too. The tags end in "]", so "[MAIL_FROM]" never matches
                        ' inside "[MAIL_FROM_ADDRESS]".
                        fieldsText = Replace(fieldsText, "[MAIL_FROM_ADDRESS]", oMessage.Headers.From.Address, , , CompareMethod.Text)
                        fieldsText = Replace(fieldsText, "[MAIL_FROM_DISPLAYNAME]", oMessage.Headers.From.DisplayName, , , CompareMethod.Text)
                        fieldsText = Replace(fieldsText, "[MAIL_FROM]", oMessage.Headers.From.Raw, , , CompareMethod.Text)
                        fieldsText = Replace(fieldsText, "[MAIL_TO]", oMessage.Headers.To.ToString(), , , CompareMethod.Text)
                        fieldsText = Replace(fieldsText, "[MAIL_CC]", oMessage.Headers.Cc.ToString(), , , CompareMethod.Text)
                        fieldsText = Replace(fieldsText, "[MAIL_SUBJECT]", oMessage.Headers.Subject, , , CompareMethod.Text)
                        fieldsText = Replace(fieldsText, "[MAIL_DATE]", oMessage.Headers.[Date], , , CompareMethod.Text)
                        ' The body is read in its own Try. If decoding fails, msgBody stays empty,
                        ' the [MAIL_BODY] tag is left in the field text, and the attachments are
                        ' still saved.
                        Try
                            msgBody = oMessage.MessagePart.GetBodyAsText
                            fieldsText = Replace(fieldsText, "[MAIL_BODY]", msgBody, , , CompareMethod.Text)
                        Catch exMsgBody As Exception
                        End Try

                        'Nombre del directorio donde se almacenan los archivos de la MENSAJE_DATE
                        msgId = ""
                        ' The prefix is sanitised after all substitutions, so header text cannot
                        ' add path separators. For example, the template "[MAIL_SUBJECT]" with the
                        ' subject "Invoice 5/7" becomes "Invoice 5_7".
                        If FilesName = "" Then
                            msgId = Guid.NewGuid.ToString
                        Else
                            msgId = FilesName
                            msgId = Replace(msgId, "[MAIL_FROM_ADDRESS]", oMessage.Headers.From.Address, , , CompareMethod.Text)
                            msgId = Replace(msgId, "[MAIL_FROM_DISPLAYNAME]", oMessage.Headers.From.DisplayName, , , CompareMethod.Text)
                            msgId = Replace(msgId, "[MAIL_FROM]", oMessage.Headers.From.Raw, , , CompareMethod.Text)
                            msgId = Replace(msgId, "[MAIL_TO]", oMessage.Headers.To.ToString(), , , CompareMethod.Text)
                            msgId = Replace(msgId, "[MAIL_CC]", oMessage.Headers.Cc.ToString(), , , CompareMethod.Text)
                            msgId = Replace(msgId, "[MAIL_SUBJECT]", oMessage.Headers.Subject, , , CompareMethod.Text)
                            msgId = Replace(msgId, "[MAIL_DATE]", oMessage.Headers.[Date], , , CompareMethod.Text)
                            msgId = Replace(msgId, "[MAIL_BODY]", msgBody, , , CompareMethod.Text)
                            For Each invalidChar As Char In IO.Path.GetInvalidFileNameChars()
                                msgId = msgId.Replace(invalidChar, "_"c)
                            Next
                        End If

                        For Each MsgPart As MessagePart In oMessage.FindAllAttachments
                            Dim FileName As String = MsgPart.FileName
                            Dim FileNameOnly As String = IO.Path.GetFileNameWithoutExtension(FileName)
                            Dim ExtensionOnly As String = Microsoft.VisualBasic.UCase(IO.Path.GetExtension(FileName))
                            ' The extension was upper-cased, so "scan.pdf" qualifies as ".PDF".
                            ' Any other type is ignored and does not count the message as
                            ' downloaded.
                            If ExtensionOnly = ".TIF" OrElse ExtensionOnly = ".PDF" OrElse ExtensionOnly = ".JPG" OrElse ExtensionOnly = ".BMP" Then
                                Dim tmpFileName As String = ""
                                ' MailDownloaded counts messages that have at least one accepted
                                ' attachment, not attachments. The flag makes each message add one
                                ' at most.
                                If msgHasAttach = False Then
                                    msgHasAttach = True
                                    MailDownloaded += 1
                                End If
                                If FilesPath = "" Then
                                    FilesPath = Functions.ckConfig.RootPathGet() & "Temp\DownloadedMails_" & msgId & "\"
                                    If Not System.IO.Directory.Exists(FilesPath) Then System.IO.Directory.CreateDirectory(FilesPath)
                                End If
                                ' GetFileName drops any directory part of the attachment name.
                                ' Within one message, two attachments with the same name write to
                                ' the same path.
                                tmpFileName = msgId & "_" & IO.Path.GetFileName(MsgPart.FileName)
                                System.IO.File.WriteAllBytes(FilesPath & tmpFileName, MsgPart.Body)
                                ' The field file takes the stem of the stored attachment name, for
                                ' example "abc_scan.pdf" gives "abc_scan.txt". It is written once
                                ' per accepted attachment.
                                If (fieldsText <> "") Then
                                    Dim fieldsFileName As String = System.IO.Path.GetFileNameWithoutExtension(tmpFileName) + ".txt"
                                    System.IO.File.WriteAllText(FilesPath & fieldsFileName, fieldsText)
                                End If
                            End If
                        Next

                    Catch ex As OpenPop.Pop3.Exceptions.PopServerException
                    End Try
                    ' The loop stops once MailDownloaded reaches NoOfMails. With NoOfMails at 0
                    ' the test 0 > 0 fails, so the loop exits after the first message.
                    If NoOfMails > MailDownloaded Then
                        ' Nothing else to do. Continue the loop
                    Else
                        ' otherwise - stop the loop now
                        Exit For
                    End If
                Next i
                ' Now return the fetched messages
                Return True
            End Using
        Catch ex As Exception
            ' The Using block has already disconnected the client by the time this message is
            ' built.
            errMsg = "MailPop.FetchAllMessages: " & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Downloads mail into oThBatch. For each message with accepted attachments it saves them, plus
    ''' an optional .eml copy, to a temp folder. It imports that folder as documents, copies the
    ''' template fields onto the new documents, and optionally validates and publishes. After that
    ''' it replaces the batch and can delete the mail from the server. oThBatch is passed ByVal, so
    ''' the fresh batch created after publishing is not seen by the caller. LastCapturedMailID keeps
    ''' a From/Subject label of the latest message for logs.
    ''' </summary>
    Public Shared Function ServerFetchMessages2Batch(ByVal HostName As String, ByVal Port As Integer, ByVal useSsl As Boolean, ByVal Username As String, ByVal Password As String, ByVal NoOfMails As Integer, ByRef FieldsTextFile As String, ByVal sPDFRenderizationFormat As String, ByVal sAcceptedFiles As List(Of String), ByVal bDownloadMailMsg As Boolean, ByVal bOneDocPerAttach As Boolean, ByVal bDeleteMailsDownloaded As Boolean, ByVal bDeleteMailsWithoutAttachs As Boolean, ByVal oThBatch As ThBatch, ByVal bBatchValidateAndPublish As Boolean, ByRef LastCapturedMailID As String, ByRef errMsg As String) As Boolean
        Dim methodId As String = ""
        Dim BatchImagesDir As String
        ' The client is declared outside the Try so that Finally can disconnect it. If
        ' construction fails, the Disconnect call in Finally throws, and its own Catch logs that.
        Dim client As OpenPop.Pop3.Pop3Client = Nothing
        Try
            client = New OpenPop.Pop3.Pop3Client()
            ' Connect to the server
            client.Connect(HostName, Port, useSsl)

            ' Authenticate ourselves towards the server
            client.Authenticate(Username, Password)

            ' Fetch all the current uids seen
            Dim countMail As Integer = client.GetMessageCount()
            Dim allMessages As New List(Of Message)(countMail)

            ' We want to download all messages
            Dim MailDownloaded As Integer
            For MsgOffset As Integer = 1 To countMail
                ' A PopServerException is logged, and the loop moves to the next message. Failures
                ' inside the staged Try blocks below return False at once, but Finally still
                ' disconnects and tidies the batch.
                Try

                    Dim msgFieldsText As String = ""
                    Dim msgId As String = ""
                    Dim msgBody As String = ""
                    Dim msgHasAttach As Boolean = False
                    Dim oMessage As Message = Nothing

                    Try
                        'Establece el Encoding para los caracteres raros
                        System.Text.Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
                        'Descarga el Email
                        methodId = "POPMAIL.VerifyConnection"
                        Dim testStatus As Boolean = client.Connected
                        ' methodId is set before each step so that error texts name the stage that
                        ' failed, for example "POPMAIL.Stage: POPMAIL.GetMsg: ...".
                        methodId = "POPMAIL.GetMsg"
                        oMessage = client.GetMessage(MsgOffset)
                        ' This is set before parsing, so after a failure the caller still knows
                        ' which mail was being handled.
                        LastCapturedMailID = "[From: " & oMessage.Headers.From.Raw & " Subject: " & oMessage.Headers.Subject & "]"
                        'Reemplaza los campos que puedan existir
                        methodId = "POPMAIL.GetFields"
                        msgFieldsText = FieldsTextFile
                        msgFieldsText = Replace(msgFieldsText, "[MAIL_FROM_ADDRESS]", oMessage.Headers.From.Address, , , CompareMethod.Text)
                        msgFieldsText = Replace(msgFieldsText, "[MAIL_FROM_DISPLAYNAME]", oMessage.Headers.From.DisplayName, , , CompareMethod.Text)
                        msgFieldsText = Replace(msgFieldsText, "[MAIL_FROM]", oMessage.Headers.From.Raw, , , CompareMethod.Text)
                        msgFieldsText = Replace(msgFieldsText, "[MAIL_TO]", oMessage.Headers.To.ToString(), , , CompareMethod.Text)
                        msgFieldsText = Replace(msgFieldsText, "[MAIL_CC]", oMessage.Headers.Cc.ToString(), , , CompareMethod.Text)
                        msgFieldsText = Replace(msgFieldsText, "[MAIL_SUBJECT]", oMessage.Headers.Subject, , , CompareMethod.Text)
                        msgFieldsText = Replace(msgFieldsText, "[MAIL_DATE]", oMessage.Headers.[Date], , , CompareMethod.Text)
                        'Obtiene el Body del Email

                        'Permite obtener el Mail Body en cualquier Encoding
                        methodId = "POPMAIL.GetBody"
                        ' Every text version is concatenated, so a mail with both plain and HTML
                        ' parts puts both into [MAIL_BODY].
                        Dim TextMessageParts As List(Of MessagePart) = oMessage.FindAllTextVersions()
                        For Each MsgTextPart As MessagePart In TextMessageParts
                            If MsgTextPart.IsText Then
                                ' Extract the text directly to avoid confusion in code later 
                                ' (in case one part is in HTML and one is in ASCII for instance)
                                msgBody += MsgTextPart.GetBodyAsText()
                            End If
                        Next

                        'Interpreta el Body del Email
                        methodId = "POPMAIL.Decipher"
                        msgFieldsText = Replace(msgFieldsText, "[MAIL_BODY]", msgBody, , , CompareMethod.Text)

                        'Construye el StrMsgId a ser utilizado para crear los Files
                        msgId = Guid.NewGuid.ToString

                    Catch ex As Exception
                        ' Any download or parse failure aborts the whole run rather than skipping
                        ' the message.
                        errMsg = "POPMAIL.Stage: " & methodId & ": " & ex.Message
                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "POPMAIL", 1, 1, errMsg)
                        Return False
                    End Try

                    'Contains a List of the Mail Attachments Files
                    Try
                        ' Errors while saving attachments end the whole run with False, and the
                        ' Finally block still disconnects.
                        For Each MsgPart As MessagePart In oMessage.FindAllAttachments
                            'Descarga los Attachs del Mail si son de los Formatos Especificados
                            methodId = "POPMAIL.GetAttach"
                            Dim FileName As String = MsgPart.FileName
                            Dim FileNameOnly As String = IO.Path.GetFileNameWithoutExtension(FileName)
                            Dim ExtensionOnly As String = Microsoft.VisualBasic.UCase(IO.Path.GetExtension(FileName))
                            ' List.Contains uses ordinary string equality, which Option Compare
                            ' Text does not affect. Entries must therefore look like ".PDF", with
                            ' a leading dot and in upper case.
                            If sAcceptedFiles.Contains(ExtensionOnly) Then
                                ' Each message gets its own GUID folder. It is assigned only here,
                                ' so when msgHasAttach is True the folder belongs to this message.
                                BatchImagesDir = Functions.ckConfig.RootPathGet() & "Temp\DownloadedMails_" & msgId & "\"
                                If Not System.IO.Directory.Exists(BatchImagesDir) Then System.IO.Directory.CreateDirectory(BatchImagesDir)
                                Dim tmpFileName As String = msgId & "_" & IO.Path.GetFileName(MsgPart.FileName)
                                System.IO.File.WriteAllBytes(BatchImagesDir & tmpFileName, MsgPart.Body)
                                ' On the first accepted attachment, the whole mail is also saved
                                ' as MailMsg.eml in the same folder when bDownloadMailMsg is set.
                                If msgHasAttach = False Then
                                    msgHasAttach = True
                                    If bDownloadMailMsg Then
                                        Dim fmsg As New System.IO.FileInfo(BatchImagesDir & "MailMsg.eml")
                                        oMessage.Save(fmsg)
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        errMsg = "POPMAIL.Stage: " & methodId & ": " & ex.Message
                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "POPMAIL", 1, 1, errMsg)
                        Return False
                    End Try
                    If msgHasAttach Then
                        methodId = "POPMAIL.ImportDocs2Batch"
                        MailDownloaded += 1
                        ' Documents are addressed from 1 to DocumentsCount. If the last document
                        ' already has pages, a new document is appended so that this mail's files
                        ' do not merge into the previous mail's document.
                        Dim LastDocInBatch As Integer = oThBatch.DocumentsCount
                        If LastDocInBatch > 0 AndAlso oThBatch.DocumentGet(LastDocInBatch).PagesCount(0) > 0 Then
                            Dim NewThDoc As New ThDocument
                            NewThDoc.DocumentOrder = LastDocInBatch + 1
                            NewThDoc.BatchParentSet(oThBatch)
                            oThBatch.Documents.Add(NewThDoc)
                        End If
                        'Parametrizes a new Batch
                        methodId = "POPMAIL.AddImagesFromTempDir"

                        Dim NewDocUId As String = ""
                        ' On failure the mail is logged and its temp folder removed. It stays on
                        ' the server and the loop continues; MailDownloaded has already counted
                        ' it.
                        If oThBatch.AddImagesFromDir(BatchImagesDir, 0, 0, 0D, 0, sPDFRenderizationFormat, False, "", "", "", New List(Of String), False, "", False, bOneDocPerAttach, sAcceptedFiles, False, 0, 0, "", NewDocUId, errMsg) = False Then
                            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", methodId, 1, 1, "EmailId: " & LastCapturedMailID & " Err:" & errMsg)
                            Try
                                If System.IO.Directory.Exists(BatchImagesDir) Then System.IO.Directory.Delete(BatchImagesDir, True)
                            Catch ex As Exception
                                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", methodId & ".Clean", 1, 1, "EmailId: " & LastCapturedMailID & " Err:" & ex.Message)
                            End Try
                        Else
                            ' The imported files are no longer needed, so the temp folder is
                            ' removed before fields are set.
                            If System.IO.Directory.Exists(BatchImagesDir) Then Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(BatchImagesDir, FileIO.DeleteDirectoryOption.DeleteAllContents)
                            ' Documents LastDocInBatch+1 through DocumentsCount belong to this
                            ' mail. For example, 3 documents before and 5 after means documents 4
                            ' and 5 get the fields.
                            If LastDocInBatch <> oThBatch.DocumentsCount Then
                                methodId = "POPMAIL.ImportFiles2Batch"
                                'Establece los Campos capturados, transfiere el contenido del Batch a la Ruta de Producción y Publica
                                Dim FieldsDict As Dictionary(Of String, String) = DraviVo.ThImgOps.ThGdip.StringFieldValueList2Dictionary(msgFieldsText)
                                For ThisDoc As Integer = LastDocInBatch + 1 To oThBatch.DocumentsCount()
                                    Dim toThisDoc = oThBatch.DocumentGet(ThisDoc)
                                    For Each FieldTuple In FieldsDict
                                        toThisDoc.FieldSetValue(FieldTuple.Key, FieldTuple.Value, 1, True)
                                    Next
                                Next
                                methodId = "POPMAIL.BatchValidateNPublish"
                                ' Without publishing, the documents accumulate in the same batch
                                ' across messages.
                                If bBatchValidateAndPublish Then
                                    Dim PublishResult As Boolean = oThBatch.BatchValidateAndPublish(errMsg)
                                    If PublishResult Then
                                        methodId = "POPMAIL.PublishOk"
                                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", methodId, 1, 1, "EmailId: " & LastCapturedMailID & " publicado con éxito!")
                                    Else
' On a failed publish, the batch is dropped, the raw mail is saved under
' Error\<workset>\<GUID>.eml, and both steps are logged.
ExistsGoto_CaptureNoPass:
                                        If Not System.IO.Directory.Exists(Functions.ckConfig.RootPathGet() & "Error\") Then System.IO.Directory.CreateDirectory(Functions.ckConfig.RootPathGet() & "Error\")
                                        If Not System.IO.Directory.Exists(Functions.ckConfig.RootPathGet() & "Error\" & oThBatch.WorksetName()) Then System.IO.Directory.CreateDirectory(Functions.ckConfig.RootPathGet() & "Error\" & oThBatch.WorksetName())
                                        Dim ErrorFileName As String = Functions.ckConfig.RootPathGet() & "Error\" & oThBatch.WorksetName() & "\" & Guid.NewGuid.ToString() & ".eml"
                                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", methodId, 1, 1, "EmailId: " & LastCapturedMailID & " Err:" & errMsg)
                                        oThBatch.BatchDelete(True, "")
                                        Dim efile As New System.IO.FileInfo(ErrorFileName)
                                        oMessage.Save(efile)
                                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", methodId, 1, 1, "EmailId: " & LastCapturedMailID & " MailCopiedTo:" & ErrorFileName)
                                    End If
' After any publish attempt, the batch is deleted and a new one is started under the same workset
' name with a fresh GUID. It has saving prevented and is set to CAPTURING, so the next mail lands
' in an empty batch. If startup fails, the run ends with False.
ExistsGoto_BatchCleaning:
                                    methodId = "POPMAIL.BatchClean"
                                    Dim PreviousBatchName = oThBatch.WorksetName
                                    oThBatch.BatchDelete(True, "")
                                    oThBatch = Nothing
                                    oThBatch = New ThBatch()
                                    oThBatch.bPreventSaving = True
                                    If oThBatch.BatchStartup(PreviousBatchName, "", Guid.NewGuid.ToString, errMsg) = False Then
                                        DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", methodId, 1, 1, "EmailId: " & LastCapturedMailID & " Err:" & errMsg)
                                        Return False
                                    Else
                                        oThBatch.BatchState = "CAPTURING"
                                    End If
                                End If
' Server deletion happens only after documents were added, so mail whose import failed or added
' nothing stays on the server. POP3 only marks messages for deletion, and the marks take effect
' when the session is closed with QUIT. Remaining message numbers do not shift during the session.
ExistsGoto_CleanTempFiles:
                                methodId = "POPMAIL.CleanTempFiles"
                                If bDeleteMailsDownloaded Then client.DeleteMessage(MsgOffset)
                            End If
                        End If
                    Else
                        ' This covers messages with no accepted attachment.
                        If bDeleteMailsWithoutAttachs Then client.DeleteMessage(MsgOffset)
                    End If

                    ' Here NoOfMails of 0 means no limit. Otherwise the loop stops once that many
                    ' mails with attachments have been handled.
                    If NoOfMails = 0 OrElse MailDownloaded < NoOfMails Then
                        ' Nothing else to do. Continue the loop
                    Else
                        ' otherwise - stop the loop now
                        Exit For
                    End If
                Catch ex As OpenPop.Pop3.Exceptions.PopServerException
                    errMsg = methodId & ": " & ex.Message
                    DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", methodId, 1, 1, "Unable to process mail: " & errMsg)
                End Try
            Next
            ' Now return the fetched messages
            Return True

        Catch ex As Exception
            ' The function has no Return after this Catch, so it yields the default False.
            errMsg = methodId & ": " & ex.Message
        Finally
            ' A failed disconnect is logged rather than rethrown, so the batch tidy-up below still
            ' runs.
            Try
                methodId = "POPMAIL.DisconnectSession"
                'Disconnect the client
                client.Disconnect()
            Catch ex As Exception
                DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", methodId, 1, 1, "Err:" & ex.Message)
            End Try
            ' This removes a trailing document that has no pages, such as one appended before an
            ' import that failed.
            If Not oThBatch Is Nothing Then
                If oThBatch.DocumentsCount > 0 Then
                    If oThBatch.DocumentGet(oThBatch.DocumentsCount).PagesCount(0) = 0 Then
                        oThBatch.DocumentDelete(oThBatch.DocumentsCount, errMsg)
                    End If
                End If
            End If
            ' With publishing enabled, the batch left at the end, including the fresh one started
            ' after the last publish, is deleted.
            If Not oThBatch Is Nothing Then
                If bBatchValidateAndPublish Then oThBatch.BatchDelete(True, "")
            End If
        End Try
    End Function

    ''' <summary>
    ''' Finds the message whose Message-ID header equals MessageId and saves it as an .eml file at
    ''' ExportToPath. If nothing matches, it returns False and leaves errMsg unchanged. An empty
    ''' MessageId is rejected before connecting.
    ''' </summary>
    Public Shared Function MessageExport(ByVal HostName As String, ByVal Port As Integer, ByVal useSsl As Boolean, ByVal Username As String, ByVal Password As String, ByVal MessageId As String, ByVal ExportToPath As String, ByRef errMsg As String) As Boolean
        Try
            Using client As New OpenPop.Pop3.Pop3Client
            Dim oMessage As Message = Nothing
            If MessageId = "" Then
                errMsg = "No MsgId provided"
                Return False
            End If

            ' Connect to the server
            client.Connect(HostName, Port, useSsl)
            ' Authenticate ourselves towards the server
            client.Authenticate(Username, Password)

            'No OrElse..MessageOffset has Higher Performance
            Dim countMail As Integer = client.GetMessageCount()
            ' Every message's headers are fetched, and the loop does not stop at a match, so the
            ' last matching message wins. A mailbox of 100 mails costs 100 header requests.
            For MsgOffset As Integer = 1 To countMail
                'Homologa el MessageId
                If client.GetMessageHeaders(MsgOffset).MessageId = MessageId Then
                    oMessage = client.GetMessage(MsgOffset)
                End If
            Next
            If Not oMessage Is Nothing Then
                Dim ofile As New System.IO.FileInfo(ExportToPath)
                oMessage.Save(ofile)
                Return True
            End If
            Return False
            End Using

        Catch ex As Exception
            errMsg = "MailPop.MessageExport: Message:" & MessageId & " Err: " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Despite the parameter name, MessageId is used as a POP3 message number. A non-numeric value
    ''' makes CInt throw, which the Catch turns into errMsg, and the function then returns the
    ''' default False.
    ''' </summary>
    Public Shared Function MessageDelete(ByVal HostName As String, ByVal Port As Integer, ByVal useSsl As Boolean, ByVal Username As String, ByVal Password As String, ByVal MessageId As String, ByRef errMsg As String) As Boolean
        Try
            If MessageId = "" Then
                errMsg = "No MsgId provided"
                Return False
            End If

            Using client As New OpenPop.Pop3.Pop3Client

            ' Connect to the server
            client.Connect(HostName, Port, useSsl)
            ' Authenticate ourselves towards the server
            client.Authenticate(Username, Password)

            'No OrElse..MessageOffset has Higher Performance
            client.DeleteMessage(CInt(MessageId))
            ' Disconnecting ends the session with QUIT, which is when the server applies the
            ' deletion.
            client.Disconnect()
            Return True
            End Using

        Catch ex As Exception
            errMsg = "MailPop.MessageDelete: Message:" & MessageId & " Err: " & ex.Message
        End Try

    End Function

End Class
