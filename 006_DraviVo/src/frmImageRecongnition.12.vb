' A partial form class whose handlers here run the field extraction rule test on the selection,
' clone the current configuration under a new name, and move selected OCR cleanup rules one step
' down their list. Each handler delegates to helpers on the same class or on CurrentConfig.
' ShowMsg routes every message through ckConfig.UiShowMsg with this form as owner. Option Compare
' Text makes string comparisons in this file ignore case.
Option Compare Text

#Region "Imports"

#Region "Libraries"
Imports MelnoRo
Imports System.Drawing.Imaging
Imports System.Data.SqlClient
Imports DralanexEngine.OcrEngineConstants
Imports PDFsharp
Imports NTwain
#End Region

#Region "Interface Implementation"
#End Region

#End Region

Partial Public Class frmImageRecongnition
    Inherits System.Windows.Forms.Form

#Region "Variables"

#Region "Public"

#Region "Objects Instace"
    'wrap variable

#End Region

#Region "Constants"

#Region "Modes Data"

#End Region

#Region "Indexing Data"

#End Region

#Region "Enumeration Values"


#End Region

#End Region

#End Region

#Region "Friend"
#End Region

#Region "Private"

#End Region

#End Region

#Region "OCR Cleanup Rules"



#End Region

#Region "Configurations Rules Mgnt"


#End Region

#Region "Configurations"

    Private Sub btnRulePlay_Click(sender As System.Object, e As System.EventArgs) Handles btnRulePlay.Click
        FieldExtractionRuleTestToSelected()
    End Sub

    Private Sub btnConfigClone_Click(sender As System.Object, e As System.EventArgs) Handles btnConfigClone.Click
        Dim oName As String = ""
        Dim oException As String = ""
        ' AndAlso means the clone is attempted only when ConfigurationRequestName succeeds. On
        ' success the new name is added to the list and selected.
        If CBool(ConfigurationRequestName(oName)) AndAlso CurrentConfig.ConfigClone(oName, oException) Then
            cmbConfigurationList.Items.Add(oName)
            cmbConfigurationList.Text = oName
        Else
            ' oException stays empty when the name prompt fails or the clone reports no error
            ' text, so no message appears then.
            If oException <> "" Then ShowMsg(oException, MsgBoxStyle.OkCancel)
        End If
    End Sub

#End Region

#Region "Cleanup Rules"

#End Region

#Region "Temaplate Management"

    Private Sub cmbFieldOCRCleanUpRule_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbFieldOCRCleanUpRule.SelectedIndexChanged

    End Sub

#End Region

#Region "Operations"

#Region "Configurations"

#End Region

#Region "Cleanup Rules"

    Private Sub btnRuleDown_Click(sender As Object, e As EventArgs) Handles btnRuleDown.Click
        If lvFieldOCRCleanUp.SelectedItems.Count > 0 Then
            ' The last selected item must not already be the bottom row, otherwise there is
            ' nowhere to move the block.
            If lvFieldOCRCleanUp.SelectedItems(lvFieldOCRCleanUp.SelectedItems.Count - 1).Index < lvFieldOCRCleanUp.Items.Count - 1 Then
                Dim oTextArray As New List(Of String)
                ' Example: five rules with indices 2 and 3 selected gives 3 + 2 - 2 = 3. After the
                ' two are removed, only three rows remain, and inserting at 3 puts the block after
                ' the former row 4, one step lower.
                Dim oStartPoint As Integer = lvFieldOCRCleanUp.SelectedItems(lvFieldOCRCleanUp.SelectedItems.Count - 1).Index + 2 - lvFieldOCRCleanUp.SelectedItems.Count
                For Each bItem In lvFieldOCRCleanUp.SelectedItems
                    oTextArray.Add(bItem.text)
                    bItem.Remove()
                Next
                ' The removed texts are reinserted together, in their collected order, starting at
                ' the computed position.
                FieldOCRCleanUpInsertRules(oStartPoint, oTextArray)
            End If
        End If
    End Sub

#End Region

#End Region

#Region "Message Display"
    ''' <summary>
    ''' Defaults to OK/Cancel buttons, the product title and log level 0.
    ''' </summary>
    Public Function ShowMsg(ByVal msg As String, Optional ByVal button As MsgBoxStyle = MsgBoxStyle.OkCancel, Optional ByVal title As String = "Dralanex Software", Optional ByVal logLvl As Integer = 0) As MsgBoxResult
        Return Functions.ckConfig.UiShowMsg(Me, DRALANEX_TOOL, msg, button, title, logLvl)
    End Function
#End Region

#Region "Template Management"

    Private Sub cmbTemplatesList_Click(sender As System.Object, e As System.EventArgs) Handles cmbTemplatesList.Click

    End Sub

#End Region

End Class
