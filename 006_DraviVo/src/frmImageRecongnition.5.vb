' Loads a test image into the recognition form and compares its zone fingerprint with the selected
' template's fingerprint. A file path goes through ImageLoadTestImageFromFilePath: the file is
' captured into a temporary batch that is never saved, and its first page is handed to
' ImageLoadTestImageFromCkPage. That method sets oTestPage, the test viewer and the navigation
' labels, and stores the fingerprint grid in oPictureBoxTestFinger.Tag.
' ImagesTemplateShowFingerPrints reads the template and test grids from the two finger boxes' Tag
' values, overlays one label per zone and can colour each zone by similarity; the labels live in
' FingerprintTxt until ImagesTemplateHideFingerPrints disposes them. Option Compare Text makes
' string "=" and Select Case comparisons case-insensitive.
Option Compare Text

Imports System.IO
Imports Dralanex.Kernel
Imports Dralanex.Kernel.Ocr
Imports Dralanex.Kernel.Netcode
Imports Dralanex.Kernel.Source
Imports DralanexOCR
Imports DralanexOCR.PrilaBex
Imports DraviVo.PrilaBex
Imports MelnoRo.Localizations
Imports MelnoRo
Imports DraviVo.ImageEnhancememt

Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the page file exists and every step succeeds; any exception is logged
    ''' and gives False. oTestPage is assigned before the image is read, so after a later failure it
    ''' still refers to ckPage.
    ''' </summary>
    Public Function ImageLoadTestImageFromCkPage(ByVal ckPage As ThDocumentPage) As Boolean
        Dim oFingerPrint As Object = Nothing
        Try
            Dim DocumentFileName As String = ckPage.PagePath
            If File.Exists(DocumentFileName) Then
                '**************
                'LOAD ORIGINAL DOCUMENT
                '**************
                oTestPage = ckPage
                ' The one bitmap read here feeds the fingerprint, the thumbnail, the page
                ' dimensions and the page's own FingerPrintGet.
                Dim oImg As Bitmap = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(DocumentFileName, "FromStream")
                ' The grid comes back through the ByRef last argument;
                ' ImagesTemplateShowFingerPrints later indexes it as a two-dimensional array of
                ' zone column by row.
                ThImgOps.ThGdip.ImgOpsGetImageFingerPrint(oImg, FingerDimensionX, FingerDimensionY, oFingerPrint)

                ' The previous thumbnail is disposed before it is replaced so its GDI+ resources
                ' are released when loading repeatedly.
                If oPictureBoxTestFinger.Image IsNot Nothing Then
                    oPictureBoxTestFinger.Image.Dispose()
                End If
                oPictureBoxTestFinger.Image = ThImgOps.ThGdip.ImgOpsGetThumbnailFromBitmap(False, oImg, FingerDimensionX, FingerDimensionY)
                ' The Tag keeps the fingerprint for the zone overlay so it need not be recomputed;
                ' ImagesTestImgResetTestImage sets it back to Nothing.
                oPictureBoxTestFinger.Tag = oFingerPrint

                oTestPage.PagePath = DocumentFileName
                Dim DocumentInfo As New System.IO.FileInfo(DocumentFileName)
                ' CInt throws an OverflowException for files over Integer.MaxValue bytes, and the
                ' Catch turns that into False.
                oTestPage.PageSize = CInt(DocumentInfo.Length)
                oTestPage.PageHeight = oImg.Height
                oTestPage.PageWidth = oImg.Width

                oTestPage.FingerPrintGet(oImg) '(nRows * nColumns Zones)


                'Initial load of Image to be rotated, enhanced and cropped
                oPictureBoxTestImageTh.ImageClose()
                ' ImageClose runs first so the viewer drops its previous page before the new page
                ' is assigned and fitted to the view.
                oPictureBoxTestImageTh.ThPage = oTestPage
                oPictureBoxTestImageTh.ImageFit()

                'Show images
                oPictureBoxTemplateImageTh.Visible = True

                ' These "1/1" defaults remain for a page with no parent document. For page 2 of a
                ' five-page document the label reads "2/5 Imgs".
                lblTestNavigatePages.Text = "1/1 Imgs"
                lblTestNavigateDocs.Text = "1/1 Docs"
                If oTestPage.DocumentParentGet IsNot Nothing Then
                    lblTestNavigatePages.Text = oTestPage.PageOrder & "/" & oTestPage.DocumentParentGet.Pages.Count & " Imgs"
                    If oTestPage.DocumentParentGet.BatchParentGet IsNot Nothing Then
                        lblTestNavigateDocs.Text = oTestPage.DocumentParentGet.DocumentOrder & "/" & oTestPage.DocumentParentGet.BatchParentGet.Documents.Count & " Docs"
                    End If
                End If

                ' The refresh now shows the compare and zoom buttons, because the finger thumbnail
                ' was just set.
                ImagesTestImgRefreshUI()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any exception is logged and returns False.
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "frmReco.LoadTestImageFromCkPage.Er", 3, 3, "LoadTestImageFromCkPage: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On failure errMsg is set directly, or it keeps the text from BatchStartup or AddFile when a
    ''' message box was shown instead.
    ''' </summary>
    Public Function ImageLoadTestImageFromFilePath(filePath As String, ByRef errMsg As String) As Boolean
        Try
            '*************
            'VALIDATIONS
            '*************
            If Not File.Exists(filePath) Then
                errMsg = "frmReco.LoadImageFromFile: File not found: " & filePath
                Return False
            End If

            'Create a temp batch for every instance of image recognition
            Dim oBatch As New ThBatch
            oBatch.bPreventSaving = True 'This batch wont' be saved
            ' Each call gets its own folder under Temp\ImageReco named after the batch, with a new
            ' GUID as the third argument.
            Dim StartupSuccess As Boolean = oBatch.BatchStartup(DefaultWorksetName, ckConfig.RootPathGet & "\Temp\ImageReco\" & oBatch.BatchName, Guid.NewGuid().ToString(), errMsg)
            If Not StartupSuccess Then
                ShowMsg("ImageRecogntion.Image_LoadTestImage: creation " & errMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                Return False
            End If
            ' The filter lists the accepted extensions, PDFs included; PDFs are rendered with the
            ' configured format string.
            Dim RisCFSS As New CaptureFileSystemSettings("")
            RisCFSS.sInputAcceptedFiles.Add(".JPG")
            RisCFSS.sInputAcceptedFiles.Add(".JPEG")
            RisCFSS.sInputAcceptedFiles.Add(".TIF")
            RisCFSS.sInputAcceptedFiles.Add(".BMP")
            RisCFSS.sInputAcceptedFiles.Add(".GIF")
            RisCFSS.sInputAcceptedFiles.Add(".PNG")
            RisCFSS.sInputAcceptedFiles.Add(".PDF")
            RisCFSS.sPDFRenderizationFormat = "SMART|PNG200"

            'verify if file was recognized successfully as a valid image or document file
            Dim AddFileSuccess = oBatch.AddFile(filePath, RisCFSS, errMsg)
            If Not AddFileSuccess Then
                ShowMsg("ImageRecogntion.Image_LoadTestImage: " & errMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                Return False
            End If

            ' OrElse short-circuits, so a missing document stops the check before PageGet is
            ' called. The captured page's file must also exist on disk.
            If oBatch.DocumentGet(1) Is Nothing OrElse oBatch.DocumentGet(1).PageGet(1) Is Nothing OrElse Not File.Exists(oBatch.DocumentGet(1).PageGet(1).PagePath) Then
                ShowMsg("ImageRecogntion.Image_LoadTestImage: first page could not be captured from file " & filePath, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                Return False
            End If

            ' Only the first page of the first document is shown, even when the file yields more
            ' pages.
            If Not Me.ImageLoadTestImageFromCkPage(oBatch.DocumentGet(1).PageGet(1)) Then
                errMsg = "frmReco.LoadImageFromFile: Image could not be loaded: " & filePath
                Return False
            End If
            Return True

        Catch ex As Exception
            errMsg = "frmReco.LoadImageFromFile: Err " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when batch startup fails (it is only logged) and when the page already has
    ''' a physical ID (a message only). ckDocumentPage is reassigned to whatever the new document's
    ''' PageGet(1) returns.
    ''' </summary>
    Public Function ImageCreateThBatchForPage(ByRef ckDocumentPage As ThDocumentPage, ByRef errMsg As String) As Boolean
        Try
            'Create new ThBatch, ThDocument & Page
            Dim oBatch As New ThBatch
            Dim oDocument As New ThDocument
            Dim oPages As New List(Of ThDocumentPage)
            ' With no default workset, the workset of the batch behind the page in the test viewer
            ' is taken instead. The method fails only if that parent chain is broken.
            If DefaultWorksetName = "" Then
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "frmReco.CreateThBatchForPage", 1, 1, "No default workset configured")
                If oPictureBoxTestImageTh Is Nothing OrElse oPictureBoxTestImageTh.ThPage Is Nothing OrElse oPictureBoxTestImageTh.ThPage.DocumentParentGet Is Nothing OrElse oPictureBoxTestImageTh.ThPage.DocumentParentGet.BatchParentGet Is Nothing Then
                    errMsg = "Virtual Batch for template could not be found"
                    ShowMsg(errMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
                    Return False
                End If

                'Temporary solution to avoid the second workset selection
                DefaultWorksetName = oPictureBoxTestImageTh.ThPage.DocumentParentGet.BatchParentGet.WorksetName

            End If

            'To avoid overlapping with projects named99, use guids
            oBatch.bPreventSaving = True
            ' A startup failure is logged, and the document and page are still created on this
            ' batch.
            If Not oBatch.BatchStartup(DefaultWorksetName, ckConfig.RootPathGet & "Temp" & "\TempConfig\", Guid.NewGuid().ToString(), errMsg) Then
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "frmReco.CreateThBatchForPage", 1, 1, "Batch startup failed: " & errMsg)
            End If

            oBatch.AddDocumentBlank(oDocument)
            oPages.Add(ckDocumentPage)
            ' Only a page without a physical ID gets one, derived by PathGetRoot from its path.
            If ckDocumentPage.PagePhysicalID = "" Then
                ' A path that already ends in _ORIGINAL.TIF (any case) is kept as it is, so it is
                ' not copied onto itself.
                If ckDocumentPage.PagePath.EndsWith("_ORIGINAL.TIF", StringComparison.OrdinalIgnoreCase) Then
                    ckDocumentPage.PagePhysicalID = ckDocumentPage.PathGetRoot(ckDocumentPage.PagePath)
                Else

                    ckDocumentPage.PagePhysicalID = ckDocumentPage.PathGetRoot(ckDocumentPage.PagePath)
                    ' For a physical ID P in folder D, the copy goes to D\P_ORIGINAL.TIF and
                    ' overwrites any existing file. The page is repointed only when the source
                    ' exists.
                    Dim NewPagePath As String = Path.Combine(Path.GetDirectoryName(ckDocumentPage.PagePath), ckDocumentPage.PagePhysicalID & "_ORIGINAL.TIF")
                    If File.Exists(ckDocumentPage.PagePath) Then
                        File.Copy(ckDocumentPage.PagePath, NewPagePath, True)
                        ckDocumentPage.PagePath = NewPagePath
                    End If
                End If
                ' The PDF gets the same treatment. The copy uses a lowercase .pdf extension, which
                ' the case-insensitive EndsWith check still recognises on a later call.
                If ckDocumentPage.PagePDFPath <> "" AndAlso Not ckDocumentPage.PagePDFPath.EndsWith("_ORIGINAL.PDF", StringComparison.OrdinalIgnoreCase) Then
                    Dim NewPagePDFPath As String = Path.Combine(Path.GetDirectoryName(ckDocumentPage.PagePDFPath), ckDocumentPage.PagePhysicalID & "_ORIGINAL.pdf")
                    If File.Exists(ckDocumentPage.PagePDFPath) Then
                        File.Copy(ckDocumentPage.PagePDFPath, NewPagePDFPath, True)
                        ckDocumentPage.PagePDFPath = NewPagePDFPath
                    End If
                End If
            Else
                ' The page is still added below with its existing paths and ID.
                errMsg = "Page for Virtual Batch with exisiting PhysicalID"
                ShowMsg(errMsg, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            End If

            ' The single page is inserted at position 1, which PageGet(1) reads back on the next
            ' line.
            oDocument.PagesAdd(oPages, 1, errMsg)
            ckDocumentPage = oDocument.PageGet(1)
            ' Dimensions, fingerprint and size are computed from the page's current path, which
            ' may now be the _ORIGINAL copy.
            ckDocumentPage.ImageDimensionsGet(Nothing)
            ckDocumentPage.FingerPrintGet()
            If File.Exists(ckDocumentPage.PagePath) Then
                ckDocumentPage.PageSize = CInt(New System.IO.FileInfo(ckDocumentPage.PagePath).Length)
            End If

            Return True
        Catch ex As Exception
            errMsg = "CreateThBatchForPage: " & ex.Message
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "frmReco.CreateThBatchForPage.Er", 3, 3, errMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This one font is shared by every zone label and is disposed only when the form is disposed.
    ''' </summary>
    Private ReadOnly FingerprintLabelFont As New Font("Arial", 6)

    Private Sub frmImageRecongnition_DisposeFingerprintLabelFont(sender As Object, e As EventArgs) Handles MyBase.Disposed
        FingerprintLabelFont.Dispose()
    End Sub

    ''' <summary>
    ''' Toggles the template viewer; ImagesTestImgShowOriginal and OcrSetZone use it to switch
    ''' views.
    ''' </summary>
    Public Sub ImagesTemplateShowOriginal()
        If oPictureBoxTemplateImageTh.Visible Then
            oPictureBoxTemplateImageTh.Visible = False
        Else
            oPictureBoxTemplateImageTh.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Does nothing unless the template finger box has an image. The Tag values are Objects used
    ''' late-bound, so GetUpperBound and indexing are resolved at run time.
    ''' </summary>
    Public Sub ImagesTemplateShowFingerPrints(showAnalysis As Boolean)
        Try
            If oPictureBoxTemplateFinger.Image IsNot Nothing Then
                If oPictureBoxTemplateImageTh.Visible Then
                    oPictureBoxTemplateImageTh.Visible = False
                End If
                If oPictureBoxTestImageTh.Visible Then
                    oPictureBoxTestImageTh.Visible = False
                End If

                ' Labels from an earlier call are disposed first so the overlays do not pile up.
                ImagesTemplateHideFingerPrints()

                Dim TemplateFingerPrint = oPictureBoxTemplateFinger.Tag
                Dim TestFingerPrint = oPictureBoxTestFinger.Tag

                ' Assigning the result of "/" to an Integer rounds to the nearest even number at a
                ' tie. A 305-pixel box with 10 columns gives 30.5, stored as 30.
                Dim zoneWidth As Integer = oPictureBoxTemplateFinger.Width / (TemplateFingerPrint.GetUpperBound(0) + 1)
                Dim zoneHeight As Integer = oPictureBoxTemplateFinger.Height / (TemplateFingerPrint.GetUpperBound(1) + 1)

                ' i runs across columns (Left) and j down rows (Top). The template's bounds set
                ' the loop, so the test grid must be at least as large.
                For i = 0 To TemplateFingerPrint.GetUpperBound(0)
                    For j = 0 To TemplateFingerPrint.GetUpperBound(1)
                        FingerprintTxt.Add(New Windows.Forms.Label())
                        ' The label is added to the form and then reparented to the finger box, so
                        ' Left and Top are measured from the box's corner.
                        Controls.Add(FingerprintTxt(FingerprintTxt.Count - 1))

                        'String text in left upper corner to identify zone 
                        FingerprintTxt(FingerprintTxt.Count - 1).Parent = oPictureBoxTemplateFinger
                        FingerprintTxt(FingerprintTxt.Count - 1).BackColor = Color.Transparent
                        FingerprintTxt(FingerprintTxt.Count - 1).BorderStyle = BorderStyle.FixedSingle
                        FingerprintTxt(FingerprintTxt.Count - 1).Width = zoneWidth
                        FingerprintTxt(FingerprintTxt.Count - 1).Height = zoneHeight
                        FingerprintTxt(FingerprintTxt.Count - 1).Left = zoneWidth * i
                        FingerprintTxt(FingerprintTxt.Count - 1).Top = zoneHeight * j

                        FingerprintTxt(FingerprintTxt.Count - 1).Text = TemplateFingerPrint(i, j)
                        FingerprintTxt(FingerprintTxt.Count - 1).Font = FingerprintLabelFont
                        FingerprintTxt(FingerprintTxt.Count - 1).BringToFront()

                        ' A zone whose ImgFingerprintZones value is 0 gets a pink background. The
                        ' "i,j" Tag lets the click handlers find the zone.
                        If ImgFingerprintZones(i, j) = 0 Then
                            FingerprintTxt(FingerprintTxt.Count - 1).BackColor = Color.LightPink
                        End If
                        FingerprintTxt(FingerprintTxt.Count - 1).Tag = i & "," & j

                        AddHandler FingerprintTxt(FingerprintTxt.Count - 1).MouseUp, AddressOf ThImageZone_MouseClick
                        AddHandler FingerprintTxt(FingerprintTxt.Count - 1).DoubleClick, AddressOf ThImageZone_DoubleClick

                        ' When a test fingerprint exists, each template label is followed by its
                        ' test label, which is why Count-1 is the test label and Count-2 the
                        ' template label below.
                        If TestFingerPrint IsNot Nothing Then
                            FingerprintTxt.Add(New Windows.Forms.Label())
                            Controls.Add(FingerprintTxt(FingerprintTxt.Count - 1))

                            'String text in left upper corner to identify zone 
                            FingerprintTxt(FingerprintTxt.Count - 1).Parent = oPictureBoxTestFinger
                            FingerprintTxt(FingerprintTxt.Count - 1).BackColor = Color.Transparent
                            FingerprintTxt(FingerprintTxt.Count - 1).BorderStyle = BorderStyle.FixedSingle
                            FingerprintTxt(FingerprintTxt.Count - 1).Width = zoneWidth
                            FingerprintTxt(FingerprintTxt.Count - 1).Height = zoneHeight
                            FingerprintTxt(FingerprintTxt.Count - 1).Left = zoneWidth * i
                            FingerprintTxt(FingerprintTxt.Count - 1).Top = zoneHeight * j

                            FingerprintTxt(FingerprintTxt.Count - 1).Text = TestFingerPrint(i, j)
                            FingerprintTxt(FingerprintTxt.Count - 1).Font = FingerprintLabelFont
                            FingerprintTxt(FingerprintTxt.Count - 1).BringToFront()
                        End If

                        If showAnalysis AndAlso TestFingerPrint IsNot Nothing Then
                            ' Similarity is 1 - |template - test| / template, with a divisor of 1
                            ' when the template value is 0. A template of 200 and a test of 150
                            ' give 0.75, or 75 %. A test of 250 against a template of 100 gives
                            ' -0.5, or -50 %.
                            Dim diffZone As Decimal = 1 - Math.Abs(TemplateFingerPrint(i, j) - TestFingerPrint(i, j)) / IIf(TemplateFingerPrint(i, j) = 0, 1, TemplateFingerPrint(i, j))
                            'color text by the matching levels configured
                            Dim colorDiffZone As Color
                            ' The thresholds are percentages. With levels of 80 and 60, the 0.75
                            ' above is neither above 0.80 nor at or below 0.60, so it turns
                            ' orange.
                            If diffZone > n_1stZonalMatchingLvl.Value / 100 Then
                                colorDiffZone = Color.LawnGreen
                            ElseIf diffZone > n_2ndZonalMatchingLvl.Value / 100 Then
                                colorDiffZone = Color.Orange
                            Else
                                colorDiffZone = Color.Red
                            End If
                            '*******
                            'Paint the percentage matching of the zone in green|organge|red color
                            FingerprintTxt(FingerprintTxt.Count - 1).ForeColor = colorDiffZone
                            ' The template label's own value is overwritten with the same
                            ' percentage, so both boxes show the match level.
                            FingerprintTxt(FingerprintTxt.Count - 2).ForeColor = colorDiffZone
                            FingerprintTxt(FingerprintTxt.Count - 1).Text = Convert.ToInt32(diffZone * 100) & " %"
                            FingerprintTxt(FingerprintTxt.Count - 2).Text = Convert.ToInt32(diffZone * 100) & " %"
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ShowMsg(ex.Message, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
        End Try
    End Sub
    ''' <summary>
    ''' textOutput is filled by RecognizePageWithTemplate and shown whether the match succeeds,
    ''' fails or throws. The Exit Sub on a Nothing page is inside the Try, so ProcessingEnd still
    ''' runs.
    ''' </summary>
    Public Sub ImagesTemplateShowComparisonResults(ckPage As ThDocumentPage)
        Dim textOutput As String = ""
        Try
            If ckPage Is Nothing Then Exit Sub

            ProcessingShow(Me, ckLocalizations.ThBatchManager_StateRecognizing, ckLocalizations.ThBatchManager_StateRecognizing, 0, 0)
            'Render originalPage Page with a TemplateImageRecognition calling RecognizePageWitTemplate

            If ckPage.RecognizePageWithTemplate(TemplateGetSelected, textOutput, Nothing, "") Then
                ShowMsg(ckLocalizations.ImageRecognitionMatched & vbCrLf & vbCrLf & textOutput, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            Else
                ShowMsg(ckLocalizations.ImageRecognitionNoMatched & vbCrLf & vbCrLf & textOutput, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
            End If
        Catch ex As Exception
            ShowMsg(textOutput & vbLf & ckLocalizations.errorCatched & ex.Message, MsgBoxStyle.OkCancel, "Dralanex Software", 0)
        Finally
            ProcessingEnd(Me)
        End Try
    End Sub
    ''' <summary>
    ''' Each label is disposed, which also removes it from its parent, before the list is cleared.
    ''' If an exception occurs, False is returned and the list is left uncleared.
    ''' </summary>
    Public Function ImagesTemplateHideFingerPrints() As Boolean
        Try
            For i As Integer = 0 To FingerprintTxt.Count - 1
                FingerprintTxt(i).Dispose()
            Next
            FingerprintTxt.Clear()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Acts only while a test page with an existing file is loaded. Showing the test viewer also
    ''' sizes the template viewer to the template finger box's position and size.
    ''' </summary>
    Public Sub ImagesTestImgShowOriginal()
        If oTestPage IsNot Nothing AndAlso File.Exists(oTestPage.PagePath) Then
            If oPictureBoxTestImageTh.Visible Then
                oPictureBoxTestImageTh.Visible = False
            Else
                oPictureBoxTemplateImageTh.Left = oPictureBoxTemplateFinger.Left
                oPictureBoxTemplateImageTh.Width = oPictureBoxTemplateFinger.Width
                oPictureBoxTemplateImageTh.Height = oPictureBoxTemplateFinger.Height
                oPictureBoxTestImageTh.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the test page, thumbnail and fingerprint, and the refresh then hides the buttons that
    ''' need them.
    ''' </summary>
    Public Sub ImagesTestImgResetTestImage()
        oTestPage = Nothing
        If oPictureBoxTestFinger.Image IsNot Nothing Then
            oPictureBoxTestFinger.Image.Dispose()
        End If
        oPictureBoxTestFinger.Image = Nothing
        oPictureBoxTestFinger.Tag = Nothing
        ImagesTestImgRefreshUI()
    End Sub
    ''' <summary>
    ''' The compare and zoom controls are shown only when a test thumbnail exists.
    ''' </summary>
    Public Sub ImagesTestImgRefreshUI()
        Dim viewsAvailable As Boolean = True
        If oPictureBoxTestFinger.Image Is Nothing Then viewsAvailable = False
        btnTestImageCompare.Visible = viewsAvailable
        btnTestImageCompareDatabase.Visible = viewsAvailable
        spTestImageSeparator1.Visible = viewsAvailable
        btnTestImageZoomBestFit.Visible = viewsAvailable
        btnTestImageZoomIn.Visible = viewsAvailable
        btnTestImageZoomOut.Visible = viewsAvailable
    End Sub
    ''' <summary>
    ''' destinationField is used late-bound through its Name and Text. Its Text is the zone string
    ''' painted on the viewer.
    ''' </summary>
    Public Sub OcrSetZone(ByVal destinationField As Object, targetViewer As ThPageViewer)
        Dim ocrEnhanceImageList As New List(Of String)
        Dim ocrCleanUpList As New List(Of String)

        ' When the target viewer is hidden, the template viewer's visibility is toggled.
        If Not targetViewer.Visible Then ImagesTemplateShowOriginal() 'Show image viewer

        Dim ZoneColor As Color
        ' Only the two OCR and OMR field names get a colour. Any other name leaves ZoneColor
        ' empty.
        Select Case destinationField.Name
            Case "txtFieldZonalOCR"
                ZoneColor = Color.FromArgb(40, 251, 23, 255)  'Purple
            Case "txtConfigOMRFieldZonal"
                ZoneColor = Color.FromArgb(67, 127, 23, 23)  'Brown
            Case "txtFieldZoomImage"
                ZoneColor = Nothing

            Case Else
                ZoneColor = Nothing
        End Select
        targetViewer.SelectionSetFromString(destinationField.Text, ZoneColor) 'Paint selection in images Viewer and store the configuration
        ' The zone is always read from txtFieldZonalOCR, whichever field is the destination.
        Dim zoneSelected = Me.txtFieldZonalOCR.Text
        ' Enhancement steps are collected from item Text, and clean-up steps from item Tag.
        If Me.lvOCREnhanceImageList.Items.Count > 0 Then
            For i As Integer = 0 To Me.lvOCREnhanceImageList.Items.Count - 1
                ocrEnhanceImageList.Add(Me.lvOCREnhanceImageList.Items(i).Text)
            Next
        End If

        If Me.lvFieldOCRCleanUp.Items.Count > 0 Then
            For i As Integer = 0 To Me.lvFieldOCRCleanUp.Items.Count - 1
                ocrCleanUpList.Add(CStr(Me.lvFieldOCRCleanUp.Items(i).Tag))
            Next
        End If

        Dim lang As String = Me.cmbTesseractLanguage.Text
        Dim pageMode As String = Me.cmbTesseractPageMode.Text
        Dim configs As String = Me.OcrGetTesseractSelectedConfigs

        'ocr Command to be executed for coords
        targetViewer.SelectionStartUserSelection("COORDINATES_TO_FIELD", zoneSelected, pageMode, configs, ocrEnhanceImageList, ocrCleanUpList, destinationField)

    End Sub
End Class
