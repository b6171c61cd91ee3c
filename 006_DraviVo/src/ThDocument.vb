Option Compare Text

Imports System.ComponentModel
Imports System.IO

Imports DralanexOCR

Imports System.Xml

Imports Newtonsoft
Imports System.Text

Imports MelnoRo
Imports MelnoRo.Functions
Imports DraviVo.ThImgOps
Imports Functions.ckConfig
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' Holds one captured document as an ordered list of pages and carries it from page editing through
''' field filling to publishing. Page positions are kept in each page's PageOrder, numbered from 1,
''' and every method that adds, deletes or moves pages renumbers the others so the sequence stays
''' contiguous. Fields are filled from web services, SQL queries or data sets, and bracketed field
''' tokens in text templates are replaced with field values. Publishing first assembles the pages
''' into one exported file in the batch working folder, records its path in DocumentFilePath and
''' clears DocumentChanged. Each configured target then receives that same file, and the target's
''' marker is recorded in DocumentStateStageCompleted.
''' </summary>
<Serializable()> _
Public Class ThDocument
    Inherits talvaTia.ckDoc

    ''' <summary>
    ''' Walks the pages from first to last and collects the visible ones after skipping a leading
    ''' run of visible pages, stopping once enough are gathered. On any exception the error is
    ''' tracked and the function returns Nothing, so callers must allow for a missing list.
    ''' </summary>
    Public Function PagesGetFinalForward(ByVal filterPagesByBytePerPixelRatio As Decimal, _
                                 Optional ByVal getFromPage As Integer = 1, _
                                 Optional ByVal numberOfPagesToGet As Integer = 0) As List(Of ThDocumentPage)
        Try
            Dim pagesFound As New List(Of ThDocumentPage)
            Dim visibleCount As Integer


            ' A count of zero means no limit: the cap becomes the total page count, which a result
            ' can never exceed.
            If numberOfPagesToGet = 0 Then numberOfPagesToGet = Pages.Count

            For i As Integer = 1 To Pages.Count
                Dim page As ThDocumentPage = PageGet(i)

                If page.PageisVisible(filterPagesByBytePerPixelRatio) = True Then
                    visibleCount += 1

                    ' A page is kept only when the running visible count is strictly greater than
                    ' getFromPage. With getFromPage = 1, the first visible page is skipped and
                    ' collection starts at the second. With 0, as DocumentAssemble passes, every
                    ' visible page is kept.
                    If visibleCount > getFromPage Then
                        pagesFound.Add(page)
                    End If

                    ' This check runs only after a visible page has been seen. For example, with a
                    ' cap of 2 and visible pages at 1, 3 and 4 (getFromPage 0), the list is {1, 3}
                    ' and the loop ends there.
                    If pagesFound.Count >= numberOfPagesToGet Then
                        Exit For
                    End If
                End If
            Next
            Return pagesFound

        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Collects up to numberOfPagesToGet visible pages ending at getToPage and returns them in
    ''' ascending order. If getToPage is 0 or less, or no visible page is found, the function ends
    ''' without a Return, so the caller gets Nothing rather than an empty list.
    ''' </summary>
    Public Function PagesGetRewind(ByVal filterPagesByBytePerPixelRatio As Decimal, _
                                 Optional ByVal getToPage As Integer = 1, _
                                 Optional ByVal numberOfPagesToGet As Integer = 0) As List(Of ThDocumentPage)
        Try
            Dim pagesFound As New List(Of ThDocumentPage)
            Dim visibleCount As Integer


            If getToPage > 0 Then
                ' Clamping keeps the backward loop inside the page range; for example, getToPage =
                ' 9 on a 5-page document starts at page 5.
                If getToPage > Pages.Count Then getToPage = Pages.Count
                ' The request can never need more pages than exist up to getToPage, so the count
                ' is capped at that position. A count of 0 stays 0 and means no limit in the loop
                ' below.
                If numberOfPagesToGet > getToPage Then numberOfPagesToGet = getToPage

                ' Walking backward from getToPage gathers the pages nearest to it first. With all
                ' 5 pages visible, getToPage 4 and a count of 2, the list holds pages 4 and 3.
                For i As Integer = getToPage To 1 Step -1
                    Dim page As ThDocumentPage = PageGet(i)

                    If page.PageisVisible(filterPagesByBytePerPixelRatio) = True Then
                        pagesFound.Add(page)
                        visibleCount += 1
                        If numberOfPagesToGet > 0 AndAlso visibleCount >= numberOfPagesToGet Then
                            Exit For
                        End If
                    End If
                Next

                ' The backward walk leaves the list in descending order, so it is copied in
                ' reverse. In the example above, pages 4 and 3 come back as 3 and 4.
                Dim reversedPages As New List(Of ThDocumentPage)

                For i As Integer = pagesFound.Count - 1 To 0 Step -1
                    reversedPages.Add(pagesFound(i))
                Next

                If reversedPages.Count > 0 Then
                    Return reversedPages
                End If
            End If
        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Counts the visible pages from 1 through getToPage, with getToPage clamped to the page count.
    ''' If getToPage is 0 or less, or an exception is tracked, no Return runs and the Integer
    ''' default of 0 comes back.
    ''' </summary>
    Public Function PagesGetRewindCount(ByVal filterPagesByBytePerPixelRatio As Decimal, _
                                 Optional ByVal getToPage As Integer = 1) As Integer

        Dim iPageCount As Integer = 0
        Try
            If getToPage > 0 Then
                If getToPage > Pages.Count Then getToPage = Pages.Count

                For i As Integer = getToPage To 1 Step -1
                    If PageGet(i).PageisVisible(filterPagesByBytePerPixelRatio) Then iPageCount += 1
                Next

                Return iPageCount
            End If
        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Accumulates directly into the implicit function result, which starts at 0. The default
    ''' filter value of 0 is passed to PageisVisible for every page, so an empty document returns 0.
    ''' </summary>
    Public Function PagesCount(Optional ByVal filterBlankPagesByBytePerPixel As Decimal = 0) As Integer
        For Each page As ThDocumentPage In Pages
            If page.PageisVisible(filterBlankPagesByBytePerPixel) = True Then
                PagesCount += 1
            End If
        Next
    End Function

    ''' <summary>
    ''' Uses PageisVisible with its own default argument, so no byte-per-pixel filter is supplied
    ''' from here; pageOrder is handed straight to PageGet.
    ''' </summary>
    Public Function PageIsNotBlank(ByVal pageOrder As Integer) As Boolean
        Return PageGet(pageOrder).PageisVisible()
    End Function
    Public Function PageIsHidden(ByVal pageOrder As Integer) As Boolean
        Return PageGet(pageOrder).PageHidden
    End Function

    ''' <summary>
    ''' Returns the position of the first visible page, scanning from page 1. The implicit result
    ''' stays 0 when no page is visible or the document has no pages.
    ''' </summary>
    Public Function PageGetVisibleFirst() As Integer
        For i As Integer = 1 To Pages.Count
            If PageGet(i).PageisVisible() Then
                PageGetVisibleFirst = i
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Mirror of PageGetVisibleFirst that scans from the last page down; returns 0 when nothing is
    ''' visible.
    ''' </summary>
    Public Function PageGetVisibleLast() As Integer
        For i As Integer = Pages.Count To 1 Step -1
            If PageGet(i).PageisVisible() Then
                PageGetVisibleLast = i
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Converts a physical position into a visible-only position by counting visible pages up to
    ''' and including pageOrder. For example, if page 2 of 4 is not visible, pageOrder 4 gives 3. A
    ''' hidden target page still gets the count of the visible pages before it.
    ''' </summary>
    Public Function PageGetVisibleOrder(ByVal pageOrder As Integer) As Integer
        PageGetVisibleOrder = 0
        For i As Integer = 1 To pageOrder
            If PageGet(i).PageisVisible() Then
                PageGetVisibleOrder += 1
            End If
        Next
    End Function

    ''' <summary>
    ''' Removes the page at pageOrder, closes the gap in numbering and can pass the removed page's
    ''' "Page Inherit" field values to the page that takes its place. It returns False for protected
    ''' documents, out-of-range positions or exceptions, and sets errMsg in the first and last
    ''' cases.
    ''' </summary>
    Public Function PageDelete(ByVal pageOrder As Integer, _
                                            Optional ByVal keepInheritFieldValues As Boolean = False, _
                                            Optional ByRef errMsg As String = "") As Boolean
        Try
            ' The same protection check opens every page-editing method, so a protected document
            ' keeps its page set and order unchanged.
            If DocumentProtected = True Then
                errMsg = "Document protected cannot be changed"
                Return False
            End If

            If pageOrder > 0 AndAlso pageOrder <= Pages.Count Then
                ' Every later page is shifted down by one before removal. Deleting page 3 of 5
                ' turns pages 4 and 5 into 3 and 4, and the removed object still holds order 3
                ' until it leaves the list.
                Dim oThPage As ThDocumentPage = PageGet(pageOrder)

                'Reassign page orders
                For i As Integer = oThPage.PageOrder + 1 To Pages.Count
                    PageGet(i).PageOrder = i - 1
                Next

                ' The removed page object stays in oThPage, which is why its field values can
                ' still be read below after it has left Pages.
                Pages.Remove(oThPage)

                ' Inheritance applies only when a page now occupies the deleted position, that is,
                ' when the deleted page was not the last. Because Option Compare Text is on, the
                ' scope test ignores letter case.
                If keepInheritFieldValues = True AndAlso pageOrder <= Pages.Count Then

                    Dim fields As List(Of ThField) = FieldsGetDefinitions()
                    Dim field As ThField

                    For Each field In fields
                        If field.FieldScope = "Page Inherit" Then
                            PageGet(pageOrder).FieldSetValue(field.FieldName, oThPage.FieldGetValue(field.FieldName, False), , , True)
                        End If
                    Next
                End If

                DocumentChanged = True

                ' The event receives the position that was deleted, which after renumbering is
                ' also the position of the page that replaced it.
                OnPageDeleted(pageOrder)

                PageDelete = True
            Else
                Return False
            End If

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThDocument|PageDelete: " & ex.Message
            Return False
        End Try
    End Function

    Public Function PageDeleteRefObj(ByVal oThPage As ThDocumentPage, ByRef errMsg As String) As Boolean
        ' Deletes by object reference through the page's current PageOrder, always without
        ' inheriting field values.
        Return PageDelete(oThPage.PageOrder, False, errMsg)
    End Function

    ''' <summary>
    ''' Moves one page to a new position and renumbers the pages in between. Both positions must be
    ''' in 1 to Pages.Count and must differ. Otherwise no branch returns, so the result is the
    ''' Boolean default False and errMsg is left untouched.
    ''' </summary>
    Public Function PageMove(ByVal movePageFrom As Integer, _
                             ByVal movePageTo As Integer, _
                             Optional ByRef errMsg As String = "") As Boolean
        Try
            If DocumentProtected = True Then
                errMsg = "Document protected cannot be changed"
                Return False
            End If

            If movePageFrom > 0 AndAlso movePageTo > 0 _
                AndAlso movePageFrom <= Pages.Count _
                AndAlso movePageTo <= Pages.Count _
                AndAlso movePageFrom <> movePageTo Then

                Dim page As ThDocumentPage = PageGet(movePageFrom)
                ' The moving page is parked at order 0 so its old number is free while the pages
                ' between the two positions shift into it.
                page.PageOrder = 0

                ' Going up the doc
                'Here the orders are to be increased
                If movePageFrom > movePageTo Then
                    ' Moving up, from 5 to 2, pages 4, 3 and 2 become 5, 4 and 3, and the parked
                    ' page then takes 2. The loop runs downward so each page's old number is read
                    ' before it is overwritten.
                    For i As Integer = movePageFrom - 1 To movePageTo Step -1
                        PageGet(i).PageOrder = i + 1
                    Next

                    page.PageOrder = movePageTo
                Else
                    ' Going down the doc
                    'Here the orders are to be decreased
                    For i As Integer = movePageFrom + 1 To movePageTo
                        ' Moving down, from 2 to 5, pages 3, 4 and 5 become 2, 3 and 4, and the
                        ' parked page then takes 5.
                        PageGet(i).PageOrder = i - 1
                    Next

                    page.PageOrder = movePageTo
                End If

                DocumentChanged = True
                ' This is the only True result; the reorder methods call PageMove without checking
                ' its result.
                Return True
            End If
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThDocument.PageMove: " & ex.Message
        End Try
    End Function

    Public Function PagesAllCount() As Integer
        Return Pages.Count
    End Function

    ''' <summary>
    ''' Creates one new page per bitmap and inserts them as a block starting at iAddInPosition,
    ''' shifting the existing pages at or after that position down. A Nothing list is rejected; an
    ''' empty list still shifts nothing and marks the document changed.
    ''' </summary>
    Public Function PagesInsertFromImages(ByRef oImages As List(Of Bitmap), _
                                                    ByVal iAddInPosition As Integer, _
                                                    ByRef errMsg As String, _
                                                    Optional ByVal PreventPageChangedEventRaise As Boolean = False) As Boolean
        Try
            Dim lastOrder As Integer

            If DocumentProtected = True Then
                errMsg = "Document protected cannot be changed"
                Return False
            End If

            If oImages Is Nothing Then
                errMsg = "No pages (images) to add"
                Return False
            End If

            Dim addPageCount As Integer = oImages.Count

            'Move down pages
            For i As Integer = Pages.Count To iAddInPosition Step -1
                ' Pages are shifted from the last one backward, each by the size of the block.
                ' With 3 pages and 2 images inserted at position 2, page 3 becomes 5 and page 2
                ' becomes 4, leaving 2 and 3 free. A position beyond the page count skips this
                ' loop.
                PageGet(i).PageOrder = i + addPageCount
            Next

            lastOrder = iAddInPosition

            For Each oImg As Bitmap In oImages
                Dim newPage As ThDocumentPage = New ThDocumentPage
                newPage.PageOrder = lastOrder
                ' PageInitialOrder records the position the page was created at, separate from
                ' PageOrder, which later moves change.
                newPage.PageInitialOrder = lastOrder

                ' The parent link is set before the image so that the page already belongs to this
                ' document when PageImageSet runs.
                newPage.DocumentParentSet(Me)
                newPage.PageImageSet(oImg, "")

                Pages.Add(newPage)

                lastOrder = 1 + lastOrder
            Next

            DocumentChanged = True

            If PreventPageChangedEventRaise = False Then
                ' A single event is raised for the whole block, carrying the order of the last
                ' inserted page (3 in the example above). Callers can suppress it, for example
                ' while doing bulk inserts.
                OnPageAdded(lastOrder - 1)
            End If

            Return True

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "PagesAdd: " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts copies of existing pages at iAddInPosition, using the same shifting scheme as
    ''' PagesInsertFromImages. New page objects are created, so the source pages keep their own
    ''' orders and parent.
    ''' </summary>
    Public Function PagesAdd(ByRef oThPages As List(Of ThDocumentPage), _
                                        ByVal iAddInPosition As Integer, _
                                        ByRef errMsg As String) As Boolean
        Try
            Dim lastOrder As Integer

            If DocumentProtected = True Then
                errMsg = "Document protected cannot be changed"
                Return False
            End If

            If oThPages Is Nothing Then
                errMsg = "No pages to copy"
                Return False
            End If

            Dim addPageCount As Integer = oThPages.Count

            'Move down pages
            For i As Integer = Pages.Count To iAddInPosition Step -1
                PageGet(i).PageOrder = i + addPageCount
            Next

            lastOrder = iAddInPosition

            For Each page As ThDocumentPage In oThPages
                Dim newPage As New ThDocumentPage

                'copy the file data
                newPage.PagePhysicalID = page.PagePhysicalID

                ' The file and image metadata is copied property by property; order values come
                ' from the insertion position, not from the source page.
                newPage.PagePath = page.PagePath
                newPage.PagePDFPath = page.PagePDFPath
                newPage.PageSize = page.PageSize
                newPage.PageType = page.PageType
                newPage.PageRawFormat = page.PageRawFormat
                newPage.PageCompression = page.PageCompression
                newPage.PageResolutionX = page.PageResolutionX
                newPage.PageResolutionY = page.PageResolutionY
                newPage.PageHeight = page.PageHeight
                newPage.PageWidth = page.PageWidth

                newPage.PageOrder = lastOrder
                newPage.PageInitialOrder = lastOrder

                Pages.Add(newPage)

                ' Unlike the image insert, the parent is set after the page joins the list; it
                ' comes before the field copy below.
                newPage.DocumentParentSet(Me)

                lastOrder = 1 + lastOrder

                ' Each of the source page's field values is written to the copy together with its
                ' source and coordinates, keeping where each value came from.
                For Each pageField As ThFieldValue In page.Fields
                    newPage.FieldSetValue(pageField.FieldName, pageField.FieldValue, pageField.FieldSource, pageField.FieldSourceCoordinates, True)
                Next
            Next

            DocumentChanged = True
            OnPageAdded(lastOrder - 1)

            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "PagesAdd: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills fields by calling a SOAP service. The envelope is first passed through
    ''' FieldDecipherString for the chosen page. SoapWebServiceExecute receives this document, the
    ''' page, the envelope and the script, and reports a script error line through iCodeErrorLine.
    ''' </summary>
    Public Function FieldSetValuesFromWebService(ByVal iFieldPage As Integer, _
                ByVal sValidateSoapEndpoint As String, ByVal sValidateSoapAction As String, ByVal sValidationSoapEnvelope As String, ByVal sValidateVbScripting As String, _
                ByRef errMsg As String, ByRef iCodeErrorLine As Integer) As Boolean
        Try
            ' Comparing an Integer with Nothing tests for 0, so a page number of 0 falls back to
            ' page 1.
            If iFieldPage = Nothing Then iFieldPage = 1
            sValidationSoapEnvelope = FieldDecipherString(sValidationSoapEnvelope, iFieldPage)

            ' The result mirrors SoapWebServiceExecute; errMsg and iCodeErrorLine are passed by
            ' reference and filled there.
            If SoapWebServiceExecute(sValidateSoapEndpoint, sValidateSoapAction, "", "", Me, iFieldPage, sValidationSoapEnvelope, sValidateVbScripting, Nothing, , errMsg, iCodeErrorLine) = False Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls a JSON service with user and password credentials, then runs the validation script
    ''' over the response so it can set fields. The request body is first passed through
    ''' FieldDecipherString for the chosen page, and the raw response is returned through Response.
    ''' </summary>
    Public Function FieldSetValuesFromThWebService(ByVal iFieldPage As Integer, _
                                                   ByVal sProxyServer As String, _
                                                   ByVal sPrevAuthentication As String, _
                                                   ByVal ElvenixURL As String, _
                                                   ByVal ElvenixUser As String, _
                                                   ByVal ElvenixPassword As String, _
                                                   ByVal Service As String, _
                                                   ByVal XML As String, _
                                                   ByVal Method As String, _
                                                   ByVal sValidateVBScripting As String, _
                                                   ByRef Response As String, _
                                                   Optional ByVal NoOfRetries As Integer = 3, _
                                                   Optional ByRef ErrMsg As String = "", _
                                                   Optional ByRef ErrorScriptingLine As Integer = 0) As Boolean

        Try
            If iFieldPage = Nothing Then iFieldPage = 1
            XML = FieldDecipherString(XML, iFieldPage)

            If ThubanJsonServices.ThubanJSonEngine(sProxyServer, sPrevAuthentication, ElvenixURL, ElvenixUser, ElvenixPassword, Service, XML, Method, Response, NoOfRetries, ErrMsg) = False Then
                Return False
            End If
            If SoapWebServiceExecuteScripting(Me, Response, sValidateVBScripting, ErrMsg, ErrorScriptingLine) = False Then
                If ErrorScriptingLine > 0 Then
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as FieldSetValuesFromThWebService, but credentials come from ElvenixSecFile and
    ''' the JSON body is passed through FieldDecipherString only on request.
    ''' </summary>
    Public Function FieldSetValuesFromThWebServiceBearer(ByVal iFieldPage As Integer, _
                                                   ByVal ElvenixSecFile As String, _
                                                   ByVal ElvenixURL As String, _
                                                   ByVal JsonBody As String, _
                                                   ByVal Method As String, _
                                                   ByVal ReplaceJsonBodyWithFields As Boolean, _
                                                   ByVal sValidateVBScripting As String, _
                                                   ByRef Response As String, _
                                                   Optional ByVal NoOfRetries As Integer = 3, _
                                                   Optional ByRef ErrMsg As String = "", _
                                                   Optional ByRef ErrorScriptingLine As Integer = 0) As Boolean

        Try
            If iFieldPage = Nothing Then iFieldPage = 1
            ' When ReplaceJsonBodyWithFields is False the body is sent exactly as given, so
            ' literal square brackets in the JSON are not treated as field tokens.
            If ReplaceJsonBodyWithFields = True Then JsonBody = FieldDecipherString(JsonBody, iFieldPage)

            If ThubanJsonServices.ThubanJSonEngine(ElvenixSecFile, ElvenixURL, JsonBody, Method, Response, NoOfRetries, ErrMsg) = False Then
                Return False
            End If

            ' An empty script skips the response processing entirely and returns True. Otherwise
            ' the same rule applies as above: only a failure with an error line above 0 returns
            ' False.
            If sValidateVBScripting <> "" Then
                If SoapWebServiceExecuteScripting(Me, Response, sValidateVBScripting, ErrMsg, ErrorScriptingLine) = False Then
                    If ErrorScriptingLine > 0 Then
                        Return False
                    End If
                End If
            Else
                Return True
            End If

            Return True
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a query built from a template with the field tokens resolved for iFieldPage. The first
    ''' row of the result is then copied into fields through FieldSetValuesFromDataSet, so the
    ''' query's column names must match field names.
    ''' </summary>
    Public Function FieldSetValuesFromSQL(ByVal iFieldPage As Integer, _
                                          ByVal sqlConnectionType As String, _
                                          ByVal sqlConnectionString As String, _
                                          ByVal sqlCommand As String, _
                                          ByRef errMsg As String) As Boolean
        Dim sDecipheredSQLCommand As String = ""
        Dim oDs As DataSet = Nothing

        Try
            sDecipheredSQLCommand = FieldDecipherString(sqlCommand, iFieldPage)
            If SqlGenericConnectAndGetRecordSet(sqlConnectionType, sqlConnectionString, sDecipheredSQLCommand, oDs, errMsg) = False Then
                Return False
            Else
                ' The data set is cleared only on success; a failed mapping returns False with
                ' errMsg already set by FieldSetValuesFromDataSet.
                If FieldSetValuesFromDataSet(iFieldPage, oDs, errMsg) = True Then
                    oDs.Clear()
                    oDs = Nothing

                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "FieldSetValuesFromSQL: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shortcut that uses the batch release instructions' ValidateSQLSecFile as the connection
    ''' setting. It is passed in the connection-type position with an empty connection string.
    ''' </summary>
    Public Function FieldSetValuesFromSqlDefaultConnection(ByVal iFieldPage As Integer, _
                                          ByVal sqlCommand As String, _
                                          ByRef errMsg As String) As Boolean
        Try
            ' BatchParentGet must return the owning batch here; an exception while reading it is
            ' caught and reported through errMsg.
            Dim sValidateSQLSecFile As String = BatchParentGet.oThBatchReleaseInstructions.ValidateSQLSecFile
            If FieldSetValuesFromSQL(iFieldPage, sValidateSQLSecFile, "", sqlCommand, errMsg) = True Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "FieldSetValuesFromSQL: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the first row of the first table into fields on iFieldPage, one field per column,
    ''' using the column name as the field name. Further rows and tables are ignored.
    ''' </summary>
    Public Function FieldSetValuesFromDataSet(ByVal iFieldPage As Integer, _
                                              ByVal oDataSet As DataSet, ByRef errMsg As String) As Boolean


        Try
            If Not oDataSet Is Nothing Then
                ' A query that matches nothing fails with the localized no-record message rather
                ' than clearing the fields.
                If oDataSet.Tables(0).Rows.Count = 0 Then
                    errMsg = Localizations.ckLocalizations.SQL_NoRecordFound
                    Return False
                End If

                ' Each value goes through ToString, so database nulls become empty strings. For a
                ' row with CUSTOMER = "Acme" and TOTAL = 12.5, fields CUSTOMER and TOTAL become
                ' "Acme" and "12.5", formatted by the current culture.
                For c As Integer = 0 To oDataSet.Tables(0).Columns.Count - 1
                    FieldSetValue(oDataSet.Tables(0).Columns(c).ColumnName, oDataSet.Tables(0).Rows(0).Item(oDataSet.Tables(0).Columns(c).ColumnName).ToString(), iFieldPage)
                Next
                Return True
            Else
                errMsg = "FieldSetValuesFromDataSet: DataSet is empty"
                Return False
            End If

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "FieldSetValuesFromDataSet: " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces each [FieldName] token in textStream with that field's value on iFieldPage and
    ''' reformats date values on the way. The result comes back through sProcessedStream, trimmed. A
    ''' date that does not parse raises inside the loop, is logged, and makes the method return
    ''' False with errMsg set.
    ''' </summary>
    Public Function FieldDecipherStringWithDateFormating(ByVal textStream As String, ByVal iFieldPage As Integer, _
                                             ByVal dateFormat As String, _
                                             ByRef sProcessedStream As String, _
                                             ByRef errMsg As String) As Boolean
        Dim iTokenStart As Integer
        Dim iTokenEnd As Integer
        Dim sFieldValue As String
        Try

            Dim sStream As String = textStream
            Dim iSearchFrom As Integer = 1

            Do While True
                ' The search starts at iSearchFrom so that text already inserted by an earlier
                ' replacement is never scanned again.
                iTokenStart = InStr(iSearchFrom, sStream, "[", CompareMethod.Text)

                If iTokenStart = 0 Then
                    Exit Do
                End If

                ' An opening bracket with no closing bracket after it ends the scan and leaves the
                ' rest of the text as it is.
                iTokenEnd = InStr(iTokenStart, sStream, "]", CompareMethod.Text)
                If iTokenEnd = 0 Then
                    Exit Do
                End If

                Dim sFieldToken As String = Mid(sStream, iTokenStart, iTokenEnd - iTokenStart + 1)

                ' The brackets are stripped from the token: "[Invoice]" (9 characters) gives Mid
                ' from 2 for 7 characters, "Invoice". With nested brackets such as "[a[b]", the
                ' name is "a[b".
                Dim sFieldName As String = Mid(sFieldToken, 2, Len(sFieldToken) - 2)
                sFieldValue = FieldGetValue(sFieldName, iFieldPage)

                ' Empty values skip formatting and simply remove the token; the field definition
                ' is looked up on the parent batch only for non-empty values.
                If sFieldValue <> "" Then
                    Dim oThField As ThField = Nothing
                    If BatchParentGet.FieldGetDefinition(sFieldName, oThField) = True Then
                        Select Case oThField.FieldType
                            'It was decided to store as string and control it with the GUI component above
                            Case "Date"
                                ' Date fields are stored as yyyy-MM-dd text. The output format is
                                ' the caller's dateFormat, else the field mask, else "yyyyMMdd
                                ' HH:mm:ss". For example, "2020-03-07" with no format and no mask
                                ' becomes "20200307 00:00:00".
                                Dim dateStrIn As Date = Date.ParseExact(sFieldValue, "yyyy-MM-dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                                If dateFormat <> "" Then
                                    sFieldValue = dateStrIn.ToString(dateFormat)
                                Else
                                    If oThField.FieldMask <> "" Then
                                        sFieldValue = dateStrIn.ToString(oThField.FieldMask)
                                    Else
                                        sFieldValue = dateStrIn.ToString("yyyyMMdd HH:mm:ss")
                                    End If
                                End If

                            Case "Text", "Texto", ""
                                'Old format
                                If (InStr(oThField.FieldMask, "[Date", CompareMethod.Text) > 0 AndAlso InStr(oThField.FieldMask, "]", CompareMethod.Text) = Len(oThField.FieldMask)) Then
                                    ' A mask shaped like "[Date dd/MM/yyyy]" (17 characters)
                                    ' yields Mid from 6 for 11 characters, " dd/MM/yyyy", trimmed
                                    ' to "dd/MM/yyyy". The value is parsed with that format.
                                    Dim sDateFormat As String = Trim(Mid(oThField.FieldMask, 6, Len(oThField.FieldMask) - 6))
                                    Dim dateStrIn As Date

                                    ' The text must match the mask's date format exactly. Without
                                    ' a caller dateFormat, the value is left in its stored text.
                                    dateStrIn = Date.ParseExact(sFieldValue, sDateFormat, System.Globalization.DateTimeFormatInfo.InvariantInfo)
                                    If dateFormat <> "" Then
                                        sFieldValue = dateStrIn.ToString(dateFormat)
                                    ElseIf oThField.FieldMask = "" Then
                                        sFieldValue = dateStrIn.ToString("yyyyMMdd HH:mm:ss")
                                    End If
                                End If
                        End Select
                    End If
                End If

                ' The token is spliced out and the value spliced in; only this occurrence is
                ' changed, and later identical tokens are handled on later passes.
                sStream = Left(sStream, iTokenStart - 1) & sFieldValue & Mid(sStream, iTokenEnd + 1)

                ' Resuming after the inserted value stops brackets inside field values from being
                ' expanded. In "A[Name]B" with Name = "Jo", the token starts at 2, the text
                ' becomes "AJoB", and the search resumes at 4.
                iSearchFrom = iTokenStart + Len(sFieldValue)
            Loop

            ' Leading and trailing spaces are trimmed, including those that come from tokens
            ' replaced by empty values at either end.
            sProcessedStream = Trim(sStream)

            Return True
        Catch ex As Exception
            errMsg = "Error deciphering fields values: " & ex.Message
            TrackLog("DRALANEX", "ckDoc.FieldDecDateFormating", 1, 1, errMsg)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Checks that every [FieldName] token in the text has a non-empty value on iFieldPage and
    ''' returns False at the first empty one. Each token is replaced in a working copy so the loop
    ''' ends when no "[" remains.
    ''' </summary>
    Public Function FieldCheckDecipherString(ByVal textStream As String, ByVal iFieldPage As Integer) As Boolean
        Try
            Dim sProcessedStream As String = textStream

            Do While InStr(sProcessedStream, "[", CompareMethod.Text) > 0
                ' If a "[" has no "]" after it, or a "]" comes first, the computed length is zero
                ' or negative. Mid then raises, and the method returns False through the catch.
                Dim sFieldToken As String = Mid(sProcessedStream, InStr(sProcessedStream, "[", CompareMethod.Text), InStr(sProcessedStream, "]", CompareMethod.Text) - InStr(sProcessedStream, "[", CompareMethod.Text) + 1)
                Dim sFieldName As String = Mid(sFieldToken, 2, Len(sFieldToken) - 2)
                Dim sfieldValue As String = FieldGetValue(sFieldName, iFieldPage)

                If sfieldValue = "" Then
                    Return False
                End If

                ' Replace swaps every occurrence of the token at once, case-insensitively, so
                ' repeated tokens are checked only once.
                sProcessedStream = Replace(sProcessedStream, sFieldToken, sfieldValue, , , CompareMethod.Text)
            Loop
            Return True

        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

    Public Sub FieldClearValues()
        'erase all fields from document
        Fields.Clear()
    End Sub

    ''' <summary>
    ''' Reads a field's value on fieldPage, runs it through StringCleanUp with the given rules and
    ''' script (the page is passed for context), and stores fieldValue back into the same field and
    ''' page. If StringCleanUp reports failure, the method returns before the write and errMsg holds
    ''' its message.
    ''' </summary>
    Public Function FieldCleanWithRules(ByVal fieldName As String, _
                                        ByVal fieldPage As Integer, _
                                        ByVal cleanUpRules As List(Of String), _
                                        ByVal cleanUpScripting As String, _
                                        ByRef errMsg As String) As Boolean
        Try

            Dim page As ThDocumentPage = PageGet(fieldPage)
            Dim fieldValue As String = FieldGetValue(fieldName, fieldPage)
            Dim sReturn As String = ""

            If StringCleanUp(fieldValue, "", Nothing, cleanUpRules, cleanUpScripting, page, errMsg, sReturn, Nothing) = False Then
                Return False
            End If

            FieldSetValue(fieldName, fieldValue, fieldPage)
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "FieldCleanWithRules: " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps a single rule in a one-item list so it can share FieldCleanWithRules.
    ''' </summary>
    Public Function FieldCleanWithRule(ByVal fieldName As String, _
                                       ByVal fieldPage As Integer, _
                                       ByVal rule As String, _
                                       ByVal cleanUpScripting As String, _
                                       ByRef errMsg As String) As Boolean

        Try
            Dim cleanUpRules As New List(Of String)
            cleanUpRules.Add(rule)

            Return FieldCleanWithRules(fieldName, fieldPage, cleanUpRules, cleanUpScripting, errMsg)
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "FieldCleanWithRules: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the document to the item service configured in the release instructions. It creates a
    ''' new item, or updates a matching one when update criteria resolve to non-empty text. Item
    ''' name, class, fields and criteria are resolved from page 1 fields, and the assembled file is
    ''' attached unless only fields are exported.
    ''' </summary>
    Public Function DocumentPublish2Elvenix(ByVal oReleaseInstructions As ckWorksetConfig, _
                                           ByRef ErrMsg As String) As Boolean
        Try
            ' The file is built when pages exist, the export is not fields-only and no file path
            ' is set yet. A changed document is rebuilt in every case, even fields-only.
            If (Pages.Count > 0 AndAlso oReleaseInstructions.ExportTothuban_OnlyFields = False AndAlso DocumentFilePath = "") OrElse DocumentChanged = True Then
                If DocumentAssemble(oReleaseInstructions, DocumentFilePath, ErrMsg) = False Then
                    Return False
                End If
            End If

            With oReleaseInstructions
                ' All templates are resolved against page 1, so page-level fields on other pages
                ' cannot be used in item names or fields.
                Dim sElvenixID As String = FieldDecipherString(.ExportToThuban_ItemName, 1)
                Dim FieldsInfoResult As String = ""
                Dim UpdateCriteriaResult As String = ""
                ' Dates in the field list and criteria are sent in this fixed format, whatever
                ' each field's mask says. A failed resolve leaves through Exit Function, which
                ' returns the default False with ErrMsg set.
                Dim sDateFormat As String = "yyyyMMdd HH:mm:ss"
                If FieldDecipherStringWithDateFormating(.ExportTothuban_ItemFields, 1, sDateFormat, FieldsInfoResult, ErrMsg) = False Then
                    Exit Function
                End If
                If FieldDecipherStringWithDateFormating(.ExportTothuban_UpdateCriteria, 1, sDateFormat, UpdateCriteriaResult, ErrMsg) = False Then
                    Exit Function
                End If
                Dim ElvenixClass As String = Trim(FieldDecipherString(.ExportToThuban_Class, 1))

                ' Empty criteria mean no matching is possible, so a plain create is used.
                If UpdateCriteriaResult <> "" Then
                    ' The security setting "[Integrated]" is passed through unchanged; any other
                    ' value is treated as a file name and prefixed with "[SecFile]:".
                    If ThubanHttpWebItemUpdateOrCreate("", "", _
                                If(.ExportToThuban_SecFile = "[Integrated]", "[Integrated]", "[SecFile]:" & .ExportToThuban_SecFile), _
                                "", "", ElvenixClass, UpdateCriteriaResult, False, sElvenixID, FieldsInfoResult, .ExportTothuban_UpdateCriteriaChangeFieldsOfPrevious, _
                                If(oReleaseInstructions.ExportTothuban_OnlyFields = True, "", Me.DocumentFilePath), _
                                If(oReleaseInstructions.ExportTothuban_OnlyFields = True, "", Replace(Path.GetExtension(Me.DocumentFilePath), ".", "")), _
                                3, ErrMsg) = False Then
                        Return False
                    End If
                Else
                    If ThubanHttpWebItemCreate("", "", _
                            If(.ExportToThuban_SecFile = "[Integrated]", "[Integrated]", "[SecFile]:" & .ExportToThuban_SecFile), _
                            "", "", ElvenixClass, sElvenixID, FieldsInfoResult, _
                            If(oReleaseInstructions.ExportTothuban_OnlyFields = True, "", Me.DocumentFilePath), _
                            If(oReleaseInstructions.ExportTothuban_OnlyFields = True, "", Replace(Path.GetExtension(Me.DocumentFilePath), ".", "")), _
                            3, ErrMsg) = False Then
                        Return False
                    End If
                End If
            End With
            Return True
        Catch ex As Exception
            TrackEx(ex)
            ErrMsg = "DocumentPublish2Elvenix: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the assembled file into ExportToFileSystemPath under a name built from field values.
    ''' It creates subfolders named in that template, avoids overwriting by adding a numeric suffix,
    ''' and can write or append an index text file next to it.
    ''' </summary>
    Public Function DocumentPublish2FileSystem(ByVal oReleaseInstructions As ckWorksetConfig, _
                                       ByRef errMsg As String) As Boolean
        Try

            ' The file is built when pages exist and no path is set yet, or when the document
            ' changed since the last assembly.
            If (Me.Pages.Count > 0 AndAlso Me.DocumentFilePath = "") OrElse Me.DocumentChanged = True Then
                If Me.DocumentAssemble(oReleaseInstructions, Me.DocumentFilePath, errMsg) = False Then
                    Return False
                End If
            End If

            With oReleaseInstructions
                Dim docFileExtension As String
                Dim folderName As String
                Dim upAdd As Integer
                Dim upAddText As String
                Dim failedfilecopyoperationattempts As Integer

                ' The extension is taken from the assembled file without its dot, so a PDF export
                ' keeps "PDF" as the copy's extension.
                docFileExtension = Replace(Path.GetExtension(Me.DocumentFilePath), ".", "")

                folderName = FieldDecipherString(.ExportToFileSystemFileName, 1)

                ' Every part before the last backslash is treated as a folder and created under
                ' the export path. "Client\Batch\Doc1" creates Client and Client\Batch, and the
                ' file is saved as Client\Batch\Doc1 plus the extension. Empty parts from doubled
                ' backslashes are skipped.
                If InStr(folderName, "\") > 0 Then
                    Dim dirNameParts() As String = Split(folderName, "\")
                    Dim dirNameBuild As String = .ExportToFileSystemPath

                    For iIndex As Integer = 0 To dirNameParts.Count - 2
                        If dirNameParts(iIndex) <> "" Then
                            dirNameBuild &= "\" & dirNameParts(iIndex)

                            If System.IO.Directory.Exists(dirNameBuild) = False Then
                                System.IO.Directory.CreateDirectory(dirNameBuild)
                            End If
                        End If
                    Next
                End If

                upAdd = 1
                upAddText = ""

                ' Each copy attempt is guarded separately so failures such as a locked file or a
                ' file created meanwhile can be retried.
                Do While True
                    Try

                        failedfilecopyoperationattempts = 0

                        upAddText = ""

                        ' When the plain name is taken, suffixes are probed from _0001 upward. If
                        ' Doc1.PDF and Doc1_0001.PDF exist, the copy is written as Doc1_0002.PDF,
                        ' and the same suffix is reused for the index file.
                        If File.Exists(.ExportToFileSystemPath & folderName & "." & docFileExtension) Then
                            'because FIELD can have invalid names for folders,
                            'test if not exists, create dir and copy the docs and index
                            Do While File.Exists(.ExportToFileSystemPath & folderName & upAddText & "." & docFileExtension)
                                failedfilecopyoperationattempts += 1
                                upAddText = "_" & failedfilecopyoperationattempts.ToString("D4")
                            Loop

                            File.Copy(Me.DocumentFilePath, .ExportToFileSystemPath & _
                                                           folderName & upAddText & "." & _
                                                           docFileExtension)
                        Else
                            File.Copy(Me.DocumentFilePath, .ExportToFileSystemPath & _
                                                           folderName & "." & _
                                                           docFileExtension)
                        End If

                        Exit Do
                    Catch exI As Exception
                        ' upAdd starts at 1, so the copy is tried four times in all. The fourth
                        ' failure returns False with that exception's message.
                        upAdd += 1
                        If upAdd < 5 Then
                            'try again
                        Else
                            errMsg = exI.Message
                            Return False
                        End If
                    End Try
                Loop

                'index will be defined as separated TXT and/or METADATA at registry level for the document or inserted on METADATA info

                If .ExportToFileSystemIndexFile <> "" Then
                    ' The index content is the resolved template text from page 1 fields; it is
                    ' written as is, with no fixed layout.
                    Dim IndexFileInfoCiphered As String = FieldDecipherString(.ExportToFileSystemIndexFile, 1)
                    Dim IndexFileFormat As String = .ExportToFileSystemIndexFileFormat
                    Dim coding As System.Text.Encoding
                    Dim indexfilename As String = ""
                    ' The format name picks the text encoding; an empty or unknown name falls back
                    ' to Unicode (UTF-16), and comparisons ignore case.
                    If IndexFileFormat = "" OrElse IndexFileFormat = "Unicode" Then
                        coding = System.Text.Encoding.Unicode
                    ElseIf IndexFileFormat = "ASCII" Then
                        coding = System.Text.Encoding.ASCII
                    ElseIf IndexFileFormat = "UTF32" Then
                        coding = System.Text.Encoding.UTF32
                    ElseIf IndexFileFormat = "UTF7" Then
                        coding = System.Text.Encoding.UTF7
                    ElseIf IndexFileFormat = "UTF8" Then
                        coding = System.Text.Encoding.UTF8
                    ElseIf IndexFileFormat = "ANSI" Then
                        coding = System.Text.Encoding.GetEncoding(1252)
                    Else
                        coding = System.Text.Encoding.Unicode
                    End If

                    ' With no index name, the index is named after the copied file with a .TXT
                    ' extension. A name starting with "[[EXTENSION]]" keeps the copied file's name
                    ' and swaps in the rest, so "[[EXTENSION]].xml" gives Doc1_0002.xml. Any other
                    ' name is a template resolved from fields, under the export path.
                    If .ExportToFileSystemIndexName = "" Then
                        indexfilename = .ExportToFileSystemPath & folderName & upAddText & "." & "TXT"
                    ElseIf .ExportToFileSystemIndexName.StartsWith("[[EXTENSION]]") Then
                        indexfilename = .ExportToFileSystemPath & folderName & upAddText & .ExportToFileSystemIndexName.Substring(13)
                    Else
                        indexfilename = .ExportToFileSystemPath & FieldDecipherString(.ExportToFileSystemIndexName, 1)
                    End If


                    ' Existing index files are appended to, with a line break first, so several
                    ' documents can share one index when the name template resolves the same.
                    If File.Exists(indexfilename) = True Then
                        File.AppendAllText(indexfilename, vbCrLf & IndexFileInfoCiphered, coding)
                    Else
                        File.WriteAllText(indexfilename, IndexFileInfoCiphered, coding)
                    End If
                End If

            End With
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "DocumentPublish2FileSystem: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads the assembled file through the FTP/SFTP helpers under a name resolved from page 1
    ''' fields. When an index template is set, an index file is created next to the document and
    ''' uploaded with it.
    ''' </summary>
    Public Function DocumentPublish2Ftp(ByVal oReleaseInstructions As ckWorksetConfig, _
                                       ByRef errMsg As String) As Boolean
        Dim sFileName As String
        Dim sIndexData As String
        Dim docFileExtension As String
        Dim oSftpSession As MelnoRo.Functions.IFtpSession
        Try


            If (Me.Pages.Count > 0 AndAlso Me.DocumentFilePath = "") OrElse Me.DocumentChanged = True Then
                If Me.DocumentAssemble(oReleaseInstructions, Me.DocumentFilePath, errMsg) = False Then
                    Return False
                End If
            End If

            oSftpSession = Nothing

            With oReleaseInstructions
                docFileExtension = Replace(Path.GetExtension(Me.DocumentFilePath), ".", "")

                ' CheckFtpServer fills oSftpSession from the security file; if it fails, nothing
                ' has been written or uploaded yet.
                If ckSftp.CheckFtpServer(.ExportToFTP_SecFile, oSftpSession, errMsg) = False Then Return False
                sFileName = FieldDecipherString(.ExportToFTP_FileName, 1)

                ' The index is written next to the assembled file as its path plus ".txt", in
                ' UTF-16, and replaces any earlier one.
                If .ExportToFTP_IndexFile <> "" Then
                    sIndexData = FieldDecipherString(.ExportToFTP_IndexFile, 1)
                    FileIO.FileSystem.WriteAllText(Me.DocumentFilePath & ".txt", sIndexData, False, System.Text.Encoding.Unicode)
                End If

                ' The upload receives the timeout and name serialization setting, and the index
                ' path only when an index template exists.
                If ckSftp.UploadFile(oSftpSession, .ExportToFTP_Timeout, Me.DocumentFilePath, sFileName, docFileExtension, .ExportToFTP_SerializeNames, _
                        If(.ExportToFTP_IndexFile <> "", Me.DocumentFilePath & ".txt", ""), errMsg) = False Then
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "DocumentPublish2FTP: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs an SQL command built from a template against the connection in ExportToSQL_SecFile. The
    ''' document file is assembled only when the command needs its Base64 content.
    ''' </summary>
    Public Function DocumentPublish2SQL(ByVal oReleaseInstructions As ckWorksetConfig, _
                                        ByRef errMsg As String) As Boolean
        Dim sExportCommand As String = ""
        Try
            With oReleaseInstructions
                ' Both the connection setting and the command are required; missing either fails
                ' before any assembly.
                If .ExportToSQL_SecFile = "" OrElse .ExportToSQL_Command = "" Then
                    errMsg = "Publish instructions incomplete!"
                    Return False
                End If

                ' The token is searched case-insensitively, matching how it is replaced below.
                If InStr(.ExportToSQL_Command, "[DocumentBase64]", CompareMethod.Text) > 0 Then
                    If (Me.Pages.Count > 0 AndAlso Me.DocumentFilePath = "") OrElse Me.DocumentChanged = True Then
                        If Me.DocumentAssemble(oReleaseInstructions, Me.DocumentFilePath, errMsg) = False Then
                            Return False
                        End If
                    End If

                    If File.Exists(Me.DocumentFilePath) Then
                        ' The Base64 token is replaced before the field tokens are resolved, so
                        ' the bracketed token never reaches FieldDecipherString as a field name.
                        sExportCommand = Replace(.ExportToSQL_Command, "[DocumentBase64]", ThGdip.ConversionsFileToBase64(Me.DocumentFilePath), , , CompareMethod.Text)
                    End If
                    sExportCommand = FieldDecipherString(sExportCommand, 1)
                Else
                    sExportCommand = FieldDecipherString(.ExportToSQL_Command, 1)
                End If

                ' The command runs through the recordset call, and any returned data is discarded
                ' with the new DataSet.
                If SqlGenericConnectAndGetRecordSet(.ExportToSQL_SecFile, "", sExportCommand, New DataSet, errMsg) = False Then
                    Return False
                End If
            End With
            Return True

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "DocumentPublish2SQL: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads the assembled file to a library, both named from page 1 fields. The original
    ''' extension is kept on the item name, and the document itself is passed on with the upload
    ''' strategy.
    ''' </summary>
    Public Function DocumentPublish2Sharepoint(ByVal oReleaseInstructions As ckWorksetConfig, _
                                               ByRef errMsg As String) As Boolean
        Try
            If (Me.Pages.Count > 0 AndAlso Me.DocumentFilePath = "") OrElse Me.DocumentChanged = True Then
                If Me.DocumentAssemble(oReleaseInstructions, Me.DocumentFilePath, errMsg) = False Then
                    Return False
                End If
            End If

            With oReleaseInstructions
                Dim fileExtension As String

                fileExtension = Path.GetExtension(Me.DocumentFilePath)
                ' Path.GetExtension keeps the dot, so a resolved name "Invoice42" and file "x.PDF"
                ' give "Invoice42.PDF".
                Dim sharePointItemName As String = String.Concat(Me.FieldDecipherString(.ExportToSharepoint_ItemName, 1), fileExtension)
                Dim sharePointLibrary As String = FieldDecipherString(.ExportToSharepoint_Library, 1)

                If DllLibSharepoint.ConnectAndUploadFile(.ExportToSharepoint_SecFile, _
                                                   sharePointLibrary, _
                                                   sharePointItemName, _
                                                   Me.DocumentFilePath, _
                                                   Me, _
                                                   .ExportToSharepoint_UploadStrategy, _
                                                   1, errMsg) = False Then
                    Return False
                End If
            End With

            Return True

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "DocumentPublish2Sharepoint: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads the assembled file to an S3 bucket under a key resolved from page 1 fields; the
    ''' upload's own result is returned.
    ''' </summary>
    Public Function DocumentPublish2Amazon(ByVal oReleaseInstructions As ckWorksetConfig, _
                                           ByRef errMsg As String) As Boolean
        Try
            If (Me.Pages.Count > 0 AndAlso Me.DocumentFilePath = "") OrElse Me.DocumentChanged = True Then
                If Me.DocumentAssemble(oReleaseInstructions, Me.DocumentFilePath, errMsg) = False Then
                    Return False
                End If
            End If

            With oReleaseInstructions
                Dim iAmazonDocumentKey As String = FieldDecipherString(.ExportToAmazon_DocumentKey, 1)
                ' The upload runs synchronously, so the method returns only after it has succeeded
                ' or failed.
                Return Functions.ckAWS.S3ConnectAndUploadFileSync(.ExportToAmazon_SecFile, _
                Me.DocumentFilePath, .ExportToAmazon_BucketName, iAmazonDocumentKey, errMsg)
            End With
        Catch ex As Exception
            TrackEx(ex)
            errMsg = "DocumentPublish2AmazonS3: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Publishes the document to every target switched on in the release instructions, each only
    ''' once. A target's marker is appended to DocumentStateStageCompleted after it succeeds. After
    ''' a partial failure, a later call skips the finished targets and retries from the first one
    ''' that failed.
    ''' </summary>
    Public Function DocumentPublish(ByVal oReleaseInstruction As ckWorksetConfig, _
                                    ByRef errMsg As String) As Boolean

        Dim oDocument As ThDocument = Nothing
        Dim sPublishingPath As String = ""

        Try

            ' File-system export needs a path; the folder is created if missing.
            If oReleaseInstruction.ExportToFileSystem = True Then
                If oReleaseInstruction.ExportToFileSystemPath <> "" Then
                    If Directory.Exists(oReleaseInstruction.ExportToFileSystemPath) = False Then
                        Directory.CreateDirectory(oReleaseInstruction.ExportToFileSystemPath)
                    End If

                    ' A trailing separator is added to the instruction object itself, because the
                    ' publishers join path and file name by plain concatenation.
                    If oReleaseInstruction.ExportToFileSystemPath.Last <> Path.DirectorySeparatorChar Then _
                        oReleaseInstruction.ExportToFileSystemPath &= Path.DirectorySeparatorChar
                Else
                    errMsg = Localizations.ckLocalizations.ThBatchText3
                    Return False
                End If
            End If

            ' A document already marked RELEASED publishes nothing and still returns True.
            If Me.DocumentState <> "RELEASED" Then
                'on success publish...
                With oReleaseInstruction

                    ' Assembling once here, when visible pages remain, sets DocumentFilePath and
                    ' clears DocumentChanged, so each target's own assembly check finds the file
                    ' ready.
                    If PagesCount(oReleaseInstruction.ExportDeleteBlankPagesByBytePerPixel) > 0 Then
                        If DocumentAssemble(oReleaseInstruction, sPublishingPath, errMsg) = False Then
                            Return False
                        End If
                    End If

                    ' Targets run in a fixed order: file system, FTP, SQL, SharePoint, item
                    ' service, S3, mail. The first failure returns False without marking the
                    ' document released.
                    If .ExportToFileSystem = True AndAlso Not InStr(Me.DocumentStateStageCompleted, "|FS|", CompareMethod.Text) > 0 Then
                        If DocumentPublish2FileSystem(oReleaseInstruction, errMsg) = False Then
                            Return False
                        Else
                            DocumentStateStageCompleted = Me.DocumentStateStageCompleted & "|FS|"
                        End If
                    End If

                    If .ExportToFTP = True AndAlso Not InStr(Me.DocumentStateStageCompleted, "|FTP|", CompareMethod.Text) > 0 Then
                        If DocumentPublish2Ftp(oReleaseInstruction, errMsg) = False Then
                            Return False
                        Else
                            DocumentStateStageCompleted = Me.DocumentStateStageCompleted & "|FTP|"
                        End If
                    End If

                    If .ExportToSQL = True AndAlso Not InStr(Me.DocumentStateStageCompleted, "|SQL|", CompareMethod.Text) > 0 Then
                        If DocumentPublish2SQL(oReleaseInstruction, errMsg) = False Then
                            Return False
                        Else
                            DocumentStateStageCompleted = Me.DocumentStateStageCompleted & "|SQL|"
                        End If
                    End If

                    ' The check searches for "|Sharepoint|" and the marker written is
                    ' "|SharePoint|". InStr with CompareMethod.Text ignores case, so the stored
                    ' marker is still found on later runs.
                    If .ExportToSharepoint = True AndAlso Not InStr(Me.DocumentStateStageCompleted, "|Sharepoint|", CompareMethod.Text) > 0 Then
                        If DocumentPublish2Sharepoint(oReleaseInstruction, errMsg) = False Then
                            Return False
                        Else
                            DocumentStateStageCompleted = Me.DocumentStateStageCompleted & "|SharePoint|"
                        End If
                    End If

                    If .ExportToThuban = True AndAlso Not InStr(Me.DocumentStateStageCompleted, "|Elvenix|", CompareMethod.Text) > 0 Then
                        If DocumentPublish2Elvenix(oReleaseInstruction, errMsg) = False Then
                            Return False
                        Else
                            DocumentStateStageCompleted = Me.DocumentStateStageCompleted & "|Elvenix|"
                        End If
                    End If

                    If .ExportToAmazon = True AndAlso Not InStr(Me.DocumentStateStageCompleted, "|AmazonAWS|", CompareMethod.Text) > 0 Then
                        If DocumentPublish2Amazon(oReleaseInstruction, errMsg) = False Then
                            Return False
                        Else
                            DocumentStateStageCompleted = Me.DocumentStateStageCompleted & "|AmazonAWS|"
                        End If
                    End If

                    If .ExportToEmail = True AndAlso Not InStr(Me.DocumentStateStageCompleted, "|Email|", CompareMethod.Text) > 0 Then
                        If DocumentPublish2Mail(oReleaseInstruction, errMsg) = False Then
                            Return False
                        Else
                            DocumentStateStageCompleted = Me.DocumentStateStageCompleted & "|Email|"
                        End If
                    End If

                End With
            End If

            ' RELEASED is set only after every enabled target succeeded or had already succeeded
            ' earlier.
            Me.DocumentState = "RELEASED"
            Return True

        Catch ex As Exception
            TrackEx(ex)
            If errMsg = "" Then errMsg = ex.Message
            If Not oDocument Is Nothing Then errMsg = "Doc " & oDocument.DocumentOrder & vbCrLf & errMsg

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns, through sDocumentPath, a single file holding the document. It reuses a protected
    ''' original, a still-valid assembled file or an untouched original PDF when possible. Otherwise
    ''' it exports the pages into the batch working folder under a new GUID name. A successful
    ''' export updates DocumentFilePath and clears DocumentChanged.
    ''' </summary>
    Public Function DocumentAssemble(ByVal oReleaseInstruction As ckWorksetConfig, _
                                     ByRef sDocumentPath As String, _
                                     ByRef errMsg As String) As Boolean
        Try
            ' Helper SubRoutine for WorksetPublish Sub
            ' Assembles document based on doc # and doc type
            ' sDocumentPath receives document path (sometimes already exists, other times not)
            ' ExportTempPath states where the doc was stored

            Dim sAssembledDocumentName As String
            Dim iCountPDFText As Integer
            Dim zFlgHasLayer As String

            ' A protected document with a stored original must be published as that original: a
            ' missing original or any change fails instead of exporting.
            If DocumentProtected = True AndAlso DocumentOriginalFilePath <> "" Then
                ' Means it was copied to Original files path (was encrypted when indexed)

                If File.Exists(DocumentOriginalFilePath) = False Then
                    errMsg = "DocumentAssemble: Original protected doc not found: " & DocumentOriginalFilePath
                    Return False
                Else
                    If DocumentChanged = True Then
                        errMsg = "DocumentAssemble: Original protected doc: " & DocumentOriginalFilePath & " was modified"
                        Return False
                    Else
                        sDocumentPath = DocumentOriginalFilePath
                        Return True
                    End If
                End If

            ElseIf DocumentFilePath <> "" AndAlso DocumentChanged = False AndAlso File.Exists(DocumentFilePath) Then
                'verifies if document is assembled OR if file exists as expected
                sDocumentPath = DocumentFilePath
                Return True
            ElseIf DocumentChanged = False AndAlso DocumentOriginalFilePath <> "" AndAlso File.Exists(DocumentOriginalFilePath) AndAlso Path.GetExtension(DocumentOriginalFilePath) = ".PDF" AndAlso oReleaseInstruction.ExportDiscard1stPage <> 1 Then
                ' Works ONLY for PDFs

                Dim PageFound As Integer = PagesGetFinalForward(oReleaseInstruction.ExportDeleteBlankPagesByBytePerPixel, 0, Pages.Count).Count   ' in publish no pages are hidden
                ' Reuse requires every page to pass the blank filter; one filtered page forces a
                ' fresh export.
                If Pages.Count = PageFound Then
                    ' Force to publish vanilla original file
                    ' Only if no page was moved, created, or deleted

                    If UCase(oReleaseInstruction.ExportFormat) = "PDF" Then
                        DocumentFilePath = DocumentOriginalFilePath
                        sDocumentPath = DocumentFilePath
                        Return True

                    ElseIf oReleaseInstruction.ExportFormat = "PDFTextLayer" Then
                        iCountPDFText = 0

                        For Each page As ThDocumentPage In Pages
                            zFlgHasLayer = ""
                            If page.PdfCheckIfOriginalHasLayer(zFlgHasLayer) Then iCountPDFText += 1
                        Next

                        ' The original is reused for a text-layer export only when more than 70%
                        ' of pages already have a layer. With 10 pages, 7 is exactly 0.7 and the
                        ' pages are exported again, while 8 is enough for reuse.
                        If iCountPDFText / Pages.Count > 0.7 Then
                            ' Force to publish vanilla original file with PDFText ONLY IF > 70% of pages have text layer
                            DocumentFilePath = DocumentOriginalFilePath
                            sDocumentPath = DocumentFilePath
                            Return True
                        End If
                    End If
                End If
            End If

            ' Missing instructions fall back to the parent batch's release instructions.
            If oReleaseInstruction Is Nothing Then oReleaseInstruction = BatchParentGet.oThBatchReleaseInstructions
            With oReleaseInstruction
                ' The temporary export path is always replaced with the batch working path,
                ' overwriting any value the caller set on the instructions.
                .ExportTempPath = BatchParentGet.WorkingPath

                If Directory.Exists(.ExportTempPath) = False Then
                    Directory.CreateDirectory(.ExportTempPath)
                End If

                ' Name the doc
                sAssembledDocumentName = Guid.NewGuid.ToString

                ' Export the document
                If Me.Export(.ExportTempPath, sAssembledDocumentName, oReleaseInstruction, errMsg) = False Then
                    Return False
                End If

                ' Set Doc Name.  PDFTextLayer generated by single multipage tiff still are a pdf file
                Select Case .ExportFormat
                    ' All text-layer PDF variants produce a .PDF file; other formats use the
                    ' format name itself as the extension.
                    Case "PDFTextLayer", "PDFTextLayerFromMultiTiF", "PDFTextLayerSync"
                        sDocumentPath = .ExportTempPath & sAssembledDocumentName & ".PDF"
                    Case Else
                        sDocumentPath = .ExportTempPath & sAssembledDocumentName & "." & .ExportFormat
                End Select

                ' A limit of 0 turns the size check off. With a limit of 2000 and a 2,560,000-byte
                ' file, 2,560,000 / 1024 = 2500, so it fails with a message ending "2500/2000".
                If .ExportKbLimitPerFile <> Nothing Then
                    If FileIO.FileSystem.GetFileInfo(sDocumentPath).Length / 1024 > .ExportKbLimitPerFile Then
                        errMsg = Localizations.ckLocalizations.ThDocumentReleaseSizeLimitExceded & " " & CInt(FileIO.FileSystem.GetFileInfo(sDocumentPath).Length / 1024) & "/" & .ExportKbLimitPerFile
                        Return False
                    End If
                End If

                ' Recording the path and clearing the change flag is what lets the publishers and
                ' later calls reuse this file.
                Me.DocumentFilePath = sDocumentPath
                Me.DocumentChanged = False

                Return True

            End With

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "DocumentAssemble: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the number of digital signatures in the original file through the PDF library's
    ''' text-layer call. The count is returned through iNoSignatures, and True is returned only on
    ''' success. A failed read returns the default False; an exception puts the raw count text into
    ''' errMsg.
    ''' </summary>
    Public Function DocumentSignGet(ByRef iNoSignatures As Integer, ByRef errMsg As String) As Boolean

        Dim sSignaturesCount As String = ""
        Try

            If DllLibPDFBox.TextLayerGet(Me.DocumentOriginalFilePath, "PDFReadSignatures", Nothing, sSignaturesCount, errMsg) Then

                ' CInt raises if the returned text is not numeric; the catch then reports that
                ' text.
                iNoSignatures = CInt(sSignaturesCount)
                Return True
            End If

        Catch ex As Exception
            errMsg = "CkDocument.DocumentGetSignature: " & sSignaturesCount
        End Try
    End Function

    ''' <summary>
    ''' Exports all pages to exportFilePath under a name resolved from the given template, falling
    ''' back to the document order. Page selection, format and settings all come from the
    ''' instruction object passed to ExportPages.
    ''' </summary>
    Public Function Export(ByVal exportFilePath As String, _
                                       ByVal exportFileName As String, _
                                       ByVal oInstruction As ckWorksetConfig, _
                                       Optional ByRef errMsg As String = "") As Boolean
        Try
            If exportFileName <> "" Then
                exportFileName = FieldDecipherString(exportFileName, 1)
            Else
                exportFileName = Me.DocumentOrder.ToString
            End If

            If exportFileName = "" Then
                exportFileName = Me.DocumentOrder.ToString
            End If

            ' When the first page is discarded, the export starts at page 2. On failure, the
            ' document order and name are put in front of the export's own message.
            If ExportPages(If(oInstruction.ExportDiscard1stPage = 1, 2, 1), Me.Pages.Count, exportFilePath, exportFileName, oInstruction, errMsg) = False Then
                errMsg = "Document: " & Me.DocumentOrder & vbCrLf & _
                            Localizations.ckLocalizations.ThDocumentText1 & Me.DocumentName & vbCrLf & errMsg
                Return False
            End If

            Return True

        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a fresh instruction object from loose settings so callers without a workset
    ''' configuration can use the main ExportPages overload. Settings not listed here keep the new
    ''' object's defaults.
    ''' </summary>
    Public Function ExportPages(ByVal fromPage As Integer, ByVal toPage As Integer, ByVal exportFilePath As String, _
                                ByVal exportFileName As String, _
                                ByVal exportFormat As String, _
                                ByVal exportDeleteBlankPagesByBytePerPixel As Decimal, _
                                ByVal iResolutionX As Integer, _
                                ByVal iResolutionY As Integer, _
                                ByVal sCompressionType As String, _
                                ByVal iCompressionTolerance As Integer, _
                                ByVal sExportMetaDataList As List(Of String), _
                                ByVal iExportPDFLayerTimeout As Integer, _
                                ByVal bExportPDFLayerTimeoutPublishAnyway As Boolean, _
                                ByVal bExportPDFLayerFirst As Boolean, _
                                ByVal sExportPDFLayerLang As String, _
                                ByVal sExportPDFRenderize As String, _
                                ByVal iExportPdfThreads As Integer, _
                                ByRef errMsg As String) As Boolean
        Try
            Dim oWksCfg As New ckWorksetConfig
            oWksCfg.ExportFormat = exportFormat
            oWksCfg.ExportDeleteBlankPagesByBytePerPixel = exportDeleteBlankPagesByBytePerPixel
            oWksCfg.ExportFormatResolutionX = iResolutionX
            oWksCfg.ExportFormatResolutionY = iResolutionY
            oWksCfg.ExportFormatCompressionType = sCompressionType
            oWksCfg.ExportFormatCompressionTolerance = iCompressionTolerance
            oWksCfg.ExportMetaDataList = sExportMetaDataList
            oWksCfg.ExportPDFLayerTreads = iExportPdfThreads
            oWksCfg.ExportPDFLayerTimeout = iExportPDFLayerTimeout
            oWksCfg.ExportPDFLayerTimeoutPublishAnyway = bExportPDFLayerTimeoutPublishAnyway
            oWksCfg.ExportPDFLayerFirst = bExportPDFLayerFirst
            oWksCfg.ExportPDFLayerLang = sExportPDFLayerLang
            oWksCfg.ExportPDFRenderize = sExportPDFRenderize

            Return ExportPages(fromPage, toPage, exportFilePath, exportFileName, oWksCfg, errMsg)
        Catch ex As Exception
            TrackEx(ex)
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the selected pages to one file in the requested format: multi-frame TIF, PDF,
    ''' text-layer PDF, or text-layer PDF made from a TIF. Before writing, it picks a file name that
    ''' does not exist yet.
    ''' </summary>
    Public Function ExportPages(ByVal fromPage As Integer, ByVal toPage As Integer, ByVal exportFilePath As String, _
                                    ByVal exportFileName As String, _
                                    ByVal oInstructions As ckWorksetConfig, _
                                    Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim pageRegions As List(Of ThDocumentPage)
            Dim oInstr As ckWorksetConfig
            Dim upAdd As Integer
            Dim upAddText As String

            oInstr = oInstructions

            upAdd = 0
            upAddText = ""
            ' Suffixes _0001, _0002 and so on are probed until the name is free. The probe uses
            ' the format name as the extension, so for "TIF" an existing Doc.TIF leads to
            ' Doc_0001.
            Do While File.Exists(exportFilePath & exportFileName & upAddText & "." & oInstr.ExportFormat) = True
                upAdd = upAdd + 1
                upAddText = "_" & upAdd.ToString("D4")
            Loop
            exportFileName &= upAddText

            ' The pages are chosen from fromPage to toPage with the blank-page filter applied; an
            ' empty result fails with the localized no-pages message.
            pageRegions = PagesGetForward(oInstr.ExportDeleteBlankPagesByBytePerPixel, fromPage, toPage)
            If pageRegions.Count = 0 Then
                errMsg = Localizations.ckLocalizations.ThDocumentNoPagesToExport
                Return False
            End If

            Select Case oInstr.ExportFormat
                Case "TIF"
                    ' All selected pages go into one TIF using the resolution, compression and
                    ' rendering settings from the instructions.
                    If ImgOpsTifSavePagesInMultiFrame(pageRegions, exportFilePath, exportFileName & ".TIF", _
                                            oInstr.ExportFormatResolutionX, _
                                            oInstr.ExportFormatResolutionY, _
                                            oInstr.ExportFormatCompressionType, _
                                            oInstr.ExportFormatCompressionTolerance, _
                                            oInstr.ExportPDFRenderize, _
                                            errMsg) = False Then
                        errMsg = Localizations.ckLocalizations.ThDocumentText1 & Me.DocumentName & vbCrLf & "Err: " & errMsg
                        Return False
                    End If

                Case "PDFTextLayerFromMultiTiF"
                    ' A "0" is appended so the intermediate TIF and the final PDF do not share a
                    ' base name. "Doc" becomes "Doc0.TIF", and the output name drops the last
                    ' character to get back "Doc".
                    exportFileName &= 0
                    If ImgOpsTifSavePagesInMultiFrame(pageRegions, exportFilePath, exportFileName & ".TIF", _
                                            oInstr.ExportFormatResolutionX, _
                                            oInstr.ExportFormatResolutionY, _
                                            oInstr.ExportFormatCompressionType, _
                                            oInstr.ExportFormatCompressionTolerance, _
                                            oInstr.ExportPDFRenderize, _
                                            errMsg) = False Then
                        errMsg = Localizations.ckLocalizations.ThDocumentText1 & Me.DocumentName & vbCrLf & "Err: " & errMsg
                        Return False
                    End If

                    Dim InputPDFFile As String = exportFilePath & exportFileName & ".TIF"
                    Dim OutputPDFFile As String = exportFilePath & Left(exportFileName, Len(exportFileName) - 1)
                    Dim oInstrLanguage As String = oInstr.ExportPDFLayerLang
                    Dim mFileNotAsImage As String = ""
                    Dim mOutputLayoutDependent As String = ""
                    Dim iMaxAllowedPageTimeInMilissecs As Integer = 540 ' 270 pages per minute is fast

                    ' The OCR time budget grows with the page count at 540 ms per page, so 20
                    ' pages allow 10,800 ms.
                    Dim iMaxAllowedDocTimeInMilissecs As Integer = iMaxAllowedPageTimeInMilissecs * pageRegions.Count
                    Dim zFlgErrorOut As Boolean = False
                    Dim zOuputError As String = ""
                    Dim zTotalPdfStampExec As Long = 0

                    If ReadOcrToPdfTextLayer(InputPDFFile, OutputPDFFile, oInstrLanguage, mFileNotAsImage, mOutputLayoutDependent, _
                                       iMaxAllowedDocTimeInMilissecs, zFlgErrorOut, Nothing, zOuputError, zTotalPdfStampExec, errMsg) = False Then
                        Return False
                    End If

                Case "PDF", "PDFTextLayer", "PDFTextLayerSync"
                    ' Metadata entries come from page 1 field values named in ExportMetaDataList,
                    ' and empty values are skipped. A name listed twice makes Dictionary.Add
                    ' raise, which ends in the catch with False.
                    Dim metaDataList As New Dictionary(Of String, String)

                    If Not oInstr.ExportMetaDataList Is Nothing Then
                        For Each mdRequest As String In oInstr.ExportMetaDataList
                            If FieldGetValue(mdRequest, 1) <> "" Then
                                metaDataList.Add(mdRequest, FieldGetValue(mdRequest, 1))
                            End If
                        Next
                    End If

                    If oInstr.ExportFormat = "PDFTextLayer" Then
                        If PDFLayerGeneratePages(oInstructions, errMsg) = False Then
                            Return False
                        End If
                    ElseIf oInstr.ExportFormat = "PDF" Then
                        ' For plain PDF, a page PDF is generated for every page in the document,
                        ' not only the selected ones; the first failure stops the export.
                        For Each page As ThDocumentPage In Pages
                            If page.PDFPageGenerate(0, oInstr.ExportFormatResolutionX, _
                                                     oInstr.ExportFormatResolutionY, _
                                                     oInstr.ExportFormatCompressionType, _
                                                     oInstr.ExportFormatCompressionTolerance, _
                                                     oInstr.ExportPDFRenderize, _
                                                     errMsg) = False Then
                                Return False
                            End If
                        Next
                    Else
                        TrackLog("DRALANEX", "ckDoc.ExportPages", 1, 1, "Export Format unexpected: " & oInstr.ExportFormat)
                        Return False
                    End If


                    ' Only the filtered pages and the metadata are passed to the merge; a failure
                    ' is logged with the document class.
                    If A.CkLibPDFSharp.CreatePdfFromPages(metaDataList, pageRegions, exportFilePath, exportFileName & ".PDF", errMsg) = False Then
                        TrackLog("DRALANEX", "ckDoc.ExportPages", 1, 1, Localizations.ckLocalizations.ThDocumentText3 & "(" & Me.DocumentClass & ")")
                        Return False
                    End If
                Case Else
                    TrackLog("DRALANEX", "ckDoc.ExportPages", 1, 1, Localizations.ckLocalizations.ThDocumentText3 & "(" & Me.DocumentClass & ")")
                    Return False
            End Select
            Return True

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "CkDocument.ExportPages: " & Localizations.ckLocalizations.ThDocumentText4
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates text-layer PDFs for the visible pages and, unless the instructions allow publishing
    ''' anyway, checks that every selected page ended up with one of the known layered PDF outputs.
    ''' </summary>
    Public Function PDFLayerGeneratePages(ByVal oInstructions As ckWorksetConfig, ByRef errMsg As String) As Boolean

        Try
            Dim pageRegions As List(Of ThDocumentPage)
            pageRegions = PagesGetForward(oInstructions.ExportDeleteBlankPagesByBytePerPixel, 0, PagesCount())
            Dim pageVisibleRegions As New List(Of ThDocumentPage)

            For Each page As ThDocumentPage In pageRegions
                ' The selected pages are filtered again for visibility so only visible pages are
                ' handed to PdfLayerCreate.
                If page.PageisVisible(oInstructions.ExportDeleteBlankPagesByBytePerPixel) = True Then
                    pageVisibleRegions.Add(page)
                End If
            Next

            If ThGdip.PdfLayerCreate(pageVisibleRegions, oInstructions, 1, errMsg) = False Then
                Return False
            Else
                ' A page passes only if its PagePDFPath ends with _OCRSANDWICH.pdf,
                ' _OCRSTAMPED.pdf or LAYERED.pdf, matched case-sensitively by String.EndsWith. An
                ' empty path or any other ending fails the whole document.
                If Not oInstructions.ExportPDFLayerTimeoutPublishAnyway = True Then
                    For Each page As ThDocumentPage In pageRegions
                        If page.PagePDFPath = "" OrElse (Not page.PagePDFPath.EndsWith("_OCRSANDWICH.pdf") AndAlso Not page.PagePDFPath.EndsWith("_OCRSTAMPED.pdf") AndAlso Not page.PagePDFPath.EndsWith("LAYERED.pdf")) Then
                            errMsg = "PDF Layer of page " & PageGetNextOrder() & " could not be generated"
                            Return False
                        End If
                    Next
                End If
                Return True
            End If

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "CkDoc.AsyncPDFLayers: Doc: " & Me.DocumentOrder & " Err: " & Localizations.ckLocalizations.ThDocumentText4
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Groups visible, non-hidden pages so pages whose reorderCriteria template resolves to the
    ''' same value sit next to each other. The first page in each group keeps its place. The empty
    ''' criterion does nothing and returns True.
    ''' </summary>
    Public Function PagesReorder(Optional ByVal reorderCriteria As String = "", _
                                             Optional ByRef errMsg As String = "") As Boolean
        Dim oThPage As ThDocumentPage
        Dim prevPage As ThDocumentPage
        Dim flaggedPage As Integer
        Dim highestValue As String
        Dim currentValue As String

        Try
            If DocumentProtected = True Then
                errMsg = "Document protected cannot be changed"
                Return False
            End If

            If reorderCriteria = "" Then Return True

            ' Each pass scans from page 2. After any move the whole scan restarts, and a pass with
            ' no move reaches Exit Do.
            Do
                highestValue = ""

                flaggedPage = 0
                For i As Integer = 2 To PagesAllCount()
                    oThPage = PageGet(i)

                    If oThPage.PageisVisible = True AndAlso oThPage.PageHidden = False Then
                        prevPage = oThPage.PageGetPrevious
                        If Not prevPage Is Nothing Then
                            If highestValue = "" Then
                                ' The running value starts as the value of the page before the
                                ' first candidate page and follows the most recent group.
                                highestValue = FieldDecipherString(reorderCriteria, prevPage.PageOrder)
                            End If

                            currentValue = FieldDecipherString(reorderCriteria, i)
                            If Not currentValue = highestValue Then
                                ' When the value changes, a later page with the running value is
                                ' pulled up to this position. Values A, B, A move page 3 to
                                ' position 2, giving A, A, B. PageMove's result is not checked.
                                flaggedPage = i

                                For j As Integer = flaggedPage + 1 To PagesAllCount()
                                    oThPage = PageGet(j)

                                    If oThPage.PageisVisible = True AndAlso oThPage.PageHidden = False Then
                                        If highestValue = FieldDecipherString(reorderCriteria, j) Then
                                            PageMove(j, flaggedPage)
                                            ' Continue Do restarts the outer loop, so the scan
                                            ' begins again from page 2 on the new order.
                                            Continue Do
                                        End If
                                    End If
                                Next

                                highestValue = currentValue
                            End If
                        End If
                    End If
                Next

                Exit Do
            Loop

            Return True

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThDocument.PagesReorder: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sorts visible, non-hidden pages by the text value of reorderCriteria using a selection sort.
    ''' For each position from 1 upward, the page with the smallest value at or after it is moved
    ''' there with PageMove.
    ''' </summary>
    Public Function PagesReorderInt(Optional ByVal reorderCriteria As String = "", _
                                  Optional ByRef errMsg As String = "") As Boolean
        Dim pageReorderCurrentPageTarget As ThDocumentPage
        Dim pageToCheck As ThDocumentPage
        Dim lowestValue As String
        Dim currentValue As String
        Dim currentOrderedPage As Integer = 1

        Try
            If DocumentProtected = True Then
                errMsg = "Document protected cannot be changed"
                Return False
            End If

            If reorderCriteria = "" Then Return True

            Do
                lowestValue = ""
                pageReorderCurrentPageTarget = Nothing

                For i As Integer = currentOrderedPage To PagesAllCount()
                    pageToCheck = PageGet(i)

                    If pageToCheck.PageisVisible = True AndAlso pageToCheck.PageHidden = False Then
                        currentValue = FieldDecipherString(reorderCriteria, i)
                        ' Empty values become a run of Z characters, so they sort after ordinary
                        ' values.
                        If currentValue = "" Then currentValue = "ZZZZZZZZZZZZZZZ"

                        ' Option Compare Text makes this comparison case-insensitive and
                        ' text-based, so "10" sorts before "9". The strict "less than" keeps the
                        ' first of equal values, leaving ties in their existing order.
                        If currentValue < lowestValue OrElse lowestValue = "" Then
                            lowestValue = currentValue
                            pageReorderCurrentPageTarget = pageToCheck
                        End If
                    End If
                Next

                If Not pageReorderCurrentPageTarget Is Nothing AndAlso pageReorderCurrentPageTarget.PageOrder <> currentOrderedPage Then
                    ' With values C, A, B, the first pass moves A to 1 (A, C, B) and the second
                    ' moves B to 2 (A, B, C).
                    PageMove(pageReorderCurrentPageTarget.PageOrder, currentOrderedPage)
                End If

                ' The loop ends when the position passes the page count or the page there has no
                ' next page, so the last page is never the start of a pass.
                currentOrderedPage += 1

            Loop While currentOrderedPage <= PagesAllCount() AndAlso Not PageGet(currentOrderedPage).PageGetNext() Is Nothing

            Return True

        Catch ex As Exception
            TrackEx(ex)
            errMsg = "ThDocument.PagesReorderInt: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Re-encodes every page with the given resolution and compression. All pages share errMsg, so
    ''' a later page's message can replace an earlier one.
    ''' </summary>
    Public Sub PagesConvertImageWithEncoders(ByVal iResolutionx As Integer, ByVal iResolutiony As Integer, _
                                      ByVal sCompressionType As String, _
                                      ByRef errMsg As String)
        For i As Integer = 1 To Pages.Count
            PageGet(i).PageConvertImageWithEncoders(iResolutionx, iResolutiony, sCompressionType, errMsg)
        Next
    End Sub

    ''' <summary>
    ''' Deletes every page recognized with templateName, passing each deleted page's inherited field
    ''' values to the page that follows.
    ''' </summary>
    Public Sub PagesRemoveSeparators(ByVal templateName As String)
        Dim iPageRemove As Integer
        For Each page As ThDocumentPage In Pages
            If page.PageRecognizedTemplate <> "" AndAlso templateName = page.PageRecognizedTemplate Then
                iPageRemove = page.PageOrder
                PageDelete(iPageRemove, True)
                ' Deleting changes Pages, which For Each cannot survive, so the search restarts
                ' through recursion and the loop is left at once. The recursion depth equals the
                ' number of separator pages.
                PagesRemoveSeparators(templateName)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the recognition halt flags on the document and on every page so recognition can run
    ''' again; it always returns True.
    ''' </summary>
    Public Function RecoCleanState() As Boolean
        'flag clean the document for a new recognition

        RecoHalt = False
        RecoHaltMsg = ""

        For Each page As ThDocumentPage In Pages
            page.RecoHalt = False
            RecoHaltMsg = ""
        Next

        Return True
    End Function

#Region "User Interaction"
    ''' <summary>
    ''' Shows a message with an OK button and returns True whatever the user chose.
    ''' </summary>
    Public Function ShowMessage(ByVal message As String, ByVal messageTitle As String) As Boolean
        ShowMessage(message, , messageTitle)
        Return True
    End Function
    ''' <summary>
    ''' All message boxes go through UiShowMsg with "ckDoc" as the source, defaulting to an OK
    ''' button and a fixed title.
    ''' </summary>
    Private Function ShowMessage(ByVal msg As String, _
                                     Optional ByVal bttns As MessageBoxButtons = MessageBoxButtons.OK, _
                                     Optional ByVal title As String = "Dralanex Software", _
                                     Optional ByVal defaultButt As Integer = 0) As DialogResult
        Return Functions.ckConfig.UiShowMsg(Nothing, "ckDoc", msg, bttns, title, defaultButt)
    End Function
    ''' <summary>
    ''' Returns the name of the button pressed, such as "OK", or an empty string when running as a
    ''' service, where no box is shown.
    ''' </summary>
    Public Function ShowMessageResult(ByVal message As String, ByVal messageTitle As String) As String
        Try
            If Functions.ckConfig.runningAsService = False Then
                Return ShowMessage(message, , messageTitle).ToString
            Else
                Return ""
            End If

        Catch ex As Exception
            TrackLog("DRALANEX", "ckDoc", 1, 1, String.Format("ShowMsg: {0}", ex.Message))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Asks the user for text with InputBox and applies a default title when none is given. An
    ''' empty string comes back when running as a service, when the user cancels, or after an
    ''' exception.
    ''' </summary>
    Public Function InputMessage(ByVal message As String, ByVal messageTitle As String) As String
        Try
            If Functions.ckConfig.runningAsService = False Then
                If messageTitle = "" Then messageTitle = "Dralanex"
                Return InputBox(message, messageTitle)
            Else
                Return ""
            End If

        Catch ex As Exception
            TrackEx(ex)
            Return ""
        End Try
    End Function

#End Region

End Class
