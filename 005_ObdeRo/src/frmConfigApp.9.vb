' Lets the user style sample controls, save that style as named templates, configure and probe a
' SharePoint source, and manage a few engine options. The sample button and labels hold the chosen
' colors, fonts and background images until a template is saved. The form reuses one
' OpenFileDialog1, ColorDialog1 and FontDialog1, and the bNewImageButton and bNewImageTitle flags
' record image changes. Template handlers go through ConfigTemplateGet, Save, Delete and Refresh.
' Each SharePoint handler maps the radio buttons to an auth mode, connects with
' DllLibSharepoint.ConnectSharepoint and disposes the ClientContext afterwards. All messages go
' through ShowMsg.
Option Compare Text

Imports MelnoRo.Localizations
Imports DraviVo
Imports Functions
Imports Microsoft.SharePoint.Client

Partial Public Class frmConfigApp
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads a PNG, JPG or BMP as the sample button's stretched background. FileName is preset to
    ''' "*.png" and the dialog result is not read. If the user cancels, FileName keeps that
    ''' wildcard, which is not an existing file, so the FileExists test skips the load.
    ''' </summary>
    Private Sub SelectButtonImage(sender As Object, e As EventArgs) Handles btnVisualCustomizationButtonBackImage.Click
        Me.OpenFileDialog1.FileName = "*.png"
        Me.OpenFileDialog1.Filter = "Imagenes png (*.png)|*.png|Imagenes jpg (*.jpg)|*.jpg|Imagenes bmp (*.bmp)|*.bmp"
        Me.OpenFileDialog1.ShowDialog()
        If My.Computer.FileSystem.FileExists(Me.OpenFileDialog1.FileName) Then
            Me.btnVisualCustomizationButtonExample.BackgroundImage = DraviVo.ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")
            Me.btnVisualCustomizationButtonExample.BackgroundImageLayout = ImageLayout.Stretch
            ' Marks the button image as changed so the new bitmap is treated as an edit, not as
            ' the template's stored image.
            Me.bNewImageButton = True
        End If
    End Sub

    ''' <summary>
    ''' The dialog is seeded with the current color and its result is not checked. On Cancel,
    ''' ColorDialog1.Color still holds the seeded value, so writing it back leaves the sample
    ''' unchanged. The other color and font pickers below work the same way.
    ''' </summary>
    Private Sub PickButtonBackColor(sender As Object, e As EventArgs) Handles btnVisualCustomizationButtonBackColor.Click
        Me.ColorDialog1.Color = btnVisualCustomizationButtonExample.BackColor
        Me.ColorDialog1.ShowDialog()
        Me.btnVisualCustomizationButtonExample.BackColor = Me.ColorDialog1.Color
    End Sub

    Private Sub PickButtonForeColor(sender As Object, e As EventArgs) Handles btnVisualCustomizationButtonForeColor.Click
        Me.ColorDialog1.Color = btnVisualCustomizationButtonExample.ForeColor
        Me.ColorDialog1.ShowDialog()
        Me.btnVisualCustomizationButtonExample.ForeColor = Me.ColorDialog1.Color
    End Sub

    ''' <summary>
    ''' FontDialog1 is seeded with the sample's font, so cancelling writes the same font back.
    ''' </summary>
    Private Sub PickButtonFont(sender As Object, e As EventArgs) Handles btnVisualCustomizationButtonFont.Click
        Me.FontDialog1.Font = Me.btnVisualCustomizationButtonExample.Font
        Me.FontDialog1.ShowDialog()
        Me.btnVisualCustomizationButtonExample.Font = Me.FontDialog1.Font
    End Sub

    ''' <summary>
    ''' Same flow as SelectButtonImage, but the image goes on the title sample label and sets
    ''' bNewImageTitle.
    ''' </summary>
    Private Sub SelectTitleImage(sender As Object, e As EventArgs) Handles btnVisualCustomizationTitleBackImage.Click
        Me.OpenFileDialog1.FileName = "*.png"
        Me.OpenFileDialog1.Filter = "Imagenes png (*.png)|*.png|Imagenes jpg (*.jpg)|*.jpg|Imagenes bmp (*.bmp)|*.bmp"
        Me.OpenFileDialog1.ShowDialog()
        If My.Computer.FileSystem.FileExists(Me.OpenFileDialog1.FileName) Then
            Me.lblVisualCustomizationTitleExample.BackgroundImage = DraviVo.ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Me.OpenFileDialog1.FileName, "FromStream")
            Me.lblVisualCustomizationTitleExample.BackgroundImageLayout = ImageLayout.Stretch
            Me.bNewImageTitle = True
        End If
    End Sub

    ''' <summary>
    ''' Removing the image also sets bNewImageTitle, so a cleared image counts as a change just like
    ''' a newly picked one.
    ''' </summary>
    Private Sub ClearTitleImage(sender As Object, e As EventArgs) Handles btnVisualCustomizationTitleBackImageClear.Click
        Me.lblVisualCustomizationTitleExample.BackgroundImage = Nothing
        Me.bNewImageTitle = True
    End Sub

    ''' <summary>
    ''' Clears the button sample's image and flags it as changed, the counterpart of
    ''' ClearTitleImage.
    ''' </summary>
    Private Sub ClearButtonImage(sender As Object, e As EventArgs) Handles btnVisualCustomizationButtonBackImageClear.Click
        Me.btnVisualCustomizationButtonExample.BackgroundImage = Nothing
        Me.bNewImageButton = True
    End Sub

    ''' <summary>
    ''' Applies a background color to the title sample label, not to the button, even though the
    ''' control's name mentions a button.
    ''' </summary>
    Private Sub PickTitleBackColor(sender As Object, e As EventArgs) Handles btnVisualCustomizationButtonTitleBackColor.Click
        Me.ColorDialog1.Color = lblVisualCustomizationTitleExample.BackColor
        Me.ColorDialog1.ShowDialog()
        Me.lblVisualCustomizationTitleExample.BackColor = Me.ColorDialog1.Color
    End Sub

    Private Sub PickTitleForeColor(sender As Object, e As EventArgs) Handles btnVisualCustomizationTitleForeColor.Click
        Me.ColorDialog1.Color = lblVisualCustomizationTitleExample.ForeColor
        Me.ColorDialog1.ShowDialog()
        Me.lblVisualCustomizationTitleExample.ForeColor = Me.ColorDialog1.Color
    End Sub

    Private Sub PickTitleFont(sender As Object, e As EventArgs) Handles btnVisualCustomizationTitleFont.Click
        Me.FontDialog1.Font = Me.lblVisualCustomizationTitleExample.Font
        Me.FontDialog1.ShowDialog()
        Me.lblVisualCustomizationTitleExample.Font = Me.FontDialog1.Font
    End Sub

    ''' <summary>
    ''' The text and field samples only take a font. They have no color or image pickers.
    ''' </summary>
    Private Sub PickTextFont(sender As Object, e As EventArgs) Handles btnVisualCustomizationTextFont.Click
        Me.FontDialog1.Font = Me.lblVisualCustomizationTextExample.Font
        Me.FontDialog1.ShowDialog()
        Me.lblVisualCustomizationTextExample.Font = Me.FontDialog1.Font
    End Sub

    Private Sub PickFieldFont(sender As Object, e As EventArgs) Handles btnVisualCustomizationFieldFont.Click
        Me.FontDialog1.Font = Me.lblVisualCustomizationFieldExample.Font
        Me.FontDialog1.ShowDialog()
        Me.lblVisualCustomizationFieldExample.Font = Me.FontDialog1.Font
    End Sub

    ''' <summary>
    ''' A non-empty name loads that template through ConfigTemplateGet. Only a successful load
    ''' enables the editor group and the Clone, Play and Delete buttons. On failure those controls
    ''' stay as they were. An empty name disables all four.
    ''' </summary>
    Private Sub RefreshTemplateSelection(sender As Object, e As EventArgs) Handles cmbVisualCustomizationTemplateName.SelectedIndexChanged
        Dim strMsg As String = ""
        Try
            If Not (Me.cmbVisualCustomizationTemplateName.Text) = "" Then
                If Not ConfigTemplateGet(Me.cmbVisualCustomizationTemplateName.Text, strMsg) Then
                    ShowMsg(strMsg)
                Else
                    Me.gbVisualCustomizationTemplate.Enabled = True
                    Me.btnVisualCustomizationTemplateClone.Enabled = True
                    Me.btnVisualCustomizationTemplatePlay.Enabled = True
                    Me.btnVisualCustomizationTemplateDelete.Enabled = True
                End If
            Else
                Me.gbVisualCustomizationTemplate.Enabled = False
                Me.btnVisualCustomizationTemplateClone.Enabled = False
                Me.btnVisualCustomizationTemplatePlay.Enabled = False
                Me.btnVisualCustomizationTemplateDelete.Enabled = False
            End If
            ' Runs after either branch, including a failed load, so the preview is redrawn from
            ' whatever oDralanexConfigVisualTemplate holds at that point.
            oMainDesk.Dralanex_VisualCustomization("DralanexDefaultGenerated", oMainDesk, oDralanexConfigVisualTemplate, Nothing, Nothing, Nothing, "")
        Catch ex As Exception
            ' The text ConfigTemplateGet left in strMsg is shown together with the exception
            ' message.
            ShowMsg(strMsg & System.Environment.NewLine & ex.Message, , , 1)
        End Try
    End Sub

    ''' <summary>
    ''' InputBox returns an empty string on Cancel, so both cancelling and an empty name end at the
    ''' invalid-name message. The name must also pass the file-system text check before
    ''' ConfigTemplateSave is called.
    ''' </summary>
    Private Sub SaveTemplateAs(sender As Object, e As EventArgs) Handles btnVisualCustomizationTemplateSave.Click
        Dim strMsg As String
        Dim strName As String = InputBox(ckLocalizations.ThCaptikaConfigVisualTemplateNameInput, , Me.cmbVisualCustomizationTemplateName.Text)
        If strName = "" Then
            ShowMsg(ckLocalizations.ThCaptikaConfigVisualTemplateNameInvalid)
            Exit Sub
        End If
        If Not (DraviVo.ThImgOps.ThGdip.DataValidateTextForFileSystem(strName)) Then
            ShowMsg(ckLocalizations.ValidationText09)
            Exit Sub
        End If
        If Not ConfigTemplateSave(strName, strMsg) Then
            ShowMsg(strMsg)
        End If
        ' Runs even when the save failed, so the combo then shows the typed name whether or not a
        ' template was written.
        Me.cmbVisualCustomizationTemplateName.Text = strName
    End Sub

    ''' <summary>
    ''' Deletes only when a name is selected and the user answers Yes; No and Cancel do nothing.
    ''' ConfigTemplateDelete is given no name, so it decides which template to remove. The list is
    ''' refreshed next, and the editor group is disabled only after both calls succeed. Either
    ''' failure shows its message and leaves the group enabled.
    ''' </summary>
    Private Sub DeleteTemplate(sender As Object, e As EventArgs) Handles btnVisualCustomizationTemplateDelete.Click
        Dim strMsg As String = Nothing
        If Not (Me.cmbVisualCustomizationTemplateName.Text) = "" Then
            If ShowMsg(ckLocalizations.ThCaptikaConfigVisualTemplateDelete, MessageBoxButtons.YesNoCancel) = System.Windows.Forms.DialogResult.Yes Then
                If Not ConfigTemplateDelete(strMsg) Then
                    ShowMsg(strMsg)
                    Exit Sub
                End If
                If Not (ConfigTemplateRefresh(strMsg)) Then
                    ShowMsg(strMsg)
                    Exit Sub
                End If
                Me.gbVisualCustomizationTemplate.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the current template through ConfigTemplateTestDrive.
    ''' </summary>
    Private Sub TestDriveTemplate(sender As Object, e As EventArgs) Handles btnVisualCustomizationTemplatePlay.Click
        ConfigTemplateTestDrive()
    End Sub

    ''' <summary>
    ''' Uses the same prompt, checks and ConfigTemplateSave call as SaveTemplateAs. The copy is the
    ''' current settings saved under the new name.
    ''' </summary>
    Private Sub SaveTemplateCopy(sender As Object, e As EventArgs) Handles btnVisualCustomizationTemplateClone.Click
        Dim strMsg As String
        Dim strName As String = InputBox(ckLocalizations.ThCaptikaConfigVisualTemplateNameInput, , Me.cmbVisualCustomizationTemplateName.Text)
        If strName = "" Then
            ShowMsg(ckLocalizations.ThCaptikaConfigVisualTemplateNameInvalid)
            Exit Sub
        End If
        If Not (DraviVo.ThImgOps.ThGdip.DataValidateTextForFileSystem(strName)) Then
            ShowMsg(ckLocalizations.ValidationText09)
            Exit Sub
        End If
        If Not ConfigTemplateSave(strName, strMsg) Then
            ShowMsg(strMsg)
        End If
        Me.cmbVisualCustomizationTemplateName.Text = strName
    End Sub

    ''' <summary>
    ''' The font is read from and written back to the picker button itself, so that button serves as
    ''' its own preview. The same applies to the document buttons picker below.
    ''' </summary>
    Private Sub PickThumbsButtonsFont(sender As Object, e As EventArgs) Handles btnVisualCustomizationThumbsButtonsFont.Click
        Me.FontDialog1.Font = Me.btnVisualCustomizationThumbsButtonsFont.Font
        Me.FontDialog1.ShowDialog()
        Me.btnVisualCustomizationThumbsButtonsFont.Font = Me.FontDialog1.Font
    End Sub

    Private Sub PickDocumentButtonsFont(sender As Object, e As EventArgs) Handles btnVisualCustomizationDocumentButtonsFont.Click
        Me.FontDialog1.Font = Me.btnVisualCustomizationDocumentButtonsFont.Font
        Me.FontDialog1.ShowDialog()
        Me.btnVisualCustomizationDocumentButtonsFont.Font = Me.FontDialog1.Font
    End Sub


    ''' <summary>
    ''' The connection is built only from the values now in the form, not from saved settings. On
    ''' success the site's Title and Description are shown. Failure text and exceptions both show
    ''' the URL, and exceptions are logged at level 1. The Finally block disposes the context in
    ''' every outcome.
    ''' </summary>
    Private Sub TestSharepointConnection(sender As Object, e As EventArgs) Handles btnConfigEngineSharepointCheckSite.Click
        Dim strMsg As String
        Dim oClient As ClientContext = Nothing
        Try
            strMsg = ""
            ' The radio buttons are tested in order Forms, then Credentials. Any other state,
            ' including none checked, falls back to Integrated. The same mapping is repeated in
            ' the other SharePoint handlers.
            Dim eSharepointAuthMode As ThSharepointConnectionMode
            If Me.rbConfigEngineSharepointLoginForms.Checked Then
                eSharepointAuthMode = ThSharepointConnectionMode.Forms
            ElseIf Me.rbConfigEngineSharepointLoginCredentials.Checked Then
                eSharepointAuthMode = ThSharepointConnectionMode.Credentials
            Else
                eSharepointAuthMode = ThSharepointConnectionMode.Integrated
            End If
            If DllLibSharepoint.ConnectSharepoint(eSharepointAuthMode, Me.txtConfigEngineSharepointSiteURL.Text, Me.txtConfigEngineSharepointLoginUser.Text, Me.txtConfigEngineSharepointLoginPassword.Text, oClient, 2, strMsg) Then
                ShowMsg(ckLocalizations.Sharepoint_ConnectionOK & System.Environment.NewLine & System.Environment.NewLine & "URL: " & Me.txtConfigEngineSharepointSiteURL.Text & System.Environment.NewLine & "Title: " & oClient.Web.Title & System.Environment.NewLine & " Description: " & oClient.Web.Description)
            Else
                ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & strMsg & System.Environment.NewLine & System.Environment.NewLine & "URL: " & Me.txtConfigEngineSharepointSiteURL.Text)
            End If
        Catch ex As Exception
            ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & ex.Message & System.Environment.NewLine & System.Environment.NewLine & "URL: " & Me.txtConfigEngineSharepointSiteURL.Text, , , 1)
        Finally
            If oClient IsNot Nothing Then oClient.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Connects like TestSharepointConnection, then loads the site's lists. The list view is
    ''' cleared only after a successful connection, so a failed attempt leaves the previous entries
    ''' visible. Load followed by ExecuteQueryAsync.Wait blocks the UI thread until the server
    ''' answers.
    ''' </summary>
    Private Sub LoadSharepointLists(sender As Object, e As EventArgs) Handles btnConfigEngineSharepointCheckLibrary.Click
        Dim strMsg As String
        Dim oClient As ClientContext = Nothing
        Try
            strMsg = ""
            Dim eSharepointAuthMode As ThSharepointConnectionMode
            If Me.rbConfigEngineSharepointLoginForms.Checked Then
                eSharepointAuthMode = ThSharepointConnectionMode.Forms
            ElseIf Me.rbConfigEngineSharepointLoginCredentials.Checked Then
                eSharepointAuthMode = ThSharepointConnectionMode.Credentials
            Else
                eSharepointAuthMode = ThSharepointConnectionMode.Integrated
            End If
            If DllLibSharepoint.ConnectSharepoint(eSharepointAuthMode, Me.txtConfigEngineSharepointSiteURL.Text, Me.txtConfigEngineSharepointLoginUser.Text, Me.txtConfigEngineSharepointLoginPassword.Text, oClient, 2, strMsg) Then
                Me.lvConfigEngineSharepointLists.Items.Clear()
                Dim lists As ListCollection = oClient.Web.Lists
                oClient.Load(lists)
                oClient.ExecuteQueryAsync.Wait()

                For Each spList As Microsoft.SharePoint.Client.List In lists
                    ' Each row holds the title, the creation date as text and the item count, in
                    ' that column order.
                    Dim item As ListViewItem = Me.lvConfigEngineSharepointLists.Items.Add(spList.Title)
                    item.SubItems(0).Text = spList.Title
                    item.SubItems.Add(spList.Created.ToString)
                    item.SubItems.Add(spList.ItemCount.ToString)
                Next

            Else
                ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & strMsg & System.Environment.NewLine & System.Environment.NewLine & "URL: " & Me.txtConfigEngineSharepointSiteURL.Text)
            End If
        Catch ex As Exception
            ShowMsg(ex.Message, , , 1)
        Finally
            If oClient IsNot Nothing Then oClient.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Copies the first selected list title into the library box, which LoadSharepointFields and
    ''' CheckSharepointConfigExists use as the list name. SelectedIndexChanged also fires while the
    ''' selection is empty, and the count test skips those calls.
    ''' </summary>
    Private Sub SelectSharepointList(sender As Object, e As EventArgs) Handles lvConfigEngineSharepointLists.SelectedIndexChanged
        If Me.lvConfigEngineSharepointLists.SelectedItems.Count > 0 Then
            Me.txtConfigEngineSharepointLibrary.Text = Me.lvConfigEngineSharepointLists.SelectedItems.Item(0).Text.ToString
        End If
    End Sub

    ''' <summary>
    ''' Whether the settings were stored is decided by SharepointConfigEngineSetConfig. Its message
    ''' is shown on failure and a fixed confirmation on success.
    ''' </summary>
    Private Sub SaveSharepointConfig(sender As Object, e As EventArgs) Handles btnConfigEngineSharepointSave.Click
        Dim strMsg As String
        If Not SharepointConfigEngineSetConfig(strMsg) Then
            ShowMsg(strMsg)
        Else
            ShowMsg(ckLocalizations.ThCaptikaConfigThubanConfigSave)
        End If
    End Sub


    ''' <summary>
    ''' One handler serves all three radio buttons. User and password are editable only for Forms or
    ''' Credentials. Under Integrated they are disabled, but their text is still passed to
    ''' ConnectSharepoint.
    ''' </summary>
    Private Sub UpdateSharepointLoginState(sender As Object, e As EventArgs) Handles rbConfigEngineSharepointLoginIntegrated.CheckedChanged, rbConfigEngineSharepointLoginCredentials.CheckedChanged, rbConfigEngineSharepointLoginForms.CheckedChanged
        If Me.rbConfigEngineSharepointLoginForms.Checked OrElse Me.rbConfigEngineSharepointLoginCredentials.Checked Then
            Me.txtConfigEngineSharepointLoginUser.Enabled = True
            Me.txtConfigEngineSharepointLoginPassword.Enabled = True
        Else
            Me.txtConfigEngineSharepointLoginUser.Enabled = False
            Me.txtConfigEngineSharepointLoginPassword.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Looks up the list named in the library box and lists its fields. Fields that are hidden or
    ''' read-only are left out. Each row shows StaticName, TypeDisplayName and InternalName. A
    ''' connection failure shows strMsg without the connection-failed prefix.
    ''' </summary>
    Private Sub LoadSharepointFields(sender As Object, e As EventArgs) Handles btnConfigEngineSharepointCheckFields.Click
        Dim strMsg As String
        Dim oClient As ClientContext = Nothing
        Try
            strMsg = ""
            Dim eSharepointAuthMode As ThSharepointConnectionMode
            If Me.rbConfigEngineSharepointLoginForms.Checked Then
                eSharepointAuthMode = ThSharepointConnectionMode.Forms
            ElseIf Me.rbConfigEngineSharepointLoginCredentials.Checked Then
                eSharepointAuthMode = ThSharepointConnectionMode.Credentials
            Else
                eSharepointAuthMode = ThSharepointConnectionMode.Integrated
            End If
            If DllLibSharepoint.ConnectSharepoint(eSharepointAuthMode, Me.txtConfigEngineSharepointSiteURL.Text, Me.txtConfigEngineSharepointLoginUser.Text, Me.txtConfigEngineSharepointLoginPassword.Text, oClient, 2, strMsg) Then
                Me.lvConfigEngineSharepointFields.Items.Clear()
                Dim fields As FieldCollection = oClient.Web.Lists.GetByTitle(Me.txtConfigEngineSharepointLibrary.Text).Fields
                oClient.Load(fields)
                oClient.ExecuteQueryAsync.Wait()
                For Each spField As Field In fields
                    If spField.Hidden = False And spField.ReadOnlyField = False Then
                        Dim oItem = Me.lvConfigEngineSharepointFields.Items.Add(spField.StaticName)
                        oItem.SubItems.Add(spField.TypeDisplayName)
                        oItem.SubItems.Add(spField.InternalName)
                    End If
                Next
            Else
                ShowMsg(strMsg)
            End If
        Catch ex As Exception
            ShowMsg(ex.Message)
        Finally
            If oClient IsNot Nothing Then oClient.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a file named after the item box plus ".zip" in the chosen library. The search
    ''' reports success only when DocumentsGet succeeds and returns exactly one folder path. Zero or
    ''' several matches show the connection-failed text with strMsg.
    ''' </summary>
    Private Sub CheckSharepointConfigExists(sender As Object, e As EventArgs) Handles btnConfigEngineSharepointQuery.Click
        Dim strMsg As String
        Dim oClient As ClientContext = Nothing
        Dim eSharepointAuthMode As ThSharepointConnectionMode
        If Me.rbConfigEngineSharepointLoginForms.Checked Then
            eSharepointAuthMode = ThSharepointConnectionMode.Forms
        ElseIf Me.rbConfigEngineSharepointLoginCredentials.Checked Then
            eSharepointAuthMode = ThSharepointConnectionMode.Credentials
        Else
            eSharepointAuthMode = ThSharepointConnectionMode.Integrated
        End If

        If Not DllLibSharepoint.ConnectSharepoint(eSharepointAuthMode, Me.txtConfigEngineSharepointSiteURL.Text, Me.txtConfigEngineSharepointLoginUser.Text, Me.txtConfigEngineSharepointLoginPassword.Text, oClient, 2, strMsg) Then
            ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & strMsg & System.Environment.NewLine & System.Environment.NewLine & "URL: " & Me.txtConfigEngineSharepointSiteURL.Text)
        Else
            Dim foldersPaths As New System.Collections.Generic.List(Of String)
            If DllLibSharepoint.DocumentsGet(oClient, Me.txtConfigEngineSharepointLibrary.Text, Me.txtConfigEngineSharepointItemName.Text & ".zip", 1, Nothing, foldersPaths, "", strMsg) Then
                If foldersPaths.Count = 1 Then
                    ShowMsg("Configuracion encontrada con exito!")
                Else
                    ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & strMsg)
                End If
            Else
                ShowMsg(ckLocalizations.Sharepoint_ConnectionFailed & strMsg)
            End If
        End If
        If oClient IsNot Nothing Then oClient.Dispose()

    End Sub

    ''' <summary>
    ''' Builds a CAML view that matches a single document by its FileLeafRef field, the file name,
    ''' and puts it in the criteria box.
    ''' </summary>
    Private Sub BuildSharepointCriteria(sender As Object, e As EventArgs) Handles btnConfigEngineSharepointCriteriaCreate.Click
        ' The item name goes into the CAML query XML-escaped. Unlike the lookup above, no ".zip"
        ' is added here.
        Me.rtConfigEngineSharepointCriteria.Text = "<View><Query><Where><Eq><FieldRef Name='FileLeafRef'/><Value Type='File'>" & System.Security.SecurityElement.Escape(Me.txtConfigEngineSharepointItemName.Text) & "</Value></Eq></Where></Query></View>"
    End Sub

    ''' <summary>
    ''' Derives the parent checkbox from its three children: 0 checked gives Unchecked, 3 gives
    ''' Checked, and 1 or 2 gives Indeterminate. For example, batch and templates checked gives a
    ''' count of 2, so the parent is Indeterminate.
    ''' </summary>
    Private Sub UpdateDelPreviousCheckState()
        Dim iSubCount As Long = 0
        If Me.chkConfigEngineDelPreviousBatch.Checked Then iSubCount = iSubCount + 1
        If Me.chkConfigEngineDelPreviousWorkbenches.Checked Then iSubCount = iSubCount + 1
        If Me.chkConfigEngineDelPreviousTemplates.Checked Then iSubCount = iSubCount + 1
        If iSubCount = 0 Then
            Me.chkConfigEngineDelPreviousConfigs.CheckState = CheckState.Unchecked
        ElseIf iSubCount = 3 Then
            Me.chkConfigEngineDelPreviousConfigs.CheckState = CheckState.Checked
        Else
            Me.chkConfigEngineDelPreviousConfigs.CheckState = CheckState.Indeterminate
        End If
    End Sub

    ''' <summary>
    ''' Pushes the parent's state to all three children, except while Indeterminate. That guard
    ''' matters because setting each child re-runs UpdateDelPreviousCheckState, which can change the
    ''' parent mid-loop. Unchecking the parent is a good trace: the first child drops the count to
    ''' 2, so the parent goes Indeterminate and fires this handler again. The nested call skips, so
    ''' the remaining children are not reset. When the count reaches 0, the parent becomes Unchecked
    ''' and every child is already clear.
    ''' </summary>
    Private Sub SyncDelPreviousCheckboxes(sender As Object, e As EventArgs) Handles chkConfigEngineDelPreviousConfigs.CheckedChanged
        Dim Flag As Boolean = Me.chkConfigEngineDelPreviousConfigs.Checked
        If Not (Me.chkConfigEngineDelPreviousConfigs.CheckState = CheckState.Indeterminate) Then
            Me.chkConfigEngineDelPreviousBatch.Checked = Flag
            Me.chkConfigEngineDelPreviousWorkbenches.Checked = Flag
            Me.chkConfigEngineDelPreviousTemplates.Checked = Flag
            UpdateDelPreviousCheckState()
        End If
    End Sub

    ''' <summary>
    ''' Each child's change recomputes the parent's tri-state. The next two handlers do the same for
    ''' the other children.
    ''' </summary>
    Private Sub OnDelBatchChanged(sender As Object, e As EventArgs) Handles chkConfigEngineDelPreviousBatch.CheckedChanged
        UpdateDelPreviousCheckState()
    End Sub

    Private Sub OnDelWorkbenchesChanged(sender As Object, e As EventArgs) Handles chkConfigEngineDelPreviousWorkbenches.CheckedChanged
        UpdateDelPreviousCheckState()
    End Sub

    Private Sub OnDelTemplatesChanged(sender As Object, e As EventArgs) Handles chkConfigEngineDelPreviousTemplates.CheckedChanged
        UpdateDelPreviousCheckState()
    End Sub

    ''' <summary>
    ''' In demo-download mode, shows the logo and the demo close button and hides Cancel, Close and
    ''' Apply. It also opens the tab at index 3 with the cloud source selected and filtered to
    ''' "CloudDemos". After that, the tab control is made visible in both modes. Exceptions are only
    ''' tracked, so the form still opens.
    ''' </summary>
    Private Sub OnFormShown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            If bShowDemosDownload Then
                Me.picCaptikaLogo.Visible = True
                Me.picCaptikaLogo.BringToFront()
                Me.btnCancelDemoClose.Visible = True
                Me.tvConfigEngineThubanComponents.Height = 419
                Me.btnCancel.Visible = False
                Me.btnCaptikaClose.Visible = False
                Me.btnApply.Visible = False
                Me.TabConfigApp.SelectedTab = Me.TabConfigApp.TabPages(3)
                Me.rbConfigEngineCaptikaCloud.Checked = True
                Me.cmbConfigEngineCaptikaCloudServerFilter.Text = "CloudDemos"
            End If
            Me.TabConfigApp.Visible = True
        Catch ex As Exception
            ckConfig.TrackEx(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the form by disposing it. This is the close button shown in demo mode, where Cancel
    ''' and Close are hidden.
    ''' </summary>
    Private Sub CloseForm2(sender As Object, e As EventArgs) Handles btnCancelDemoClose.Click
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Refills three combos, in order AWS, database and OpenAI, from the names each security-file
    ''' class returns. For each combo, the current text is saved, the items are cleared and
    ''' reloaded, and the text is restored, so the user's choice survives the refill. Returns True
    ''' after all three. An exception is tracked and returns False, leaving any later combos
    ''' unrefreshed.
    ''' </summary>
    Public Function UpdateSecFilesFields() As Boolean
        Try
            ' Security Files List fields AWS Secrets
            Dim oSecFileAmazonsList As New Functions.Security.SecFileAmazon
            Dim lstSecFileAmazonNames As List(Of String)
            lstSecFileAmazonNames = oSecFileAmazonsList.getList
            Dim CurrentSecAmazon As String = Me.cmbAmazonDefaultSecFile.Text
            Me.cmbAmazonDefaultSecFile.Items.Clear()
            For Each oSecFileName As String In lstSecFileAmazonNames
                Me.cmbAmazonDefaultSecFile.Items.Add(oSecFileName)
            Next
            Me.cmbAmazonDefaultSecFile.Text = CurrentSecAmazon
            ' Security Files List fields Database Secrets
            Dim oSecFileDatabasesList As New Functions.Security.SecFileDatabase
            Dim lstSecFiledatabaseNames As List(Of String)
            lstSecFiledatabaseNames = oSecFileDatabasesList.getList
            Dim CurrentSecDatabase As String = Me.cmbWebScanAPiConnectionStr.Text
            Me.cmbWebScanAPiConnectionStr.Items.Clear()
            For Each oSecFileName As String In lstSecFiledatabaseNames
                Me.cmbWebScanAPiConnectionStr.Items.Add(oSecFileName)
            Next
            Me.cmbWebScanAPiConnectionStr.Text = CurrentSecDatabase
            ' Security Files List fields OpenAI Secrets
            Dim oSecFileOpenAIList As New Functions.Security.SecFileOpenAi
            Dim lstSecOpenAINames As List(Of String)
            lstSecOpenAINames = oSecFileOpenAIList.getList
            Dim CurrentSecFile As String = Me.cmbOpenAIDefaultSecFile.Text
            Me.cmbOpenAIDefaultSecFile.Items.Clear()
            For Each oSecFileName As String In lstSecOpenAINames
                Me.cmbOpenAIDefaultSecFile.Items.Add(oSecFileName)
            Next
            Me.cmbOpenAIDefaultSecFile.Text = CurrentSecFile
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every message on this form goes through ckConfig.UiShowMsg with the form as owner and
    ''' "ckConfigFrm" as source. Handlers pass logLvl 1 on several exception paths. The returned
    ''' DialogResult is what DeleteTemplate checks for Yes.
    ''' </summary>
    Public Shadows Function ShowMsg(msg As String, Optional button As MessageBoxButtons = MessageBoxButtons.OK, Optional title As String = "Dralanex Software", Optional logLvl As Integer = 0) As DialogResult
        Return ckConfig.UiShowMsg(Me, "ckConfigFrm", msg, button, title, logLvl)
    End Function

    ''' <summary>
    ''' Opens the security files manager modally, with both arguments set to Nothing.
    ''' </summary>
    Private Sub OpenSecFilesManager(sender As Object, e As EventArgs) Handles btnSecFiles.Click
        Functions.Security.UI.frmSecFilesManager.ShowModal(Nothing, Nothing)
    End Sub
End Class
