' Provides shared helpers that turn fonts into text, load a visual customization template, restyle
' a WinForms control tree from it, and save bitmap copies. The styling path starts in
' DralanexVisualCustomizationGet, which returns either a template read from its named XML file or
' a built-in default. DralanexVisualCustomizationStylingFromTemplate then resolves that template's
' images, fonts and colors. It hands them to DralanexVisualCustomizationStyling, which walks the
' controls recursively. Option Compare Text makes every string comparison here case-insensitive,
' and the name and type-name matches in that walk depend on it.
Option Compare Text
Imports System.Security
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace ThImgOps
Partial Public Class ThGdip


    'Font>>String

    Public Shared Sub FontToString(ByRef fontString As String, oFont As Font)
        ' The converter produces a culture-invariant string, so the text does not depend on the
        ' current culture's list or decimal separators. Any exception is swallowed, and fontString
        ' then keeps whatever the caller passed in.
        Dim converter As New FontConverter
        Try
            fontString = converter.ConvertToInvariantString(oFont)
        Catch ex As Exception

        End Try
    End Sub

#Region "Visual Styling"

    ''' <summary>
    ''' Loads a visual customization template by name, or builds a default one
    ''' </summary>
    Public Shared Function DralanexVisualCustomizationGet(
                                                        ByRef oThDralanexConfig As ThDralanexConfigVisualTemplate,
                                                        Optional ByRef configName As String = "",
                                                        Optional ByRef errMsg As String = ""
                                ) As Boolean
        Try
            ' configName is ByRef, so when it comes in empty the caller gets back the template
            ' name taken from the main configuration. If DralanexConfigGet leaves thDralanexConfig
            ' as Nothing, reading its property throws and the Catch returns False.
            If configName = "" Then
                Dim thDralanexConfig As ThDralanexConfig = Nothing
                DralanexConfigGet(thDralanexConfig, "", "", False)
                configName = thDralanexConfig.VisualCustomizationTemplate
            End If
            If configName <> "" Then
                ' For example, a name of Dark resolves to RootPathGet followed by
                ' Customize\Dark.XML.
                Dim configNamePath As String = ckConfig.RootPathGet & "Customize\" & configName & ".XML"
                If File.Exists(configNamePath) Then
                    ' The flag records whether the object was created here. A failed load then
                    ' does not hand the caller a template it never supplied. A caller-supplied
                    ' object is returned as it stands after a failed load.
                    Dim createdHere As Boolean = oThDralanexConfig Is Nothing
                    If oThDralanexConfig Is Nothing Then oThDralanexConfig = New ThDralanexConfigVisualTemplate
                    If ImgOpsCreateObjectFromXml(configNamePath, oThDralanexConfig, errMsg) Then
                        Return True
                    End If
                    If createdHere Then oThDralanexConfig = Nothing
                End If
                ' Reached when the file is missing or the XML load fails. A template the caller
                ' passed in is kept as it is, so the default below is
                ' built only when the caller passed Nothing.
                If oThDralanexConfig IsNot Nothing Then Return True
            End If
            ' This default is used when no name is configured, or when the file is absent or fails
            ' to load and the caller passed Nothing. Colors are stored as the decimal text of
            ' ToArgb, e.g. Color.Black gives "-16777216", and
            ' DralanexVisualCustomizationStylingFromTemplate turns that text back into a color
            ' with Color.FromArgb.
            oThDralanexConfig = New ThDralanexConfigVisualTemplate With {
                    .SectionBackImage = True,
                    .DefaultFont = "Segoe UI, 8pt",
                    .TemplateName = "DralanexDefaultGenerated",
                    .ToolbarBackImage = True,
                    .ToolbarBackColor = Color.Transparent.ToArgb.ToString,
                    .ToolbarForeColor = Color.Black.ToArgb.ToString,
                    .ToolbarMainLogoShowStats = True,
                    .ToolbarMainButtonsLayout = "Flow",
                    .ToolbarMainButtonsDisplayStyle = "Image",
                    .ToolbarMainButtonsTextImageRelation = "",
                    .ToolbarMainButtons = New List(Of String)(),
                    .ToolbarMainButtonsSize = 32,
                    .ToolbarMainButtonsFont = "Segoe UI; 10pt",
                    .ToolbarThumbsButtons = New List(Of String)(),
                    .ToolbarThumbsButtonsLayout = "Flow",
                    .ToolbarThumbsButtonsDisplayStyle = "Contextual",
                    .ToolbarThumbsButtonsTextImageRelation = "",
                    .ToolbarThumbsButtonsSize = 24,
                    .ToolbarThumbsButtonsFont = "Segoe UI, 8pt",
                    .ToolbarDocumentButtons = New List(Of String)(),
                    .ToolbarDocumentButtonsLayout = "Flow",
                    .ToolbarDocumentButtonsDisplayStyle = "Image",
                    .ToolbarDocumentButtonsTextImageRelation = "",
                    .ToolbarDocumentButtonsSize = 24,
                    .ToolbarDocumentButtonsFont = "Segoe UI, 8pt",
                    .ButtonBackImage = True,
                    .ButtonBackColor = Color.Transparent.ToArgb.ToString,
                    .ButtonForeColor = Color.Black.ToArgb.ToString,
                    .ButtonFont = "Segoe UI, 9pt",
                    .TitleBackImage = True,
                    .TitleBackColor = Color.Transparent.ToArgb.ToString,
                    .TitleForeColor = Color.Black.ToArgb.ToString,
                    .TitleFont = "Segoe UI, 8pt, Bold=True",
                    .TextFont = "Segoe UI, 8pt",
                    .FieldFont = "Segoe UI, 8pt"
                    }
            Return True
        Catch ex As Exception
            ' On failure oThDralanexConfig may be left as it was on entry, or partly set.
            DralanexTrackLog("DRALANEX", "ThGdip.VisualCustomizationGet", 2, 1, ex.Message)
            ' errMsg is not set on this path; the exception message only reaches the log.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Styles one control by its runtime type, then recurses into its Controls collection, passing
    ''' the same images, fonts and colors down. Every member access is late-bound through Object, so
    ''' any control type is accepted, but a missing member only shows up as a runtime exception.
    ''' </summary>
    Public Shared Function DralanexVisualCustomizationStyling(
                                ByRef oContainerObject As Object,
                                sectionImage As Image,
                                toolbarImage As Image,
                                toolbarBackColor As Color,
                                toolbarForeColor As Color,
                                buttonBackGroundImage As Image,
                                buttonFont As Font,
                                buttonBackColor As Color,
                                buttonForeColor As Color,
                                titleBackGroundImage As Image,
                                titleFont As Font,
                                titleBackColor As Color,
                                titleForeColor As Color,
                                textFont As Font,
                                fieldFont As Font
                                ) As Boolean

        Try
            ' Controls listed by name are left alone entirely. The Return comes before the
            ' recursion, so their children are not styled either.
            Select Case oContainerObject.name
                Case "Panel_WorkSet", "colorFrameLabel", "colorFrameAlternativeLabel", "colorFrameSelectedLabel", "colorFrame", "colorFrameAlternative", "colorFrameSelected", "tsWorkSetConfig", "tsConfigureDataExtraction"
                    Return True
                Case "tsScanDocuments", "lblLogoStatus", "lblRequestMsg", "lblAction", "lblProcesing", "btnBatchInputFilesystemCancel"
                    Return True
                Case "tsVisualCustomization"
                    Return True
                Case "btnSpecialButton", "lblRequestMsg"
                    Return True
                Case "gbBatchFields", "gbBatchFields", "gbPageFields", "lblErrorDescription", "lblFieldsBatch", "lblFieldsDocs", "lblFieldsPage"
                    Return True
                Case "tsConfig", "tsTemplate", "tsTestPage", "tsFieldOCRCleanUpRuleCleaned", "tsFieldOCRCleanUpRuleRaw", "tsOCRFieldCleanUpRaw", "tsFieldOCRCleanUpRuleCleaned", "btnConfigOCRZoneAdv", "btnConfigZoomImageAdv", "btnFieldOCRCleanUpScriptingNew", "btnRecognizePerScriptingTestTemplate"
                    Return True
                Case "ThWorkbench"
                    Return True
                Case "cmbFieldList"
                    Return True
            End Select

            With oContainerObject
                ' A string Tag of NoStylize opts a control out the same way, children included.
                ' The type check comes first because comparing a non-string Tag such as an Integer
                ' with this text would throw under late binding.
                If .tag IsNot Nothing AndAlso .tag.GetType.ToString = "System.String" AndAlso .tag = "NoStylize" Then Return True
                ' Matching is on the exact runtime type name, so a class derived from Button falls
                ' through unstyled, though its children are still visited. Panel and
                ' ToolStripComboBoxControl are listed only so that they do nothing here.
                Select Case .GetType.Name
                    Case "Panel"
                    Case "TabControl"
                        Dim theTabControl As TabControl = oContainerObject
                        ' Each tab page gets the section image, stretched. The page's previous
                        ' background image is disposed first so repeated passes do not keep old
                        ' images alive.
                        For Each tPage In theTabControl.TabPages
                            If tPage.BackgroundImage IsNot Nothing Then tPage.BackgroundImage.dispose
                            tPage.BackgroundImage = sectionImage
                            tPage.BackgroundImageLayout = ImageLayout.Stretch
                        Next
                    ' This case matches the ToolStrip type name despite the lower-case s, because
                    ' the comparison is case-insensitive; CheckedListbox below matches the same
                    ' way.
                    Case "Toolstrip"
                        If .BackgroundImage IsNot Nothing Then .BackgroundImage.dispose
                        .BackgroundImage = toolbarImage
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .ForeColor = toolbarForeColor
                        .backcolor = toolbarBackColor
                    Case "Label", "CheckBox"
                        ' Chooses between body-text and title styling. An untitled control whose
                        ' back color is unnamed, such as one built from an ARGB value, or is
                        ' Control or Transparent only gets textFont. Any other named back color,
                        ' such as Red, makes it a title. The GoTo skips the rest of the Select but
                        ' not the recursion below.
                        If Not .tag = "Title" Then
                            If Not .backcolor.IsNamedColor Then .font = textFont : GoTo DralanexVCFS_DoesNothing
                            Select Case .backcolor.name
                                Case "Control", "Transparent"
                                    .font = textFont : GoTo DralanexVCFS_DoesNothing
                            End Select
                        End If
                        ' Titles get the full title set. A Nothing image from the template simply
                        ' clears the background.
                        If .BackgroundImage IsNot Nothing Then .BackgroundImage.dispose
                        .backgroundimage = titleBackGroundImage
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .ForeColor = titleForeColor
                        .backcolor = titleBackColor
                        ' The fallback Font replaces only this call's copy of the parameter. It
                        ' therefore reaches this control's descendants but not its siblings, each
                        ' of which builds its own.
                        If titleFont Is Nothing Then titleFont = New Font("Segoe UI", 8, FontStyle.Bold)
                        .font = titleFont
                        ' Tagging the control as Title makes a later pass style it as a title
                        ' again. Without the tag, its new titleBackColor, if unnamed or
                        ' Transparent, would send it to the text branch.
                        .tag = "Title"
                    ' Input-style controls only get textFont; their colors keep their designed
                    ' values.
                    Case "ListView", "CheckedListbox", "TextBox", "RichTextBox", "ComboBox", "RadioButton", "NumericUpDown"
                        .font = textFont
                    Case "Button"
                        If .BackgroundImage IsNot Nothing Then .BackgroundImage.dispose
                        .BackgroundImage = buttonBackGroundImage
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .Font = buttonFont
                        .ForeColor = buttonForeColor
                        .backcolor = buttonBackColor
                    Case "ToolStripComboBoxControl"
                End Select
DralanexVCFS_DoesNothing:
            End With
            ' Recursion runs for every control not returned early above, including those whose
            ' type matched no case. Each call has its own Try, so an exception in one child is
            ' logged and its siblings are still styled. The child call's return value is ignored.
            For Each subContainer In oContainerObject.controls
                Call DralanexVisualCustomizationStyling(
                                subContainer,
                                sectionImage,
                                toolbarImage,
                                toolbarBackColor,
                                toolbarForeColor,
                                buttonBackGroundImage,
                                buttonFont,
                                buttonBackColor,
                                buttonForeColor,
                                titleBackGroundImage,
                                titleFont,
                                titleBackColor,
                                titleForeColor,
                                textFont,
                                fieldFont
                                )
            Next
        Catch ex As Exception
            ' Only the log receives the message; the function then returns its default value,
            ' False.
            DralanexTrackLog("DRALANEX", "ThGdip.VisualCustomizationStyling", 2, 1, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Turns a template into concrete images, fonts and colors and applies them to oContainerObject
    ''' and all its descendants that are not skipped.
    ''' </summary>
    Public Shared Function DralanexVisualCustomizationStylingFromTemplate(
                        configID As String,
                        ByRef oContainerObject As Object,
                        oTemplateConfig As ThDralanexConfigVisualTemplate,
                        ByRef errMsg As String
                                ) As Boolean

        Try
            If oTemplateConfig Is Nothing Then
                errMsg = "Dralanex_VisualCustomizationStylingFromTemplate: No template"
                Return False
            End If
            Dim sectionImage As Bitmap
            Dim toolbarImage As Bitmap
            Dim buttonImage As Bitmap
            Dim titleImage As Bitmap
            With oTemplateConfig
                ' Each background comes from a Customize PNG named after the template, such as
                ' Dark-SectionBackground.png, when that file exists, and from a built-in resource
                ' otherwise. When a flag is False the variable stays Nothing, so the matching
                ' controls end up with no background image.
                If .SectionBackImage Then
                    If File.Exists(ckConfig.RootPathGet & "Customize\" & .TemplateName & "-SectionBackground.png") Then
                        sectionImage = ImgOpsGetReadOnlyBitmapFromFile(ckConfig.RootPathGet & "Customize\" & .TemplateName & "-SectionBackground.png", "FromStream")
                    Else
                        sectionImage = My.Resources.Fondos_06
                    End If
                End If
                If .ToolbarBackImage Then
                    If File.Exists(ckConfig.RootPathGet & "Customize\" & .TemplateName & "-ToolbarBackground.png") Then
                        toolbarImage = ImgOpsGetReadOnlyBitmapFromFile(ckConfig.RootPathGet & "Customize\" & .TemplateName & "-ToolbarBackground.png", "FromStream")
                    Else
                        toolbarImage = My.Resources.Fondos_05
                    End If
                End If
                If .ButtonBackImage Then
                    If File.Exists(ckConfig.RootPathGet & "Customize\" & .TemplateName & "-ButtonBackground.png") Then
                        buttonImage = ImgOpsGetReadOnlyBitmapFromFile(ckConfig.RootPathGet & "Customize\" & .TemplateName & "-ButtonBackground.png", "FromStream")
                    Else
                        buttonImage = My.Resources.Fondos_03
                    End If
                End If
                If .TitleBackImage Then
                    If File.Exists(ckConfig.RootPathGet & "Customize\" & .TemplateName & "-TitleBackground.png") Then
                        titleImage = ImgOpsGetReadOnlyBitmapFromFile(ckConfig.RootPathGet & "Customize\" & .TemplateName & "-TitleBackground.png", "FromStream")
                    Else
                        titleImage = My.Resources.Fondos_06
                    End If
                End If
                Dim buttonFont As Font
                Dim titleFont As Font
                Dim textFont As Font
                Dim fieldFont As Font
                ' FontGetFromString parses each font from the template's text, and whatever it
                ' leaves in the variable is passed on. Inside the walk, a Nothing titleFont is
                ' replaced with Segoe UI 8pt bold.
                FontGetFromString(buttonFont, .ButtonFont)
                FontGetFromString(titleFont, .TitleFont)
                FontGetFromString(textFont, .TextFont)
                FontGetFromString(fieldFont, .FieldFont)

                ' Each color string is converted implicitly to Integer for Color.FromArgb. For
                ' example, "16777215" (Color.Transparent.ToArgb) becomes white with alpha 0. A
                ' non-numeric string throws, and the Catch below reports it in errMsg.
                Call DralanexVisualCustomizationStyling(
                                oContainerObject,
                                sectionImage,
                                toolbarImage,
                                Color.FromArgb(.ToolbarBackColor),
                                Color.FromArgb(.ToolbarForeColor),
                                buttonImage,
                                buttonFont,
                                Color.FromArgb(.ButtonBackColor),
                                Color.FromArgb(.ButtonForeColor),
                                titleImage,
                                titleFont,
                                Color.FromArgb(.TitleBackColor),
                                Color.FromArgb(.TitleForeColor),
                                textFont,
                                fieldFont
                                )
            End With
            ' Returns True once the walk finishes, whatever the walk itself returned.
            Return True
        Catch ex As Exception
            errMsg = "Dralanex_VisualCustomizationStylingFromTemplate: " & ex.Message
            Return False
        End Try
    End Function

#End Region


    Public Shared Function ImgOpsSaveBitmapAs(
                                oBitmap As Bitmap,
                                destinationPath As String,
                                destinationFormat As ImageFormat,
                                ByRef errMsg As String
                            ) As Boolean

        Try
            ' New Bitmap(oBitmap) draws the source into a fresh 32bpp ARGB bitmap, so the file is
            ' written from that copy and oBitmap itself is not touched. The Using block disposes
            ' the copy even when Save throws.
            Using tmpBitmap As New Bitmap(oBitmap)
                tmpBitmap.Save(destinationPath, destinationFormat)
                tmpBitmap.Dispose()
            End Using
            Return True
        Catch ex As Exception
            ' The failure reason goes to errMsg and False is returned; nothing is logged.
            errMsg = ex.Message
            Return False
        End Try
    End Function

End Class
End Namespace
