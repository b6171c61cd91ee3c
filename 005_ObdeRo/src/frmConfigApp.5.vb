' Saves, deletes and previews visual templates, and fills and marks the component tree, all from
' the controls on this configuration form. ConfigTemplateSave copies the preview controls' images,
' colors, fonts and checked button lists into a new template object, writes changed images as PNG
' files under the root's Customize folder, and clears the bNewImage flags only after a save
' succeeds. ConfigTemplateTestDrive applies the same preview values to the main desk while that
' desk and this form are hidden. ConfigTreeRefresh rebuilds the tree that ConfigTreeCheck then
' checks against a list of paths, and ConfigTreeCheckedColors recolors it. With Option Compare
' Text, every string "=" and Select Case here ignores case.
Option Compare Text
Option Explicit On

Imports DraviVo
Imports DraviVo.ThImgOps.ThGdip
Imports Functions

Partial Public Class frmConfigApp
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a fresh template object, so every saved value comes from the controls rather than
    ''' from an earlier load. Returns True only when the whole sequence runs, and False with errMsg
    ''' prefixed when an exception occurs. Image files are named after TemplateName plus a fixed
    ''' suffix, so a template called "Blue" writes "Blue-AppLogo.png".
    ''' </summary>
    Function ConfigTemplateSave(ByVal TemplateName As String, ByRef errMsg As String) As Boolean
        Try
            oDralanexConfigVisualTemplate = New DraviVo.ThDralanexConfigVisualTemplate
            With oDralanexConfigVisualTemplate
                .TemplateName = TemplateName
                .ToolbarMainLogoShowStats = chkVisualCustomizationMainToolbarMainLogoShowStats.Checked
                'Login SplashScreen
                If bNewImageLogin Then 'The IMAGe was changed, so we need to save it
                    If My.Computer.FileSystem.FileExists(ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-LoginSplash.png") Then
                        My.Computer.FileSystem.DeleteFile(ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-LoginSplash.png")
                    End If
                    If picVisualCustomizationLoginScreen.Image IsNot Nothing Then
                        ImgOpsSaveBitmapAs(picVisualCustomizationLoginScreen.Image, ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-LoginSplash.png", System.Drawing.Imaging.ImageFormat.Png, errMsg)
                    End If
                End If
                If bNewImageLogo Then
                    If My.Computer.FileSystem.FileExists(ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-AppLogo.png") Then
                        My.Computer.FileSystem.DeleteFile(ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-AppLogo.png")
                    End If
                    If picVisualCustomizationLogo.Image IsNot Nothing Then
                        ImgOpsSaveBitmapAs(picVisualCustomizationLogo.Image, ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-AppLogo.png", System.Drawing.Imaging.ImageFormat.Png, errMsg)
                    End If
                End If
                If bNewImageSection Then
                    If My.Computer.FileSystem.FileExists(ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-SectionBackground.png") Then
                        My.Computer.FileSystem.DeleteFile(ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-SectionBackground.png")
                    End If
                    If Not picVisualCustomizationSection.Image Is Nothing Then
                        ImgOpsSaveBitmapAs(picVisualCustomizationSection.Image, ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-SectionBackground.png", System.Drawing.Imaging.ImageFormat.Png, errMsg)
                    End If
                End If
                ' Set after the image block, so the flag depends only on whether a section image
                ' is shown, whether or not it changed.
                .SectionBackImage = IIf(picVisualCustomizationSection.Image Is Nothing, False, True)
                If bNewImageToolbar Then
                    If My.Computer.FileSystem.FileExists(ckConfig.RootPathGet() + "Customize\" + TemplateName + "-ToolbarBackground.png") Then
                        My.Computer.FileSystem.DeleteFile(ckConfig.RootPathGet() + "Customize\" + TemplateName + "-ToolbarBackground.png")
                    End If
                    If Not tsVisualCustomizationToolbarExample.BackgroundImage Is Nothing Then
                        ImgOpsSaveBitmapAs(tsVisualCustomizationToolbarExample.BackgroundImage, ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-ToolbarBackground.png", System.Drawing.Imaging.ImageFormat.Png, errMsg)
                        .ToolbarBackImage = True
                    Else
                        .ToolbarBackImage = False
                    End If
                End If
                ' This reassignment decides the final value whatever the block above set: True
                ' whenever the toolbar preview has a background image.
                .ToolbarBackImage = IIf(tsVisualCustomizationToolbarExample.BackgroundImage Is Nothing, False, True)
                If bNewImageButton Then 'The IMAGe was changed, so we need to save it
                    If My.Computer.FileSystem.FileExists(ckConfig.RootPathGet() + "Customize\" + TemplateName + "-ButtonBackground.png") Then
                        My.Computer.FileSystem.DeleteFile(ckConfig.RootPathGet() + "Customize\" + TemplateName + "-ButtonBackground.png")
                    End If
                    If btnVisualCustomizationButtonExample.BackgroundImage IsNot Nothing Then
                        ImgOpsSaveBitmapAs(btnVisualCustomizationButtonExample.BackgroundImage, ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-ButtonBackground.png", System.Drawing.Imaging.ImageFormat.Png, errMsg)
                        .ButtonBackImage = True
                    Else
                        .ButtonBackImage = False
                    End If
                End If
                ' As with the toolbar, the saved flag depends only on whether the button preview
                ' currently has a background image.
                .ButtonBackImage = IIf(btnVisualCustomizationButtonExample.BackgroundImage Is Nothing, False, True)
                If bNewImageTitle Then
                    If My.Computer.FileSystem.FileExists(ckConfig.RootPathGet() + "Customize\" + TemplateName + "-TitleBackground.png") Then
                        My.Computer.FileSystem.DeleteFile(ckConfig.RootPathGet() + "Customize\" + TemplateName + "-TitleBackground.png")
                    End If
                    If lblVisualCustomizationTitleExample.BackgroundImage IsNot Nothing Then
                        ImgOpsSaveBitmapAs(lblVisualCustomizationTitleExample.BackgroundImage, ckConfig.RootPathGet() + "\Customize\" + TemplateName + "-TitleBackground.png", System.Drawing.Imaging.ImageFormat.Png, errMsg)
                        .TitleBackImage = True
                    Else
                        .TitleBackImage = False
                    End If
                End If
                ' The title flag follows the same rule: it reflects the label's current background
                ' image.
                .TitleBackImage = IIf(lblVisualCustomizationTitleExample.BackgroundImage Is Nothing, False, True)
                ' Colors are stored as the signed ARGB integer in text, so opaque white is saved
                ' as "-1".
                .ToolbarBackColor = tsVisualCustomizationToolbarExample.BackColor.ToArgb.ToString
                .ToolbarForeColor = tsVisualCustomizationToolbarExample.ForeColor.ToArgb.ToString

                ' Only checked entries are stored, in the order the checked list returns them.
                ' Clear keeps the list holding just the current selection.
                .ToolbarMainButtons.Clear()
                For Each obj As Object In clbVisualCustomizationMainButtons.CheckedItems
                    .ToolbarMainButtons.Add(CStr(obj))
                Next
                ' Layout is fixed to "Flow" for all three toolbars, while display style and
                ' text-image relation come from the combo box text.
                .ToolbarMainButtonsLayout = "Flow"
                .ToolbarMainButtonsDisplayStyle = cmbVisualCustomizationMainButtonsDisplayStyle.Text
                .ToolbarMainButtonsTextImageRelation = cmbVisualCustomizationMainButtonsTextImageRelation.Text
                .ToolbarMainButtonsSize = nupVisualCustomizationMainButtonsSize.Value
                ' Each font is handed to FontToString along with the template's matching font
                ' field.
                FontToString(.ToolbarMainButtonsFont, btnVisualCustomizationMainButtonsFont.Font)

                .ToolbarThumbsButtons.Clear()
                For Each obj As Object In clbVisualCustomizationThumbsButtons.CheckedItems
                    .ToolbarThumbsButtons.Add(CStr(obj))
                Next
                .ToolbarThumbsButtonsLayout = "Flow"
                .ToolbarThumbsButtonsDisplayStyle = cmbVisualCustomizationThumbsButtonsDisplayStyle.Text
                .ToolbarThumbsButtonsTextImageRelation = cmbVisualCustomizationThumbsButtonsTextImageRelation.Text
                .ToolbarThumbsButtonsSize = nupVisualCustomizationThumbsButtonsSize.Value
                FontToString(.ToolbarThumbsButtonsFont, btnVisualCustomizationThumbsButtonsFont.Font)

                .ToolbarDocumentButtons.Clear()
                For Each obj As Object In clbVisualCustomizationDocumentButtons.CheckedItems
                    .ToolbarDocumentButtons.Add(CStr(obj))
                Next
                .ToolbarDocumentButtonsLayout = "Flow"
                .ToolbarDocumentButtonsDisplayStyle = cmbVisualCustomizationDocumentButtonsDisplayStyle.Text
                .ToolbarDocumentButtonsTextImageRelation = cmbVisualCustomizationDocumentButtonsTextImageRelation.Text
                .ToolbarDocumentButtonsSize = nupVisualCustomizationDocumentButtonsSize.Value
                FontToString(.ToolbarDocumentButtonsFont, btnVisualCustomizationDocumentButtonsFont.Font)

                .ButtonBackColor = btnVisualCustomizationButtonExample.BackColor.ToArgb.ToString
                .ButtonForeColor = btnVisualCustomizationButtonExample.ForeColor.ToArgb.ToString
                FontToString(.ButtonFont, btnVisualCustomizationButtonExample.Font)

                .TitleBackColor = lblVisualCustomizationTitleExample.BackColor.ToArgb.ToString
                .TitleForeColor = lblVisualCustomizationTitleExample.ForeColor.ToArgb.ToString
                FontToString(.TitleFont, lblVisualCustomizationTitleExample.Font)

                FontToString(.TextFont, lblVisualCustomizationTextExample.Font)
                FontToString(.FieldFont, lblVisualCustomizationFieldExample.Font)

                ' Runs after every property is set, so the template holds the full set of values
                ' at save time.
                .SaveTemplate("")
            End With
            ' Refreshes the template list after the write, so the saved name can appear there.
            ConfigTemplateRefresh(errMsg)

            ' The flags are cleared only on success, so a failed save keeps the changed images
            ' pending for the next try.
            bNewImageLogin = False
            bNewImageLogo = False
            bNewImageToolbar = False
            bNewImageButton = False
            bNewImageTitle = False

            ConfigTemplateSave = True
        Catch ex As Exception
            errMsg = "ConfigTemplateSave: " + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Deletes "&lt;name&gt;.XML" in the Customize folder, using the name typed or chosen in the
    ''' combo box. Both branches refresh the list and blank the name, so a missing file still counts
    ''' as success. Only an exception returns False and sets errMsg.
    ''' </summary>
    Function ConfigTemplateDelete(ByRef errMsg As String) As Boolean
        Try
            If My.Computer.FileSystem.FileExists(ckConfig.RootPathGet + "\Customize\" + cmbVisualCustomizationTemplateName.Text + ".XML") Then
                My.Computer.FileSystem.DeleteFile(ckConfig.RootPathGet + "\Customize\" + cmbVisualCustomizationTemplateName.Text + ".XML")
                ConfigTemplateRefresh("")
                cmbVisualCustomizationTemplateName.Text = ""
                ConfigTemplateDelete = True
            Else
                ConfigTemplateRefresh("")
                cmbVisualCustomizationTemplateName.Text = ""
                ConfigTemplateDelete = True
            End If
        Catch ex As Exception
            errMsg = "ConfigTemplateSave: " + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The search and work-set panels are toggled off first if they are visible, and the main desk,
    ''' its thumbnails and this form are hidden. The preview controls' images, colors and fonts are
    ''' then applied to the main desk.
    ''' </summary>
    Function ConfigTemplateTestDrive() As Boolean
        Try
            If oMainDesk.PanelDocumentSearch.Visible Then
                oMainDesk.PanelShowHide(oMainDesk.PanelDocumentSearch)
            End If
            If oMainDesk.PanelWorkSetConfig.Visible Then
                oMainDesk.PanelShowHide(oMainDesk.PanelWorkSetConfig)
            End If
            oMainDesk.oThThumbs.Visible = False
            oMainDesk.Visible = False
            Me.Visible = False
            DralanexVisualCustomizationStyling(oMainDesk, picVisualCustomizationSection.Image,
                                              tsVisualCustomizationToolbarExample.BackgroundImage, tsVisualCustomizationToolbarExample.BackColor, tsVisualCustomizationToolbarExample.ForeColor,
                                              btnVisualCustomizationButtonExample.BackgroundImage, btnVisualCustomizationButtonExample.Font, btnVisualCustomizationButtonExample.BackColor, btnVisualCustomizationButtonExample.ForeColor,
                                              lblVisualCustomizationTitleExample.BackgroundImage, lblVisualCustomizationTitleExample.Font, lblVisualCustomizationTitleExample.BackColor, lblVisualCustomizationTitleExample.ForeColor,
                                              lblVisualCustomizationTextExample.Font, lblVisualCustomizationFieldExample.Font)
            ' Returns True when styling succeeds. On an exception a message box is shown and False
            ' is returned.
            ConfigTemplateTestDrive = True
        Catch ex As Exception
            ShowMsg("ConfigTemplateTestDrive:" + ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
            Return False
        Finally
            ' The Finally part runs on success and on failure. Each restore step has its own Try,
            ' so if showing the desk fails, the thumbnails and this form are still shown. The two
            ' panels hidden above are not shown again here.
            Try
                With oMainDesk
                    .Visible = True
                End With
            Catch ex As Exception
                ShowMsg(ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
            End Try
            Try
                oMainDesk.oThThumbs.Visible = True
            Catch ex As Exception
                ShowMsg(ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
            End Try
            Me.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' For each child node, the check is cleared first and then set when any entry in
    ''' ListOfItemsToCheck matches. A match ends the inner loop, so later duplicates change nothing.
    ''' If the list is Nothing, check states stay as they are, but the colors are still recomputed.
    ''' Errors are tracked and returned in errMsg with a False result.
    ''' </summary>
    Public Function ConfigTreeCheck(ByVal ListOfItemsToCheck As List(Of String), Optional ByRef errMsg As String = "") As Boolean
        Try
            ' Root-relative AppUpdate prefix, removed from entries before they are compared with
            ' AppUpdate node text.
            Dim strAppUpdatePath As String = ckConfig.RootPathGet + "AppUpdate\"
            If ListOfItemsToCheck IsNot Nothing Then
                For Each ParentNode As TreeNode In tvConfigEngineThubanComponents.Nodes
                    For Each ChildNode As TreeNode In ParentNode.Nodes
                        ChildNode.Checked = False

                        For Each strChildNodeName As String In ListOfItemsToCheck
                            ' Parents are top-level nodes, so FullPath equals the parent's text,
                            ' and the comparison ignores case under Option Compare Text.
                            Select Case ChildNode.Parent.FullPath 'Treeview does not have tags, so get value from text, because tags contain full path to compare!
                                Case "ImageTemplates", "Demos"
                                    ' The node's tag is a folder path, so an entry matches when it
                                    ' equals that path or starts with it plus a separator, and an XML file inside the folder
                                    ' checks the folder node; tag "C:\R\Demos\A" matches
                                    ' "C:\R\Demos\A\x.xml".
                                    If ChildNode.Tag.ToString() = strChildNodeName OrElse ChildNode.Tag.ToString() & IO.Path.DirectorySeparatorChar = Mid(strChildNodeName, 1, Len(ChildNode.Tag) + 1) Then ' we have checked the folder name on the TreeView in opposite to the XML File in the ImageTemplate Folder
                                        ChildNode.Checked = True
                                        Exit For
                                    End If
                                Case "AppUpdate"
                                    ' With root "C:\R\", the entry "C:\R\AppUpdate\x.dll" becomes
                                    ' "x.dll" and checks the node whose text is "x.dll". An entry
                                    ' without that prefix is compared whole.
                                    If ChildNode.Text = Replace(strChildNodeName, strAppUpdatePath, "") Then ' getting rid of dir string for tree view of final product
                                        ChildNode.Checked = True
                                        Exit For
                                    End If
                                Case Else
                                    ' Covers the folders that list XML files, whose tags hold full
                                    ' file paths, so only an exact path matches (ignoring case).
                                    If ChildNode.Tag.ToString() = strChildNodeName Then
                                        ChildNode.Checked = True
                                        Exit For
                                    End If
                            End Select
                        Next strChildNodeName
                    Next
                Next
            End If
            ConfigTreeCheckedColors()
            ConfigTreeCheck = True
        Catch ex As Exception
            errMsg = ex.Message
            ckConfig.TrackEx(ex)
        End Try
    End Function

    ''' <summary>
    ''' Every node is reset to black, then each checked child and its parent turn blue. A parent
    ''' stays black only when none of its children are checked. Returns False if an exception is
    ''' tracked.
    ''' </summary>
    Function ConfigTreeCheckedColors() As Boolean
        Dim colorChecked As Color = Color.DodgerBlue
        Try
            For Each ParentNode As TreeNode In tvConfigEngineThubanComponents.Nodes
                ParentNode.ForeColor = Color.Black 'Initialize all parents (main folders)  to black
                For Each ChildNode As TreeNode In ParentNode.Nodes
                    ChildNode.ForeColor = Color.Black '   Initialize all children (sub-folders) to black
                    If ChildNode.Checked Then
                        ChildNode.ForeColor = colorChecked
                        ParentNode.ForeColor = colorChecked
                    End If
                Next
            Next
            ConfigTreeCheckedColors = True
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the tree and adds seven fixed top-level folders, creating any missing folder under
    ''' the root. It then fills each folder with child nodes whose Tag holds a full path, which is
    ''' what ConfigTreeCheck compares against. Returns False with errMsg set if any file-system call
    ''' throws.
    ''' </summary>
    Function ConfigTreeRefresh(ByRef errMsg As String) As Boolean
        Dim strInstancePath As String
        Try
            tvConfigEngineThubanComponents.Nodes.Clear()
            tvConfigEngineThubanComponents.Nodes.Add("Batches")
            tvConfigEngineThubanComponents.Nodes.Add("Workbenches")
            tvConfigEngineThubanComponents.Nodes.Add("ImageTemplates")
            tvConfigEngineThubanComponents.Nodes.Add("Customize")
            tvConfigEngineThubanComponents.Nodes.Add("AppUpdate")
            tvConfigEngineThubanComponents.Nodes.Add("DigitalSignatures")
            tvConfigEngineThubanComponents.Nodes.Add("Demos")
            For Each Folder As TreeNode In tvConfigEngineThubanComponents.Nodes
                ' The folder name is appended directly to RootPathGet, the same way
                ' strAppUpdatePath is built in ConfigTreeCheck.
                If Not My.Computer.FileSystem.DirectoryExists(ckConfig.RootPathGet() + Folder.Text) Then
                    My.Computer.FileSystem.CreateDirectory(ckConfig.RootPathGet() + Folder.Text)
                End If
                strInstancePath = Folder.Text
                Select Case strInstancePath
                    Case Is = "ImageTemplates"
                        ' ImageTemplates and Demos list subfolders rather than files, and the
                        ' folder path in Tag is what enables the prefix match in ConfigTreeCheck.
                        For Each foundDirectory As String In My.Computer.FileSystem.GetDirectories(ckConfig.RootPathGet() + Folder.Text)
                            Folder.Nodes.Add(My.Computer.FileSystem.GetFileInfo(foundDirectory).Name).Tag = foundDirectory.ToString
                        Next
                    Case Is = "SecFiles"
                        For Each SiteDirectory As String In My.Computer.FileSystem.GetDirectories(ckConfig.RootPathGet() + Folder.Text)
                            For Each ClientDirectory As String In System.IO.Directory.GetFiles(SiteDirectory)
                                Folder.Nodes.Add(My.Computer.FileSystem.GetFileInfo(SiteDirectory).Name + "\" + My.Computer.FileSystem.GetFileInfo(ClientDirectory).Name).Tag = ClientDirectory.ToString
                            Next ' ClientDirectory
                        Next 'SiteDirectory
                    Case Is = "Demos"
                        For Each foundDirectory As String In My.Computer.FileSystem.GetDirectories(ckConfig.RootPathGet() + Folder.Text)
                            Folder.Nodes.Add(My.Computer.FileSystem.GetFileInfo(foundDirectory).Name).Tag = foundDirectory.ToString
                        Next
                    Case Is = "AppUpdate"
                        ' AppUpdate lists every file in the running executable's folder, not in
                        ' the root AppUpdate folder, and shows each file by its name alone.
                        For Each foundFile As String In My.Computer.FileSystem.GetFiles(My.Computer.FileSystem.GetFileInfo(Application.ExecutablePath).DirectoryName)
                            Folder.Nodes.Add(My.Computer.FileSystem.GetFileInfo(foundFile).Name).Tag = foundFile.ToString
                        Next
                    Case Else
                        ' Batches, Workbenches, Customize and DigitalSignatures list only files
                        ' with an .xml extension in any letter case, for example "a.Xml".
                        ' Subfolders are skipped.
                        For Each foundFile As String In My.Computer.FileSystem.GetFiles(ckConfig.RootPathGet() + Folder.Text)
                            If My.Computer.FileSystem.GetFileInfo(foundFile).Extension.ToUpper = ".XML" Then 'accepting only string "XML"
                                Folder.Nodes.Add(My.Computer.FileSystem.GetFileInfo(foundFile).Name).Tag = foundFile.ToString
                            End If
                        Next
                End Select
            Next
            ConfigTreeRefresh = True
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            errMsg = "ConfigTreeRefresh: " + ex.Message
            Return False
        End Try
    End Function

End Class
