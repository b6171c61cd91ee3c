Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Threading

' A batch of sample pages is recognized with the workset's recognition library (templates saved
' the way the editor saves them: ThImgRecognitionConfig.TemplateAddFromImage2 + AddFieldExtractionRules + ConfigSave
' into <Root>\ImageTemplates\<ws>\) and its fields are extracted (zonal OCR through tesseract, a barcode rule through
' the Softek reader, an extraction rule through Microsoft.Recognizers, field voting). Pages are added behind the
' licence check, as in BatchTests.
Public Class RecognitionBatchTests

    Private root As String

#Region "Sample pages, library and batch"
    Private Function Sample(name As String, draw As Action(Of Graphics)) As String
        Dim f = root & name & ".png"
        Using bmp As New Bitmap(1000, 1300, PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.TextRenderingHint = Text.TextRenderingHint.AntiAlias
                draw(g)
            End Using
            bmp.Save(f, ImageFormat.Png)
        End Using
        Return f
    End Function

    Private Shared Sub Write(g As Graphics, s As String, x As Integer, y As Integer)
        Using font As New Font(FontFamily.GenericSansSerif, 44, FontStyle.Regular, GraphicsUnit.Pixel)
            g.DrawString(s, font, Brushes.Black, x, y)
        End Using
    End Sub

    ''' <summary>Invoice layout: header band, number line, a Code128 barcode, a date line, a block at the lower right.</summary>
    Private Function InvoicePage(name As String) As String
        Return Sample(name, Sub(g)
                                g.FillRectangle(Brushes.Black, 40, 40, 920, 120)
                                Write(g, "INVOICE 4711", 60, 220)
                                Dim writer As New ZXing.BarcodeWriter With {.Format = ZXing.BarcodeFormat.CODE_128,
                                    .Options = New ZXing.Common.EncodingOptions With {.Width = 500, .Height = 140, .Margin = 20}}
                                Using code = writer.Write("DRV-12345")
                                    g.DrawImage(code, 60, 360)
                                End Using
                                Write(g, "Date: March 5, 2024", 60, 620)
                                g.FillRectangle(Brushes.DimGray, 600, 1000, 340, 240)
                            End Sub)
    End Function

    ''' <summary>Delivery note layout: a band down the left side and a wide block below.</summary>
    Private Function DeliveryPage(name As String) As String
        Return Sample(name, Sub(g)
                                g.FillRectangle(Brushes.Black, 40, 40, 140, 1220)
                                Write(g, "DELIVERY NOTE 88", 240, 200)
                                g.FillRectangle(Brushes.DimGray, 240, 800, 700, 300)
                            End Sub)
    End Function

    ''' <summary>A page like neither template.</summary>
    Private Function OtherPage(name As String) As String
        Return Sample(name, Sub(g) g.FillEllipse(Brushes.Black, 500, 500, 450, 700))
    End Function

    ''' <summary>
    ''' A config of the recognition library saved as the editor saves it: templates made from sample page images
    ''' (fingerprints), matching levels, one FIXVALUE DocType rule each, plus the given field rules.
    ''' </summary>
    Private Function SaveConfig(name As String, recognitionTime As String, templates As IEnumerable(Of String),
                                Optional rules As Action(Of ThImgRecognitionConfig) = Nothing) As ThImgRecognitionConfig
        Dim cfg As New ThImgRecognitionConfig With {.ConfigName = name, .ConfigXMLPath = root & "ImageTemplates/WSR/", .RecognitionTime = recognitionTime}
        Directory.CreateDirectory(cfg.ConfigXMLPath)
        For Each t In templates
            Dim tName = t, tmpl As ThImgRecognitionTemplate = Nothing, err = ""
            Dim image = If(t = "Invoice", InvoicePage("tmpl-" & t), DeliveryPage("tmpl-" & t))
            Assert.True(cfg.TemplateAddFromImage2(tName, False, image, "", Nothing, tmpl, err), err)
            tmpl.GlobalZonalMatchingLvl = 80
            tmpl.ColorDistributionToleranceLevel = 10
            Rule(cfg, t, "DocType", "FIXVALUE", fixValue:=t)
        Next
        If rules IsNot Nothing Then rules(cfg)
        Assert.True(cfg.ConfigSave())
        Assert.True(IO.File.Exists(cfg.ConfigXMLPath & name & ".xml"))
        Return cfg
    End Function

    Private Shared Sub Rule(cfg As ThImgRecognitionConfig, template As String, field As String, type As String,
                            Optional fixValue As String = "", Optional zone As String = "", Optional pageMode As String = "",
                            Optional cleanUp As List(Of String) = Nothing)
        cfg.AddFieldExtractionRules(template, field, type, fixValue, zone, New List(Of String), If(cleanUp, New List(Of String)), "",
                                    "eng", pageMode, "", "", False, 0, "", "", "", "", "", "")
    End Sub

    ''' <summary>Workset WSR (document-scope fields); the batch loads the library from ImageTemplates\WSR\ at startup.</summary>
    Private Function NewBatch(ParamArray fields As String()) As ThBatch
        Dim xml = String.Concat(fields.Select(Function(f) "<Field txt_FieldName=""" & f & """ cmb_FieldScope=""Document"" cmb_FieldType=""Text"" cmb_FieldAction=""None""" &
                                                          " cmb_FieldAccess=""Optional"" txt_FieldMask="""" txt_FieldMinSize=""0"" txt_FieldMaxSize=""0"" txt_FieldValueList="""" />"))
        IO.File.WriteAllText(root & "Batches/WSR.xml", "<WorkSet><WorkSetFields>" & xml & "</WorkSetFields></WorkSet>")
        Dim b As New ThBatch()
        Dim err = ""
        Assert.True(b.BatchStartup("WSR", "", "B1", err), err)
        Return b
    End Function

    ''' <summary>Each page file becomes a document of its own (the document's insert of page images, behind the licence check).</summary>
    Private Shared Sub AddDocuments(b As ThBatch, ParamArray files As String())
        For Each f In files
            Dim doc As ThDocument = Nothing, err = ""
            Assert.True(b.DocumentAdd(doc, err), err)
            Dim imgs As New List(Of Bitmap) From {New Bitmap(f)}
            Assert.True(doc.PagesInsertFromImages(imgs, 1, err, True), err)
            imgs(0).Dispose()
        Next
    End Sub

    Private Shared Function Recognize(b As ThBatch, stage As String) As Boolean
        Dim err = ""
        Dim ok = b.BatchDocumentsRecognizeAndExtractData(stage, New CancellationTokenSource(), err)
        Assert.True(ok, err)
        Return ok
    End Function
#End Region

    ''' <summary>
    ''' The desktop's Recognize (ObdeRo.BatchRecognize -> ThThumbs.BatchRecognizeAsync): the batch is queued in the
    ''' background releaser, recognized at stage OnBackground, made available again and saved.
    ''' </summary>
    <Fact>
    Public Sub Sample_pages_are_recognized_in_the_background_and_their_fields_extracted()
        If RanInProgramFolder("DraviVo.Tests.RecognitionBatchTests.Sample_pages_are_recognized_in_the_background_and_their_fields_extracted", "SoftekBarcodeNet.dll", "tesseract-ocr-5.50") Then Return
        root = NewRoot()
        ' OnBackground: the stage ThBatchReleaser recognizes a queued batch at
        SaveConfig("Forms", "OnBackground", {"Invoice", "Delivery"}, Sub(cfg)
            ' zonal OCR of the number line; the barcode read by the clean-up rule; the date by the extraction engine
            Rule(cfg, "Invoice", "Invoice", "ZONALOCR", zone:="Per,400,1538,6000,769", pageMode:="7")
            Rule(cfg, "Invoice", "Code", "ZONALOCR", pageMode:="Extract with rules", cleanUp:=New List(Of String) From {"BarcodeRead(SOFT,CODE128)"})
            Rule(cfg, "Invoice", "Date", "ZONALOCR", zone:="Per,400,4692,7000,769", pageMode:="7", cleanUp:=New List(Of String) From {"CaptureDate(en)"})
            ' the delivery note is told by its words (bags of words on the OCR text) instead of its fingerprint
            With cfg.TemplateGetByName("Delivery")
                .GlobalZonalMatchingLvl = 0
                .ColorDistributionToleranceLevel = 0
                .BagsOfWordsMatchingLvl = 100
                .BagsOfWordsMatchingExtractMode = "11-FullOCR"
                .BagsOfWordsMatchingBag1 = "DELIVERY" & vbLf & "NOTE"
                .BagsOfWordsMatchingBag1Value = 50
            End With
        End Sub)
        Dim b = NewBatch("DocType", "Invoice", "Code", "Date")
        AddDocuments(b, InvoicePage("scan1"), DeliveryPage("scan2"))

        If ThGdip.oUserCredential Is Nothing Then ThGdip.oUserCredential = New ThUserCredentials()   ' the session the desktop opens at start
        Dim thumbs As New ThThumbs With {.oThBatch = b}
        Dim err = ""
        Try
            Assert.True(thumbs.BatchRecognizeAsync(err), err)
            Assert.True(SpinWait.SpinUntil(Function() Not IO.File.Exists(b.WorkingPath & "AsyncProcessing.xml"), 240000), "recognition did not end: " & thumbs.oThBatchReleaser.CurrentStateMsg)
        Finally
            thumbs.oThBatchReleaser.BatchProcessHalt()
        End Try

        Dim saved As New ThBatch(b.WorkingPath)
        Assert.Equal("AVAILABLE", saved.BatchState)
        Dim invoice = saved.DocumentGet(1), delivery = saved.DocumentGet(2)
        Assert.Equal("Forms", invoice.PageGet(1).PageRecognizedConfig)
        Assert.Equal("Invoice", invoice.PageGet(1).PageRecognizedTemplate)
        Assert.Equal("Delivery", delivery.PageGet(1).PageRecognizedTemplate)
        Assert.Equal("Invoice", invoice.FieldGetValue("DocType", 1))
        Assert.Equal("INVOICE 4711", invoice.FieldGetValue("Invoice", 1))
        Assert.Equal("DRV-12345", invoice.FieldGetValue("Code", 1))
        Assert.Equal("2024-03-05", invoice.FieldGetValue("Date", 1))
        Assert.Equal("Delivery", delivery.FieldGetValue("DocType", 1))
        Assert.Equal("", delivery.FieldGetValue("Invoice", 1))
    End Sub

    ''' <summary>
    ''' The recognition library editor, opened as the workset panel opens it (ObdeRo.15.vb ConfigureDataExtractionDoubleClick),
    ''' offers the clean-up rules beside the program without a message; one picked from its list and inserted into a
    ''' field's rules (btnRuleInsert2), then saved, cleans that field when the template is recognized.
    ''' </summary>
    <Fact>
    Public Sub A_clean_up_rule_inserted_from_the_editors_list_cleans_the_field_on_recognition()
        If RanInProgramFolder("DraviVo.Tests.RecognitionBatchTests.A_clean_up_rule_inserted_from_the_editors_list_cleans_the_field_on_recognition", "DralanexCleanUpRules.es", "DralanexCleanUpRules.en", "tesseract-ocr-5.50") Then Return
        root = NewRoot()
        SaveConfig("Forms", "OnBackground", {"Invoice"}, Sub(cfg) Rule(cfg, "Invoice", "Invoice", "ZONALOCR", zone:="Per,400,1538,6000,769", pageMode:="7- Treat the image as a single text line."))
        Dim rules As List(Of String) = Nothing, problems As New List(Of String), messages As New List(Of String)
        Dim ui As New Thread(Sub()
                                 Dim f As frmImageRecongnition = Nothing
                                 Dim ctl = Function(name As String) f.GetType().GetProperty(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f)
                                 Dim steps As New Windows.Forms.Timer With {.Interval = 300}
                                 AddHandler steps.Tick, Sub()
                                                            For Each m In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                                                                messages.AddRange(m.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(m))))
                                                                m.DialogResult = Windows.Forms.DialogResult.Yes   ' the save's question: save the changes
                                                            Next
                                                            If f Is Nothing OrElse Not f.Visible OrElse rules IsNot Nothing Then Return
                                                            rules = New List(Of String)
                                                            f.BeginInvoke(New Action(Sub()   ' the user's steps, outside the timer that answers the questions
                                                                                         Try
                                                                                             ctl("cmbFieldList").SelectedItem = "Invoice"
                                                                                             rules.AddRange(CType(ctl("cmbFieldOCRCleanUpRule").Items, IEnumerable).Cast(Of String)())
                                                                                             ctl("cmbFieldOCRCleanUpRule").SelectedItem = "ConservarNumeros"
                                                                                             ctl("btnRuleInsert2").PerformClick()
                                                                                             ctl("btnConfigSave").PerformClick()
                                                                                         Catch ex As Exception
                                                                                             problems.Add(ex.ToString())
                                                                                         End Try
                                                                                         f.Close()
                                                                                     End Sub))
                                                        End Sub
                                 steps.Start()
                                 f = ThGdip.GetFormRecognition("WSR")
                                 f.ShowForm(root & "ImageTemplates/WSR/", New List(Of ThField) From {New ThField With {.FieldName = "Invoice", .FieldScope = "Document"}}, "Forms", "Invoice")
                                 steps.Stop()
                                 f.Dispose()
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(120000), "the editor did not close")
        Assert.Empty(problems)
        Assert.DoesNotContain("Localization rules file not available!", messages)
        Assert.Equal({"<--- Limpieza y transformación --->", "Capitalizar"}, rules.Take(2))
        Dim b = NewBatch("DocType", "Invoice")   ' the batch loads the library saved by the editor
        AddDocuments(b, InvoicePage("scan1"))
        Recognize(b, "OnBackground")
        Assert.Equal("4711", b.DocumentGet(1).FieldGetValue("Invoice", 1))   ' "INVOICE 4711" read by the zonal OCR, then ConservarNumeros
    End Sub

    ''' <summary>
    ''' A page that no template matches stays unrecognized with its fields empty; a config is applied only at its own
    ''' recognition stage.
    ''' </summary>
    <Fact>
    Public Sub Pages_no_template_matches_stay_unrecognized_and_configs_wait_for_their_stage()
        root = NewRoot()
        SaveConfig("Forms", "OnBackground", {"Invoice"})
        SaveConfig("Later", "OnPublish", {"Delivery"})
        Dim b = NewBatch("DocType")
        AddDocuments(b, OtherPage("scan1"), DeliveryPage("scan2"))

        Recognize(b, "OnBackground")
        For Each d In b.Documents
            Assert.True(d.PageGet(1).PageRecognizedAnalized)
            Assert.Equal("", d.PageGet(1).PageRecognizedTemplate)
            Assert.Equal("", d.FieldGetValue("DocType", 1))
        Next

        Recognize(b, "OnPublish")
        Assert.Equal("", b.DocumentGet(1).PageGet(1).PageRecognizedTemplate)
        Assert.Equal("Delivery", b.DocumentGet(2).PageGet(1).PageRecognizedTemplate)
        Assert.Equal("Delivery", b.DocumentGet(2).FieldGetValue("DocType", 1))
    End Sub

    ''' <summary>
    ''' A document's own pass (RecognizePages, as the envelope import runs it) recognizes each page from its own image at
    ''' the stage asked for; a page that fails, here under a halt a rule left on the document, fails it with its error.
    ''' </summary>
    <Fact>
    Public Sub A_documents_pages_are_recognized_at_the_stage_asked_for_and_a_failing_page_fails_the_pass()
        If RanInProgramFolder("DraviVo.Tests.RecognitionBatchTests.A_documents_pages_are_recognized_at_the_stage_asked_for_and_a_failing_page_fails_the_pass", "tesseract-ocr-5.50") Then Return
        root = NewRoot()
        SaveConfig("Later", "OnPublish", {"Invoice", "Delivery"}, Sub(cfg) Rule(cfg, "Delivery", "Note", "ZONALOCR", zone:="Per,2000,1385,7500,769", pageMode:="7"))
        Dim b = NewBatch("DocType", "Note")
        Dim doc As ThDocument = Nothing, err = ""
        Assert.True(b.DocumentAdd(doc, err), err)
        Dim imgs As New List(Of Bitmap) From {New Bitmap(InvoicePage("scan1")), New Bitmap(DeliveryPage("scan2"))}
        Assert.True(doc.PagesInsertFromImages(imgs, 1, err, True), err)
        imgs.ForEach(Sub(i) i.Dispose())

        Assert.True(doc.RecognizePages("OnPublish", err), err)
        Assert.Equal({"Invoice", "Delivery"}, doc.Pages.OrderBy(Function(p) p.PageOrder).Select(Function(p) p.PageRecognizedTemplate))
        Assert.Equal("DELIVERY NOTE 88", doc.FieldGetValue("Note", 2))
        doc.RecoHalt = True
        doc.RecoHaltMsg = "Total missing"
        Assert.False(doc.RecognizePages("OnPublish", err))
        Assert.Equal("Total missing", err)
    End Sub

    ''' <summary>
    ''' Field voting in a template's rules: three sources propose a Total (FieldsProposeFromJson), the vote
    ''' (FieldsResolveVotes, majority) sets the value two of them agree on, though the third is more confident.
    ''' </summary>
    <Fact>
    Public Sub Field_voting_in_the_template_rules_sets_the_value_the_sources_agree_on()
        root = NewRoot()
        SaveConfig("Forms", "OnBackground", {"Invoice"}, Sub(cfg) Rule(cfg, "Invoice", "Votes", "ZONALOCR", pageMode:="Extract with rules",
            cleanUp:=New List(Of String) From {
                "TextStreamSet({""Total"":""56.10""})", "FieldsProposeFromJson(OCR,60)",
                "TextStreamSet({""Total"":""56.70""})", "FieldsProposeFromJson(AI,90)",
                "TextStreamSet({""Total"":""56.10""})", "FieldsProposeFromJson(Barcode,60)",
                "FieldsResolveVotes(50,MajorityVote,true)"}))
        Dim b = NewBatch("DocType", "Total", "Votes")
        AddDocuments(b, InvoicePage("scan1"))

        Recognize(b, "OnBackground")
        Dim doc = b.DocumentGet(1)
        Assert.Equal("Invoice", doc.PageGet(1).PageRecognizedTemplate)
        Assert.Equal("56.10", doc.FieldGetValue("Total", 1))
        Assert.Contains("Accepted", doc.FieldGetValue("Votes", 1))
        Dim vote = doc.FieldVoteResults.Single()
        Assert.Equal(3, vote.TotalProposals)
        Assert.Equal({"OCR", "Barcode"}, vote.Contributors.ToArray())
    End Sub

    ''' <summary>The Vintasoft and Dynamsoft engines are loaded from the program folder by reflection: absent here, a read by them fails with the code's own message.</summary>
    <Theory>
    <InlineData("VINTA")>
    <InlineData("DYNA")>
    Public Sub A_barcode_engine_absent_from_the_program_folder_fails_the_read(engine As String)
        root = NewRoot()
        Dim b = NewBatch("DocType")
        AddDocuments(b, InvoicePage("scan1"))
        Dim result = "", err = ""
        Assert.False(b.DocumentGet(1).PageGet(1).ExtractDataFromBarcodes(engine, "", "", result, err))
        Assert.Equal("Dll not found", err)
    End Sub

    ''' <summary>Renaming a template and updating its image touch only its own files, not those of a template whose name it prefixes.</summary>
    <Fact>
    Public Sub Template_rename_and_image_update_keep_the_files_of_a_longer_named_template()
        root = NewRoot()
        Dim cfg = SaveConfig("Lib", "", {"Invoice", "Delivery"})
        Dim invoiceImage = cfg.TemplateGetByName("Invoice").TemplateImagePath
        Assert.True(IO.File.Exists(invoiceImage))
        Dim err = ""
        Assert.True(cfg.TemplateRename("Delivery", "Inv", err), err)
        Assert.True(cfg.TemplateUpdateImage("Inv", DeliveryPage("new-delivery"), "", err), err)
        Assert.True(IO.File.Exists(invoiceImage))
        Assert.True(IO.File.Exists(cfg.TemplateGetByName("Inv").TemplateImagePath))
    End Sub

    ''' <summary>TemplateAdd keeps the OCR level, page number and barcode matching it is given, also when it updates a template, and reports success.</summary>
    <Fact>
    Public Sub TemplateAdd_keeps_the_OCR_page_and_barcode_matching_and_reports_success()
        Dim cfg As New ThImgRecognitionConfig
        Assert.True(cfg.TemplateAdd("Invoice", "", "", "", globalZonalMatchingLvl:=80))
        Assert.True(cfg.TemplateAdd("Invoice", "", "", "", globalOCRMatchingLvl:=70, pageNumberMatching:=2,
                                    barcodeMatchingFieldName:="Code", barcodeMatchingFieldValues:="DRV-12345"))
        Dim t = cfg.TemplateList.Single()
        Assert.Equal(70D, t.GlobalOCRMatchingLvl)
        Assert.Equal(2, t.PageNumberMatching)
        Assert.Equal("Code", t.BarcodeMatchingFieldName)
        Assert.Equal("DRV-12345", t.BarcodeMatchingFieldValues)
    End Sub

    ''' <summary>
    ''' The clean-up rule AreaRelocateWithTemplate(folder,sample,page) with the template page saved as a .ckpage
    ''' (CkRecoPage.SavePage) in ImageTemplates: the zone drawn on the template follows the lines the page shares
    ''' with it (here 100 px lower) and reads the page's text there.
    ''' </summary>
    <Fact>
    Public Sub A_zone_relocated_with_a_saved_template_page_reads_the_moved_text()
        root = NewRoot()
        Dim hocr = Function(top As Integer) String.Concat({"INVOICE 4711", "TOTAL 99.50"}.Select(Function(line, i) _
            "<span class='ocr_line' title='bbox 100 " & (top + i * 300) & " 650 " & (top + i * 300 + 40) & "; baseline 0 0'>" &
            String.Concat(line.Split(" "c).Select(Function(w, j) "<span class='ocrx_word' title='bbox " & (100 + j * 300) & " " & (top + i * 300) & " " &
                                                               (350 + j * 300) & " " & (top + i * 300 + 40) & "; x_wconf 95'>" & w & "</span> ")) & "</span>"))
        Dim template As New CkRecoPage, err = ""
        Assert.True(template.LoadFromTextPer(hocr(200), 1000, 1000, err), err)
        Directory.CreateDirectory(root & "ImageTemplates/Forms")
        Assert.True(template.SavePage(root & "ImageTemplates/Forms/S1_1.ckpage", "", False, err), err)
        Dim text = ""
        Assert.True(ThOCRLib.StringCleanUp(text, hocr(300), "0,4900,10000,600", New List(Of String) From {"AreaRelocateWithTemplate(Forms,S1,1)"}, "",
                                           New ThDocumentPage With {.PageWidth = 1000, .PageHeight = 1000}, err), err)
        Assert.Equal("TOTAL 99.50", text.Trim())
    End Sub
End Class
