Imports System.Reflection
Imports System.Threading
Imports DraviVo
Imports Functions

''' <summary>
''' The recognition library editor (frmImageRecongnition), opened as the workset panel opens it
''' (ObdeRo.15.vb:468: GetFormRecognition + ShowForm on RootPath\ImageTemplates\workset\ with the page in view as test
''' page), and worked through its own buttons. Its name prompts get the given names in turn
''' (Nothing cancels one), its message boxes get Yes.
''' </summary>
Public Class RecognitionEditorTests
    ReadOnly output As ITestOutputHelper

    Public Sub New(output As ITestOutputHelper)
        Me.output = output
    End Sub

    Private Shared ReadOnly Fields As New List(Of ThField) From {New ThField With {.FieldName = "Total", .FieldScope = "Page"}}

    ''' <summary>A library folder of workset Test, with the OCR engine folder the configuration names (the program finds it beside the exe).</summary>
    Private Shared Function Library(name As String) As String
        Directory.CreateDirectory(Root() & "tesseract-ocr-5.50/tessdata/configs")
        ckConfig.oDralanexConfig.OCREngine = Root() & "tesseract-ocr-5.50/"
        Return Root() & "ImageTemplates\" & name & "\"
    End Function

    ''' <summary>The page in view (ObdeRo.15.vb:468 hands the editor the main window's page): white, with two black blocks.</summary>
    Private Shared Function TestPage() As ThDocumentPage
        Dim p = Root() & "reco-page.png"
        If Not File.Exists(p) Then
            Using b As New Bitmap(300, 200), g = Graphics.FromImage(b)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Black, 20, 20, 120, 30)
                g.FillRectangle(Brushes.Black, 160, 120, 100, 50)
                b.Save(p, Imaging.ImageFormat.Png)
            End Using
        End If
        Return New ThDocumentPage With {.PagePath = p}
    End Function

    ''' <summary>A control or tool strip item of the editor (its designer fields are Friend).</summary>
    Private Shared Function Ctl(f As Form, name As String) As Object
        Return f.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(f)
    End Function

    Private Shared Sub Click(f As Form, name As String)
        Dim item = Ctl(f, name)
        Assert.True(CBool(item.Enabled), name & " is disabled")
        item.PerformClick()
    End Sub

    ''' <summary>
    ''' Opens the editor on library folder, runs work once it is shown, closes it (its closing asks to save unsaved
    ''' changes: Yes). The messages shown go to the output; fails on an exception of the editor's handlers.
    ''' </summary>
    Private Sub Edit(folder As String, names As String(), work As Action(Of Form), Optional config As String = "", Optional template As String = "", Optional page As ThDocumentPage = Nothing)
        Dim answers As New Queue(Of String)(names), messages As New List(Of String), problems As New List(Of String)
        Dim onError As ThreadExceptionEventHandler = Sub(s, e) problems.Add(e.Exception.ToString())
        AddHandler Application.ThreadException, onError
        Dim t As New Thread(
            Sub()
                Dim f As frmImageRecongnition = Nothing
                Dim dialogs As New Windows.Forms.Timer With {.Interval = 50}, steps As New Windows.Forms.Timer With {.Interval = 300}
                AddHandler dialogs.Tick,
                    Sub()
                        For Each d As Form In Application.OpenForms.Cast(Of Form)().ToList()
                            If TypeOf d Is frmImageRecongnition OrElse Not d.Visible Then Continue For
                            Dim buttons = d.Controls.OfType(Of Button)().ToList()
                            If d.GetType().Name = "MessageBoxForm" Then
                                Dim texts = d.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(d)))
                                messages.Add(String.Join(" / ", texts.Where(Function(s) Not String.IsNullOrEmpty(s))))
                                d.DialogResult = If(buttons.Any(Function(b) b.Text.Replace("&", "") = "Yes"), DialogResult.Yes, DialogResult.OK)
                            ElseIf TypeOf d Is frmCoordinatesConfig Then   ' the zone: 30 further right (X 10 to 40), as relative (Per) coordinates
                                Ctl(d, "rbCordinateSizeRelative").Checked = True
                                Ctl(d, "nupCoordinateX").Value = 40   ' set, not added: a tick that comes again before the dialog closes moves it no further
                                Ctl(d, "btn_ConfigZoneBarcode").PerformClick()
                            ElseIf d.GetType().Name = "CkRuleEditorForm" Then   ' the rule editor: in its text view a second rule, then Guardar
                                Dim fields = d.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
                                fields.Single(Function(x) x.Name = "_btnRaw").GetValue(d).PerformClick()
                                fields.Single(Function(x) x.Name = "_rtRaw").GetValue(d).AppendText(vbLf & "Trim")
                                Dim all As Func(Of Control, IEnumerable(Of Control)) = Function(c) c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(all(x)))
                                all(d).OfType(Of Button)().Single(Function(x) x.Text = "Guardar").PerformClick()
                            ElseIf d.GetType().Name = "DialogForm" Then   ' the editor's open-file dialog (Mono's): the test page's image file
                                Dim part = Function(n As String) GetType(FileDialog).GetField(n, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Ctl(f, "OpenFileDialog1"))
                                part("fileNameComboBox").Text = TestPage().PagePath
                                part("openSaveButton").PerformClick()
                            ElseIf d.AcceptButton IsNot Nothing AndAlso d.Controls.OfType(Of TextBox)().Any() Then   ' ckConfig.UiShowPrompt
                                Dim name = If(answers.Count > 0, answers.Dequeue(), Nothing)
                                If name Is Nothing Then d.CancelButton.PerformClick() : Continue For
                                d.Controls.OfType(Of TextBox)().First().Text = name
                                d.AcceptButton.PerformClick()
                            Else
                                problems.Add("unexpected window: " & d.Text) : d.Close()
                            End If
                        Next
                    End Sub
                AddHandler steps.Tick,
                    Sub()
                        If f Is Nothing OrElse Not f.Visible Then Return
                        steps.Stop()
                        Try
                            work(f)
                            Dim shots = Environment.GetEnvironmentVariable("FORMS_TESTS_SHOTS")   ' a folder for screenshots, when set (as UiRun)
                            If shots <> "" Then Application.DoEvents() : Diagnostics.Process.Start("import", "-window root " & Path.Combine(shots, "frmImageRecongnition-editor.png")).WaitForExit()
                        Catch ex As Exception
                            problems.Add(ex.ToString())
                        End Try
                        f.Close()
                    End Sub
                dialogs.Start() : steps.Start()
                Try
                    f = ThImgOps.ThGdip.GetFormRecognition("Test")   ' its constructor may already show a message
                    f.ShowForm(folder, Fields, config, template, "", page)
                Catch ex As Exception
                    problems.Add(ex.ToString())
                End Try
                dialogs.Stop()
                f?.Dispose()
            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Dim ended = t.Join(120000)
        RemoveHandler Application.ThreadException, onError
        For Each m In messages : output.WriteLine("message: " & m) : Next
        Assert.True(ended AndAlso problems.Count = 0, If(ended, "", "the editor did not close" & vbLf) & String.Join(vbLf, problems))
    End Sub

    Private Shared Function Items(f As Form, combo As String) As List(Of String)
        Return CType(Ctl(f, combo).Items, IEnumerable).Cast(Of Object)().Select(Function(x) x.ToString()).ToList()
    End Function

    Private Shared Function Saved(folder As String, config As String) As ThImgRecognitionConfig
        Dim list As List(Of ThImgRecognitionConfig) = Nothing, err = ""
        Assert.True(ThImgOps.ThGdip.RecoLoadLibraryFromPath(folder, list, err), err)
        Return list.Single(Function(c) c.ConfigName = config)
    End Function

    ''' <summary>New configuration (its first template comes from the page in view), new template, save; reopened, both are there.</summary>
    <Fact>
    Public Sub NewConfigurationAndTemplateAreSavedAndReopened()
        Dim folder = Library("EditorNew")
        Edit(folder, {"Invoices", "First", "Second"},
             Sub(f)
                 Click(f, "btnConfigNew")
                 Click(f, "btnTemplateNew")
                 Assert.Equal({"First", "Second"}, Items(f, "cmbTemplatesList"))
                 Click(f, "btnConfigSave")
             End Sub, page:=TestPage())

        Dim found As List(Of String) = Nothing
        Edit(folder, {}, Sub(f) found = Items(f, "cmbTemplatesList"), "Invoices", "Second")
        Assert.Equal({"First", "Second"}, found)
        Assert.True(File.Exists(Saved(folder, "Invoices").TemplateList(1).TemplateImagePath))
    End Sub

    ''' <summary>A template made from an image file, then renamed: each step reports its success.</summary>
    <Fact>
    Public Sub TemplateFromFileAndRenameReportSuccess()
        Dim folder = Library("EditorFromFile")
        Dim created, renamed As Boolean
        Edit(folder, {"Forms", "A", "B", "C"},
             Sub(f)
                 Click(f, "btnConfigNew")
                 created = CType(f, frmImageRecongnition).TemplateCreateFromImage()   ' B, from the file picked
                 renamed = CType(f, frmImageRecongnition).TemplateRename()            ' B -> C
                 Assert.Equal({"A", "C"}, Items(f, "cmbTemplatesList"))
             End Sub, page:=TestPage())
        Assert.True(created)
        Assert.True(renamed)
    End Sub

    ''' <summary>Template clone, rename and delete; configuration clone, rename and delete.</summary>
    <Fact>
    Public Sub CloneRenameAndDelete()
        Dim folder = Library("EditorClone")
        Dim templates As List(Of String) = Nothing, configs As List(Of String) = Nothing
        Edit(folder, {"Forms", "A", "B", "C", Nothing, "Forms2", "Forms3"},
             Sub(f)
                 Click(f, "btnConfigNew")
                 Click(f, "btnTemplateClone")       ' A -> B
                 Click(f, "btnTemplateChangeName")  ' B -> C
                 Assert.Equal({"A", "C"}, Items(f, "cmbTemplatesList"))
                 Click(f, "btnTemplateDelete")      ' C; the new-template prompt that follows is cancelled
                 templates = Items(f, "cmbTemplatesList")
                 Click(f, "btnConfigSave")
                 Click(f, "btnConfigClone")         ' Forms -> Forms2
                 Click(f, "btnConfigRename")        ' Forms2 -> Forms3
                 configs = Items(f, "cmbConfigurationList")
                 Click(f, "btnConfigDelete")        ' Forms3
             End Sub, page:=TestPage())
        Assert.Equal({"A"}, templates)
        Assert.Equal({"Forms", "Forms3"}, configs.OrderBy(Function(c) c))
        Assert.Equal({"A"}, Saved(folder, "Forms").TemplateList.Select(Function(x) x.TemplateName))
        Assert.False(File.Exists(folder & "Forms2.xml") OrElse File.Exists(folder & "Forms3.xml"))
    End Sub

    ''' <summary>
    ''' A zone (typed, then moved in frmCoordinatesConfig) and clean-up rules (one inserted and edited, one added in the
    ''' rule editor) of a field reach the saved template; the configuration's recognition time and auto-template switch
    ''' change no field rule and are saved too.
    ''' </summary>
    <Fact>
    Public Sub ZoneAndFieldRuleReachTheSavedTemplate()
        Dim folder = Library("EditorZone")
        Dim startup = ckConfig.oDralanexConfig.GeneralStartupConfigs
        ckConfig.oDralanexConfig.GeneralStartupConfigs = "RecognitionShowZones|PreviewNewRuleInterface"   ' the zone dialog's button, the rule editor
        Try
            Edit(folder, {"Zones", "T"},
                 Sub(f)
                     Click(f, "btnConfigNew")
                     Ctl(f, "oTabTemplate").SelectedTab = Ctl(f, "TabPageExtraction")
                     Ctl(f, "cmbFieldList").SelectedItem = "Total"
                     Dim mode = Ctl(f, "cmbTesseractPageMode")
                     mode.SelectedIndex = Items(f, "cmbTesseractPageMode").FindIndex(Function(m) m.StartsWith("7-"))
                     Ctl(f, "txtFieldZonalOCR").Text = "Fix,10,20,100,30"
                     Click(f, "btnConfigOCRZoneAdv")
                     Ctl(f, "tabOCR").SelectedTab = Ctl(f, "tabOCRCleanUp")
                     Ctl(f, "cmbFieldOCRCleanUpRule").Text = "Trim"
                     Click(f, "btnRuleInsert2")
                     Ctl(f, "rtRuleDefinition").Text = "Replace(eur,)"
                     Click(f, "btnFieldOCRCleanUpEditAsText")   ' the rule editor CkRuleEditorForm
                     Ctl(f, "cmbRecognitionTime").SelectedItem = "OnBackground"   ' a configuration setting: the field's rules stay
                     Ctl(f, "chkAutogenarateTemplates").Checked = True
                     Click(f, "btnConfigSave")
                 End Sub, page:=TestPage())
        Finally
            ckConfig.oDralanexConfig.GeneralStartupConfigs = startup
        End Try
        Dim config = Saved(folder, "Zones")
        Assert.Equal("OnBackground", config.RecognitionTime)
        Assert.True(config.AutoGenarateTemplates)
        Dim rule = config.TemplateList.Single().FieldExtractionRules.Single(Function(r) r.FieldName = "Total")
        Assert.Equal("ZONALOCR", rule.FieldExtractionType)
        Assert.Equal("Per,40,20,100,30", rule.OCR_Zone)
        Assert.Equal(2, rule.OCR_FieldCleanUp.Count)
        Dim text = "12 eur", err = ""   ' the saved rules, as the extraction runs them
        Assert.True(ThOCRLib.StringCleanUp(text, "", "", rule.OCR_FieldCleanUp, "", New ThBatch(), err), err)
        Assert.Equal("12", text)
    End Sub

    ''' <summary>The alert-if-not-first-page switch of a configuration is saved as that option; the hidden-separator one stays off.</summary>
    <Fact>
    Public Sub AlertIfNotFirstPageIsSavedApartFromTheHiddenSeparator()
        Dim folder = Library("EditorAlert")
        Edit(folder, {"Alerts", "T"},
             Sub(f)
                 Click(f, "btnConfigNew")
                 Ctl(f, "chkAlertIfNotFirstPage").Checked = True
                 Click(f, "btnConfigSave")
             End Sub, page:=TestPage())
        Dim config = Saved(folder, "Alerts")
        Assert.True(config.AlertIfNotFirstPage)
        Assert.False(config.PageHiddenSeparator)
    End Sub

    ''' <summary>A configuration file that cannot be read, then a new configuration: it is made, loaded and gets its template.</summary>
    <Fact>
    Public Sub NewConfigurationAfterOneThatFailsToLoad()
        Dim folder = Library("EditorUnreadable")
        Directory.CreateDirectory(folder)
        File.WriteAllText(folder & "Broken.xml", "not a configuration")
        Dim templates As List(Of String) = Nothing
        Edit(folder, {"Invoices", "First"},
             Sub(f)
                 Ctl(f, "cmbConfigurationList").Text = "Broken"
                 Click(f, "btnConfigNew")
                 templates = Items(f, "cmbTemplatesList")
             End Sub, page:=TestPage())
        Assert.Equal({"First"}, templates)
    End Sub

    ''' <summary>A zone relative to other zones (Zon), as frmCoordinatesConfig saves it, opens there again with its zone names.</summary>
    <Fact>
    Public Sub ZoneRelativeToZonesReopensWithItsZones()
        Using d As New frmCoordinatesConfig
            Assert.True(d.Startup(New TextBox With {.Text = "Zon,10,20,300,40,Total,Date"}, TestPage(), Fields))
            Assert.Equal({"Total", "Date"}, {Ctl(d, "cmbZoneRelative1").Text, Ctl(d, "cmbZoneRelative2").Text})
        End Using
    End Sub
End Class
