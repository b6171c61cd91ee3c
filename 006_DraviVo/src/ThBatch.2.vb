' Collects documents into this batch from several sources: a Thuban item listing, a SharePoint
' library, HTML turned into PDF, base64 content and local file paths. Thuban capture fetches a
' DataSet of items, adds each item by its ITEM_ID through the single-item loader, saves the batch,
' and on failure can write the error back to the item. The file entry points all reach the
' many-argument AddFile overload, with arguments taken either from fixed defaults or from a
' CaptureFileSystemSettings object. Failures return False with the reason in errMsg. Option
' Compare Text makes = and <> between strings here case-insensitive.
Option Compare Text

Imports Functions
Imports System.IO
Imports prireVia.Common
Imports DraviVo.ThImgOps
Imports System.DirectoryServices
Imports MelnoRo

Public Class ThBatch
    Inherits talvaTia.ckBatch


    ''' <summary>
    ''' Captures Thuban items for this workset. When iNoItems is 1, capturedID returns the captured
    ''' item's ID; other values leave it untouched.
    ''' </summary>
    Public Function CaptureFromThuban(oCaptureInstructions As CaptureThubanSettings, Optional ByRef errMsg As String = "", Optional bInteractiveMode As Boolean = True, Optional iNoItems As Integer = 0, Optional ByRef capturedID As String = "") As Boolean
        Try

            ' Assigning Nothing to a Boolean gives False, so capt reads as a failure until the
            ' DataSet import reports success.
            Dim capt As Boolean = Nothing
            ' Cleared on entry and again in Finally, so no value set during this capture carries
            ' over to later calls.
            Me.bCaptureHalt = False

            Dim sU As CaptureThubanSettings = oCaptureInstructions

            Dim idu As String = ""
            Dim oData As DataSet = Nothing
            'Get DataSet from WS
            If Not ThImgOps.ThGdip.oUserCredential.WorksetProcessAsyncElvenixGetList(oCaptureInstructions, Me.WorksetName, oData, iNoItems, errMsg) Then
                Return False
            End If

            ' The SecFile reference goes in the web service endpoint slot with an "[SecFile]:"
            ' prefix, and the other connection arguments are empty. idu receives the last ITEM_ID
            ' read, even when adding that item failed, which is what lets the block below write
            ' the error back to the right item.
            capt = Me.AddDocumentFromThubanByDataSet("", "", "[SecFile]:" & sU.SecFile, "", "", oData, sU.FieldIDU, iNoItems, errMsg, idu)

            ' The write-back runs only when capture failed, an update template is configured and
            ' an item ID is known.
            If Not capt AndAlso sU.UpdateErrorFieldsUpdate <> "" AndAlso idu <> "" Then
                Dim tmpErrMsg As String = ""
                ' The template's [ERROR_MSG] token is replaced by the current message, with line
                ' breaks flattened to spaces. For example, an errMsg of "Timeout" + newline +
                ' "retry" is inserted as "Timeout retry".
                If Not ThubanHttpWebItemUpdate("", "", "[SecFile]:" & sU.SecFile, "", "", idu, Replace(Replace(sU.UpdateErrorFieldsUpdate, "[ERROR_MSG]", errMsg), vbNewLine, " "), "", "", 3, tmpErrMsg) Then
                    ' When the write-back also fails, both messages are kept in errMsg, and the
                    ' update error is appended.
                    errMsg &= " ERROR UPDATING STATE: " & tmpErrMsg
                    Return False
                End If
            End If

            ' For a single-item capture that leaves exactly one document, the ID is read from the
            ' field named by FieldIDU. An empty value there fails the call even if the import
            ' succeeded.
            If iNoItems = 1 AndAlso sU.FieldIDU <> "" AndAlso Me.DocumentsCount = 1 Then
                capturedID = Me.DocumentGet(1).FieldGetValue(sU.FieldIDU, 0)
                If capturedID = "" Then
                    errMsg = "CkBatch.CaptureFromThuban : No Th IDU retrived correctly!"
                    Return False
                End If
            ElseIf iNoItems = 1 Then
                If capt Then
                    If idu <> "" Then
                        capturedID = idu
                    End If
                End If
            End If

            Return capt

        Catch ex As Exception
            errMsg = "CkBatch.CaptureFromThuban : " & ex.Message
            Functions.ckConfig.TrackEx(ex)
            Return False
        Finally
            Me.bCaptureHalt = False
        End Try
    End Function

    ''' <summary>
    ''' Loads the SharePoint settings for this workset and connects with the configured security
    ''' file. It then lets DllLibSharepoint add the matching library documents to this batch and
    ''' fill the release fields from SharePoint term collections, and finally tags the batch origin
    ''' with "SH".
    ''' </summary>
    Public Function CaptureFromSharepoint(Optional ByRef errMsg As String = "", Optional bInteractiveMode As Boolean = True, Optional iNoItems As Integer = 0, Optional ByRef capturedID As String = "") As Boolean
        Try
            Me.bCaptureHalt = False

            Dim cisc As New CaptureSharepointSettings
            If Not cisc.GetInstructions(Me.WorksetName) Then Return False
            Dim sU As CaptureSharepointSettings = cisc

            ' An iNoItems of 0 keeps the configured document limit; any other value replaces it.
            If iNoItems <> 0 Then
                sU.iSharepointInputMaxDoc = iNoItems
            End If

            Dim ckShared As New Functions.ckSharepoint()
            Dim ctx As Microsoft.SharePoint.Client.ClientContext
            If Not ckShared.Connect(sU.sSharepointInputSecFile, ctx, , errMsg) Then
                Return False
            End If

            If Not DllLibSharepoint.DocumentsGet(ctx, sU.sSharepointInputLibrary, sU.sSharepointInputCriteria, sU.iSharepointInputMaxDoc, Me, , capturedID, errMsg) Then
                Return False
            End If

            If Not DllLibSharepoint.FillDralanexFieldsWithSharepointTermsCollection(Me.oThBatchReleaseInstructions.FieldsList, ctx, errMsg) Then Return False

            Me.SetOriginName(capturedID, "SH")

            ' capturedID is kept for a one-item request (and for 0) but cleared when more than one
            ' item was requested.
            If iNoItems > 1 Then
                capturedID = ""
            End If

            Return True

        Catch ex As Exception
            errMsg = "CkBatch.CaptureFromSharepoint : " & ex.Message
            TrackEx(ex)
            Return False
        Finally
            Me.bCaptureHalt = False
        End Try
    End Function

    ''' <summary>
    ''' Reads only the last table of the DataSet, adds one document per row, and saves the batch
    ''' once every row has been added. sErrIDU holds the ID of the row being processed, so a caller
    ''' can report which item failed.
    ''' </summary>
    Public Function AddDocumentFromThubanByDataSet(thubanInputProxy As String _
                                              , thubanInputWebSealEndPoint As String _
                                              , thubanInputWebserviceEndpoint As String _
                                              , thubanInputUser As String _
                                              , thubanInputPass As String _
                                              , oDataSet As DataSet _
                                              , dralanexThubanFieldId As String _
                                              , maxItems As Integer _
                                              , ByRef errMsg As String _
                                              , ByRef sErrIDU As String) As Boolean
        Try
            Dim strItemId As String = ""

            Dim counter As Integer = 1
            ' Rejects a DataSet with no tables, with no rows in the last table, or made of a
            ' single table without an ITEM_ID column. With two or more tables the column check is
            ' skipped, and a missing ITEM_ID then fails the row check below.
            If oDataSet.Tables.Count = 0 OrElse oDataSet.Tables(oDataSet.Tables.Count - 1).Rows.Count = 0 OrElse (oDataSet.Tables.Count = 1 AndAlso oDataSet.Tables(oDataSet.Tables.Count - 1).Columns.Contains("ITEM_ID") = False) Then
                errMsg = "No se han encontrado documentos para importar de Thuban"
                Return False
            End If

            ' Makes sure the Temp folder under the root path exists before any item is fetched.
            If Not System.IO.Directory.Exists(ckConfig.RootPathGet() & "\Temp\") Then System.IO.Directory.CreateDirectory(ckConfig.RootPathGet() & "\Temp\")


            'Process each dataset row
            For Each objROw In oDataSet.Tables(oDataSet.Tables.Count - 1).Rows
                For Each objCol In oDataSet.Tables(oDataSet.Tables.Count - 1).Columns
                    ' Because of Option Compare Text, this match on the column name ignores case.
                    If objCol.ColumnName = "ITEM_ID" Then
                        strItemId = objROw(objCol.ColumnName)
                        sErrIDU = strItemId
                        Exit For
                    End If
                Next

                If strItemId = "" Then
                    errMsg = "No ha sido posible recuperar el ID del Item"
                    Return False
                End If

                'Create document from the item
                If Not Me.AddDocumentFromThubanByIdu("", strItemId, "", dralanexThubanFieldId, thubanInputProxy, thubanInputWebSealEndPoint, thubanInputWebserviceEndpoint, thubanInputUser, thubanInputPass, Me.Documents.Count + 1, 1, errMsg) Then
                    Return False
                End If

                ' The limit is checked after the row is added. For example, maxItems 3 adds rows
                ' 1, 2 and 3, then exits. maxItems 0 processes every row.
                If counter >= maxItems AndAlso maxItems <> 0 Then
                    Exit For
                End If

                counter += 1
            Next

            ' Reached only when every processed row was added successfully.
            Me.BatchSave(False)

            Return True
        Catch ex As Exception
            errMsg = "CkBatch.AddDocumentFromThubanByDataSet: " & ex.Message
            Functions.ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delegates a field-criteria search to ElvenixHttpWebItemsGetListToBatch with this batch as
    ''' the target and a constant 3, and returns its result unchanged.
    ''' </summary>
    Public Function AddDocumentFromThubanByFields(thubanClass As String _
                                          , thubanFieldCriteria As String _
                                          , thubanRecoverThisFields As String _
                                          , thubanSetIDUInThisField As String _
                                          , thubanInputProxy As String _
                                          , thubanInputWebSealEndPoint As String _
                                          , thubanInputWebserviceEndpoint As String _
                                          , thubanInputUser As String _
                                          , thubanInputPass As String _
                                          , maxItems As Integer _
                                          , iInsertIntoDocNumber As Integer _
                                          , ByRef errMsg As String) As Boolean
        If ElvenixHttpWebItemsGetListToBatch(thubanInputProxy _
                                 , thubanInputWebSealEndPoint _
                                 , thubanInputWebserviceEndpoint _
                                 , thubanInputUser _
                                 , thubanInputPass _
                                 , thubanClass _
                                 , thubanFieldCriteria _
                                 , thubanRecoverThisFields _
                                 , thubanSetIDUInThisField _
                                 , maxItems _
                                 , Me _
                                 , iInsertIntoDocNumber _
                                 , 3 _
                                 , errMsg) Then

            Return True

        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Delegates the fetch of one item by its ID to ElvenixHttpWebItemsGetIDUToBatch, inserting it
    ''' at insertIntoDocOrder in this batch, and returns its result.
    ''' </summary>
    Public Function AddDocumentFromThubanByIdu(thubanClass As String _
                                          , thubanIDU As String _
                                          , thubanRecoverThisFields As String _
                                          , thubanSetIDUInThisField As String _
                                          , thubanInputProxy As String _
                                          , thubanInputWebSealEndPoint As String _
                                          , thubanInputWebserviceEndpoint As String _
                                          , thubanInputUser As String _
                                          , thubanInputPass As String _
                                          , insertIntoDocOrder As Integer _
                                          , maxItems As Integer _
                                          , ByRef errMsg As String) As Boolean
        If ElvenixHttpWebItemsGetIDUToBatch(thubanInputProxy _
                         , thubanInputWebSealEndPoint _
                         , thubanInputWebserviceEndpoint _
                         , thubanInputUser _
                         , thubanInputPass _
                         , thubanIDU _
                         , thubanSetIDUInThisField _
                         , Me _
                         , insertIntoDocOrder _
                         , 3 _
                         , errMsg) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function AddDocumentFromHtml(htmlTxt As String, fieldList As String, ByRef errMsg As String) As Boolean
        Try

            ' A GUID in the name keeps concurrent imports from writing to the same PDF path.
            Dim fileName As String = ckConfig.RootPathGet & "Temp\ImportPFD_" & Guid.NewGuid.ToString & ".pdf"
            ' The shared converter instance is locked, so only one thread converts HTML at a time.
            SyncLock ckConfig.ckDinkPdfServ
                If Not ckConfig.ckDinkPdfServ.ConvertHtmlToPdf(htmlTxt, fileName, errMsg) Then Return False
            End SyncLock

            If Not Me.AddFileSimpleSetFields(fileName, fieldList, errMsg) Then Return False

            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Functions.ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the base64 content as a file into a fresh GUID-named folder, imports that folder,
    ''' then copies the supplied fields onto the batch's last document. The folder is removed on
    ''' every exit path.
    ''' </summary>
    Public Function AddImagesFromBase64(oDocument64 As CkDocumentBase64, ByRef errMsg As String) As Boolean
        Dim docName As String = System.Guid.NewGuid.ToString()
        Dim tmpdirectory As String = ckConfig.RootPathGet & "Temp\" & docName
        Dim fileName As String = tmpdirectory & "\" & docName & "." & oDocument64.Extension
        Try

            MkDir(tmpdirectory)

            If Not ImgOpsBase64ToFileSystem(oDocument64.Base64, fileName, errMsg) Then
                errMsg = "Error writing doc from base64: " + errMsg
                Return False
            End If

            If Not Me.AddFile(tmpdirectory, errMsg) Then
                errMsg = "PublishFolder: Error on add images: " & errMsg
                Return False
            End If

            ' Takes the document at index DocumentsCount, which is the last one, as the one just
            ' added by AddFile.
            Dim oDoc As ThDocument = Me.DocumentGet(Me.DocumentsCount)

            'Add Fields to the current document
            If Not oDocument64.Fields Is Nothing Then
                For Each field In oDocument64.Fields
                    oDoc.FieldSetValue(field.FieldName, field.FieldValue)
                Next
            End If

            Return True
        Catch ex As Exception
            errMsg = "ckBatch.AddImagesFromBase64: " & ex.Message
            TrackEx(ex)
            Return False
        Finally
            ' Runs after success, failure or an exception, and deletes the folder together with
            ' the written file.
            If Directory.Exists(tmpdirectory) Then Directory.Delete(tmpdirectory, True)
        End Try
    End Function

    ''' <summary>
    ''' Adds a file with default import options, then applies fieldList to every document the file
    ''' produced.
    ''' </summary>
    Public Function AddFileSimpleSetFields(filePath As String, fieldList As String, ByRef errMsg As String) As Boolean
        Dim currentDocOrder As Integer
        Dim docCounter As Integer = 1
        Try

            ' Recording the count before the add lets the loop below reach only the newly appended
            ' documents.
            currentDocOrder = Me.DocumentsCount

            If Not Me.AddFileSimple(filePath, errMsg) Then Return False

            If String.IsNullOrEmpty(fieldList) Then Return True

            ' Walks forward until DocumentGet returns Nothing. For example, with 4 documents
            ' before and 2 added, documents 5 and 6 get the fields and the loop stops at 7. A
            ' failed FieldsSetValuesFromStringList writes errMsg but neither stops the loop nor
            ' changes the result.
            While Not Me.DocumentGet(currentDocOrder + docCounter) Is Nothing
                Me.DocumentGet(currentDocOrder + docCounter).FieldsSetValuesFromStringList(fieldList, errMsg)
                docCounter += 1
            End While

            Return True
        Catch ex As Exception
            errMsg = ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Validates a file's type against extensionList and returns the upper-case extension with its
    ''' leading dot in sFileExtension. The caller's list is extended in place with the long forms of
    ''' JPG, DOC and XLS.
    ''' </summary>
    Public Function AddFileCheckExtension(filePath As String _
                                     , extensionList As List(Of String) _
                                     , ByRef sFileExtension As String _
                                     , ByRef errMsg As String) As Boolean

        ' List.Contains is case-sensitive and unaffected by Option Compare Text, so the list
        ' entries must be upper-case with a leading dot, such as ".JPG".
        If extensionList.Contains(".JPG") AndAlso Not extensionList.Contains(".JPEG") Then
            extensionList.Add(".JPEG")
        End If
        If extensionList.Contains(".DOC") AndAlso Not extensionList.Contains(".DOCX") Then
            extensionList.Add(".DOCX")
        End If
        If extensionList.Contains(".XLS") AndAlso Not extensionList.Contains(".XLSX") Then
            extensionList.Add(".XLSX")
        End If

        'Check file extensions
        sFileExtension = UCase(Path.GetExtension(filePath))
        ' With no extension in the name, sFileExtension gets the type detected from the content,
        ' and the call fails only when no type is detected.
        If sFileExtension = "" Then
            sFileExtension = ImgOpsFileIsPdforTif(filePath)
            If sFileExtension = "" Then
                errMsg = "Extension not found in file name or within file!"
                Return False
            End If
            ' The detected type comes back without a dot, so one is prefixed to match the list
            ' format. For example, a detected "PDF" becomes ".PDF".
            sFileExtension = "." & sFileExtension
        End If

        ' An empty list accepts any type. Mid with a start of 1 returns the whole string, so the
        ' full extension is what gets compared.
        If extensionList.Count > 0 AndAlso Not extensionList.Contains(Mid(sFileExtension, 1)) Then
            errMsg = "Document type not accepted"
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Imports a file with fixed options. The only configured values are the workset's PDF render
    ''' format and the blank-page setting from the release instructions.
    ''' </summary>
    Public Function AddFileSimple(filePath As String, ByRef errMsg As String) As Boolean
        Try

            Dim renderFormat As String = ""
            ' "TIF200" is used only when the configuration lookup fails. A lookup that succeeds
            ' with an empty value passes the empty value on.
            If Not Me.BatchGetConfig(Me.WorksetName, "cmbInputPDFRenderizationFormat", renderFormat, errMsg) Then
                renderFormat = "TIF200"
            End If
            ' Positionally, the two True values fill the slots that the settings overload takes
            ' from bInputDeleteOnImport and bInputCutEachDocument. An empty list fills the
            ' accepted-files slot, and zeros disable page separation and the size and aging
            ' criteria.
            Return AddFile(filePath _
                       , 0 _
                       , Me.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel _
                       , 0 _
                       , renderFormat _
                       , False _
                       , "" _
                       , "" _
                       , "" _
                       , New List(Of String) _
                       , False _
                       , "" _
                       , True _
                       , True _
                       , New List(Of String) _
                       , False _
                       , 0 _
                       , 0 _
                       , "" _
                       , errMsg)
        Catch ex As Exception
            errMsg = "ckBatch.AddSimple: " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imports a file with the batch's own file-system capture settings from its release
    ''' instructions.
    ''' </summary>
    Public Overloads Function AddFile(filePath As String _
                            , Optional ByRef errMsg As String = "") As Boolean
        Try
            Return AddFile(filePath _
                           , Me.oThBatchReleaseInstructions.CaptureFileSystem _
                           , errMsg)
        Catch ex As Exception
            errMsg = "CkBatch.CaptureFromDirectory : " & ex.Message
            TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps each member of oConfig, in order, onto the many-argument AddFile. The second argument
    ''' is always 0 in this overload.
    ''' </summary>
    Public Overloads Function AddFile(filePath As String _
                            , oConfig As CaptureFileSystemSettings _
                            , Optional ByRef errMsg As String = "") As Boolean
        Try


            Return AddFile(filePath _
                           , 0 _
                           , oConfig.dCheckBlankPage _
                           , oConfig.iSeparateEachNPages _
                           , oConfig.sPDFRenderizationFormat _
                           , oConfig.bInputEnableNested _
                           , oConfig.sSetFieldFromFileName _
                           , oConfig.sSetFieldFromFilePath _
                           , oConfig.sInputFieldNameSeparatorList _
                           , oConfig.sInputFieldNameSeparatorOrder _
                           , oConfig.bInputFieldsFromIndexFile _
                           , oConfig.sSetFieldWithFileOwner _
                           , oConfig.bInputDeleteOnImport _
                           , oConfig.bInputCutEachDocument _
                           , oConfig.sInputAcceptedFiles _
                           , oConfig.bInputFSCriteriaAccess _
                           , oConfig.iInputFSCriteriaSize _
                           , oConfig.iInputFSCriteriaAging _
                           , oConfig.sInputFSCriteriaFlag _
                           , errMsg)

        Catch ex As Exception
            errMsg = "CkBatch.CaptureFromDirectory : " & ex.Message
            TrackEx(ex)
            Return False
        End Try
    End Function

End Class
