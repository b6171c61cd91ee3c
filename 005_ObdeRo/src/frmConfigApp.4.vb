' Loads a named visual template into the personalization page of the configuration form so the
' user can preview it. ConfigTemplateGet passes the shared template field and the template name to
' DralanexVisualCustomizationGet. When that call succeeds, it copies the template's flags, colors,
' fonts and toolbar button lists into preview controls. Each image comes from a PNG named after
' the template under the Customize folder, or else from an image already used by the login form,
' the main desk or the resources. The five new-image flags are cleared only at the end of a load
' that finishes without an exception.
Imports DraviVo.ThImgOps.ThGdip
Imports ckTwain
Imports Newtonsoft

Partial Public Class frmConfigApp
    Inherits System.Windows.Forms.Form

#Region "App Visual Personalization"

    ''' <summary>
    ''' Shared template object: ConfigTemplateGet hands it to DralanexVisualCustomizationGet and
    ''' then reads every preview setting from it inside the With block.
    ''' </summary>
    Dim oCaptikaConfigVisualTemplate As DraviVo.ThDralanexConfigVisualTemplate
    ''' <summary>
    ''' Together with the four flags below, reset to False only after ConfigTemplateGet has filled
    ''' every preview control; if an exception happens first, they keep their earlier values.
    ''' </summary>
    Dim bNewImageLogin As Boolean
    Dim bNewImageLogo As Boolean
    Dim bNewImageToolbar As Boolean
    Dim bNewImageButton As Boolean
    Dim bNewImageTitle As Boolean


    ''' <summary>
    ''' Returns True only after the whole template has been applied. If
    ''' DralanexVisualCustomizationGet returns False, no Return runs and the function yields the
    ''' Boolean default False. The same happens after any exception, which also fills errMsg.
    ''' </summary>
    Public Function ConfigTemplateGet(ByVal TemplateName As String, ByRef errMsg As String) As Boolean
        Try

            If DraviVo.ThImgOps.ThGdip.DralanexVisualCustomizationGet(oCaptikaConfigVisualTemplate, TemplateName, errMsg) Then

                With oCaptikaConfigVisualTemplate

                    chkVisualCustomizationMainToolbarMainLogoShowStats.Checked = .ToolbarMainLogoShowStats

                    ' Template files are found by name, for example template "Blue" gives
                    ' "Blue-LoginSplash.png" under the Customize folder of RootPathGet.
                    If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet & "\Customize\" & TemplateName & "-LoginSplash.png") Then
                        picVisualCustomizationLoginScreen.Image = DraviVo.ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Functions.ckConfig.RootPathGet & "\Customize\" & TemplateName & "-LoginSplash.png", "FromStream")
                    Else
                        ' The login and logo previews are filled whatever the template flags say;
                        ' with no template file, they show the images the login form and main desk
                        ' currently use.
                        picVisualCustomizationLoginScreen.Image = frmLogin.BackgroundImage
                    End If
                    picVisualCustomizationLoginScreen.SizeMode = PictureBoxSizeMode.StretchImage

                    If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet & "\Customize\" & TemplateName & "-AppLogo.png") Then
                        picVisualCustomizationLogo.Image = DraviVo.ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Functions.ckConfig.RootPathGet & "\Customize\" & TemplateName & "-AppLogo.png", "FromStream")
                    Else
                        picVisualCustomizationLogo.Image = oMainDesk.oThStats.BackgroundImage
                    End If
                    picVisualCustomizationLogo.SizeMode = PictureBoxSizeMode.StretchImage

                    ' Section, toolbar, button and title images depend on the template's BackImage
                    ' flags: flag off clears the image to Nothing, flag on with no file uses a
                    ' fallback image.
                    If .SectionBackImage Then
                        If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet & "Customize\" & TemplateName & "-SectionBackground.png") Then
                            picVisualCustomizationSection.Image = DraviVo.ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Functions.ckConfig.RootPathGet & "Customize\" & TemplateName & "-SectionBackground.png", "FromStream")
                        Else
                            picVisualCustomizationSection.Image = oMainDesk.tsScanDocuments.BackgroundImage
                        End If
                    Else
                        picVisualCustomizationSection.Image = Nothing
                    End If
                    picVisualCustomizationSection.SizeMode = PictureBoxSizeMode.StretchImage

                    If .ToolbarBackImage Then
                        If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet & "Customize\" & TemplateName & "-ToolbarBackground.png") Then
                            tsVisualCustomizationToolbarExample.BackgroundImage = DraviVo.ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Functions.ckConfig.RootPathGet & "Customize\" & TemplateName & "-ToolbarBackground.png", "FromStream")
                        Else
                            tsVisualCustomizationToolbarExample.BackgroundImage = oMainDesk.tsScanDocuments.BackgroundImage
                        End If

                    Else
                        tsVisualCustomizationToolbarExample.BackgroundImage = Nothing
                    End If
                    ' The three toolbar previews reuse the image object of the first preview, so
                    ' all four always show the same background.
                    tsVisualCustomizationToolbarExampleMain.BackgroundImage = tsVisualCustomizationToolbarExample.BackgroundImage
                    tsVisualCustomizationToolbarExampleThumbs.BackgroundImage = tsVisualCustomizationToolbarExample.BackgroundImage
                    tsVisualCustomizationToolbarExampleDocs.BackgroundImage = tsVisualCustomizationToolbarExample.BackgroundImage

                    If .ButtonBackImage Then

                        If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet & "\Customize\" & TemplateName & "-ButtonBackground.png") Then
                            btnVisualCustomizationButtonExample.BackgroundImage = DraviVo.ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Functions.ckConfig.RootPathGet & "\Customize\" & TemplateName & "-ButtonBackground.png", "FromStream")
                        Else
                            btnVisualCustomizationButtonExample.BackgroundImage = My.Resources.Resources.FondoBarra
                        End If
                        btnVisualCustomizationButtonExample.BackgroundImageLayout = ImageLayout.Stretch
                    Else
                        btnVisualCustomizationButtonExample.BackgroundImage = Nothing
                    End If

                    If .TitleBackImage Then
                        If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet & "\Customize\" & TemplateName & "-TitleBackground.png") Then
                            lblVisualCustomizationTitleExample.BackgroundImage = DraviVo.ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Functions.ckConfig.RootPathGet & "\Customize\" & TemplateName & "-TitleBackground.png", "FromStream")
                        Else
                            lblVisualCustomizationTitleExample.BackgroundImage = My.Resources.Resources.FondoBarra
                        End If
                        lblVisualCustomizationTitleExample.BackgroundImageLayout = ImageLayout.Stretch
                    Else
                        lblVisualCustomizationTitleExample.BackgroundImage = Nothing
                    End If

                    ' Only the toolbar colors are guarded here; a failure is logged through
                    ' TrackEx and the load goes on. The button and title colors further down are
                    ' not guarded, so an exception there ends in the outer Catch.
                    Try
                        tsVisualCustomizationToolbarExample.BackColor = Color.FromArgb(.ToolbarBackColor)
                        tsVisualCustomizationToolbarExample.ForeColor = Color.FromArgb(.ToolbarForeColor)
                    Catch ex As Exception
                        Functions.ckConfig.TrackEx(ex, 1, "") 'Color format exception
                    End Try

                    'Toolbar Main Buttons----------------------------------------
                    If .ToolbarMainButtons IsNot Nothing Then

                        ' Each item of the checked list is first unchecked and is checked again
                        ' only if its text equals an entry in the template list. Example: items
                        ' Scan, Save, Print with template list {Save} leave only Save checked. A
                        ' Nothing list leaves the current checks untouched, while an empty list
                        ' unchecks every item.
                        For nMainButt = 0 To clbVisualCustomizationMainButtons.Items.Count - 1
                            If .ToolbarMainButtons.Count = 0 Then
                                clbVisualCustomizationMainButtons.SetItemChecked(nMainButt, False)
                            Else 'We must check them in order to match the toolbar
                                clbVisualCustomizationMainButtons.SetItemChecked(nMainButt, False)
                                For Each ToolbarButton In .ToolbarMainButtons
                                    If ToolbarButton = CStr(clbVisualCustomizationMainButtons.Items(nMainButt)) Then
                                        clbVisualCustomizationMainButtons.SetItemChecked(nMainButt, True)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' Display style and text-image relation are restored by setting the combo text
                    ' to the stored strings.
                    cmbVisualCustomizationMainButtonsDisplayStyle.Text = .ToolbarMainButtonsDisplayStyle
                    cmbVisualCustomizationMainButtonsTextImageRelation.Text = .ToolbarMainButtonsTextImageRelation
                    ' A stored size of 0 is replaced by 32 for main buttons; thumbs use 16 and
                    ' document buttons use 32. A size outside the control's Minimum to Maximum
                    ' range makes the assignment throw, which sends the load to the outer Catch.
                    nupVisualCustomizationMainButtonsSize.Value = .ToolbarMainButtonsSize
                    If nupVisualCustomizationMainButtonsSize.Value = 0 Then
                        nupVisualCustomizationMainButtonsSize.Value = 32
                    End If
                    ' Each font is restored by passing the preview control's Font and the stored
                    ' font text to FontGetFromString.
                    DraviVo.ThImgOps.ThGdip.FontGetFromString(btnVisualCustomizationMainButtonsFont.Font, .ToolbarMainButtonsFont)

                    'Toolbar Thumbs Buttons----------------------------------------
                    If .ToolbarThumbsButtons IsNot Nothing Then

                        ' Same matching as for the main buttons, applied to the thumbs checked
                        ' list.
                        For nThumbsButt = 0 To clbVisualCustomizationThumbsButtons.Items.Count - 1
                            If .ToolbarThumbsButtons.Count = 0 Then
                                clbVisualCustomizationThumbsButtons.SetItemChecked(nThumbsButt, False)
                            Else 'We must check them in order to match the toolbar
                                clbVisualCustomizationThumbsButtons.SetItemChecked(nThumbsButt, False)
                                For Each ToolbarButton In .ToolbarThumbsButtons
                                    If ToolbarButton = CStr(clbVisualCustomizationThumbsButtons.Items(nThumbsButt)) Then
                                        clbVisualCustomizationThumbsButtons.SetItemChecked(nThumbsButt, True)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    cmbVisualCustomizationThumbsButtonsDisplayStyle.Text = .ToolbarThumbsButtonsDisplayStyle
                    cmbVisualCustomizationThumbsButtonsTextImageRelation.Text = .ToolbarThumbsButtonsTextImageRelation
                    nupVisualCustomizationThumbsButtonsSize.Value = .ToolbarThumbsButtonsSize
                    If nupVisualCustomizationThumbsButtonsSize.Value = 0 Then
                        nupVisualCustomizationThumbsButtonsSize.Value = 16
                    End If
                    DraviVo.ThImgOps.ThGdip.FontGetFromString(btnVisualCustomizationThumbsButtonsFont.Font, .ToolbarThumbsButtonsFont)

                    'Toolbar Document Buttons----------------------------------------
                    If .ToolbarDocumentButtons IsNot Nothing Then

                        ' Same matching again, for the document buttons list.
                        For nDocumentButt = 0 To clbVisualCustomizationDocumentButtons.Items.Count - 1
                            If .ToolbarDocumentButtons.Count = 0 Then
                                clbVisualCustomizationDocumentButtons.SetItemChecked(nDocumentButt, False)
                            Else 'We must check them in order to match the toolbar
                                clbVisualCustomizationDocumentButtons.SetItemChecked(nDocumentButt, False)
                                For Each ToolbarButton In .ToolbarDocumentButtons
                                    If ToolbarButton = CStr(clbVisualCustomizationDocumentButtons.Items(nDocumentButt)) Then
                                        clbVisualCustomizationDocumentButtons.SetItemChecked(nDocumentButt, True)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    cmbVisualCustomizationDocumentButtonsDisplayStyle.Text = .ToolbarDocumentButtonsDisplayStyle
                    cmbVisualCustomizationDocumentButtonsTextImageRelation.Text = .ToolbarDocumentButtonsTextImageRelation
                    nupVisualCustomizationDocumentButtonsSize.Value = .ToolbarDocumentButtonsSize
                    If nupVisualCustomizationDocumentButtonsSize.Value = 0 Then
                        nupVisualCustomizationDocumentButtonsSize.Value = 32
                    End If
                    DraviVo.ThImgOps.ThGdip.FontGetFromString(btnVisualCustomizationDocumentButtonsFont.Font, .ToolbarDocumentButtonsFont)

                    ' Button and title colors are stored as integers and turned into colors with
                    ' Color.FromArgb.
                    btnVisualCustomizationButtonExample.BackColor = Color.FromArgb(.ButtonBackColor)
                    btnVisualCustomizationButtonExample.ForeColor = Color.FromArgb(.ButtonForeColor)
                    DraviVo.ThImgOps.ThGdip.FontGetFromString(btnVisualCustomizationButtonExample.Font, .ButtonFont)

                    lblVisualCustomizationTitleExample.BackColor = Color.FromArgb(.TitleBackColor)
                    lblVisualCustomizationTitleExample.ForeColor = Color.FromArgb(.TitleForeColor)
                    DraviVo.ThImgOps.ThGdip.FontGetFromString(lblVisualCustomizationTitleExample.Font, .TitleFont)

                    ' Text and field fonts only change the sample labels; no images or colors go
                    ' with them.
                    DraviVo.ThImgOps.ThGdip.FontGetFromString(lblVisualCustomizationTextExample.Font, .TextFont)
                    DraviVo.ThImgOps.ThGdip.FontGetFromString(lblVisualCustomizationFieldExample.Font, .FieldFont)
                End With


                ' Runs only after every preview has been filled, so a half-applied template keeps
                ' the old flag values.
                bNewImageLogin = False
                bNewImageLogo = False
                bNewImageToolbar = False
                bNewImageButton = False
                bNewImageTitle = False

                Return True
            End If

        Catch ex As Exception
            ' The exception message gets the method name in front, and the function still returns
            ' False.
            errMsg = "ConfigTemplateGet: " & ex.Message
        End Try
    End Function

#End Region


End Class
