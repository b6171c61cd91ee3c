' Lets the user edit a comma-separated coordinate string that lives in the text of a
' caller-supplied control. Startup must run first: it stores the control and page, loads the
' string into the mode radio buttons, numeric boxes and zone combos, and lists the page's image
' zones and barcode fields as anchor choices. The radio handlers switch which zone group box is
' enabled. The button builds the string again from the controls, writes it back to the stored
' control and closes the form. Option Compare Text makes the tag matching and empty-text tests
' ignore case.
Option Compare Text

Imports MelnoRo

Public Class frmCoordinatesConfig
    ''' <summary>
    ''' Accessed late-bound through its text member, so any object exposing text can be passed in;
    ''' Startup reads it and the button writes it.
    ''' </summary>
    Public oCoordinateField As Object
    Public oThDocumentPage As ThDocumentPage
    Public oImage As Bitmap



    Public Function Startup(CoordinateObjField As Object, oThPage As ThDocumentPage, oThFieldList As List(Of ThField)) As Boolean
        Dim OutFieldsName As String = ""

        Try
            ' An empty string returns False before any field is stored.
            If CoordinateObjField.text = "" Then Return False
            oThDocumentPage = oThPage
            oCoordinateField = CoordinateObjField
            Dim skValue() As String = Split(oCoordinateField.text, ",")
            ' Four or fewer parts are read as untagged absolute values, e.g. "10,20,100,50" gives
            ' X=10, Y=20, W=100, H=50. Fewer than four parts throw on indexing, and the Catch
            ' returns False.
            If skValue.Count() <= 4 Then
                rbCordinateAbsolute.Checked = True
                ' The string converts implicitly to Decimal; text that is not a number, or a value
                ' outside the box's range, throws and Startup returns False.
                nupCoordinateX.Value = skValue(0)
                nupCoordinateY.Value = skValue(1)
                nupCoordinateWidth.Value = skValue(2)
                nupCoordinateHeight.Value = skValue(3)
            Else
                'se toman en cuenta los 6 parametros (tipo,x,y,w,h,zona que lo delimita)

                Select Case skValue(0)
                    ' With five or more parts and a first item other than these four tags, no
                    ' control is set.
                    Case "Fix"
                        rbCordinateAbsolute.Checked = True
                        nupCoordinateX.Value = skValue(1)
                        nupCoordinateY.Value = skValue(2)
                        nupCoordinateWidth.Value = skValue(3)
                        nupCoordinateHeight.Value = skValue(4)

                    Case "Per"
                        rbCordinateSizeRelative.Checked = True
                        nupCoordinateX.Value = skValue(1)
                        nupCoordinateY.Value = skValue(2)
                        nupCoordinateWidth.Value = skValue(3)
                        nupCoordinateHeight.Value = skValue(4)

                    ' Needs a sixth part; with exactly five, the zone read throws and Startup
                    ' returns False.
                    Case "Anc"
                        rbCordinateZoneAnchored.Checked = True
                        nupCoordinateX.Value = skValue(1)
                        nupCoordinateY.Value = skValue(2)
                        nupCoordinateWidth.Value = skValue(3)
                        nupCoordinateHeight.Value = skValue(4)
                        cmbZoneAnchored.Text = skValue(5)

                    Case "Zon"
                        rbCordinateZonesRelative.Checked = True
                        nupCoordinateX.Value = skValue(1)
                        nupCoordinateY.Value = skValue(2)
                        nupCoordinateWidth.Value = skValue(3)
                        nupCoordinateHeight.Value = skValue(4)

                        ' Zone names are read from slots 5, 6, 7 and 8, each only when the list
                        ' reaches that slot.
                        If skValue.Count() > 5 Then
                            cmbZoneRelative1.Text = skValue(5)
                        End If
                        If skValue.Count() > 6 Then
                            cmbZoneRelative2.Text = skValue(6)
                        End If
                        If skValue.Count() > 7 Then
                            cmbZoneRelative3.Text = skValue(7)
                        End If
                        If skValue.Count() > 8 Then
                            cmbZoneRelative4.Text = skValue(8)
                        End If
                End Select
            End If

            ' Runs before the loop below, which reads oImageZones from the same page.
            oThPage.FingerPrintGetBoldestBlocks(0.3D, Nothing, 3)

            ' Position values are joined with dashes so the entry has no commas. The entry becomes
            ' the sixth comma item of an "Anc" string, and a comma inside it would split it when
            ' Startup reads it back.
            For Each oZone In oThPage.oImageZones
                cmbZoneAnchored.Items.Add(oZone.Type & ":" & oZone.Name & ":" & oZone.x & "-" & oZone.y & "-" & oZone.Width & "-" & oZone.Height)
            Next

            ' If extraction fails, the text left in OutFieldsName is shown to the user and the
            ' barcode entries are not added.
            If oThPage.ExtractDataFromBarcodes(oThFieldList, OutFieldsName, Nothing) Then
                For Each oField In oThPage.Fields
                    If oField.FieldSource = "Barcode" Then
                        ' Commas in the barcode coordinates become dashes for the same reason,
                        ' e.g. "10,20,30,40" becomes "Barcode:Id:10-20-30-40".
                        cmbZoneAnchored.Items.Add("Barcode" & ":" & oField.FieldName & ":" & Replace(oField.FieldSourceCoordinates, ",", "-"))
                    End If
                Next
            Else
                ckConfig.UiShowMsg(OutFieldsName, MessageBoxButtons.OK, "Dralanex Software", MessageBoxIcon.None)
            End If

            Return True
        Catch ex As Exception
            ' Any exception, including bad numbers or short lists, returns False.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Setting Checked in Startup fires these handlers, so the group boxes follow the loaded mode.
    ''' Only the anchored mode enables the anchor box, and only the zones mode enables the zone box.
    ''' </summary>
    Private Sub rbCordinateSizeRelative_CheckedChanged(sender As Object, e As EventArgs) Handles rbCordinateSizeRelative.CheckedChanged
        gbCoordinateZoneAnchored.Enabled = False
        gbCoordinateZoneBased.Enabled = False
    End Sub

    Private Sub rbCordinateAbsolute_CheckedChanged(sender As Object, e As EventArgs) Handles rbCordinateAbsolute.CheckedChanged
        gbCoordinateZoneAnchored.Enabled = False
        gbCoordinateZoneBased.Enabled = False
    End Sub

    Private Sub rbCordinateZoneAnchored_CheckedChanged(sender As Object, e As EventArgs) Handles rbCordinateZoneAnchored.CheckedChanged
        gbCoordinateZoneAnchored.Enabled = True
        gbCoordinateZoneBased.Enabled = False
    End Sub

    Private Sub rbCordinateZonesRelative_CheckedChanged(sender As Object, e As EventArgs) Handles rbCordinateZonesRelative.CheckedChanged
        gbCoordinateZoneAnchored.Enabled = False
        gbCoordinateZoneBased.Enabled = True
    End Sub

    Private Sub btn_ConfigZoneBarcode_Click(sender As Object, e As EventArgs) Handles btn_ConfigZoneBarcode.Click
        Dim skFileContent As String


        ' Always writes a tag, so a saved string has at least five parts and Startup reads it
        ' through the Select Case branch.
        If rbCordinateAbsolute.Checked = True Then
            skFileContent = "Fix," & nupCoordinateX.Value & "," & nupCoordinateY.Value & "," &
                            nupCoordinateWidth.Value & "," & nupCoordinateHeight.Value
        ElseIf rbCordinateSizeRelative.Checked = True Then

            skFileContent = "Per," & nupCoordinateX.Value & "," & nupCoordinateY.Value & "," &
                            nupCoordinateWidth.Value & "," & nupCoordinateHeight.Value
        ElseIf rbCordinateZoneAnchored.Checked Then

            ' Example: X=10, Y=20, W=100, H=50 with anchor "Barcode:Id:1-2-3-4" gives
            ' "Anc,10,20,100,50,Barcode:Id:1-2-3-4".
            skFileContent = "Anc," & nupCoordinateX.Value & "," & nupCoordinateY.Value & "," &
                            nupCoordinateWidth.Value & "," & nupCoordinateHeight.Value & "," & cmbZoneAnchored.Text

        ElseIf rbCordinateZonesRelative.Checked Then

            skFileContent = "Zon," & nupCoordinateX.Value & "," & nupCoordinateY.Value & "," &
                            nupCoordinateWidth.Value & "," & nupCoordinateHeight.Value

            ' Empty combos are skipped, so later names shift forward. If only combos 1 and 3 are
            ' filled, their names land in slots 5 and 6 and reload into combos 1 and 2.
            If cmbZoneRelative1.Text <> "" Then
                skFileContent &= "," & cmbZoneRelative1.Text
            End If
            If cmbZoneRelative2.Text <> "" Then
                skFileContent &= "," & cmbZoneRelative2.Text
            End If
            If cmbZoneRelative3.Text <> "" Then
                skFileContent &= "," & cmbZoneRelative3.Text
            End If
            If cmbZoneRelative4.Text <> "" Then
                skFileContent &= "," & cmbZoneRelative4.Text
            End If
        End If

        ' Writes to the control stored by Startup. The control is changed only through this
        ' button.
        oCoordinateField.text = skFileContent
        Me.Close()
    End Sub


    Private Sub frmCoordinatesConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
