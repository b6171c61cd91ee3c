' Declares the state that the form's other partial parts share: a working path, a default workset
' name and a field list, all public so other code can set them, plus a two-dimensional zone table,
' a selected label, two tab pages and two Boolean flags.
Imports Dralanex.Controls
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports MelnoRo
Imports PDFsharp

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WorkingPath As String
    Public DefaultWorksetName As String
    Public oThubanFields As List(Of ThField)
    ''' <summary>
    ''' No bounds are given here, so the array stays Nothing until it is assigned.
    ''' </summary>
    Dim ImgFingerprintZones(,) As Integer
    Dim SelectedZone As Label
    Dim iMaxImgRecognitionTemplates As Integer
    Dim TabPatterns As TabPage
    Dim TabScripting As TabPage
    Dim bUpdatingTemplateUI As Boolean
    Dim bUpdatingFieldsExtraction As Boolean
    Dim FormRulesEdit As frmRuleEdit
    Dim FieldOCRCleanUpRulesClipboard As List(Of String)
    Dim FieldOCRCleanUpLastTargetViewer As ThPageViewer

End Class
