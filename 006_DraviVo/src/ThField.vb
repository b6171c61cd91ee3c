' Describes one data field of a document and checks a candidate value against that description.
' The properties hold the field's type, mask, size limits, value list and access rule as strings.
' IsValidValue applies its checks in a fixed order, empty value, type, mask, length, then value
' list, and stops at the first failure, leaving that failure's message in ErrMsg. Under Option
' Compare Text the string, Like and InStr comparisons all ignore case.
Option Compare Text

Imports System.Xml.Serialization

<Serializable()> Public Class ThField
    Private _FieldName As String
    Public Property FieldName() As String
        Get
            Return _FieldName
        End Get
        Set(ByVal value As String)
            _FieldName = value
        End Set
    End Property
    Private _FieldType As String
    Public Property FieldType() As String
        Get
            Return _FieldType
        End Get
        Set(ByVal value As String)
            _FieldType = value
        End Set
    End Property
    Private _FieldScope As String
    Public Property FieldScope() As String
        Get
            Return _FieldScope
        End Get
        Set(ByVal value As String)
            _FieldScope = value
        End Set
    End Property
    Private _FieldMask As String
    Public Property FieldMask() As String
        Get
            Return _FieldMask
        End Get
        Set(ByVal value As String)
            _FieldMask = value
        End Set
    End Property
    Private _FieldMinSize As String
    Public Property FieldMinSize() As String
        Get
            Return _FieldMinSize
        End Get
        Set(ByVal value As String)
            _FieldMinSize = value
        End Set
    End Property
    Private _FieldMaxSize As String
    Public Property FieldMaxSize() As String
        Get
            Return _FieldMaxSize
        End Get
        Set(ByVal value As String)
            _FieldMaxSize = value
        End Set
    End Property
    Private _FieldValueList As String
    Public Property FieldValueList() As String
        Get
            Return _FieldValueList
        End Get
        Set(ByVal value As String)
            _FieldValueList = value
        End Set
    End Property
    Private _FieldValueListDef As String
    Public Property FieldValueListDef() As String
        Get
            Return _FieldValueListDef
        End Get
        Set(ByVal value As String)
            _FieldValueListDef = value
        End Set
    End Property
    Private _FieldDesc As String
    Public Property FieldDesc() As String
        Get
            Return _FieldDesc
        End Get
        Set(ByVal value As String)
            _FieldDesc = value
        End Set
    End Property
    Private _FieldAccess As String
    Public Property FieldAccess() As String
        Get
            Return _FieldAccess
        End Get
        Set(ByVal value As String)
            _FieldAccess = value
        End Set
    End Property
    Private _FieldDefault As String
    Public Property FieldDefault() As String
        Get
            Return _FieldDefault
        End Get
        Set(ByVal value As String)
            _FieldDefault = value
        End Set
    End Property
    Private _FieldBarcodes As List(Of String)
    Public Property FieldBarcodes() As List(Of String)
        Get
            Return _FieldBarcodes
        End Get
        Set(ByVal value As List(Of String))
            _FieldBarcodes = value
        End Set
    End Property
    Private _FieldBarcodeZone As String
    Public Property FieldBarcodeZone() As String
        Get
            Return _FieldBarcodeZone
        End Get
        Set(ByVal value As String)
            _FieldBarcodeZone = value
        End Set
    End Property
    Private _FieldConfig As String
    Public Property FieldConfig() As String
        Get
            Return _FieldConfig
        End Get
        Set(ByVal value As String)
            _FieldConfig = value
        End Set
    End Property
    Private _FieldAction As String
    Public Property FieldAction() As String
        Get
            Return _FieldAction
        End Get
        Set(ByVal value As String)
            _FieldAction = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True when NewValue passes every check that applies; oThDocument and iPageNo are only
    ''' used to read a list from another field. On an exception ErrMsg names the field and value,
    ''' and the function returns the default False.
    ''' </summary>
    Public Function IsValidValue(ByVal NewValue As String, ByRef oThDocument As ThDocument, ByVal iPageNo As Long, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            ' Fills FieldDesc from FieldName on the object itself, so the messages always name the
            ' field.
            If FieldDesc = "" Then FieldDesc = FieldName
            ' An empty value fails only for a Mandatory field; otherwise it is accepted at once
            ' and no other check runs.
            If NewValue = "" Then
                If FieldAccess = "Mandatory" Then
                    ErrMsg = MelnoRo.Localizations.ckLocalizations.ThThumbsText14 & FieldDesc & MelnoRo.Localizations.ckLocalizations.ThThumbsText15
                    Return False
                ElseIf NewValue = "" Then
                    Return True
                End If

            End If
            ' Entero/Integer and Decimal need a numeric value, Texto/Text needs nothing, and any
            ' other type passes this step.
            Select Case FieldType
                Case "Entero", "Integer"
                    If Not IsNumeric(NewValue) Then
                        ErrMsg = MelnoRo.Localizations.ckLocalizations.ThFieldText1
                        Return False
                    End If
                Case "Texto", "Text"
                Case "Decimal"
                    If Not IsNumeric(NewValue) Then
                        ErrMsg = MelnoRo.Localizations.ckLocalizations.ThFieldText1
                        Return False
                    End If
            End Select
            ' Fields typed Date never reach the mask checks.
            If FieldMask <> "" AndAlso FieldType <> "Date" Then 'Siempre debe checar las fechas
                If Len(FieldMask) > 6 AndAlso Mid(FieldMask, 1, 6) = "[Date " Then
                    ' Strips "[Date " and the closing bracket: for "[Date dd/MM/yyyy]" (length
                    ' 17), Mid from 7 for 10 characters gives "dd/MM/yyyy".
                    Dim strFormat As String = Mid(FieldMask, 7, Len(FieldMask) - 7)

                    If Not ThImgOps.ThGdip.StringValidateDateMask(NewValue, strFormat, ErrMsg) Then
                        Return False
                    End If
                Else

                    ' Any other mask is a Like pattern; for example "###-??" accepts "123-ab" and
                    ' rejects "12-ab".
                    If Not NewValue Like FieldMask AndAlso NewValue <> "" Then
                        ErrMsg = MelnoRo.Localizations.ckLocalizations.ThFieldTextValidationPattern
                        Return False
                    End If
                End If
            End If
            ' FieldMinSize and FieldMaxSize are strings converted to numbers here. A minimum of
            ' "0" turns off the lower bound, and the upper bound applies only above 0. With a
            ' minimum of "3", "ab" (length 2) fails, and only the first failing bound is reported.
            If FieldMinSize <> 0 AndAlso Len(NewValue) < FieldMinSize Then
                ErrMsg = MelnoRo.Localizations.ckLocalizations.ThFieldText2 & FieldMinSize & MelnoRo.Localizations.ckLocalizations.ThFieldText4
                Return False
            ElseIf FieldMaxSize > 0 AndAlso Len(NewValue) > FieldMaxSize Then
                ErrMsg = MelnoRo.Localizations.ckLocalizations.ThFieldText3 & FieldMaxSize & MelnoRo.Localizations.ckLocalizations.ThFieldText4
                Return False
            End If
            ' The list check applies when either a list or a list definition is set.
            If FieldValueList <> "" OrElse (FieldValueListDef IsNot Nothing AndAlso FieldValueListDef.Length <> 0) Then
                ' Lists with the SQL1: or SQL2: prefix accept any non-empty value without further
                ' checks.
                If FieldValueList IsNot Nothing AndAlso FieldValueList.Length >= 5 AndAlso FieldValueList.Substring(0, 5) = "SQL1:" AndAlso NewValue <> "" Then

                    Return True
                End If
                If FieldValueList IsNot Nothing AndAlso FieldValueList.Length >= 5 AndAlso FieldValueList.Substring(0, 5) = "SQL2:" AndAlso NewValue <> "" Then

                    Return True
                End If
                ' A definition such as "FIELD: Country" takes the allowed values from the field
                ' whose name follows the prefix, here "Country", read from the document for this
                ' page; the result overwrites FieldValueList on this object.
                If FieldValueListDef IsNot Nothing AndAlso FieldValueListDef.Length > 6 AndAlso Trim(FieldValueListDef.Substring(0, 6).ToUpper) = "FIELD:" Then
                    FieldValueList = oThDocument.FieldGetValue(Trim(FieldValueListDef.Substring(6)), iPageNo)
                End If

                ' Membership is tested by wrapping both in commas: with list "A,B,C", "b" becomes
                ' ",b," and is found in ",A,B,C,". Entries are matched exactly as written between
                ' commas, and ListSuggest fields skip this test.
                If FieldType <> "ListSuggest" AndAlso InStr("," & FieldValueList & ",", "," & NewValue & ",") = 0 Then
                    ErrMsg = MelnoRo.Localizations.ckLocalizations.ThFieldText5
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ErrMsg = "Error validating field " & Me.FieldName & " value (" & NewValue & "): " & ex.Message
        End Try
    End Function

End Class
