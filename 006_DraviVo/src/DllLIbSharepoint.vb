' Moves documents and metadata between local ThDocument and ThBatch objects and SharePoint
' document libraries through the client object model. Upload methods read the target library's
' field collection and match it by name against the values held at three levels: the batch parent,
' the document and its first page. Fields whose value-list definition starts with "Sharepoint:"
' are resolved through a term store to term ids; all other values are written as plain strings.
' The download path runs a CAML query, copies each file to a GUID-named temp file and can add it
' to a batch with list values mapped onto batch fields. Every method works on a ClientContext
' handed in by the caller, and every queued Load or Update only takes effect after the
' ExecuteQueryAsync().Wait() that follows it.
Option Compare Text

Imports Functions
Imports Microsoft.SharePoint.Client
Imports Microsoft.SharePoint.Client.Taxonomy
Imports DraviVo.ThImgOps
Imports MelnoRo.Localizations

''' <summary>
''' Holds only Shared functions and no fields, so the ClientContext is the only state carried from
''' one call to the next, and the caller passes it in each time.
''' </summary>
Public Class DllLibSharepoint

    ''' <summary>
    ''' Forwards to ckSharepoint.Connect with two empty strings ahead of the URL and credentials,
    ''' and returns its result unchanged. On success the ByRef clientContext holds the live context
    ''' that the upload and term methods expect.
    ''' </summary>
    Public Shared Function ConnectSharepoint(sharepointConnectionMode As ThSharepointConnectionMode, siteUrl As String, Optional userName As String = "", Optional userPass As String = "", Optional ByRef clientContext As ClientContext = Nothing, Optional noRetries As Integer = 1, Optional ByRef errMsg As String = "") As Boolean

        Try

            Return New ckSharepoint().Connect(sharepointConnectionMode, "", "", siteUrl, userName, userPass, clientContext, noRetries, errMsg)

        Catch ex As Exception

            ' The site URL is added to the message so the log line shows which site was refused.
            errMsg = "SharepointConnect: " & ex.Message & $" Url: {siteUrl}"
            ThGdip.DralanexTrackLog("DRALANEX", "SharpointConnect:", 3, 3, $"{errMsg}")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Takes its settings from a named secFile rather than from explicit credentials. Connect fills
    ''' the connection mode and the site URL through ByRef arguments, and the mode then chooses
    ''' between the record center path and the normal library upload.
    ''' </summary>
    Public Shared Function ConnectAndUploadFile(secFileName As String, libraryName As String, fileName As String, filepath As String, ckDocument As ThDocument, uploadStrategy As String, Optional noRetries As Integer = 1, Optional ByRef errMsg As String = "") As Boolean

        Try
            Dim SecFileConnectionMode As Integer
            Dim SiteURL As String
            Dim ThSharepointClientContext As ClientContext

            ' On failure the message from Connect is replaced by one that names only the secFile.
            If Not New ckSharepoint().Connect(secFileName, ThSharepointClientContext, noRetries, errMsg, SecFileConnectionMode, SiteURL) Then
                errMsg = $"Error recovering SecFile {secFileName}"
                Return False
            End If

            ' Here the record center path is chosen by the raw integer mode read from the secFile,
            ' not by the enum that the other overload compares against.
            If SecFileConnectionMode = 4 Then

                If Not DocumentUploadFromThDocumentToRecordCenter(ThSharepointClientContext, libraryName, fileName, filepath, ckDocument, noRetries, errMsg) Then
                    ' Exit Try falls through to the final Return False and keeps the errMsg set by
                    ' the upload call.
                    Exit Try
                End If

                Return True
            End If

            If DocumentUploadFromThDocument(ThSharepointClientContext, SiteURL, libraryName, fileName, filepath, ckDocument, uploadStrategy, noRetries, errMsg) Then
                Return True
            End If

        Catch ex As Exception

            errMsg = "SharepointConnectAndUpload: " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "Sharepoint.ConnectAndUploadFile", 3, 3, $"{ex.Message}")
            Return False

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same flow as the secFile overload, but it connects with the given mode, URL and credentials,
    ''' and it sends the caller's siteUrl on to the normal upload.
    ''' </summary>
    Public Shared Function ConnectAndUploadFile(sharepointConnectionMode As ThSharepointConnectionMode, siteUrl As String, userName As String, userPass As String, libraryName As String, fileName As String, filepath As String, ckDocument As ThDocument, uploadStrategy As String, Optional noRetries As Integer = 1, Optional ByRef errMsg As String = "") As Boolean
        Dim ThSharepointClientContext As ClientContext

        Try

            If Not ConnectSharepoint(sharepointConnectionMode, siteUrl, userName, userPass, ThSharepointClientContext, noRetries, errMsg) Then
                Return False
            End If

            'Connected - Saving files
            If sharepointConnectionMode = ThSharepointConnectionMode.RecordCenter Then

                If Not DocumentUploadFromThDocumentToRecordCenter(ThSharepointClientContext, libraryName, fileName, filepath, ckDocument, noRetries, errMsg) Then
                    Exit Try
                End If

                Return True
            End If

            If DocumentUploadFromThDocument(ThSharepointClientContext, siteUrl, libraryName, fileName, filepath, ckDocument, uploadStrategy, noRetries, errMsg) Then
                Return True
            End If

        Catch ex As Exception

            errMsg = "SharepointConnectAndUpload: " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "Sharepoint.ConnectAndUploadFile", 3, 3, $"{ex.Message}")
            Return False

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds the metadata first and then uploads. Plain values go into a dictionary keyed by
    ''' SharePoint internal name. Managed-metadata values go into a list that holds each term's name
    ''' and id plus the SharePoint field object. The file is then added to the library root folder,
    ''' and finally both sets of values are written to the file's list item in a single request.
    ''' </summary>
    Public Shared Function DocumentUploadFromThDocument(sharepointClientContext As ClientContext, urlSite As String, libraryName As String, fileName As String, filepath As String, ckDocument As ThDocument, uploadStrategy As String, Optional noRetries As Integer = 1, Optional ByRef errMsg As String = "") As Boolean

        Try

            Dim bulkFileDictionary As New Dictionary(Of String, String)

            Dim bulkTaxonomyFieldValueList As New List(Of ThFieldValue)
            Dim folderName As String

            '///getting FieldCollectionObject

            Dim sharepointFieldCollection = sharepointClientContext.Web.Lists.GetByTitle(libraryName).Fields
            ' The field collection stays empty until the query runs, so Wait() must finish before
            ' the matching loop below enumerates it.
            sharepointClientContext.Load(sharepointFieldCollection)
            sharepointClientContext.ExecuteQueryAsync.Wait()

            '*****************************************************

            '************************************************************************************************************
            '         ***************** Prepare Dictionary with all Fields (doc, folder, page) -- BULK FILES

            Dim sFolder As ThField
            Dim sFieldList As List(Of ThFieldValue)


            ' Pass 1 reads the batch parent's fields, pass 2 the document's own fields and pass 3
            ' the first page's fields. Dictionary.Add throws on a duplicate key, so a plain field
            ' with a non-empty value at two levels ends in the outer Catch and the method returns
            ' False.
            For i As Integer = 1 To 3

                If i = 1 Then
                    sFieldList = ckDocument.BatchParentGet.Fields
                ElseIf i = 2 Then
                    sFieldList = ckDocument.Fields
                ElseIf i = 3 Then
                    ' Only page 1 is read. Fields held on later pages are never uploaded.
                    sFieldList = ckDocument.PageGet(1).Fields
                End If

                '*****************************************************

                If Not sFieldList Is Nothing Then

                    For Each oFieldValue In sFieldList

                        For Each sharepointField In sharepointFieldCollection

                            ' Internal names and local field names are compared ignoring case, so
                            ' "Title" matches "TITLE".
                            If UCase(sharepointField.InternalName) = UCase(oFieldValue.FieldName) Then
                                ' The field definition is needed to read its value-list spec. If
                                ' the lookup fails, the value is skipped without an error.
                                If ckDocument.FieldGetDefinition(oFieldValue.FieldName, sFolder) Then

                                    ' A spec such as "Sharepoint:Store|Group|Set" marks a
                                    ' managed-metadata field. The length must be over 11 so that
                                    ' something follows the 11-character prefix.
                                    If Len(sFolder.FieldValueListDef) > 11 AndAlso sFolder.FieldValueListDef.Substring(0, 11).ToUpper = "SHAREPOINT:" Then

                                        Dim terStore As String
                                        Dim termGroup As String
                                        Dim termSet As String

                                        ' Mid starts at position 12, just past "Sharepoint:". For
                                        ' "Sharepoint:Store|Group|Set" this gives the params
                                        ' Store, Group and Set. With fewer than three parts, the
                                        ' index access below throws and the outer Catch returns
                                        ' False.
                                        Dim params() As String = Split(Mid(sFolder.FieldValueListDef, Len("Sharepoint:") + 1), "|", , CompareMethod.Text)
                                        terStore = params(0)
                                        termGroup = params(1)
                                        termSet = params(2)


                                        Dim oFieldValueList As New List(Of ThFieldValue)

                                        ' The whole term set is fetched again for every matching
                                        ' field value, which costs one server round trip each
                                        ' time.
                                        If GetTermCollection(sharepointClientContext, terStore, termGroup, termSet, oFieldValueList, errMsg) Then

                                            For Each oTermItem As ThFieldValue In oFieldValueList
                                                ' The document holds the term name, and the
                                                ' comparison ignores case because of Option Compare
                                                ' Text. There is no Exit For, so every term with
                                                ' that name is added.
                                                If oTermItem.FieldName = oFieldValue.FieldValue Then
                                                    Dim oFieldValueToAdd As New ThFieldValue

                                                    oFieldValueToAdd.FieldName = oTermItem.FieldName
                                                    oFieldValueToAdd.FieldValue = oTermItem.FieldValue
                                                    ' The SharePoint field object is kept with the term
                                                    ' so the metadata step can set the value through
                                                    ' that field.
                                                    oFieldValueToAdd.ObjectBag = sharepointField
                                                    bulkTaxonomyFieldValueList.Add(oFieldValueToAdd)
                                                End If
                                            Next
                                        Else
                                            errMsg = "TermDefintion retrival failed for field " & oFieldValue.FieldName & "Err: " & errMsg
                                            Return False
                                        End If
                                    Else
                                        ' Empty values are not written, so the library column
                                        ' keeps whatever it gets by default.
                                        If oFieldValue.FieldValue <> "" Then
                                            bulkFileDictionary.Add(sharepointField.InternalName, oFieldValue.FieldValue)
                                        End If
                                    End If

                                End If
                            End If
                        Next

                    Next

                End If

            Next


            '      ***************** Prepare Dictionary with all Fields (doc, folder, page)
            '******************************************************************************************************************


            '********************************
            '***UPLOAD Document
            '********************************

            '*** upload File
            folderName = ""

            Dim oList As List = sharepointClientContext.Web.Lists.GetByTitle(libraryName)
            sharepointClientContext.Load(oList)
            sharepointClientContext.ExecuteQueryAsync.Wait()

            ' DocumentTemplateUrl is server-relative. For "/Shared Documents/Forms/template.dotx",
            ' dropping the first character and cutting before "/Forms" gives "Shared Documents".
            ' If "/Forms" is absent, InStr returns 0, Mid receives length -1 and throws, and the
            ' outer Catch returns False.
            folderName = Mid(oList.DocumentTemplateUrl, 2)
            folderName = Mid(folderName, 1, InStr(folderName, "/Forms", CompareMethod.Text) - 1)


            Dim fci As New FileCreationInformation()
            Dim docFile As Microsoft.SharePoint.Client.File

            ' Files up to 2,000,000 bytes are sent inline in one request. Larger files, or a
            ' failed inline attempt, go on to the stream upload below.
            If FileIO.FileSystem.GetFileInfo(filepath).Length <= 2000000 Then

                Try

                    fci.Content = System.IO.File.ReadAllBytes(filepath)

                    If urlSite.Contains("/sites/") Then
                        urlSite = Mid(urlSite, 1, InStr(urlSite, "/sites/", CompareMethod.Text) - 1)
                    End If

                    ' Adds a slash only when the base does not already end with one, so the joined
                    ' URL never holds a double slash.
                    If urlSite.EndsWith("/") = False Then
                        fci.Url = urlSite & "/" & folderName & "/" & fileName
                    Else
                        fci.Url = urlSite & folderName & "/" & fileName
                    End If


                    ' Only "Overwrite" changes the request; any other strategy leaves Overwrite at
                    ' its default. Matching ignores case because of Option Compare Text.
                    Select Case uploadStrategy
                        Case "Overwrite"
                            fci.Overwrite = True
                        Case "Serialize"

                        Case "Else"

                    End Select


                    docFile = sharepointClientContext.Web.Lists.GetByTitle(libraryName).RootFolder.Files.Add(fci)
                    sharepointClientContext.Load(docFile)
                    sharepointClientContext.ExecuteQueryAsync.Wait()

                    ' A successful inline upload jumps past the stream upload, so the file is not
                    ' sent twice.
                    GoTo UploadMetadata

                Catch ex As Exception
                    ' The exception is only logged. Execution continues after End Try and makes a
                    ' second attempt through the stream upload.
                    ThGdip.DralanexTrackLog("DRALANEX", "SharepointUploadDoc.DocumentUploadFromThDocument", 3, 3, $"{ex.Message}")

                End Try


            End If

            ' uploadStrategy = "Overwrite" is evaluated to a Boolean overwrite flag for the
            ' helper.
            docFile = New ckSharepoint.CommonFunctions().UploadDocumentContentStream(sharepointClientContext, libraryName, filepath, fileName, uploadStrategy = "Overwrite")

UploadMetadata:
            ' When no field matched, the method stops after the upload and returns success.
            If bulkTaxonomyFieldValueList.Count = 0 AndAlso bulkFileDictionary.Count = 0 Then
                Return True
            End If

            ' ListItemAllFields is the list item behind the uploaded file, and it receives every
            ' metadata value below.
            Dim listItem As ListItem = docFile.ListItemAllFields

            ''************ ADD LAREGE TEXT FIELD VALUES

            For Each textList As ThFieldValue In bulkTaxonomyFieldValueList

                ' ObjectBag carries the SharePoint field stored while the taxonomy list was built.
                Dim oTextITemField As TaxonomyField = textList.ObjectBag

                Dim taxonodyValue As New TaxonomyFieldValue()
                taxonodyValue.Label = textList.FieldName
                taxonodyValue.TermGuid = textList.FieldValue
                ' The label is the term name and TermGuid is the term id string produced by
                ' GetTermCollection. The call is only queued until the ExecuteQuery after Update.
                oTextITemField.SetFieldValueByValue(listItem, taxonodyValue)

            Next

            '************ ADD ALL OTHER FIELD VALUES
            For Each item In bulkFileDictionary.Keys
                ' Values are set by internal name and are always strings, as collected from the
                ' ThDocument.
                listItem(item) = bulkFileDictionary.Item(item)
            Next item

            ' A single Update and ExecuteQuery send the taxonomy values and the plain values
            ' together.
            listItem.Update()
            sharepointClientContext.ExecuteQueryAsync.Wait()

            Return True

        Catch ex As Exception
            errMsg = "SharepointUploadDoc: " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "SharepointUploadDoc.DocumentUploadFromThDocument.Err", 3, 3, $"{errMsg}")

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Uses the same field collection and the same three-pass matching as
    ''' DocumentUploadFromThDocument. Here a taxonomy value is stored in the one dictionary as a
    ''' single "name|id" string instead of in a separate list.
    ''' </summary>
    Public Shared Function DocumentUploadFromThDocumentToRecordCenter(ThSharepointClientContext As ClientContext, LibraryName As String, fileName As String, filepath As String, oThDocument As ThDocument, Optional NoRetries As Integer = 1, Optional ByRef ErrMsg As String = "") As Boolean

        Try

            Dim BatchFileDictionary As New Dictionary(Of String, String)

            '///getting FieldCollectionObject
            Dim SharepointFieldCollection = ThSharepointClientContext.Web.Lists.GetByTitle(LibraryName).Fields
            ThSharepointClientContext.Load(SharepointFieldCollection)
            ThSharepointClientContext.ExecuteQueryAsync.Wait()

            '*****************************************************

            '************************************************************************************************************
            '         ***************** Prepare Dictionary with all Fields (doc, folder, page) -- BULK FILES

            Dim oFolder As ThField
            Dim oFieldList As List(Of ThFieldValue)


            For i As Integer = 1 To 3

                If i = 1 Then
                    ' The passes follow the same parent, document, first-page order, and duplicate
                    ' non-empty names again throw on Add and are caught below.
                    oFieldList = oThDocument.BatchParentGet.Fields
                ElseIf i = 2 Then
                    oFieldList = oThDocument.Fields
                ElseIf i = 3 Then
                    oFieldList = oThDocument.PageGet(1).Fields
                End If

                '*****************************************************

                If Not oFieldList Is Nothing Then

                    For Each oFieldValue In oFieldList

                        For Each sharepointField In SharepointFieldCollection

                            If UCase(sharepointField.InternalName) = UCase(oFieldValue.FieldName) Then
                                If oThDocument.FieldGetDefinition(oFieldValue.FieldName, oFolder) Then

                                    If Len(oFolder.FieldValueListDef) > 11 AndAlso oFolder.FieldValueListDef.Substring(0, 11).ToUpper = "SHAREPOINT:" Then

                                        Dim sTerStore As String
                                        Dim sTermGroup As String
                                        Dim sTermSet As String

                                        ' The spec is split exactly as in
                                        ' DocumentUploadFromThDocument, and fewer than three parts
                                        ' throws into the Catch.
                                        Dim params() As String = Split(Mid(oFolder.FieldValueListDef, Len("Sharepoint:") + 1), "|", , CompareMethod.Text)
                                        sTerStore = params(0)
                                        sTermGroup = params(1)
                                        sTermSet = params(2)

                                        Dim oThFieldValue As New List(Of ThFieldValue)

                                        If GetTermCollection(ThSharepointClientContext, sTerStore, sTermGroup, sTermSet, oThFieldValue, ErrMsg) Then

                                            For Each oTermItem As ThFieldValue In oThFieldValue
                                                If oTermItem.FieldName = oFieldValue.FieldValue Then
                                                    ' For a term named "Finance", the stored value is
                                                    ' "Finance|" followed by that term's id. Exit For
                                                    ' keeps only the first term with a matching name.
                                                    BatchFileDictionary.Add(sharepointField.InternalName, oTermItem.FieldName & "|" & oTermItem.FieldValue)
                                                    Exit For
                                                End If
                                            Next

                                        Else
                                            ErrMsg = "TermDefintion retrival failed for field " & oFieldValue.FieldName & "Err: " & ErrMsg
                                            Return False
                                        End If
                                    Else
                                        ' Only non-empty plain values are kept.
                                        If oFieldValue.FieldValue <> "" Then
                                            BatchFileDictionary.Add(sharepointField.InternalName, oFieldValue.FieldValue)
                                        End If

                                    End If

                                End If
                            End If
                        Next

                    Next

                End If

            Next


            '           ***************** Prepare Dictionary with all Fields (doc, folder, page)
            '******************************************************************************************************************


            Return False

        Catch ex As Exception

            ErrMsg = "DocumentUploadFromThDocumentToRecordCenter: " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "SharepointUploadDoc.DocumentUploadFromThDocumentToRecordCenter.Err", 1, 1, $"{ErrMsg}")

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Uploads a file with metadata supplied as a name-to-value dictionary. Keys are matched
    ''' against the fields' StaticName rather than their InternalName, and the file URL uses the
    ''' library title as its folder segment.
    ''' </summary>
    Public Shared Function DocumentUpload(ThSharepointClientContext As ClientContext, URLSite As String, LibraryName As String, fileName As String, filepath As String, metaDataDictionary As Dictionary(Of String, String), Optional NoRetries As Integer = 1, Optional ByRef ErrMsg As String = "") As Boolean

        Try

            Dim BatchFileDictionary As New Dictionary(Of String, String)
            ' Only the list reference is created here; no request is sent until the fields are
            ' loaded below.
            Dim sharepointOList As List = ThSharepointClientContext.Web.Lists.GetByTitle(LibraryName)

            '********************************
            '***PREPARE Metadata
            '********************************

            If Not metaDataDictionary Is Nothing Then


                '///getting FieldCollectionObject
                Dim SharepointFieldCollection = sharepointOList.Fields
                ThSharepointClientContext.Load(SharepointFieldCollection)
                ThSharepointClientContext.ExecuteQueryAsync.Wait()

                '************************************************************************************************************
                '         ***************** Prepare Dictionary with all Fields 

                For Each sharepointField In SharepointFieldCollection

                    For Each oDic In metaDataDictionary

                        ' Matching ignores case. Two dictionary keys that differ only in case both
                        ' match the same field, so the second Add throws and the method returns
                        ' False.
                        If UCase(sharepointField.StaticName) = UCase(oDic.Key) Then
                            BatchFileDictionary.Add(sharepointField.StaticName, oDic.Value)
                        End If

                    Next
                Next


                '      ***************** Prepare Dictionary with all Fields 
                '******************************************************************************************************************

            End If

            '********************************
            '***UPLOAD Document
            '********************************

            Dim fci As New FileCreationInformation()
            ' The whole file is read into memory. Unlike DocumentUploadFromThDocument, this path
            ' has no size limit and no stream fallback.
            fci.Content = System.IO.File.ReadAllBytes(filepath)
            fci.Url = URLSite & "/" & LibraryName & "/" & fileName


            '*** upload File
            Dim UploadFile As Microsoft.SharePoint.Client.File = ThSharepointClientContext.Web.Lists.GetByTitle(LibraryName).RootFolder.Files.Add(fci)
            ThSharepointClientContext.Load(UploadFile)
            ThSharepointClientContext.ExecuteQueryAsync.Wait()

            '*** upload MetaData
            If BatchFileDictionary.Count = 0 Then
                Return True
            End If

            Dim listItem As ListItem = UploadFile.ListItemAllFields
            For Each item In BatchFileDictionary.Keys
                listItem(item) = BatchFileDictionary.Item(item)
            Next item
            listItem.Update()
            ThSharepointClientContext.ExecuteQueryAsync.Wait()

            Return True

        Catch ex As Exception
            ErrMsg = "SharepointUploadDoc: " & ex.Message
            ThGdip.DralanexTrackLog("DRALANEX", "SharepointUploadDoc.SharepointUploadDoc.Err", 3, 3, $"{ErrMsg}")

        End Try

        Return False


    End Function

    ''' <summary>
    ''' Finds one document by its exact file name. SecurityElement.Escape turns characters such as
    ''' &amp; and &lt; into entities so the name cannot break the CAML XML.
    ''' </summary>
    Public Shared Function DocumentGetByName(ThSharepointClientContext As ClientContext, sListName As String, sItemName As String, Optional ByRef IncludeInBatch As ThBatch = Nothing, Optional ByRef ListOfFiles As List(Of String) = Nothing, Optional ByRef errMsg As String = "") As Boolean
        Dim sQuery As String
        sQuery = "<View><Query><Where><Eq><FieldRef Name='Name'/><Value Type='Text'>" & sItemName & "</Value></Eq></Where></Query></View>"
        sQuery = "<View><Query><Where><Eq><FieldRef Name='FileLeafRef'/><Value Type='File'>" & System.Security.SecurityElement.Escape(sItemName) & "</Value></Eq></Where></Query></View>"
        ' A limit of 1 means at most one file is downloaded. ItemName is left at its default, so
        ' the caller gets the file through the batch or through ListOfFiles.
        Return DocumentsGet(ThSharepointClientContext, sListName, sQuery, 1, IncludeInBatch, ListOfFiles, , errMsg)
    End Function

    ''' <summary>
    ''' Runs the CAML query and downloads each returned file to a uniquely named temp file. If a
    ''' batch is given, each file is added to it and the matching list values are copied into batch
    ''' fields. The loop stops once iMaxDocs files have been handled.
    ''' </summary>
    Public Shared Function DocumentsGet(ThSharepointClientContext As ClientContext, sListName As String, QueryCriteria As String, Optional iMaxDocs As Integer = 1, Optional ByRef IncludeInBatch As ThBatch = Nothing, Optional ByRef ListOfFiles As List(Of String) = Nothing, Optional ByRef ItemName As String = "", Optional ByRef errMsg As String = "") As Boolean

        Dim oList As List = ThSharepointClientContext.Web.Lists.GetByTitle(sListName)

        Dim camlQueryAll As CamlQuery = New CamlQuery()

        Dim FullPathDocument As String

        Dim iDocNo As Integer = 0

        Try

            camlQueryAll.ViewXml = QueryCriteria
            ' GetItems only queues the query, and the items arrive with the ExecuteQuery that
            ' follows.
            Dim oListItem As ListItemCollection = oList.GetItems(camlQueryAll)

            ThSharepointClientContext.Load(oListItem)
            ThSharepointClientContext.ExecuteQueryAsync.Wait()

            For Each oItem In oListItem

                ' Keeps only the extension by scanning back to the last dot, so "report.v2.pdf"
                ' becomes ".pdf". A name with no dot is kept whole and is appended to the GUID as
                ' it stands.
                Dim sFileName As String = oItem.FieldValues("FileLeafRef")
                If InStr(sFileName, ".") > 0 Then
                    For iCurs As Integer = Len(sFileName) To 1 Step -1
                        If Mid(sFileName, iCurs, 1) = "." Then
                            sFileName = Mid(sFileName, iCurs)
                            Exit For
                        End If
                    Next
                End If

                ' Clears any queued request before the file is requested, so the Wait() calls
                ' below cover only this item's work.
                If ThSharepointClientContext.HasPendingRequest Then
                    ThSharepointClientContext.ExecuteQueryAsync.Wait()
                End If

                ' The GUID prefix stops two items with the same name from overwriting each other
                ' in the temp folder.
                FullPathDocument = ckConfig.RootPathGet & "\Temp\" & Guid.NewGuid().ToString & sFileName

                Dim FileURL As String = oItem("FileRef").ToString()
                ' Two round trips are needed: one loads the file object, and the stream result
                ' only becomes readable after the second ExecuteQuery.
                Dim FileObject As Microsoft.SharePoint.Client.File = ThSharepointClientContext.Web.GetFileByUrl(FileURL)
                ThSharepointClientContext.Load(FileObject)
                ThSharepointClientContext.ExecuteQueryAsync.Wait()
                Dim ClientResultFile As ClientResult(Of System.IO.Stream) = FileObject.OpenBinaryStream()
                ThSharepointClientContext.ExecuteQueryAsync.Wait()

                ' Only the reader's BaseStream is used, so the bytes are copied raw with no text
                ' decoding. FileMode.Create replaces any existing file at that path.
                Using FileReader As System.IO.StreamReader = New System.IO.StreamReader(ClientResultFile.Value)
                    Using FileWriter As System.IO.FileStream = New System.IO.FileStream(FullPathDocument, System.IO.FileMode.Create)
                        FileReader.BaseStream.CopyTo(FileWriter)
                    End Using
                End Using

                '*************************************
                'adaugare in batch si mapare field value in campuri
                '*************************************

                If Not IncludeInBatch Is Nothing Then

                    ' The count is taken before AddFile, so the loop below visits only the
                    ' documents that this file added.
                    Dim iFileCount As Integer = IncludeInBatch.DocumentsCount

                    ' The return value is not checked. The documents count alone decides which
                    ' documents get field values.
                    IncludeInBatch.AddFile(FullPathDocument, errMsg)

                    For i1 As Integer = iFileCount + 1 To IncludeInBatch.DocumentsCount
                        Dim oDocument As ThDocument = IncludeInBatch.DocumentGet(i1)

                        For Each oListItemField In oItem.FieldValues

                            For Each oThBatchField In IncludeInBatch.oThBatchReleaseInstructions.FieldsList
                                ' List field keys are compared with batch field names ignoring
                                ' case. Null list values are skipped.
                                If oListItemField.Key = oThBatchField.FieldName Then

                                    If Not oListItemField.Value Is Nothing Then
                                        ' Managed-metadata values are written by their label,
                                        ' which is the term name. All other values are passed on
                                        ' as they are.
                                        If oListItemField.Value.GetType.ToString = "Microsoft.SharePoint.Client.Taxonomy.TaxonomyFieldValue" Then
                                            Dim oSPValue As TaxonomyFieldValue = oListItemField.Value
                                            oDocument.FieldSetValue(oThBatchField.FieldName, oSPValue.Label, 1)
                                        Else
                                            oDocument.FieldSetValue(oThBatchField.FieldName, oListItemField.Value, 1)
                                        End If
                                    End If

                                End If
                            Next
                        Next
                    Next
                    '*** LOAD THE FIELD VALUES INTO THE DOCUMENT OBJECT

                End If

                ' ItemName is set only in single-document mode, so it holds the original
                ' SharePoint file name of the downloaded item.
                If iMaxDocs = 1 Then
                    ItemName = oItem.FieldValues("FileLeafRef")
                End If

                If ListOfFiles IsNot Nothing Then
                    ListOfFiles.Add(FullPathDocument)
                End If

                ' Each handled item counts toward the limit. With iMaxDocs at 0 or below, the
                ' check still stops after the first item.
                iDocNo += 1
                If iDocNo >= iMaxDocs Then Exit For

            Next

            ' The batch is saved once after all downloads, even when the query returned nothing.
            If Not IncludeInBatch Is Nothing Then
                IncludeInBatch.BatchSave(False)
            End If

            ' A query with no matches still returns True. An empty ListOfFiles, or an unchanged
            ' ItemName, shows that nothing was found.
            Return True

        Catch ex As Exception

            ' Unlike the upload methods, this path does not log the error, and temp files already
            ' written stay in place.
            errMsg = "SharepointDocumentGet: " & ex.Message

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reads the top-level terms of one term set into a fresh list. Each entry holds the term name
    ''' as FieldName, the term id string as FieldValue and the Term object as ObjectBag. The list is
    ''' replaced before the Try, so the caller gets a new, possibly empty list even when the lookup
    ''' fails.
    ''' </summary>
    Public Shared Function GetTermCollection(oClientContext As ClientContext, sTermStore As String, sTermGroup As String, sTermSet As String, ByRef oDictionary As List(Of ThFieldValue), errMsg As String) As Boolean

        Dim taxonomySession As TaxonomySession = TaxonomySession.GetTaxonomySession(oClientContext)

        oDictionary = New List(Of ThFieldValue)

        Try

            'Load all term stores
            oClientContext.Load(taxonomySession)

            'Get term store
            Dim termStore As TermStore = taxonomySession.TermStores.GetByName(sTermStore)

            'Get term set
            Dim termSet As TermSet = termStore.Groups.GetByName(sTermGroup).TermSets.GetByName(sTermSet)

            'Load terms
            Dim terms As TermCollection = termSet.Terms
            ' The session, store, group, set and terms are all resolved in the single request sent
            ' by the next line.
            oClientContext.Load(terms)

            oClientContext.ExecuteQueryAsync.Wait()

            For Each term As Term In terms
                Dim oItem As New ThFieldValue
                oItem.FieldName = term.Name
                oItem.FieldValue = term.Id.ToString()
                oItem.ObjectBag = term
                oDictionary.Add(oItem)
            Next

            Return True

        Catch ex As Exception

            errMsg = ex.Message

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Appends the names of all term stores to the caller's list. The list must already exist and
    ''' is not cleared first, so repeated calls accumulate names. Errors are not caught here and
    ''' reach the caller.
    ''' </summary>
    Public Shared Function GetTermStoreList(oClientContext As ClientContext, ByRef listTermStores As List(Of String), errMsg As String) As Boolean

        Dim taxonomySession As TaxonomySession = TaxonomySession.GetTaxonomySession(oClientContext)
        Dim termStores As TermStoreCollection = taxonomySession.TermStores
        oClientContext.Load(termStores)
        oClientContext.ExecuteQueryAsync.Wait()

        For Each termStore As TermStore In termStores
            listTermStores.Add(termStore.Name)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Looks up a term by id and maps the names of its direct child terms to their ids. A duplicate
    ''' child name makes Dictionary.Add throw, which is caught and returned as False.
    ''' </summary>
    Public Shared Function GetTermCollectionByTermGuid(oClientContext As ClientContext, oGuid As Guid, ByRef oDictionary As Dictionary(Of String, Guid), errMsg As String) As Boolean

        Dim oGuidList(1) As Guid
        oGuidList(0) = oGuid

        Dim taxonomySession As TaxonomySession = TaxonomySession.GetTaxonomySession(oClientContext)
        oDictionary = New Dictionary(Of String, Guid)

        Try

            'Load all term stores
            oClientContext.Load(taxonomySession)
            oClientContext.ExecuteQueryAsync.Wait()

            Dim oTermCol As TermCollection = taxonomySession.GetTermsById(oGuidList)
            ' Include loads only Name and Id for each child term, which is all the dictionary
            ' needs.
            oClientContext.Load(oTermCol, Function(c) c.Include(Function(t) t.Terms.Include(Function(x) x.Name, Function(x) x.Id)))

            oClientContext.ExecuteQueryAsync.Wait()

            For Each term As Term In oTermCol
                For Each oTermChild As Term In term.Terms
                    oDictionary.Add(oTermChild.Name, oTermChild.Id)
                Next
            Next

            Return True

        Catch ex As Exception

            errMsg = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same lookup as GetTermCollectionByTermGuid, starting from a string. The Guid is parsed
    ''' before the Try, so a malformed string throws to the caller instead of returning False.
    ''' </summary>
    Public Shared Function GetTermCollectionByTermGuidString(oClientContext As ClientContext, sGuid As String, ByRef oDictionary As Dictionary(Of String, Guid), errMsg As String) As Boolean

        Dim oGuidList(1) As Guid
        oGuidList(0) = New Guid(sGuid)

        Dim taxonomySession As TaxonomySession = TaxonomySession.GetTaxonomySession(oClientContext)
        oDictionary = New Dictionary(Of String, Guid)

        Try

            'Load all term stores
            oClientContext.Load(taxonomySession)
            oClientContext.ExecuteQueryAsync.Wait()

            Dim oTermCol As TermCollection = taxonomySession.GetTermsById(oGuidList)
            oClientContext.Load(oTermCol, Function(c) c.Include(Function(t) t.Terms.Include(Function(x) x.Name, Function(x) x.Id)))

            oClientContext.ExecuteQueryAsync.Wait()

            For Each term As Term In oTermCol
                For Each oTermChild As Term In term.Terms
                    oDictionary.Add(oTermChild.Name, oTermChild.Id)
                Next
            Next

            Return True

        Catch ex As Exception

            errMsg = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Turns each field whose FieldValueList holds a "Sharepoint:" spec into a plain option list of
    ''' term names. The original spec is kept in FieldValueListDef, which is where the upload
    ''' methods look for it when they map names back to term ids. A new connection is opened for
    ''' every such field.
    ''' </summary>
    Public Shared Function FillDralanexFieldsWithSharepointTermsCollection(ByRef oThFieldList As List(Of ThField), SecFile As String, ByRef errMsg As String) As Boolean

        Try

            Dim oSharepointClient As ClientContext

            For Each oField As ThField In oThFieldList

                ' The length check comes first, so Substring never sees a string shorter than the
                ' 11-character prefix.
                If Len(oField.FieldValueList) > 11 Then
                    If oField.FieldValueList.Substring(0, 11).ToUpper = "SHAREPOINT:" Then

                        Dim sTerStore As String
                        Dim sTermGroup As String
                        Dim sTermSet As String

                        Dim oFieldValue As New List(Of ThFieldValue)

                        ' For example, "Sharepoint:Store|Group|Set" splits into Store, Group and
                        ' Set. Fewer than three parts throws into the Catch below.
                        Dim params() As String = Split(Mid(oField.FieldValueList, Len("Sharepoint:") + 1), "|", , CompareMethod.Text)
                        sTerStore = params(0)
                        sTermGroup = params(1)
                        sTermSet = params(2)

                        If New ckSharepoint().Connect(SecFile, oSharepointClient, 1, errMsg, 0, Nothing) Then

                            If GetTermCollection(oSharepointClient, sTerStore, sTermGroup, sTermSet, oFieldValue, errMsg) Then

                                ' An empty term set counts as an error, so a field is never left
                                ' with an empty option list.
                                If oFieldValue.Count = 0 Then
                                    errMsg = ckLocalizations.Sharepoint_TermNotFound
                                    Return False
                                End If

                                Dim sOption As String = ""
                                For Each oTermItem As ThFieldValue In oFieldValue
                                    ' For the terms A, B and C this builds "A,B,C". A term name
                                    ' that contains a comma cannot be told apart in the result.
                                    sOption &= If(sOption = "", "", ",") & oTermItem.FieldName
                                Next

                                ' After this swap FieldValueList no longer starts with the prefix,
                                ' so calling the method again on the same list leaves the field
                                ' unchanged.
                                oField.FieldValueListDef = oField.FieldValueList
                                oField.FieldValueList = sOption

                            Else
                                errMsg = ckLocalizations.Sharepoint_TermNotFound & vbCrLf & "ErrDesc: " & errMsg
                                Return False
                            End If

                        Else
                            errMsg = ckLocalizations.Sharepoint_ConnectionFailed & errMsg
                            Return False
                        End If

                    End If
                End If

            Next

            Return True

        Catch ex As Exception

            errMsg = ckLocalizations.Sharepoint_TermQueryFailed & vbCrLf & "ErrDesc: " & ex.Message

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Does the same work over a context the caller already opened, with no reconnect per field. A
    ''' failed term lookup is reported with the method name instead of the localized term-not-found
    ''' text.
    ''' </summary>
    Public Shared Function FillDralanexFieldsWithSharepointTermsCollection(ByRef oThFieldList As List(Of ThField), ByRef oSharepointClient As ClientContext, ByRef errMsg As String) As Boolean

        Try

            For Each oField As ThField In oThFieldList

                If Len(oField.FieldValueList) > 11 Then
                    If oField.FieldValueList.Substring(0, 11).ToUpper = "SHAREPOINT:" Then

                        Dim sTerStore As String
                        Dim sTermGroup As String
                        Dim sTermSet As String

                        Dim oFieldValue As New List(Of ThFieldValue)

                        ' The spec is split exactly as in the secFile overload, and fewer than
                        ' three parts throws into the Catch.
                        Dim params() As String = Split(Mid(oField.FieldValueList, Len("Sharepoint:") + 1), "|", , CompareMethod.Text)
                        sTerStore = params(0)
                        sTermGroup = params(1)
                        sTermSet = params(2)

                        If GetTermCollection(oSharepointClient, sTerStore, sTermGroup, sTermSet, oFieldValue, errMsg) Then

                            ' As in the other overload, an empty term set stops the whole run and
                            ' returns False.
                            If oFieldValue.Count = 0 Then
                                errMsg = ckLocalizations.Sharepoint_TermNotFound
                                Return False
                            End If

                            Dim sOption As String = ""
                            For Each oTermItem As ThFieldValue In oFieldValue
                                sOption &= If(sOption = "", "", ",") & oTermItem.FieldName
                            Next

                            ' The original spec is kept for the upload path, and the option list
                            ' replaces it for display.
                            oField.FieldValueListDef = oField.FieldValueList
                            oField.FieldValueList = sOption

                        Else
                            errMsg = "FillDralanexFieldsWithSharepointTermsCollection: " & errMsg

                            Return False
                        End If

                    End If
                End If

            Next

            Return True

        Catch ex As Exception

            errMsg = ckLocalizations.Sharepoint_TermQueryFailed & vbCrLf & "ErrDesc: " & ex.Message

        End Try

        Return False

    End Function

End Class
