''' <summary>
''' frmConfigApp (btnConfigApp) with the OCR engine folder the build ships beside the program (out/bin/tesseract-ocr-5.50:
''' tesseract.exe and tessdata, as ThOCRLib.TesseractGetNewstEngine finds it there on a plain install). Without an engine
''' folder ThOCRLib.TesseractPath throws and the dialog leaves Apply disabled. (In this process the folder beside the
''' program is the test runner's, so the configuration names the shipped folder.)
''' </summary>
Public Class ConfigAppTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test sends Desk.Log to its own output.
    ''' </summary>
    Public Sub New(output As Xunit.Abstractions.ITestOutputHelper)
        Desk.Log = Sub(m) output.WriteLine("message: " & m)   ' (the output of an ended test refuses writes: the dialogs would go unanswered)
    End Sub

    <Fact>
    Public Sub Apply_saves_with_the_shipped_OCR_engine_folder()
        ' The engine folder is two levels above the runner's folder, under bin. The trailing "/"
        ' is part of the value that the first test expects to find saved after <OCREngine>.
        Dim engine = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin", "tesseract-ocr-5.50")) & "/"
        Desk.Run(Sub(d)
                     Dim applyEnabled = False, dictionaries As String() = Nothing
                     ' Other forms are refused. For the configuration dialog, the work is queued
                     ' on its UI thread with BeginInvoke, so this handler returns True first and
                     ' the work runs once the dialog is processing messages.
                     d.OnDialog = Function(f)
                                      If f.GetType().Name <> "frmConfigApp" Then Return False
                                      f.BeginInvoke(New Action(Sub()
                                                                   Dim apply = Desk.AllControls(f).OfType(Of Button).First(Function(b) b.Name = "btnApply")
                                                                   applyEnabled = apply.Enabled
                                                                   dictionaries = Desk.AllControls(f).OfType(Of ComboBox).First(Function(c) c.Name = "cmbOCRLibrary").Items.Cast(Of Object).Select(Function(x) CStr(x)).ToArray()
                                                                   ' When Apply is disabled, the dialog is closed
                                                                   ' instead so that the modal call still ends and the
                                                                   ' asserts can report the disabled state.
                                                                   If apply.Enabled Then apply.PerformClick() Else f.Close()
                                                               End Sub))
                                      Return True
                                  End Function
                     ' The asserts read values captured inside the dialog, so they depend on the
                     ' dialog having run and closed before Click returns.
                     d.Click("btnConfigApp")
                     Assert.True(applyEnabled)
                     Assert.Contains("eng", dictionaries)                  ' the engine's language data, through the tessdata link
                     ' Apply must write the configured engine path into the configuration file in
                     ' the root.
                     Assert.Contains("<OCREngine>" & engine, File.ReadAllText(d.Root & "Dralanex.cfg"))
                 End Sub, Sub(d) ckConfig.oDralanexConfig.OCREngine = engine)
    End Sub

    <Fact>
    Public Sub Synced_file_list_checks_only_the_template_folder_that_holds_the_file()
        Dim engine = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin", "tesseract-ocr-5.50")) & "/"
        Desk.Run(Sub(d)
                     Dim checkedNodes As String() = Nothing
                     d.OnDialog = Function(f)
                                      If f.GetType().Name <> "frmConfigApp" Then Return False
                                      f.BeginInvoke(New Action(Sub()
                                                                   ' ConfigTreeCheck is called late-bound through CObj
                                                                   ' because the form is only known as a Form here. The
                                                                   ' file sits in the AB template folder.
                                                                   CObj(f).ConfigTreeCheck(New List(Of String) From {Path.Combine(d.Root, "ImageTemplates", "AB", "x.xml")})
                                                                   Dim tree = Desk.AllControls(f).OfType(Of TreeView).First(Function(t) t.Name = "tvConfigEngineThubanComponents")
                                                                   ' Only second-level nodes are gathered: each
                                                                   ' top-level node's children, as the names of the
                                                                   ' checked ones.
                                                                   checkedNodes = tree.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).Where(Function(n) n.Checked).Select(Function(n) n.Text).ToArray()
                                                                   f.Close()
                                                               End Sub))
                                      Return True
                                  End Function
                     d.Click("btnConfigApp")
                     ' Folder A is a prefix of AB, so any prefix match would also check A. Only
                     ' {"AB"} passes.
                     Assert.Equal({"AB"}, checkedNodes)
                 End Sub, Sub(d)
                              ckConfig.oDralanexConfig.OCREngine = engine
                              Directory.CreateDirectory(d.Root & "ImageTemplates/A")
                              Directory.CreateDirectory(d.Root & "ImageTemplates/AB")
                          End Sub)
    End Sub

    <Fact>
    Public Sub Apply_keeps_the_root_folder_and_the_main_window_its_worksets()
        Dim engine = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin", "tesseract-ocr-5.50")) & "/"
        Desk.Run(Sub(d)
                     d.OnDialog = Function(f)
                                      If f.GetType().Name <> "frmConfigApp" Then Return False
                                      f.BeginInvoke(New Action(Sub() Desk.AllControls(f).OfType(Of Button).First(Function(b) b.Name = "btnApply").PerformClick()))
                                      Return True
                                  End Function
                     d.Click("btnConfigApp")
                     ' Apply must keep the working root the test started from.
                     Assert.Contains("<GeneralWorkingPath>" & d.Root & "</GeneralWorkingPath>", File.ReadAllText(d.Root & "Dralanex.cfg"))
                     ' After the dialog closes, the main window must be enabled again.
                     Assert.True(d.Main.Enabled)
                     ' The workset and the batch created in setup must still be selected after
                     ' Apply.
                     Assert.Equal("WS1", d.Member("cmbWorkSet").Text)
                     Assert.Equal("B1", d.Member("cmbBatches").Text)
                 End Sub, Sub(d)
                              ckConfig.oDralanexConfig.OCREngine = engine
                              d.Batch("B1", "111-AA")
                          End Sub)
    End Sub

    <Fact>
    Public Sub Logo_reset_clicked_twice_keeps_the_main_window_statistics_image()
        Desk.Run(Sub(d)
                     InConfigDialog(d, Sub(f)
                                           Dim reset = Desk.AllControls(f).OfType(Of Button).First(Function(b) b.Name = "cmbVisualCustomizationLogoClear")
                                           ' OnClick is protected, so it is called through
                                           ' reflection. This raises Click directly, even where
                                           ' PerformClick would do nothing because the button
                                           ' cannot be selected.
                                           Dim onClick = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                           onClick.Invoke(reset, {EventArgs.Empty})
                                           ' The second click is the case under test: the reset
                                           ' must run again without leaving the statistics image
                                           ' disposed.
                                           onClick.Invoke(reset, {EventArgs.Empty})
                                       End Sub)
                     Assert.True(d.Main.oThStats.BackgroundImage.Width > 0)   ' a disposed image throws here
                 End Sub, Sub(d)
                              ckConfig.oDralanexConfig.GeneralStartupConfigs = "|TabVisualCustomization|"
                              ckConfig.oDralanexConfig.VisualCustomizationTemplate = "T1"   ' no file: the logo preview shows the statistics image
                          End Sub)
    End Sub

    <Fact>
    Public Sub Unchecking_a_domain_group_keeps_the_other_checked_groups()
        Desk.Run(Sub(d)
                     Dim groups As String = Nothing
                     InConfigDialog(d, Sub(f)
                                           Dim list = Desk.AllControls(f).OfType(Of CheckedListBox).First(Function(c) c.Name = "clbAuthenticateDomainUserGroups")
                                           list.Items.Clear()
                                           ' The list is refilled by hand so the test does not
                                           ' depend on a domain lookup.
                                           list.Items.AddRange({"Scanners", "Clerks", "Auditors"})   ' as the domain refresh lists them
                                           list.SetItemChecked(0, True)
                                           list.SetItemChecked(1, True)
                                           ' Trace: checking Scanners and then Clerks, then
                                           ' unchecking Scanners, must leave only Clerks. Auditors
                                           ' was never checked, and the text box uses pipes at
                                           ' both ends.
                                           list.SetItemChecked(0, False)
                                           groups = Desk.AllControls(f).OfType(Of TextBox).First(Function(t) t.Name = "txtAuthenticateDomainUserGroups").Text
                                       End Sub)
                     Assert.Equal("|Clerks|", groups)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Internal_user_edit_with_a_refused_password_keeps_the_row_name_and_admin_flag()
        Desk.Run(Sub(d)
                     Dim row As String() = Nothing
                     InConfigDialog(d, Sub(f)
                                           Dim all = Desk.AllControls(f).ToList()
                                           Dim onClick = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                           Dim add = all.OfType(Of Button).First(Function(b) b.Name = "btnAuthenticateInternalUserAdd")
                                           all.First(Function(c) c.Name = "txtAuthenticateInternalUserID").Text = "ana"
                                           all.First(Function(c) c.Name = "txtAuthenticateInternalUserName").Text = "Ana Perez"
                                           all.First(Function(c) c.Name = "txtAuthenticateInternalUserPassword").Text = "a-good-password"
                                           all.OfType(Of CheckBox).First(Function(c) c.Name = "chkAuthenticateInternalUserAdmin").Checked = True
                                           ' The first add creates the row with the ID, the name
                                           ' and the admin flag.
                                           onClick.Invoke(add, {EventArgs.Empty})
                                           all.First(Function(c) c.Name = "txtAuthenticateInternalUserID").Text = "ana"
                                           all.First(Function(c) c.Name = "txtAuthenticateInternalUserPassword").Text = "short"   ' refused: under 8 characters
                                           ' The second add reuses the ID with a refused password.
                                           ' The row from the first add must come through
                                           ' unchanged.
                                           onClick.Invoke(add, {EventArgs.Empty})
                                           Dim users = all.OfType(Of ListView).First(Function(l) l.Name = "lvAuthenticateInternalUsersList")
                                           ' Single also fails if the refused add left a second
                                           ' row with the same ID.
                                           row = users.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "ana").SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray()
                                       End Sub)
                     Assert.Equal({"ana", "Ana Perez", "True"}, row)
                 End Sub)
    End Sub

    ''' <summary>Opens frmConfigApp from the main window (btnConfigApp), runs work on it on its UI thread, then closes it.</summary>
    Private Shared Sub InConfigDialog(d As Desk, work As Action(Of Form))
        d.OnDialog = Function(f)
                         If f.GetType().Name <> "frmConfigApp" Then Return False
                         f.BeginInvoke(New Action(Sub()
                                                      Try
                                                          ' Inside Try so that Finally still closes the dialog
                                                          ' when work throws. Without that, the modal dialog
                                                          ' would stay open and Click would not return.
                                                          work(f)
                                                      Finally
                                                          f.Close()
                                                      End Try
                                                  End Sub))
                         Return True
                     End Function
        d.Click("btnConfigApp")
    End Sub
End Class
