Option Compare Text

Imports System.Windows.Forms
Imports DraviVo.ThImgOps
Imports System.Data
Imports System.Runtime.InteropServices
Imports MelnoRo.Localizations
Imports Functions

Public Class ThFieldPane

    ''' <summary>
    ''' Only builds the pane's own controls. Field rows are created later, when a list is assigned
    ''' to Fields or a different FieldFont is set while a document is loaded.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Besides supplying the query settings used by the SQL helpers, this batch's FieldChanged
    ''' event is handled by FieldBatchChangedEvent. Because the field is WithEvents, assigning
    ''' another batch moves that handler to the new object.
    ''' </summary>
    Public WithEvents oCurrentBatch As ThBatch
    ''' <summary>
    ''' This document is where every control value is read from and written to, by field name and
    ''' page order. Most methods return early or fail when it is Nothing.
    ''' </summary>
    Public WithEvents oCurrentDocument As ThDocument
    ''' <summary>
    ''' Only PageOrder is used from this page. FieldsRefreshValues and
    ''' FieldsRefreschCombosSQLDinamics fall back to page 1 when it is Nothing, but most other
    ''' methods return False or stop.
    ''' </summary>
    Public WithEvents oCurrentPage As ThDocumentPage

    ''' <summary>
    ''' Holds one input control per drawn field, in the order of Fields, each with its ThField in
    ''' Tag. Every lookup by name scans this list and stops at the first match. Under Option Compare
    ''' Text the names match without regard to case.
    ''' </summary>
    Public FieldsControls As New List(Of Object)
    Public WithEvents oDateFieldTest As Windows.Forms.DateTimePicker
    ''' <summary>
    ''' When this is set, SQL validation errors found in Fields_Change are shown through its
    ''' ShowRequestMsg. Otherwise they go to lblErrorDescription.
    ''' </summary>
    Public oThDocumentViewer As ThDocumentViewer

    ''' <summary>
    ''' Is True while the code itself fills controls, so Fields_Change does not write those values
    ''' back and FieldsFlush returns at once. FieldsClearValues resets it in its Finally, so callers
    ''' that need it afterwards must set it again.
    ''' </summary>
    Public bIgnoreValueChanges As Boolean
    ''' <summary>
    ''' Despite its name, only Fields_Change reads this flag. It is a re-entry guard: while a change
    ''' is being processed, further change events raised by the same work are ignored.
    ''' </summary>
    Public bIgnoreLostFocus As Boolean
    ''' <summary>
    ''' Is True for the whole of FieldsDraw, including its Finally. The resize handler and
    ''' FieldSetVisible (without bForce) skip their work during that time, because rows are still
    ''' being built.
    ''' </summary>
    Public bFieldsDrawing As Boolean = False
    ''' <summary>
    ''' Resizing the child controls can raise Resize again. This flag makes those nested calls
    ''' return at once.
    ''' </summary>
    Private bFieldPaneResizing As Boolean = False

    ''' <summary>
    ''' Only the text of a successful query is stored. An identical deciphered query is then
    ''' skipped, while a query that failed runs again on every check.
    ''' </summary>
    Public sLastValidationDone As String 'Almancena el último SQL de validación ejecutado para que no se repita las veces que se haga CheckSQL)
    ''' <summary>
    ''' Holds fields whose value list starts with "SQL2:", mapped to the last deciphered query
    ''' loaded into their combo. Each starts as "" so that the first refresh always loads the combo.
    ''' The map is emptied by FieldsClearControls.
    ''' </summary>
    Public oComboValueDinamicSQLList As New Dictionary(Of ThField, String)

#Region "Fields"

    ''' <summary>
    ''' GotFocus is also raised directly by FieldsFocusOnNextField. KeyUp is not raised for the
    ''' Down, Left and Right keys. FieldValueChanged is raised only after a valid value has been
    ''' stored in the document.
    ''' </summary>
    Public Event FieldGotFocus(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object)
    Public Event FieldLostFocus(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object)
    Public Event FieldKeyUp(oThField As ThField, FieldUIObj As Object, e As KeyEventArgs)
    Public Event FieldValueChanged(oThField As ThField, sFieldNewValue As String, FieldUIObj As Object)
    'Event cuando se introduce un valor incorrecto pero no numérico, sino por validaciones del campo
    Public Event FieldInvalidValueDetected(oThField As ThField, sFieldNewValue As String, sDescriptionErr As String)

    ''' <summary>
    ''' Used as the CustomFormat of an unchecked date picker so it shows a blank. FieldSetValue also
    ''' compares CustomFormat with it to tell whether a picker is already in the empty state.
    ''' </summary>
    Public sPicketerEmptyLabel As String = " "

    ''' <summary>
    ''' Assigning a different list object rebuilds all field controls. Assigning the same reference
    ''' does nothing, so changing the existing list in place needs an explicit FieldsDraw call. Any
    ''' FieldsDraw error message is discarded here.
    ''' </summary>
    Public Property Fields As Object
        'Array de control de capos genérico, adaptador de campos NET al VBS de Dralanex Server
        '(Decidimos hacerlo con NET genérico porque nos permite crear controles dentro de un grupo dinámicamente)
        Get
            Return _Fields
        End Get
        Set(value As Object)
            Try
                Dim sErr As String = ""
                ' This is a reference comparison, not a comparison of contents.
                If _Fields Is value Then Exit Property
                _Fields = value
                FieldsDraw(sErr)
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The property is typed Object, but FieldsDraw enumerates it as ThField items, so whatever is
    ''' assigned must yield ThField objects.
    ''' </summary>
    Public _Fields As New List(Of ThField)

    Public Property FieldFont As Font
        Get
            Return _FieldFont
        End Get
        Set(value As Font)
            Try
                ' Only a change of family, size, bold, italic or strikeout is accepted. The family
                ' is compared with Is, which means by object reference. An equal font leaves the
                ' stored Font object untouched and causes no redraw.
                If Not value.FontFamily Is _FieldFont.FontFamily _
                    OrElse value.Size <> _FieldFont.Size _
                    OrElse value.Bold <> _FieldFont.Bold _
                    OrElse value.Italic <> _FieldFont.Italic _
                    OrElse value.Strikeout <> _FieldFont.Strikeout Then
                    _FieldFont = value
                    'Si hay un documento actual y la fuente ha cambiado, redibujamos los campos
                    If Not oCurrentDocument Is Nothing Then
                        Dim sErr As String = ""
                        FieldsDraw(sErr)
                    End If
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' This is the starting font. The FieldFont setter compares new fonts against it.
    ''' </summary>
    Public _FieldFont As New Font("Arial", 9)

    ''' <summary>
    ''' Maps each input control to its caption label. FieldsResetVisibles and FieldSetVisible walk
    ''' it to position rows, so rows stack in the dictionary's enumeration order.
    ''' </summary>
    Public LabelFieldDict As New Dictionary(Of Object, Label)

    ''' <summary>
    ''' Rebuilds the pane in several steps: tear down the old controls, then create a label and an
    ''' input control for each field, place them in the group box for the field's scope, and link
    ''' each control to its field through Tag. Finally it stacks the rows with FieldsResetVisibles
    ''' and loads values with FieldsRefreshValues. An unknown scope stops the loop with False and
    ''' errMsg, leaving the rows already added.
    ''' </summary>
    Public Function FieldsDraw(ByRef errMsg As String) As Boolean
        Try
            Me.SuspendLayout()
            gbBatchFields.SuspendLayout()
            gbDocsFields.SuspendLayout()
            gbPageFields.SuspendLayout()
            ' Set before anything is torn down, so handlers that check it ignore the half-built
            ' state.
            bFieldsDrawing = True
            LabelFieldDict.Clear()
            ' Disposes the previous rows and empties FieldsControls and the dynamic SQL map, so no
            ' stale control or entry survives the rebuild.
            FieldsClearControls()
            gbBatchFields.Font = FieldFont
            gbDocsFields.Font = FieldFont
            gbPageFields.Font = FieldFont
            'Repasamos el array de capos y les asignamos un control y texto en el groupbox correspondiente
            If Not Me.Fields Is Nothing Then
                For Each _field As ThField In Me.Fields
                    Dim currentLabel As New Label
                    currentLabel.BackColor = Color.Transparent
                    currentLabel.Font = FieldFont
                    Dim currentCtrl As Object
                    ' An empty value list gives a free-input control: a date picker for type
                    ' "Date", otherwise a TextBox. Any value list gives a combo. Option Compare
                    ' Text makes these type checks case-insensitive.
                    If _field.FieldValueList = "" Then
                        If _field.FieldType = "Date" Then
                            currentCtrl = New Windows.Forms.DateTimePicker
                        Else
                            currentCtrl = New Windows.Forms.TextBox()
                        End If
                        currentCtrl.font = FieldFont
                        ' Takes its height from a fresh Label, so each input is as tall as its
                        ' caption.
                        currentCtrl.height = currentLabel.height
                        If _field.FieldType = "Date" Then
                            With CType(currentCtrl, Windows.Forms.DateTimePicker)
                                .Format = DateTimePickerFormat.Custom
                                ' The mask is set and then at once replaced by the blank label, so
                                ' a new picker starts out showing nothing. The real mask is
                                ' applied once it is checked, either in Fields_Change or by
                                ' FieldSetValue.
                                .CustomFormat = DecipherDateMask(_field.FieldMask)
                                ' The check box is what marks a date as present. Unchecked pickers
                                ' are stored as "" by FieldsFlush and Fields_Change.
                                .ShowCheckBox = True
                                .CustomFormat = sPicketerEmptyLabel
                                AddHandler .GotFocus, AddressOf Fields_GotFocus
                                AddHandler .LostFocus, AddressOf Fields_LostFocus
                                AddHandler .KeyUp, AddressOf Fields_KeyUp
                                AddHandler .TextChanged, AddressOf Fields_Change
                            End With
                        Else
                            With CType(currentCtrl, Windows.Forms.TextBox)
                                ' The limit applies only when FieldMaxSize is positive. A value of
                                ' 0 or less keeps the TextBox default.
                                If _field.FieldMaxSize > 0 Then .MaxLength = _field.FieldMaxSize
                                AddHandler .GotFocus, AddressOf Fields_GotFocus
                                AddHandler .LostFocus, AddressOf Fields_LostFocus
                                AddHandler .KeyUp, AddressOf Fields_KeyUp
                                AddHandler .TextChanged, AddressOf Fields_Change
                            End With
                        End If
                    Else
                        If _field.FieldType = "ListSuggest" OrElse _field.FieldType = "ListSuggestStrict" Then
                            currentCtrl = New ThCombobox
                            currentCtrl.DropDownStyle = ComboBoxStyle.DropDown
                        Else
                            currentCtrl = New Windows.Forms.ComboBox()
                            currentCtrl.DropDownStyle = ComboBoxStyle.DropDownList
                        End If
                        Dim ctrl As ComboBox = currentCtrl
                        ctrl.Font = FieldFont
                        ctrl.Height = currentLabel.Height
                        ' The leading empty item lets the user pick "nothing". A list later loaded
                        ' from SQL or by FieldSetValueList replaces all items, so that empty item
                        ' is lost.
                        ctrl.Items.Add("")
                        ctrl.BackColor = Color.White
                        'Carga la lista de valores. Tres opciones SQL:, FIELD:  o separado por comas
                        If _field.FieldValueList.Length > 4 AndAlso _field.FieldValueList.Substring(0, 4).ToUpper() = "SQL:" Then
                            FieldSetComboValueListObj(ctrl, _field.FieldValueList.Substring(4), errMsg)
                        ElseIf _field.FieldValueList.Length > 5 AndAlso _field.FieldValueList.Substring(0, 5).ToUpper() = "SQL1:" Then
                            FieldSetComboValueListObj(ctrl, _field.FieldValueList.Substring(5), errMsg)
                        ElseIf _field.FieldValueList.Length > 5 AndAlso _field.FieldValueList.Substring(0, 5).ToUpper() = "SQL2:" Then
                            ' Dictionary.Add throws if the same ThField object appears twice. The
                            ' outer Catch then ends the drawing with False.
                            oComboValueDinamicSQLList.Add(_field, "")
                        ElseIf _field.FieldValueListDef Is Nothing _
                                    OrElse Len(_field.FieldValueListDef) <= 6 _
                                    OrElse Trim(_field.FieldValueListDef.Substring(0, 6).ToUpper()) <> "FIELD:" Then
                            ' Reached when the definition does not start with "FIELD:". The list
                            ' is split on commas without trimming, so "A, B" gives the items "A"
                            ' and " B". A "FIELD:" field keeps only the empty item here;
                            ' FieldsCheckValueLists fills it from the referenced field.
                            Dim itemSplit() As String
                            itemSplit = Split(_field.FieldValueList, ",")
                            For i As Integer = 0 To itemSplit.Count - 1
                                ctrl.Items.Add(itemSplit(i))
                            Next
                        End If
                        ' Combos report changes through SelectedValueChanged and Click rather than
                        ' TextChanged. Typing in a ListSuggest combo is therefore routed to
                        ' Fields_Change from Fields_KeyUp.
                        AddHandler ctrl.GotFocus, AddressOf Fields_GotFocus
                        AddHandler ctrl.LostFocus, AddressOf Fields_LostFocus
                        AddHandler ctrl.KeyUp, AddressOf Fields_KeyUp
                        AddHandler ctrl.SelectedValueChanged, AddressOf Fields_Change
                        AddHandler ctrl.Click, AddressOf Fields_Change

                    End If
                    Dim GroupBoxCtrl As GroupBox
                    ' An empty scope counts as Document, and the three page variants share the
                    ' page box. Case matching is case-insensitive under Option Compare Text.
                    Select Case _field.FieldScope
                        Case "Batch"
                            GroupBoxCtrl = Me.gbBatchFields
                        Case "Document", ""
                            GroupBoxCtrl = Me.gbDocsFields
                        Case "Page", "Page Inherit", "Page Temp"
                            GroupBoxCtrl = Me.gbPageFields
                        Case Else
                            errMsg = "FieldsDraw: unexpected field scope for " & _field.FieldName
                            Return False

                    End Select
                    ' Label and input each take half of the pane width less 20. For a 300-pixel
                    ' pane, (300 - 20) / 2 = 140, so the label sits at left 2 and the input at
                    ' left 140, both 140 wide. With 301, the value 140.5 becomes 140, because
                    ' Integer conversion rounds half to even. The resize handler later recomputes
                    ' these figures.
                    currentLabel.Width = Math.Abs((Me.Width - 20) / 2)
                    currentLabel.Left = 2
                    GroupBoxCtrl.Controls.Add(currentLabel)
                    GroupBoxCtrl.Controls.Add(currentCtrl)

                    ' The caption uses the description, or the field name when the description is
                    ' empty.
                    currentLabel.Text = CStr(IIf(_field.FieldDesc = "", _field.FieldName, _field.FieldDesc))
                    currentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
                    currentCtrl.width = Math.Abs((Me.width - 20) / 2)
                    currentCtrl.left = Math.Abs((Me.width - 20) / 2)
                    ' Top is still 0 at this point. The real tops are set afterwards by
                    ' FieldsResetVisibles.
                    currentCtrl.top = currentLabel.top
                    ' Every later lookup, layout step and handler finds the field through this
                    ' Tag.
                    currentCtrl.tag = _field
                    Me.FieldsControls.Add(currentCtrl)
                    LabelFieldDict.Add(currentCtrl, currentLabel)

                Next
                'Controlamos el número de campos visibles en cada groupbox y si no hay ninguno, los ocultamos
                Me.FieldsResetVisibles()
                ' Values are loaded after the layout step. The refresh result does not change what
                ' FieldsDraw returns.
                FieldsRefreshValues()
                FieldsDraw = True
                Exit Function
            End If
            ' With no field list, drawing still succeeds and leaves an empty pane.
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            ShowMsg("Fields_Draw: " & ex.Message, logLvl:=1)
            Return False
        Finally
            ' Runs on every exit, including the early Return for a bad scope. Layout is resumed in
            ' reverse order of suspension, and bFieldsDrawing is cleared.
            gbBatchFields.ResumeLayout()
            gbDocsFields.ResumeLayout()
            gbPageFields.ResumeLayout()
            Me.ResumeLayout()
            bFieldsDrawing = False
        End Try
    End Function


    ''' <summary>
    ''' Loads every control from the current document at the current page order, or page 1 when
    ''' there is no page. It then runs SQL validation, rebuilds "FIELD:" lists and reloads dynamic
    ''' SQL combos. A failure on one field is shown and logged, and the loop goes on with the next.
    ''' Without a document it returns False and leaves the controls untouched.
    ''' </summary>
    Public Function FieldsRefreshValues(Optional ByRef errMsg As String = "") As Boolean
        If oCurrentDocument Is Nothing Then Return False

        Dim bLockWindows As Boolean = False
        Try
            Me.SuspendLayout()
            ' WM_SETREDRAW with False stops the pane from painting while every control is
            ' rewritten. bLockWindows makes sure redraw is switched back on in Finally only after
            ' it was actually switched off.
            SendMessage(Me.Handle, WM_SETREDRAW, False, 0)
            bLockWindows = True
            ' FieldsClearValues clears bIgnoreValueChanges in its own Finally, so the flag is set
            ' again right after it.
            FieldsClearValues()
            bIgnoreValueChanges = True
            ' Here a missing page falls back to page order 1.
            Dim lPageOrder As Integer = If(oCurrentPage Is Nothing, 1, oCurrentPage.PageOrder)
            For Each ctrl As Control In FieldsControls
                Dim oField As ThField = TryCast(ctrl.Tag, ThField)
                If oField Is Nothing Then Continue For
                Dim currentValue As String = ""
                Try
                    currentValue = oCurrentDocument.FieldGetValue(oField.FieldName, lPageOrder)
                    ' A stored empty value is replaced by the field default in the control only.
                    ' The default reaches the document later, when FieldsFlush writes back enabled
                    ' controls whose text differs from the stored value.
                    If currentValue = "" AndAlso oField.FieldDefault <> "" Then
                        ThGdip.DralanexTrackLog("DRALANEX", "CkFieldPane.FieldRefresValues", 1, 1, "The field " & oField.FieldName & " is not converted from default value " & oField.FieldDefault)
                        currentValue = oField.FieldDefault
                    End If
                    If oField.FieldType = "Date" Then
                        ' Dates go through FieldSetValue so the stored yyyy-MM-dd text is parsed
                        ' and the picker is checked. FieldSetValue returns False when there is no
                        ' current page, and in that case date pickers stay cleared.
                        FieldSetValue(oField.FieldName, currentValue, False, "")
                    Else
                        ctrl.Text = currentValue
                    End If
                Catch ex As Exception
                    errMsg = "ThFieldPane.RefreshValues: Error setting field " & oField.FieldName & " to " & currentValue & " Error: " & ex.Message
                    ShowMsg(errMsg)
                    ThGdip.DralanexTrackLog("DRALANEX", "ckFieldPane.FieldRefresh", 1, 1, errMsg)

                End Try

            Next
            ' Cleared before validation, because FieldsCheckSQL calls FieldsFlush, which would
            ' return at once while the flag is set.
            bIgnoreValueChanges = False
            FieldsCheckSQL(errMsg)
            FieldsCheckValueLists()
            FieldsRefreschCombosSQLDinamics()
            Return True
        Catch ex As Exception
            errMsg = "ThFieldPane.RefreshValues: " & ex.Message
            ShowMsg(errMsg)
            ThGdip.DralanexTrackLog("DRALANEX", "ckFieldPane.FieldRefresh", 1, 1, errMsg)
            Return False
        Finally
            bIgnoreValueChanges = False
            If bLockWindows Then
                SendMessage(Me.Handle, WM_SETREDRAW, True, 0)
                Me.ResumeLayout()
                Me.Invalidate(True)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reloads each "SQL2:" combo whose query, after field references are deciphered for the
    ''' current page, differs from the query last loaded. A reload can change values that other
    ''' queries use, so the work repeats in passes while anything was reloaded, up to the number of
    ''' entries plus one. With two entries, for example, at most three passes run.
    ''' </summary>
    Public Function FieldsRefreschCombosSQLDinamics() As Boolean
        Dim errMsg As String = ""
        Try
            If oCurrentDocument Is Nothing Then Return False
            'Repasamos cada campo con SQL dinámico en la lista
            Dim iNumberofLoops = oComboValueDinamicSQLList.Count + 1
            Dim iLoop As Integer = 0
            Dim bAnyComboRedrawed As Boolean = True
            While bAnyComboRedrawed AndAlso iLoop < iNumberofLoops
                bAnyComboRedrawed = False
                iLoop += 1
                For Each _field In oComboValueDinamicSQLList.Keys.ToList()
                    Dim lPageOrder As Integer = If(oCurrentPage Is Nothing, 1, oCurrentPage.PageOrder)
                    ' Substring(5) drops the "SQL2:" prefix. A deciphered text that still contains
                    ' "[" is skipped and left for a later call.
                    Dim newSQL = oCurrentDocument.FieldDecipherString(_field.FieldValueList.Substring(5), lPageOrder)
                    'Comprobamos si hay cambios
                    If newSQL <> oComboValueDinamicSQLList(_field) AndAlso Not newSQL.Contains("[") Then
                        'Hay cambios en el SQL dinámico
                        'Localizamos el combo correspondiente
                        Dim comboCtrl As ComboBox = Nothing
                        ' When no control has this name, the stored query stays unchanged, so the
                        ' same reload is tried again on the next call.
                        If Not FieldGetControl(_field.FieldName, comboCtrl, errMsg) Then
                            ShowMsg("ThFieldPane.Fields_RefreschCombosSQLDinamics. Field not found: " & errMsg, vbInformation)
                            Continue For
                        End If
                        ' The query is recorded before loading. A query that fails is therefore
                        ' not retried until its deciphered text changes.
                        oComboValueDinamicSQLList(_field) = newSQL
                        If Not FieldSetComboValueListObj(comboCtrl, newSQL, errMsg) Then
                            ShowMsg("ThFieldPane.Fields_RefreschCombosSQLDinamics. SetComboValueList fallo para " & _field.FieldName & ": " & errMsg, vbInformation)
                        End If
                        bAnyComboRedrawed = True
                    End If
                Next
            End While
            Return True
        Catch ex As Exception
            ShowMsg("ThFieldPane.Fields_RefreschCombosSQLDinamics: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the control by field name and fills it through FieldSetComboValueListObj. An unknown
    ''' name gives a Nothing combo, whose first use fails inside that method, which then returns
    ''' False with errMsg.
    ''' </summary>
    Public Function FieldSetComboValueList(FieldName As String, SQLCommand As String, ByRef errMsg As String) As Boolean
        Try
            Dim ctrl As ComboBox = FieldGetControlObj(FieldName)
            Return FieldSetComboValueListObj(ctrl, SQLCommand, errMsg)
        Catch ex As Exception
            errMsg = "ThFieldPane.Field_SetComboValueList: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Keeps the current text, empties the items, and runs the query with the batch's
    ''' ValidateSQLSecFile settings. It then adds the first column of every row of the last result
    ''' table. The items are cleared before the query runs, so a failed query leaves the combo
    ''' empty. A missing batch raises an exception, which gives False.
    ''' </summary>
    Public Function FieldSetComboValueListObj(oComboBox As ComboBox, sqlCommand As String, ByRef errMsg As String) As Boolean
        Try
            Dim NewText As String = oComboBox.Text
            Dim objDataSet As DataSet = Nothing
            oComboBox.Items.Clear()
            If Not SqlGenericConnectAndGetRecordSet(oCurrentBatch.oThBatchReleaseInstructions.ValidateSQLSecFile, "", sqlCommand, objDataSet, errMsg) OrElse objDataSet Is Nothing Then Return False
            If objDataSet.Tables.Count > 0 Then
                ' When the command returns several result sets, only the last one supplies the
                ' items.
                For Each dr As Object In objDataSet.Tables(objDataSet.Tables.Count - 1).Rows
                    oComboBox.Items.Add(dr.itemarray(0))
                Next
            End If
            ' The old text comes back only if an item equal to it exists. Items.Contains uses the
            ' items' own equality, not Option Compare Text, and items keep their database type, so
            ' a numeric column never equals the string text.
            If NewText <> "" AndAlso oComboBox.Items.Contains(NewText) Then oComboBox.Text = NewText
            Return True
        Catch ex As Exception
            errMsg = "ThFieldPane.Field_SetComboValueList: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the combo's items into a new list, converting each to a string. An unknown field name
    ''' makes ctrl Nothing. The caller then gets an empty list, errMsg is set, and the function
    ''' returns False.
    ''' </summary>
    Public Function FieldGetComboValueList(fieldName As String, ByRef comboValues As List(Of String), ByRef errMsg As String) As Boolean
        Try
            Dim ctrl As ComboBox = FieldGetControlObj(fieldName)
            comboValues = New List(Of String)
            For Each oItem As Object In ctrl.Items
                comboValues.Add(oItem)
            Next
            Return True
        Catch ex As Exception
            errMsg = "ThFieldPane.Field_SetComboValueList: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Popula, combo cuando tienen un valor de SQL, recuperando información de la base de datos.
    ''' </summary>
    ''' <param name="SQLCommand">Senetencia de SQL que obtine los datos de la ase de datos.</param>
    ''' <param name="oComboBox">ComboBox que se va a poblar.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FieldSetComboValueList(oComboBox As ComboBox, SQLCommand As String, ByRef errMsg As String) As Boolean
        ' This overload fills the combo the same way as FieldSetComboValueListObj but does not try
        ' to restore the previous text.
        Try
            Dim objDataSet As DataSet
            oComboBox.Items.Clear()
            If Not SqlGenericConnectAndGetRecordSet(oCurrentBatch.oThBatchReleaseInstructions.ValidateSQLSecFile, "", SQLCommand, objDataSet, errMsg) OrElse objDataSet Is Nothing Then Return False
            If objDataSet.Tables.Count > 0 Then
                For Each dr As Object In objDataSet.Tables(objDataSet.Tables.Count - 1).Rows
                    oComboBox.Items.Add(dr.itemarray(0))
                Next
            End If
            Return True
        Catch ex As Exception
            errMsg = "ThFieldPane.Field_SetComboValueList: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a field control has focus and non-empty text. The optional ByRef argument
    ''' is the loop variable itself, so a caller passing a variable gets back the control that met
    ''' the test. The type names are compared case-insensitively under Option Compare Text, so the
    ''' mixed-case picker name still matches the uppercased type name.
    ''' </summary>
    Public Function FieldsFocusCheck(Optional ByRef oControl As Control = Nothing) As Boolean
        Dim fieldType As String
        Try
            For Each oControl In Me.FieldsControls
                fieldType = UCase(oControl.GetType.ToString())
                If fieldType = "SYSTEM.WINDOWS.FORMS.TEXTBOX" Then
                    With CType(oControl, TextBox)
                        If .Focused AndAlso .Text <> "" Then Return True
                    End With
                ElseIf fieldType = "SYSTEM.WINDOWS.FORMS.DateTimePicker" Then
                    With CType(oControl, Windows.Forms.DateTimePicker)
                        If .Focused AndAlso .Text <> "" Then Return True
                    End With
                ElseIf fieldType = "SYSTEM.WINDOWS.FORMS.COMBOBOX" OrElse fieldType = UCase(GetType(ThCombobox).ToString) Then
                    With CType(oControl, Windows.Forms.ComboBox)
                        If .Focused AndAlso .Text <> "" Then Return True
                    End With
                Else
                    ' Controls of any other type are reported and skipped, and the loop goes on.
                    ShowMsg("FieldsFocusCheck: Unexpected fieldType: " & oControl.GetType.ToString, logLvl:=1)
                End If
            Next
            Return False
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives focus to the first control, in drawing order, that is empty, visible and enabled, and
    ''' raises FieldGotFocus for it. It returns False when every usable field already has text. The
    ''' pane calls it each time it becomes visible.
    ''' </summary>
    Public Function FieldsFocusOnNextField() As Boolean
        Try
            For Each ctrl In Me.FieldsControls
                If ctrl.text = "" And ctrl.VISIBLE And ctrl.ENABLED Then
                    ctrl.focus()
                    RaiseEvent FieldGotFocus(ctrl.tag, ctrl.text, ctrl)
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the first control whose field name matches gets focus. An unknown name does nothing.
    ''' </summary>
    Public Sub FieldsFocusOnField(ByVal fieldName As String)
        Try
            Dim ctrl As Object
            For Each ctrl In Me.FieldsControls
                If ctrl.tag.FieldName = fieldName Then
                    ctrl.focus()
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            ShowMsg(String.Format("FieldsFocusOnField {0}", ex.Message), vbCritical, logLvl:=1)
        End Try
    End Sub

    ''' <summary>
    ''' Validates every enabled control with IsValidValue, colouring invalid ones pink and valid
    ''' ones white; disabled controls keep their colour. It then runs SQL validation. A SQL failure
    ''' is returned in preference to field errors, and when several fields are invalid only the last
    ''' error is reported. A missing page raises an exception, which is shown and gives False.
    ''' </summary>
    Public Function FieldsCheckAllFields(ByRef errMsg As String) As Boolean
        Try
            errMsg = ""
            Dim bFieldsValid As Boolean = True
            Dim sFieldsErr As String = ""
            For Each oControl In Me.FieldsControls
                Dim oThField As ThField = oControl.tag
                If oControl.enabled Then
                    ' The same errMsg variable is passed on to FieldsCheckSQL. That call first
                    ' flushes all enabled controls to the document, including any just marked
                    ' invalid.
                    If Not oThField.IsValidValue(oControl.text, oCurrentDocument, oCurrentPage.PageOrder, errMsg) Then
                        errMsg = oThField.FieldName & ": " & errMsg
                        bFieldsValid = False
                        sFieldsErr = errMsg
                        oControl.backcolor = Color.LightPink
                    Else
                        oControl.backcolor = Color.White
                    End If
                End If
            Next
            If Not FieldsCheckSQL(errMsg) Then
                ' When validation fails without a message, the generic no-record text is used.
                If errMsg = "" Then errMsg = SQL_NoRecordFound & vbCrLf & errMsg
                Return False
            End If
            If Not bFieldsValid Then
                errMsg = sFieldsErr
                Return False
            End If
            Return True
        Catch ex As Exception
            ShowMsg("FieldsCheckAllFields: " & ex.Message, vbCritical, logLvl:=1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marca el valor de cada control input con el valor existente en la BPM de cada documento.
    ''' </summary>
    ''' <param name="bForce"></param>
    Public Function FieldsFlush(Optional ByRef bForce As Boolean = False) As Boolean
        ' Writes each control whose text differs from the stored value into the document, provided
        ' the control is enabled or bForce is set. A checked date is stored as yyyy-MM-dd from the
        ' picker Value, whatever mask is shown. An unchecked date is stored as "" and shown blank.
        Try
            ' Does nothing while the code itself is filling controls, so half-loaded values are
            ' never written back.
            If bIgnoreValueChanges Then Return True
            If oCurrentPage Is Nothing Then Return False

            For Each Ctrl In Me.FieldsControls
                Dim OThField As ThField = Ctrl.Tag
                If oCurrentDocument.FieldGetValue(OThField.FieldName, oCurrentPage.PageOrder) <> Ctrl.text AndAlso (Ctrl.enabled Or bForce) Then
                    If OThField.FieldType = "Date" Then
                        Dim oDataTimePicker As System.Windows.Forms.DateTimePicker = CType(Ctrl, Windows.Forms.DateTimePicker)
                        If oDataTimePicker.Checked Then
                            oDataTimePicker.CustomFormat = "yyyy-MM-dd"
                            oDataTimePicker.CustomFormat = DecipherDateMask(OThField.FieldMask)
                            Dim sDate As String = oDataTimePicker.Value.ToString("yyyy-MM-dd")
                            oCurrentDocument.FieldSetValue(OThField.FieldName, sDate, oCurrentPage.PageOrder)
                        Else
                            If oDataTimePicker.CustomFormat <> sPicketerEmptyLabel Then oDataTimePicker.CustomFormat = sPicketerEmptyLabel
                            oCurrentDocument.FieldSetValue(OThField.FieldName, "", oCurrentPage.PageOrder)
                        End If
                    Else
                        oCurrentDocument.FieldSetValue(OThField.FieldName, Ctrl.text, oCurrentPage.PageOrder)
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            ShowMsg("FieldsFlush: " & ex.Message, logLvl:=1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies to fields whose definition is "FIELD:name". It reads the named field's current value
    ''' as a comma list and rebuilds this combo's items when that value differs from the cached
    ''' FieldValueList. For example, with the definition "FIELD: Colors" and Colors holding
    ''' "Red,Blue", the items become Red and Blue, and the stored value is selected again.
    ''' </summary>
    Public Function FieldsCheckValueLists(Optional ByRef errMsg As String = "") As Boolean
        Try
            'Comprueba que el valor no se ha invalidado por validaciones definidas en otro control como campo o lista.
            'Se usa para controlar campos listas dependientes
            If oCurrentPage Is Nothing OrElse oCurrentDocument Is Nothing Then
                errMsg = ("FieldsCheckValueLists: CurrentPage not accesible!")
                Return False
            End If

            For Each ctrl In Me.FieldsControls
                Dim currantFieldType As ThField = ctrl.tag
                'Si el campo está a FIELD y el resultado del DECIPHER es diferente
                If Not currantFieldType.FieldValueListDef Is Nothing _
                AndAlso Len(currantFieldType.FieldValueListDef) > 6 _
                AndAlso Trim(currantFieldType.FieldValueListDef.Substring(0, 6).ToUpper()) = "FIELD:" _
                AndAlso currantFieldType.FieldValueList <> oCurrentDocument.FieldGetValue(Trim(currantFieldType.FieldValueListDef.Substring(6)), oCurrentPage.PageOrder) Then
                    ' The new list is cached in the ThField itself. Later calls rebuild only when
                    ' the source field changes again.
                    currantFieldType.FieldValueList = oCurrentDocument.FieldGetValue(Trim(currantFieldType.FieldValueListDef.Substring(6)), oCurrentPage.PageOrder)
                    FieldSetValueList(currantFieldType.FieldName, currantFieldType.FieldValueList)
                End If

            Next
            Return True
        Catch ex As Exception
            errMsg = "ThFieldPane - Fields_CheckValueLists:" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the batch's validation query after deciphering field references on the current page. It
    ''' counts as passed when anything it needs is missing, when references cannot yet be
    ''' deciphered, or when the query equals the last successful one. No rows means failure. With
    ''' rows, the document takes values from the result and each column is copied into the field
    ''' control of the same name.
    ''' </summary>
    Public Function FieldsCheckSQL(ByRef errMsg As String) As Boolean
        Try
            If oCurrentBatch Is Nothing OrElse oCurrentDocument Is Nothing OrElse oCurrentPage Is Nothing Then Return True
            Dim oThBatchReleaseInstructions As ckWorksetConfig = oCurrentBatch.oThBatchReleaseInstructions
            If oThBatchReleaseInstructions.ValidateSQLCommand = "" OrElse oThBatchReleaseInstructions.ValidateSQLSecFile = "" Then Return True

            ' Controls are flushed first, so the query is deciphered from what is on screen rather
            ' than from older stored values.
            FieldsFlush()
            If Not oCurrentDocument.FieldCheckDecipherString(oThBatchReleaseInstructions.ValidateSQLCommand, oCurrentPage.PageOrder) Then
                Return True
            End If
            Dim sSQL = oCurrentDocument.FieldDecipherString(oThBatchReleaseInstructions.ValidateSQLCommand, oCurrentPage.PageOrder)
            ' Skipping repeats keeps a query from running on every change that does not alter its
            ' text.
            If sSQL = sLastValidationDone Then Return True

            Dim objDataSet As DataSet = Nothing
            If Not SqlGenericConnectAndGetRecordSet(oThBatchReleaseInstructions.ValidateSQLSecFile, "",
            sSQL, objDataSet, errMsg) OrElse
            objDataSet Is Nothing OrElse objDataSet.Tables.Count = 0 OrElse objDataSet.Tables(0).Rows.Count = 0 Then
                ' The configured user message, when present, replaces any error text from the
                ' query.
                If oThBatchReleaseInstructions.ValidateSQLUserMsg <> "" Then errMsg = oThBatchReleaseInstructions.ValidateSQLUserMsg
                Return False
            Else
                If Not oCurrentDocument.FieldSetValuesFromDataSet(oCurrentPage.PageOrder, objDataSet, errMsg) Then Return False
                Dim objDataTable As DataTable = objDataSet.Tables(0)
                ' Each column of the first row goes through FieldSetValue without force, so it is
                ' validated. A column that matches no field is ignored. Column names match field
                ' names case-insensitively.
                For Count = 0 To objDataTable.Columns.Count - 1
                    FieldSetValue(objDataTable.Columns(Count).ColumnName, objDataTable.Rows(0)(objDataTable.Columns(Count).ColumnName).ToString())
                Next
                sLastValidationDone = sSQL
            End If
            Return True
        Catch ex As Exception
            errMsg = "ThFieldPane - Fields_CheckSQL: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empties the current list in place. Because the Fields setter is not called, the drawn
    ''' controls stay until the next FieldsDraw.
    ''' </summary>
    Public Sub FieldsClear()
        Try
            Me.Fields.Clear
        Catch ex As Exception
            ShowMsg("ThFieldPane - Fields_Clear: " & ex.Message, logLvl:=1)
        End Try
    End Sub

    ''' <summary>
    ''' Tears down all field rows. The pane is hidden while this runs and shown again in Finally;
    ''' every control in each group box is disposed except its header label. Group heights return to
    ''' 20, and the dynamic SQL map is emptied.
    ''' </summary>
    Public Function FieldsClearControls() As Boolean
        Try
            Me.Visible = False
            Me.FieldsControls.Clear()

            ' Disposing a control removes it from its parent's Controls collection, which
            ' invalidates the running enumerator. The loop therefore starts a fresh enumeration
            ' after each dispose. It ends when a full pass finds only the header label.
            While True
                For Each oControl In gbBatchFields.Controls
                    If oControl IsNot lblFieldsBatch Then
                        oControl.dispose()
                        Continue While
                    End If
                Next
                Exit While
            End While
            gbBatchFields.Height = 20
            While True
                For Each oControl In gbDocsFields.Controls
                    If oControl IsNot lblFieldsDocs Then
                        oControl.dispose()
                        Continue While
                    End If
                Next
                Exit While
            End While
            gbDocsFields.Height = 20


            While True
                For Each oControl In gbPageFields.Controls
                    If oControl IsNot lblFieldsPage Then
                        oControl.dispose()
                        Continue While
                    End If
                Next
                Exit While
            End While
            gbPageFields.Height = 20
            oComboValueDinamicSQLList.Clear()
            Return True
        Catch ex As Exception
            ShowMsg("ThFieldPane - Fields_ClearControls: " & ex.Message, logLvl:=1)
            Return False
        Finally
            Me.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Empties the controls without touching the document. Date pickers are unchecked and blanked.
    ''' Other controls are cleared only when access is "Mandatory", or when access is "Write" and
    ''' they hold text, so read-only and hidden fields keep what they show.
    ''' </summary>
    Public Function FieldsClearValues() As Boolean
        Try
            bIgnoreValueChanges = True
            For Each ctrl In Me.FieldsControls
                Dim oField As ThField = ctrl.Tag
                If oField.FieldType = "Date" Then
                    ctrl.Checked = False
                    ctrl.CustomFormat = sPicketerEmptyLabel
                Else
                    If (ctrl.text <> "" And oField.FieldAccess = "Write") Or oField.FieldAccess = "Mandatory" Then
                        ' The exact type name excludes ThCombobox. Only plain combos get an empty
                        ' item added, so that the empty text can be shown.
                        If ctrl.GetType.ToString = "System.Windows.Forms.ComboBox" AndAlso Not ctrl.items Is Nothing Then
                            If Not ctrl.items.Contains("") Then ctrl.items.add("")
                        End If
                        ctrl.text = ""
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            ShowMsg("ThFieldPane - Fields_ClearValues: " & ex.Message, logLvl:=1)
            Return False
        Finally
            bIgnoreValueChanges = False
        End Try
    End Function

    ''' <summary>
    ''' Reports an unsaved edit: a Write or Mandatory field, with no default, whose control text
    ''' differs from the stored value. Fields with a default are left out because
    ''' FieldsRefreshValues can show the default without storing it. The check runs only when the
    ''' current page order lies between 1 and the document's page count.
    ''' </summary>
    Public Function FieldsCheckIfValueChanged() As Boolean
        Try
            If Not oCurrentDocument Is Nothing AndAlso Not oCurrentPage Is Nothing AndAlso
                        oCurrentDocument.Pages.Count >= oCurrentPage.PageOrder AndAlso
                        oCurrentPage.PageOrder > 0 Then
                For Each ctrl In Me.FieldsControls
                    Dim oThField As ThField = ctrl.tag
                    If oCurrentDocument.FieldGetValue(oThField.fieldname, oCurrentPage.PageOrder) <> ctrl.text Then
                        If oThField.FieldAccess = "Write" OrElse oThField.FieldAccess = "Mandatory" Then
                            If oThField.FieldDefault = "" Then
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            ShowMsg("ThFieldPane - Fields_CheckIfValueChanged: " & ex.Message, logLvl:=1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Puts a value into the first control with this name. For dates it parses the exact form
    ''' yyyy-MM-dd, and an empty or unparseable value leaves the picker unchecked. For other fields,
    ''' force skips IsValidValue. Without force, an invalid value leaves the control unchanged and
    ''' returns False with the validator's errMsg. An unknown name also returns False.
    ''' </summary>
    Public Function FieldSetValue(fieldName As String, fieldValue As String, Optional force As Boolean = False, Optional ByRef errMsg As String = "") As Boolean
        Try
            If oCurrentPage Is Nothing Then Return False
            'Setea el valor del campo del panel del campo indicado.
            For Each ctrl In Me.FieldsControls
                Dim oField As ThField = ctrl.tag
                If oField.FieldName = fieldName Then
                    If oField.FieldType = "Date" Then
                        With CType(ctrl, Windows.Forms.DateTimePicker)
                            If fieldValue <> "" Then
                                Try
                                    Dim dDate As DateTime = DateTime.ParseExact(fieldValue, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                                    .CustomFormat = "yyyy-MM-dd"
                                    .Checked = True
                                    ' The picker is checked before its text is set so that the
                                    ' date shows. The field's mask then becomes the display
                                    ' format.
                                    .Text = dDate
                                    .CustomFormat = DecipherDateMask(oField.FieldMask)
                                    Return True
                                Catch ex As Exception
                                    ThGdip.DralanexTrackLog("DRALANEX", "CkFieldPane.FieldSetValue(Dates)", 1, 1, ex.Message)
                                End Try
                            End If
                            ' When the document value is empty and the picker is already blank and
                            ' unchecked, nothing changes. This avoids raising change events for no
                            ' reason.
                            If oCurrentDocument.FieldGetValue(fieldName, oCurrentPage.PageOrder) = "" AndAlso
                                .CustomFormat = sPicketerEmptyLabel AndAlso Not .Checked Then
                                Return True
                            End If
                            .Checked = False
                        End With
                        Return True
                    End If
                    If force Then 'Si force=true insertamos el valor sin validar
                        ' With force, a value missing from a plain combo's items is added first,
                        ' so that setting Text can show it.
                        If ctrl.GetType.ToString = "System.Windows.Forms.ComboBox" Then
                            Dim oCombo As ComboBox = ctrl
                            If Not oCombo.Items.Contains(fieldValue) Then oCombo.Items.Add(fieldValue)
                        End If
                        ctrl.text = fieldValue
                        Return True
                    End If
                    If oField.IsValidValue(fieldValue, oCurrentDocument, oCurrentPage.PageOrder, errMsg) Then
                        ctrl.text = fieldValue
                        Return True
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            errMsg = "ThFieldPane - FieldPaneFieldSet: " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns what the control shows, not the stored value. For dates, that is the text in the
    ''' field's display mask.
    ''' </summary>
    Public Function FieldGetValue(ByVal fieldName As String, ByRef fieldValue As String, Optional ByRef errMsg As String = "") As Boolean
        Dim ctrl As Object
        Try
            For Each ctrl In Me.FieldsControls
                If CType(ctrl.tag, ThField).FieldName = fieldName Then
                    fieldValue = ctrl.text
                    Return True
                End If
            Next
            errMsg = "FieldPaneFieldGet: field not found"
            Return False
        Catch ex As Exception
            errMsg = "ThFieldPane - FieldPaneFieldGet: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An unknown name sets errMsg and returns the default False.
    ''' </summary>
    Public Function FieldGetControl(ByVal fieldName As String, ByRef fieldControl As Object, Optional ByRef errMsg As String = "") As Boolean
        Try
            For Each ctrl In Me.FieldsControls
                If CType(ctrl.tag, ThField).FieldName = fieldName Then
                    fieldControl = ctrl
                    Return True
                End If
            Next
            errMsg = "CkFieldPane.FieldGetControl: field not found"
        Catch ex As Exception
            errMsg = "CkFieldPane.FieldGetControl: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing both when no field has this name and when the lookup fails.
    ''' </summary>
    Public Function FieldGetControlObj(ByVal fieldName As String) As Object
        Dim ctrl As Object
        Try
            For Each ctrl In Me.FieldsControls
                If CType(ctrl.tag, ThField).FieldName = fieldName Then
                    Return ctrl
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the combo's items with the comma-split list, without adding an empty item, and
    ''' selects the stored document value again when it is not empty. It returns False when there is
    ''' no page or no matching field. A non-combo control raises an exception here, which gives
    ''' False with errMsg.
    ''' </summary>
    Public Function FieldSetValueList(fieldName As String, valueList As String, Optional ByRef errMsg As String = "") As Boolean
        Try
            If oCurrentPage Is Nothing Then Return False
            Dim currentValue As String
            For Each _ctrl In Me.FieldsControls
                If CType(_ctrl.tag, ThField).FieldName = fieldName Then
                    currentValue = oCurrentDocument.FieldGetValue(fieldName, oCurrentPage.PageOrder)
                    _ctrl.Items.clear()
                    Dim itemSplit() As String
                    itemSplit = Split(valueList, ",")
                    For i As Integer = 0 To itemSplit.Count - 1
                        _ctrl.Items.Add(itemSplit(i))
                    Next
                    If currentValue <> "" Then _ctrl.Text = currentValue
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            errMsg = "ThFieldPane - Field_SetValues: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the first matching control changes. FieldsResetVisibles later sets Enabled again from
    ''' FieldAccess, which overrides this.
    ''' </summary>
    Public Function FieldSetEnabled(fieldName As String, bEnabled As Boolean) As Boolean
        Dim ctrl As Object
        Try
            For Each ctrl In Me.FieldsControls
                If CType(ctrl.tag, ThField).FieldName = fieldName Then
                    ctrl.enabled = bEnabled
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            ShowMsg("ThFieldPane - FieldPaneFieldSet:   " & ex.Message, logLvl:=1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stacks the visible rows of each group box from top 20, with each further row lower by 1.2
    ''' times the label height. "No Access" rows are hidden, and "Read" rows are disabled. For a
    ''' label height of 23, the step is 28, so three rows sit at 20, 48 and 76, and the box height
    ''' becomes CInt(76 + 28 * 1.2) = 110. A box with no visible rows is hidden.
    ''' </summary>
    Public Function FieldsResetVisibles() As Boolean

        Try
            Dim oField As ThField
            Dim fieldCtrl As Object
            Dim labelCtrl As Label
            Dim totalImageHeightBatch As Integer = 0
            Dim totalImageHeightDocs As Integer = 0
            Dim totalImageHeightPage As Integer = 0
            Dim currentTop As Integer = 0
            Dim fieldHeight As Integer

            For Each kvp As KeyValuePair(Of Object, Label) In LabelFieldDict
                fieldCtrl = kvp.Key
                oField = fieldCtrl.tag
                labelCtrl = kvp.Value
                fieldHeight = CInt(labelCtrl.Height * 1.2)
                ' Any scope other than Batch, Document or empty falls to the page box. FieldsDraw
                ' has already rejected unknown scopes.
                If oField.FieldAccess <> "No Access" Then
                    Select Case oField.FieldScope
                        Case "Batch"
                            totalImageHeightBatch = CInt(IIf(totalImageHeightBatch = 0, 20, totalImageHeightBatch + fieldHeight))
                            currentTop = totalImageHeightBatch
                        Case "Document", ""
                            totalImageHeightDocs = CInt(IIf(totalImageHeightDocs = 0, 20, totalImageHeightDocs + fieldHeight))
                            currentTop = totalImageHeightDocs
                        Case Else
                            totalImageHeightPage = CInt(IIf(totalImageHeightPage = 0, 20, totalImageHeightPage + fieldHeight))
                            currentTop = totalImageHeightPage
                    End Select
                    If oField.FieldAccess = "Read" Then
                        fieldCtrl.enabled = False
                    Else
                        fieldCtrl.enabled = True
                    End If
                    fieldCtrl.visible = True
                    labelCtrl.Visible = True
                    fieldCtrl.top = currentTop
                    labelCtrl.Top = currentTop

                Else
                    fieldCtrl.visible = False
                    labelCtrl.Visible = False
                End If
            Next
            If totalImageHeightBatch = 0 Then
                gbBatchFields.Visible = False
            Else
                gbBatchFields.Visible = True
                ' The height uses the step computed for the last row walked. All rows share one
                ' font, so the steps are equal.
                gbBatchFields.Height = CInt(totalImageHeightBatch + fieldHeight * 1.2)
            End If
            If totalImageHeightDocs = 0 Then
                gbDocsFields.Visible = False
            Else
                gbDocsFields.Visible = True
                gbDocsFields.Height = CInt(totalImageHeightDocs + fieldHeight * 1.2)
            End If
            If totalImageHeightPage = 0 Then
                gbPageFields.Visible = False
            Else
                gbPageFields.Visible = True
                gbPageFields.Height = CInt(totalImageHeightPage + fieldHeight * 1.2)
            End If
        Catch ex As Exception
            ShowMsg("DralanexFieldPane.FieldsResetVisibles: " & ex.Message, logLvl:=1)
        End Try
    End Function


    ''' <summary>
    ''' Cambia la visibilidad del campo reubicando los existentes.
    ''' </summary>
    ''' <param name="bForce">Si es cierto no evalua si esta ocupado o que se pueda hacer.</param>
    Public Function FieldSetVisible(ByVal FieldName As String, ByVal bVisible As Boolean, Optional bForce As Boolean = False) As Boolean
        ' Shows or hides one field and moves the other rows of its scope group to close or open
        ' the gap. The group box height is not changed. Without bForce the call is ignored during
        ' drawing and refused while the pane is hidden.
        Try
            Dim tField As ThField
            Dim sScope As String = ""
            Dim fieldHeight As Integer

            Dim totalImageHeight As Long = 0
            ' Control.Visible reads as False while any parent is hidden. The row walk below
            ' depends on it, which is why a hidden pane is refused, or made visible when bForce is
            ' set.
            If Not bForce Then
                If bFieldsDrawing Then Return True
                If Not Me.Visible Then Return False
            End If


            ' Finds the field's scope and normalises it: an empty scope becomes Document, and the
            ' three page variants become Page. An unknown field name leaves the scope empty, so no
            ' row matches and nothing moves.
            For Each kvp As KeyValuePair(Of Object, Label) In LabelFieldDict
                If kvp.Key.tag.FieldName = FieldName Then
                    sScope = CStr(IIf(kvp.Key.tag.fieldscope = "", "Document", kvp.Key.tag.fieldscope))
                    If sScope = "Page Temp" OrElse sScope = "Page Inherit" OrElse sScope = "Page" Then
                        sScope = "Page"
                    End If
                    Exit For
                End If
            Next
            If Not Me.Visible Then
                Me.Visible = True
            End If

            Dim bOldVisibleFont As Boolean = False
            Dim bNewVisibleFund As Boolean = False
            ' Before the target field, only the top of the last visible row is tracked. At the
            ' target its visibility is set and it takes the next slot. After the target, visible
            ' rows move down one step each and hidden rows share the current top. For example,
            ' with tops 20, 48 and 76, hiding the middle row moves the third row to 48.
            For Each kvp As KeyValuePair(Of Object, Label) In LabelFieldDict
                tField = kvp.Key.tag
                Dim sKeyFieldScope As String = CStr(IIf(tField.FieldScope = "", "Document", tField.FieldScope))
                If sKeyFieldScope = "Page Temp" OrElse sKeyFieldScope = "Page Inherit" OrElse sKeyFieldScope = "Page" Then
                    sKeyFieldScope = "Page"
                End If
                If sKeyFieldScope = sScope Then
                    fieldHeight = CInt(kvp.Value.Height * 1.2)
                    ' The first slot here is 15, while FieldsResetVisibles starts at 20.
                    If bOldVisibleFont = True OrElse bNewVisibleFund = True Then
                        If kvp.Key.visible Then
                            totalImageHeight = CLng(IIf(totalImageHeight = 0, 15, totalImageHeight + fieldHeight))
                            kvp.Key.top = totalImageHeight
                            kvp.Value.Top = totalImageHeight
                        Else
                            totalImageHeight = CLng(IIf(totalImageHeight = 0, 15, totalImageHeight))
                            kvp.Key.top = totalImageHeight
                            kvp.Value.Top = totalImageHeight
                        End If
                    Else
                        If tField.FieldName = FieldName Then
                            kvp.Key.visible = bVisible
                            kvp.Value.Visible = bVisible
                            If bVisible Then
                                totalImageHeight = CLng(IIf(totalImageHeight = 0, 15, totalImageHeight + fieldHeight))
                                kvp.Key.Top = totalImageHeight
                                kvp.Value.Top = totalImageHeight
                                bNewVisibleFund = True
                            Else
                                totalImageHeight = CLng(IIf(totalImageHeight = 0, 15, totalImageHeight))
                                kvp.Key.Top = totalImageHeight
                                kvp.Value.Top = totalImageHeight
                                bOldVisibleFont = True
                            End If
                        ElseIf kvp.Key.visible Then
                            totalImageHeight = kvp.Key.top
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ShowMsg("ThFieldPane - Field_SetVisible: " & ex.Message, logLvl:=1)
        End Try
    End Function

    ''' <summary>
    ''' Handles change events from every field control. It syncs a date picker's blank or mask
    ''' display with its check box. It then validates a non-empty, enabled value that differs from
    ''' the stored one. A valid value is stored, the batch is saved, FieldValueChanged is raised,
    ''' and the SQL validation and "FIELD:" lists are refreshed. An invalid value raises
    ''' FieldInvalidValueDetected and turns the control pink.
    ''' </summary>
    Private Sub Fields_Change(ByVal FieldBox As Object, ByVal e As EventArgs)
        Try
            ' Ignored while another change is being processed, or while the code itself fills
            ' controls.
            If bIgnoreLostFocus Then Exit Sub
            If oCurrentDocument Is Nothing OrElse oCurrentPage Is Nothing OrElse bIgnoreValueChanges Then Exit Sub
            bIgnoreLostFocus = True
            Dim oField As ThField = FieldBox.tag

            ' Checking or unchecking the box alone switches the display between the mask and the
            ' blank label.
            If oField.FieldType = "Date" Then
                Dim fieldPicker As Windows.Forms.DateTimePicker = FieldBox
                If fieldPicker.Checked Then
                    fieldPicker.CustomFormat = DecipherDateMask(oField.FieldMask)
                Else
                    fieldPicker.CustomFormat = sPicketerEmptyLabel
                End If

            End If

            ' Empty text is never stored by this handler. A cleared field reaches the document
            ' only through FieldsFlush. An unchecked picker shows the blank label " ", not "", so
            ' it does pass this test.
            If FieldBox.text <> "" And FieldBox.enabled And FieldBox.text <> oCurrentDocument.FieldGetValue(oField.FieldName, oCurrentPage.PageOrder) Then
                Dim errMsg As String
                If Not oField.IsValidValue(FieldBox.text, oCurrentDocument, oCurrentPage.PageOrder, errMsg) Then
                    RaiseEvent FieldInvalidValueDetected(oField, FieldBox.text, ThFieldPaneText1 & oField.FieldName & ThFieldPaneText2 & errMsg)
                    FieldBox.backcolor = Color.LightPink
                Else
                    FieldBox.backcolor = Color.White
                    Dim sValue As String
                    ' A checked date is stored as yyyy-MM-dd taken from Value. An unchecked one is
                    ' stored as "".
                    If oField.FieldType = "Date" Then
                        Dim fieldPicker As Windows.Forms.DateTimePicker = FieldBox
                        Dim FieldDate As DateTime = fieldPicker.Value
                        sValue = FieldDate.ToString("yyyy-MM-dd")

                        If fieldPicker.Checked Then
                            oCurrentDocument.FieldSetValue(oField.FieldName, sValue, oCurrentPage.PageOrder)
                        Else
                            oCurrentDocument.FieldSetValue(oField.FieldName, "", oCurrentPage.PageOrder)
                        End If

                    Else
                        oCurrentDocument.FieldSetValue(oField.FieldName, FieldBox.text, oCurrentPage.PageOrder)
                    End If
                    oCurrentDocument.BatchParentGet.BatchSave(False)
                    RaiseEvent FieldValueChanged(oField, FieldBox.text, FieldBox)
                    ' The validation error is shown in the document viewer when one is set, and in
                    ' the pane's red label otherwise.
                    If Not FieldsCheckSQL(errMsg) Then
                        If oThDocumentViewer Is Nothing Then
                            lblErrorDescription.Text = errMsg
                            lblErrorDescription.BackColor = Color.DarkRed
                            lblErrorDescription.ForeColor = Color.White
                        Else
                            oThDocumentViewer.ShowRequestMsg(errMsg, Color.DarkRed)
                        End If
                    End If
                    ' The changed field may be the source of other fields' "FIELD:" lists, so
                    ' those lists are rebuilt after it is stored.
                    FieldsCheckValueLists(errMsg)
                End If
            End If
            ' The guard is cleared before the dynamic combos are reloaded, so change events raised
            ' by that reload are processed normally.
            bIgnoreLostFocus = False
            FieldsRefreschCombosSQLDinamics()

        Catch ex As Exception
            ' Clearing the guard on failure keeps one exception from blocking all later changes.
            bIgnoreLostFocus = False
            ShowMsg("ThFieldPane - Fields_Change: " & ex.Message, logLvl:=1)
        End Try
    End Sub

    ''' <summary>
    ''' The Win32 message that turns a window's repainting off (wParam False) or on (wParam True).
    ''' </summary>
    Const WM_SETREDRAW As Integer = 11

    ''' <summary>
    ''' Used only to send WM_SETREDRAW to the pane in FieldsRefreshValues.
    ''' </summary>
    <DllImport("user32.dll")> Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal unMsg As Int32, ByVal wParam As Boolean, ByVal lParam As Int32) As Integer
    End Function

    Private Sub Fields_KeyUp(FieldBox As Object, e As KeyEventArgs)
        Try
            ' Down, Left and Right are marked handled and end processing here. They raise no
            ' FieldKeyUp and never reach the F12 or ListSuggest handling.
            Select Case e.KeyCode
                Case Keys.Down, Keys.Left, Keys.Right
                    e.Handled = True
                    Exit Sub
            End Select
            If FieldBox.tag Is Nothing Then Exit Try
            Dim Field As ThField = FieldBox.tag
            If e.KeyCode = Keys.F12 Then
                ' F12 copies the value from the previous document or page into this field.
                FieldsGetpriorvalue(Field)
            End If
            ' Only plain "ListSuggest" matches here, since "ListSuggestStrict" is a different
            ' string. That combo gets no TextChanged handler, so each key release runs the change
            ' logic.
            If Field.FieldType = "ListSuggest" Then Fields_Change(FieldBox, e)
            RaiseEvent FieldKeyUp(FieldBox.tag, FieldBox, e)
        Catch ex As Exception
            ckConfig.TrackEx(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paints every control of the focused field yellow and every other control white, which also
    ''' removes pink invalid marks. It then raises FieldGotFocus.
    ''' </summary>
    Private Sub Fields_GotFocus(ByVal FieldBox As Object, ByVal e As EventArgs)
        Try
            Dim ctrl As Object
            For Each ctrl In Me.FieldsControls
                If ctrl.tag.FieldName = FieldBox.tag.FieldName Then
                    ctrl.backcolor = Color.Yellow
                Else
                    ctrl.backcolor = Color.White
                End If
            Next ctrl
            RaiseEvent FieldGotFocus(FieldBox.tag, FieldBox.text, FieldBox)
        Catch ex As Exception
            ckConfig.TrackEx(ex)
        End Try

    End Sub

    Private Sub Fields_LostFocus(ByVal FieldBox As Object, ByVal e As EventArgs)
        Try
            ' For "ListSuggestStrict", typed text that is not one of the items is cleared when
            ' focus leaves. The event below sits in its own Try, so it is raised even if this
            ' check fails.
            If CType(FieldBox.tag, ThField).FieldType = "ListSuggestStrict" AndAlso FieldBox.text <> "" AndAlso Not CType(FieldBox, ThCombobox).Items.Contains(FieldBox.text) Then
                FieldBox.text = ""
            End If
        Catch ex As Exception
            ckConfig.TrackEx(ex)
        End Try
        Try
            RaiseEvent FieldLostFocus(FieldBox.tag, FieldBox.text, FieldBox)
        Catch ex As Exception
            ckConfig.TrackEx(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches this field's value from the previous document or page and sets it with force, so no
    ''' validation applies. An empty result still overwrites the control. It returns False on the
    ''' first document or page.
    ''' </summary>
    Public Function FieldsGetpriorvalue(oThField As ThField)
        Try
            Dim sLastValue = ""
            ' Document-scoped fields, including an empty scope, read page 1 of the preceding
            ' document. Every other scope, Batch included, reads an earlier page of the current
            ' document.
            If oThField.FieldScope = "Document" OrElse oThField.FieldScope = "" Then
                If oCurrentDocument.DocumentOrder < 2 Then Return False
                sLastValue = oCurrentBatch.DocumentGet(oCurrentDocument.DocumentOrder - 1).FieldGetValue(oThField.FieldName, 1)
            Else
                If oCurrentPage.PageOrder < 2 Then Return False
                ' The list is requested from PageOrder - 1 with a count of 1, and the first
                ' returned page's order is used. An empty list leaves the value empty.
                Dim oPagesList As List(Of ThDocumentPage) = oCurrentDocument.PagesGetRewind(oCurrentBatch.oThBatchReleaseInstructions.ExportDeleteBlankPagesByBytePerPixel, oCurrentPage.PageOrder - 1, 1)
                If oPagesList.Count > 0 Then
                    sLastValue = oCurrentDocument.FieldGetValue(oThField.FieldName, oPagesList(0).PageOrder)
                End If
            End If
            FieldSetValue(oThField.FieldName, sLastValue, True)
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Re-fits all group boxes and rows to the new width. It is skipped during drawing, during a
    ''' nested resize, before the handle exists, or at widths of 20 or less.
    ''' </summary>
    Private Sub ThFieldPane_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If bFieldPaneResizing OrElse bFieldsDrawing OrElse Width <= 20 OrElse Not IsHandleCreated Then Exit Sub

        Me.bFieldPaneResizing = True
        Me.SuspendLayout()
        Try
            For Each oControl As Control In Me.Controls
                Try
                    Select Case oControl.GetType()
                        Case GetType(GroupBox)
                            ' Group boxes span the pane width less 10. Header labels take the full
                            ' pane width.
                            oControl.Width = Math.Max(0, Me.Width - 10)
                            oControl.Left = 0
                            For Each EndControl As Control In oControl.Controls
                                Dim ControlWidth As Integer
                                If EndControl Is lblFieldsBatch OrElse EndControl Is lblFieldsDocs OrElse EndControl Is lblFieldsPage Then
                                    EndControl.Width = Me.Width
                                Else
                                    ' Labels and inputs split the box width less 20, using integer
                                    ' division. For a 300-pixel pane the box is 290 wide, so each
                                    ' gets (290 - 20) \ 2 = 135: labels at left 1 and inputs at
                                    ' left 135. Only exact Label types count as captions.
                                    ControlWidth = Math.Max(0, oControl.Width - 20) \ 2
                                    If EndControl.GetType() Is GetType(Label) Then
                                        EndControl.Width = ControlWidth
                                        EndControl.Left = 1
                                    Else
                                        EndControl.Width = ControlWidth
                                        EndControl.Left = ControlWidth
                                    End If
                                End If
                            Next
                        ' Labels placed directly on the pane are left unchanged.
                        Case GetType(Label)
                    End Select
                Catch ex As Exception
                    ckConfig.TrackEx(ex)
                End Try
            Next
        Catch ex As Exception
            ckConfig.TrackEx(ex)
        Finally
            Me.ResumeLayout()
            Me.bFieldPaneResizing = False
        End Try
    End Sub

    ''' <summary>
    ''' When a batch field changes, the matching control is updated through FieldSetValue without
    ''' force, so the value is validated. The "FIELD:" lists are then rebuilt. A name with no
    ''' control, or a value the control already shows, is ignored.
    ''' </summary>
    Private Sub FieldBatchChangedEvent(sVariableName As String, sNewValue As String) Handles oCurrentBatch.FieldChanged
        Try
            Dim sValue As String = ""
            Dim errMsg As String = ""
            If FieldGetValue(sVariableName, sValue, errMsg) Then
                If sValue <> sNewValue Then
                    FieldSetValue(sVariableName, sNewValue)
                    'Refrescamos los campos repetidos y validamos por si hay otros desactivados
                    FieldsCheckValueLists(errMsg)
                End If
            End If
        Catch ex As Exception
            ThGdip.DralanexTrackLog("DRALANEX", "CKFieldPane.FieldBatchChangedEvent", 1, 1, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same update rules as the batch handler to changes raised by the current
    ''' document.
    ''' </summary>
    Private Sub CurrentDocument_FieldChanged(sVariableName As String, sNewValue As String) Handles oCurrentDocument.FieldChanged


        Try
            Dim sValue As String = ""
            Dim errMsg As String = ""
            If FieldGetValue(sVariableName, sValue, errMsg) Then
                If sValue <> sNewValue Then
                    FieldSetValue(sVariableName, sNewValue)
                    'Refrescamos los campos repetidos y validamos por si hay otros desactivados
                    FieldsCheckValueLists(errMsg)
                End If
            End If
        Catch ex As Exception
            TrackLog($"CurrentBatch_FieldChanged {ex.Message}", 1)
        End Try
    End Sub


    ''' <summary>
    ''' Applies the same update rules to changes raised by the current page.
    ''' </summary>
    Private Sub CurrentPage_FieldChanged(pageOrder As Integer, sVariableName As String, sNewValue As String) Handles oCurrentPage.PageFieldChanged
        Try
            Dim sValue As String = ""
            Dim errMsg As String = ""
            If FieldGetValue(sVariableName, sValue, errMsg) Then
                If sValue <> sNewValue Then
                    FieldSetValue(sVariableName, sNewValue)
                    'Refrescamos los campos repetidos y validamos por si hay otros desactivados
                    FieldsCheckValueLists(errMsg)
                End If
            End If
        Catch ex As Exception
            TrackLog($"CurrentPage_FieldChanged {ex.Message}", 1)
        End Try


    End Sub

    ''' <summary>
    ''' Whenever the pane becomes visible, focus moves to the first empty editable field.
    ''' </summary>
    Private Sub ThFieldPane_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            Me.FieldsFocusOnNextField()
        End If
    End Sub

    ''' <summary>
    ''' Turns a mask of the form "[Date fmt]" into fmt. Anything else gives yyyy-MM-dd. For example,
    ''' "[Date dd/MM/yyyy]" has length 17, so Mid from position 7 for 17 - 7 = 10 characters yields
    ''' "dd/MM/yyyy". The prefix test is case-insensitive under Option Compare Text.
    ''' </summary>
    Public Function DecipherDateMask(dateMask As String) As String
        Dim result As String = "yyyy-MM-dd"
        If Len(dateMask) > 6 AndAlso Mid(dateMask, 1, 6) = "[Date " AndAlso Mid(dateMask, Len(dateMask)) = "]" Then
            result = Mid(dateMask, 7, Len(dateMask) - 7)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Passes the message to ckConfig.UiShowMsg with the parent form and the module tag. By default
    ''' the message offers OK and Cancel buttons.
    ''' </summary>
    Public Function ShowMsg(ByVal msg As String, Optional ByVal button As MsgBoxStyle = MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton1, Optional ByVal title As String = "Dralanex Software", Optional logLvl As Integer = 0) As MsgBoxResult
        Return Functions.ckConfig.UiShowMsg(Me.ParentForm, "ckFieldPane", msg, button, title, logLvl)
    End Function

    ''' <summary>
    ''' Writes to the shared log, using logLvl for both level arguments.
    ''' </summary>
    Public Function TrackLog(msg As String, logLvl As Integer)
        ThGdip.DralanexTrackLog("DRALANEX", "ckFieldPane", logLvl, logLvl, msg)
    End Function


End Class
