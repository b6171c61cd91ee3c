' Applies a visual template to the main form, covering window chrome, the main toolbar's fonts,
' logo, button visibility and display style. It then hands the same template to the thumbnails
' control and resizes everything. Control runs in this order: read configuration, load the
' template, apply generic styling, make a per-item pass over the toolbar, set the toolbar layout,
' customize the thumbnails, and resize. LastLayoutIDApplied is shared across calls so the same
' layout is not reapplied. Option Compare Text makes every string comparison here
' case-insensitive, including the item-name matches.
Option Compare Text
Imports System.Collections.Concurrent
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.IO.IsolatedStorage
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Xml.Serialization
Imports MelnoRo
Imports DraviVo
Imports DraviVo.ThImgOps

Partial Public Class ObdeRo


    ''' <summary>
    ''' Returns True when the layout is applied or skipped. After an exception it shows a message
    ''' and returns the default False. errMsg is received by value, so text written into it by
    ''' callees never reaches the caller.
    ''' </summary>
    Public Function Dralanex_VisualCustomization(layoutID As String, ByRef oMainForm As ObdeRo,
                                Optional oDralanexConfigVisualTemplate As ThDralanexConfigVisualTemplate = Nothing,
                                Optional hideMainButtons As List(Of String) = Nothing, Optional hideThumbsButtons As List(Of String) = Nothing, Optional hideDocumentViewerButtons As List(Of String) = Nothing, Optional errMsg As String = "") As Boolean

        Try

            ' A repeated layoutID is a no-op, and "DralanexDefaultGenerated" is never styled. The
            ' ID is recorded before any work, so a layout whose apply throws is not retried under
            ' the same ID.
            If LastLayoutIDApplied = layoutID OrElse layoutID = "DralanexDefaultGenerated" Then Return True
            LastLayoutIDApplied = layoutID

            Dim oDralanexConfig As ThDralanexConfig = Nothing
            Dim CfgRootFolderID As String = ""
            Dim CfgDocumentFolderID As String = ""
            ' Reads the current configuration into oDralanexConfig. Only its VisualCustomization
            ' settings are used below.
            ThImgOps.ThGdip.DralanexConfigGet(oDralanexConfig, CfgRootFolderID, CfgDocumentFolderID, False)

            With (oDralanexConfig)
                If .VisualCustomizationHideTitle Then
                    oMainForm.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
                End If
                If .VisualCustomizationFullScreen Then
                    oMainForm.Size = Windows.Forms.SystemInformation.PrimaryMonitorSize
                    oMainForm.WindowState = FormWindowState.Maximized
                    oMainForm.Location = New Point(0, 0)
                    ' Full screen also strips the border, so it covers the primary monitor from
                    ' the origin even without the hide-title flag.
                    oMainForm.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
                End If
                If .VisualCustomizationAllwaysOnTop Then
                    oMainForm.TopMost = True
                End If

                ' Loads the template named in the configuration into
                ' oDralanexConfigVisualTemplate, which the rest of this method styles from.
                ThImgOps.ThGdip.DralanexVisualCustomizationGet(oDralanexConfigVisualTemplate, .VisualCustomizationTemplate, "")
                ' Generic styling runs before the per-item pass, so the fonts and sizes set below
                ' override it.
                ThImgOps.ThGdip.DralanexVisualCustomizationStylingFromTemplate(oDralanexConfigVisualTemplate.TemplateName, oMainForm, oDralanexConfigVisualTemplate, errMsg)

                With oDralanexConfigVisualTemplate
                    ' Each item is handled late-bound, so members such as i.font resolve at run
                    ' time. An error outside the inner Try ends the whole method in the outer
                    ' Catch.
                    For Each i In oMainForm.tsScanDocuments.Items
                        If .ToolbarMainButtonsFont IsNot Nothing Then
                            ThImgOps.ThGdip.FontGetFromString(i.font, .ToolbarMainButtonsFont)
                        End If
                        Select Case i.name
                            Case "lblLogoStatus"
                                Dim oPictureTo As Bitmap
                                ' The logo is looked up as <root>Customize\<template>-AppLogo.png.
                                ' Without that file the FondoBlanco resource is shown instead.
                                If My.Computer.FileSystem.FileExists(Functions.ckConfig.RootPathGet() & "Customize\" & .TemplateName & "-AppLogo.png") Then
                                    oPictureTo = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(Functions.ckConfig.RootPathGet() & "Customize\" & .TemplateName & "-AppLogo.png", "FromStream")
                                Else
                                    oPictureTo = My.Resources.FondoBlanco
                                End If
                                ' The previous background image is disposed before it is replaced,
                                ' so its bitmap is released.
                                If i.backgroundimage IsNot Nothing Then i.backgroundimage.dispose()
                                i.backgroundimage = oPictureTo
                                i.autosize = False
                                ' Keeps the logo's aspect ratio at the button height. For example,
                                ' a 300x100 logo with size 32 becomes 96 wide and 32 high.
                                i.size = New Size((oPictureTo.Width * .ToolbarMainButtonsSize) / oPictureTo.Height, .ToolbarMainButtonsSize)
                                ' A transparent fore color hides the label's text while the logo
                                ' stays visible.
                                If Not (.ToolbarMainLogoShowStats) Then
                                    i.ForeColor = Color.Transparent
                                Else
                                    i.ForeColor = Color.FromArgb(.ToolbarForeColor)
                                End If
                            Case "lblUpgradeDralanex"
                                i.visible = False
                            ' These items keep whatever state they already had. lblUpgradeDralanex
                            ' never reaches this Case, because the earlier Case matches it first
                            ' and hides it.
                            Case "lblPurchasePro", "lblUpgradeDralanex", "btnConfigApp", "btnConfigWorkset", "btnWorksetNew", "btnWorksetImportXML", "txtDocSearchCriteria"
                            Case "txtDocCurrent", "txtDocsTotal"
                                i.Font = New Font("Segoe UI", 13, FontStyle.Bold)
                            Case "cmbWorkSet", "cmbBatches"
                                i.Font = New Font("Segoe UI", 9, FontStyle.Bold)
                            Case Else
                                Select Case i.name
                                    ' The import buttons keep their current visibility. Every
                                    ' other generic item is forced visible and may be hidden again
                                    ' further down.
                                    Case "btnBatchImportFromTh", "btnBatchImportFromSp", "btnBatchImportFromMail", "btnBatchImportFromFTP"
                                    Case Else
                                        i.visible = True
                                End Select
                                ' A failure while styling one item is ignored, and the loop moves
                                ' on to the next item.
                                Try
                                    Select Case .ToolbarMainButtonsDisplayStyle
                                        Case "ImageAndText"
                                            i.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                                        Case "Text"
                                            i.DisplayStyle = ToolStripItemDisplayStyle.Text
                                        Case Else
                                            ' The default is image-only when the item has an image
                                            ' and text-only otherwise, so an imageless button
                                            ' never renders blank.
                                            If i.image Is Nothing Then i.DisplayStyle = ToolStripItemDisplayStyle.Text Else i.DisplayStyle = ToolStripItemDisplayStyle.Image
                                    End Select
                                    Select Case .ToolbarMainButtonsTextImageRelation
                                        Case "ImageBeforeText"
                                            i.TextImageRelation = TextImageRelation.ImageBeforeText
                                        Case "ImageAboveText"
                                            i.TextImageRelation = TextImageRelation.ImageAboveText
                                        Case "Overlay"
                                            i.TextImageRelation = TextImageRelation.Overlay
                                        Case "TextAboveImage"
                                            i.TextImageRelation = TextImageRelation.TextAboveImage
                                        Case "TextBeforeImage"
                                            i.TextImageRelation = TextImageRelation.TextBeforeImage
                                        Case Else
                                            i.TextImageRelation = TextImageRelation.ImageBeforeText
                                    End Select

                                    ' Both lists only hide items. A name found in the template
                                    ' list or in hideMainButtons stays hidden.
                                    For Each j In .ToolbarMainButtons
                                        If i.Name = j Then
                                            i.visible = False
                                        End If
                                    Next
                                    If hideMainButtons IsNot Nothing Then
                                        For Each j In hideMainButtons
                                            If i.Name = j Then
                                                i.visible = False
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                End Try
                        End Select
                        ' Text-only items get top and bottom padding of one third of the gap
                        ' between the button size and the font size. For example, size 32 and font
                        ' 9 give 23/3 ≈ 7.67, which converts to 8.
                        If i.image Is Nothing Then
                            If .ToolbarMainButtonsSize - i.font.size > 0 Then
                                i.Padding = New Padding(0, (.ToolbarMainButtonsSize - i.font.size) / 3,
                                                        0, (.ToolbarMainButtonsSize - i.font.size) / 3)
                            End If
                        End If
                    Next
                    ' Flow docks the toolbar at the top and autosizes it, so wrapped rows grow its
                    ' height. Otherwise it keeps a fixed size and sends extra items to the
                    ' overflow menu.
                    If .ToolbarMainButtonsLayout = "Flow" Then
                        oMainForm.tsScanDocuments.Dock = DockStyle.Top
                        oMainForm.tsScanDocuments.AutoSize = True
                        oMainForm.tsScanDocuments.LayoutStyle = ToolStripLayoutStyle.Flow
                    Else
                        oMainForm.tsScanDocuments.Dock = DockStyle.None
                        oMainForm.tsScanDocuments.AutoSize = False
                        oMainForm.tsScanDocuments.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
                    End If
                    oMainForm.tsScanDocuments.ImageScalingSize = New Size(.ToolbarMainButtonsSize, .ToolbarMainButtonsSize)
                    ' Matches the toolbar width to the form so the Flow wrapping and the overflow
                    ' use the full width.
                    oMainForm.tsScanDocuments.Width = oMainForm.Width
                End With
                oMainForm.tsScanDocuments.ResumeLayout(False)
                ' Lays the toolbar out again with the new item sizes and layout style.
                oMainForm.tsScanDocuments.PerformLayout()
                oMainForm.tsScanDocuments.ResumeLayout(False)
                oMainForm.tsScanDocuments.PerformLayout()

                ' Passes the template and the thumbs and viewer hide lists on to the thumbnails
                ' control.
                oMainForm.oThThumbs.VisualCustomization(oDralanexConfigVisualTemplate, hideThumbsButtons, hideDocumentViewerButtons, errMsg)

            End With

            ' Controls are resized last because the toolbar height may have changed.
            oMainForm.ResizeControls()
            oMainForm.oThThumbs.PrepareControlUi(Nothing, Nothing)
            oMainForm.oThThumbs.oThDocumentViewer.ResizeControls()

            Return True
        Catch ex As Exception
            ShowMsg("Error Dralanex_VisualCustomization: " & ex.Message, MessageBoxButtons.OK, "Dralanex Software", 0)
        End Try

    End Function
    ''' <summary>
    ''' Clears mainList first so repeated calls do not add duplicates, then lists the toolbar item
    ''' names minus four excluded items. Filling the thumbs and document lists is delegated to the
    ''' thumbnails control. No value is returned.
    ''' </summary>
    Public Shared Function Dralanex_VisualCustomizationFillLists(ByRef mainForm As ObdeRo, mainList As CheckedListBox, ByRef thumbsList As CheckedListBox, ByRef documentList As CheckedListBox)
        mainList.items.clear()
        For Each i In mainForm.tsScanDocuments.Items
            Select Case i.name
                Case "btnConfigApp", "btnConfigWorkset", "lblPurchasePro", "txtDocSearchCriteria"
                Case Else
                    mainList.Items.Add(i.Name)
            End Select
        Next
        mainForm.oThThumbs.RefreshToolbars(thumbsList, documentList)
    End Function

End Class
