' Shared Windows Forms helpers for the partial ThGdip class. They write a JSON reference to a
' chosen scripting DLL into a text box, and fill a combo box from a localized cleanup-rules file.
' They run page recognition against a library and can open the recognition setup form, size list
' view columns, and ask the user for bracketed placeholder values. They also assign tab order by
' screen position. Option Compare Text makes the InStr, Replace and Split calls below
' case-insensitive.
Option Compare Text
Namespace ThImgOps
Partial Public Class ThGdip
    ''' <summary>
    ''' A cancelled dialog leaves FileName empty, which fails the File.Exists check and returns
    ''' False. Any exception is swallowed and also returns False.
    ''' </summary>
    Public Shared Function UiScriptingLoadDll(ByRef openFileDialog As OpenFileDialog, ByRef txtCodeScript As RichTextBox, baseScript As String) As Boolean
        Try
            openFileDialog.Filter = "dll|*.dll"
            openFileDialog.FileName = ""
            openFileDialog.ShowDialog()
            Dim fileName = openFileDialog.FileName
            If IO.File.Exists(fileName) Then
                ' For example "C:\x\Foo.dll" with baseScript "DralanexScriptBaseA" yields "Foo"
                ' here and the assembly name "Foo.DralanexScripting.DralanexScriptA".
                Dim [nameSpace] = IO.Path.GetFileNameWithoutExtension(openFileDialog.FileName)
                ' Backslashes are doubled for the JSON text. The assembly name is the DLL file
                ' name plus ".DralanexScripting." plus baseScript with "DralanexScriptBase" turned
                ' into "DralanexScript".
                txtCodeScript.Text = "{""DllFilePath"": """ & Replace(fileName, "\", "\\") & """,""AsemblyName"":""" & [nameSpace] & ".DralanexScripting." & Replace(baseScript, "DralanexScriptBase", "DralanexScript") & """}"
                Return True
            End If
            Return False
        Catch excp As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' The rules file is looked up in the executable's folder under the configured language suffix
    ''' first. It then tries the current culture name (such as "es-ES"), then "es", then "en".
    ''' </summary>
    Public Shared Function UiCleanUpRules(cleanUpRuleCombo As ComboBox)
        Try
            Dim filePath = IO.Path.GetDirectoryName(Application.ExecutablePath) & "\DralanexCleanUpRules." & Functions.ckConfig.oDralanexConfig.GeneralLanguage
            If Not IO.File.Exists(filePath) Then
                Dim currentUiLanguage = Application.CurrentCulture.Name
                If IO.File.Exists(IO.Path.GetDirectoryName(Application.ExecutablePath) & "\DralanexCleanUpRules." & currentUiLanguage) Then
                    filePath = IO.Path.GetDirectoryName(Application.ExecutablePath) & "\DralanexCleanUpRules." & currentUiLanguage
                ElseIf IO.File.Exists(IO.Path.GetDirectoryName(Application.ExecutablePath) & "\DralanexCleanUpRules.es") Then
                    filePath = IO.Path.GetDirectoryName(Application.ExecutablePath) & "\DralanexCleanUpRules.es"
                ElseIf IO.File.Exists(IO.Path.GetDirectoryName(Application.ExecutablePath) & "\DralanexCleanUpRules.en") Then
                    filePath = IO.Path.GetDirectoryName(Application.ExecutablePath) & "\DralanexCleanUpRules.en"
                Else
                    ' filePath still names the missing configured-language file here, so the combo
                    ' box below is left untouched.
                    ShowMsg("Localization rules file not available!", MessageBoxButtons.OKCancel, "DralanexUI", 0, Nothing)
                End If
            End If
            If IO.File.Exists(filePath) Then
                ' Items are cleared only once a file is found, so a failed lookup keeps the
                ' previous list.
                cleanUpRuleCombo.Items.Clear()
                Dim ruleFileContent = IO.File.ReadAllText(filePath)
                ' Each CRLF-separated line becomes one item, so a trailing CRLF adds an empty last
                ' item and an LF-only file yields a single item.
                Dim ruleList = Split(ruleFileContent, vbCrLf)
                For Each rule In ruleList
                    cleanUpRuleCombo.Items.Add(rule)
                Next
            End If
        Catch excp As Exception
            ShowMsg("Localization rules file not available!", MessageBoxButtons.OKCancel, "DralanexUI", 0, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Returns False only when running as a service or when there is no page. Otherwise it returns
    ''' True whether or not the page was recognized.
    ''' </summary>
    Public Shared Function UiCommonRecognizeDoc(oThPage As ThDocumentPage, libraryRecognitionPath As String, oThFields As List(Of ThField),
                               Optional oImageRecognitionLibrary As List(Of ThImgRecognitionConfig) = Nothing,
                               Optional askIfOpenConfigModule As Boolean = True) As Boolean
        Dim msg As String
        Dim errorDescription As String = ""
        Dim oThConfigRecognized As ThImgRecognitionConfig = Nothing
        Dim oThTemplateRecognized As ThImgRecognitionTemplate = Nothing
        Dim variableRead As String = ""
        Dim configRecognized As String = Nothing
        Dim templateRecognized As String = Nothing
        If Functions.ckConfig.runningAsService Then
            Return False
        End If
        If oThPage Is Nothing Then
            ShowMsg("No page to recognize!", MessageBoxButtons.OKCancel, "Dralanex Software", 0, Nothing)
            Return False
        End If
        If oImageRecognitionLibrary Is Nothing Then
            ' With no library supplied, RecoLoadLibraryFromPath is called with the path before
            ' recognition.
            RecoLoadLibraryFromPath(libraryRecognitionPath, oImageRecognitionLibrary, errorDescription)
        End If
        If oThPage.RecognizePageWithLibrary(oImageRecognitionLibrary, "", oThConfigRecognized, oThTemplateRecognized, variableRead, False, Nothing, "") Then
            configRecognized = oThConfigRecognized.ConfigName
            templateRecognized = oThTemplateRecognized.TemplateName
            msg = MelnoRo.Localizations.ckLocalizations.ImageRecognitionDocumentRecognized & configRecognized & vbCrLf & MelnoRo.Localizations.ckLocalizations.ImageRecognitionTemplateRecognized & templateRecognized & vbCrLf
        Else
            ' Cleared so the failure message shows no partial value from the recognition attempt.
            variableRead = ""
            msg = "Página no reconocida: "
        End If

        If askIfOpenConfigModule Then
            ' Only a Yes answer opens the setup form; No and Cancel end without further action.
            If ShowMsg(msg & vbCrLf & variableRead & vbCrLf & MelnoRo.Localizations.ckLocalizations.ImgOps_UICommon_RecognizeDoc_OpenRecoLibrary, MessageBoxButtons.YesNoCancel, "Dralanex Software", 0, Nothing) = MsgBoxResult.Yes Then
                Dim worksetName = ""
                ' The workset name stays empty when the page has no parent document or batch.
                If oThPage.DocumentParentGet() IsNot Nothing AndAlso oThPage.DocumentParentGet().BatchParentGet() IsNot Nothing Then
                    worksetName = oThPage.DocumentParentGet().BatchParentGet().WorksetName
                End If
                Dim openForm = New frmImageRecongnition(worksetName)

                openForm.ShowForm(libraryRecognitionPath, oThFields, configRecognized, templateRecognized, oThPage.PagePath, oThPage)
                Try
                    ' The batch reloads its library from the same directory. Failures here are
                    ' ignored, including a page without a document or batch.
                    oThPage.DocumentParentGet().BatchParentGet().RecognitionLibraryLoadFromDirectory(libraryRecognitionPath, errorDescription)
                Catch excp As Exception

                End Try
            End If
        Else
            ShowMsg(msg & vbCrLf & variableRead & vbCrLf, MessageBoxButtons.OKCancel, "Dralanex Software", 0, Nothing)
        End If
        Return True
    End Function
    Public Shared Sub UiCommonAutoResizeListViewColumns(oListViewObj As ListView)
        For Each column As ColumnHeader In oListViewObj.Columns
            ' ColumnContent sizes each column to its widest item text.
            column.AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        Next
    End Sub
    ''' <summary>
    ''' Each pass takes the text between the first "[" and the first "]" and prompts for it. It then
    ''' replaces every occurrence of that bracketed name. For example "img_[Year]_[Num]" asks for
    ''' Year, then Num. If "]" comes before "[", Mid gets a negative length and throws, which
    ''' returns False. An answer containing brackets triggers further prompts.
    ''' </summary>
    Public Shared Function UiCommonDecipherStringInteract(ByRef string2Decipher As String) As Boolean
        Try
            While InStr(string2Decipher, "[") > 0 AndAlso InStr(string2Decipher, "]") > 0
                Dim variableName = Mid(string2Decipher, InStr(string2Decipher, "[") + 1, InStr(string2Decipher, "]") - InStr(string2Decipher, "[") - 1)
                Dim valueInteract = InputBox(variableName, "Importar imagenes")
                string2Decipher = Replace(string2Decipher, "[" & variableName & "]", valueInteract)
            End While

            Return True
        Catch excp As Exception
            Return False
        End Try
    End Function
    Public Shared Sub UiCommonTabIndexForm(ByRef oForm As Object)
        ' The form is late-bound, and an error in one top-level control does not stop the rest.
        For Each objectGroup In oForm.Controls
            Try

                UiCommonTabIndexObject(objectGroup)
            Catch excp As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Orders the children top to bottom, then left to right, by a key of -(y*10000) - x sorted
    ''' descending. For example (10,5) gives -50010, (20,5) gives -50020 and (0,8) gives -80000, so
    ''' the order is (10,5), (20,5), (0,8). Rows stay separate while x is below 10000.
    ''' </summary>
    Public Shared Sub UiCommonTabIndexObject(ByRef oObject As Object)
        Try

            Dim tabIndex As Integer = 0
            Dim maxIndexY As Integer = 0
            Dim tabIndexDic As New Dictionary(Of Object, Decimal)
            For Each oComponent In oObject.Controls
                Try
                    ' The base index is the first nonzero TabIndex met, or 0 if every child has 0.
                    If tabIndex = 0 Then
                        tabIndex = oComponent.tabindex
                    End If
                    Dim progressiveIndex As Long = (-(oComponent.location.y * 10000)) - (oComponent.location.x)
                    If progressiveIndex > maxIndexY Then
                        maxIndexY = progressiveIndex
                    End If
                    ' A child whose Location or TabIndex cannot be read is skipped and gets no new
                    ' index.
                    tabIndexDic.Add(oComponent, progressiveIndex)
                Catch excp As Exception

                End Try
            Next
            Dim sortedDict = (From entry In tabIndexDic Order By entry.Value Descending).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value)
            Dim uniqueIndex As Long = 0
            For Each kvp As KeyValuePair(Of Object, Decimal) In sortedDict
                ' Consecutive indices start from the base, so the first child in reading order
                ' keeps that base value.
                kvp.Key.TabIndex = tabIndex + uniqueIndex
                uniqueIndex += 1
            Next
            Try
                ' Containers are handled after their own siblings, and each one restarts numbering
                ' from its own children's base index.
                For Each oSubGroup In oObject.Controls
                    If oSubGroup.Controls.Count > 0 Then
                        UiCommonTabIndexObject(oSubGroup)
                    End If
                Next
            Catch excp As Exception

            End Try
        Catch excp As Exception

        End Try
    End Sub
End Class
End Namespace
