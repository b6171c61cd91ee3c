' Compares a document page with a recognition template by fingerprint, and builds and compares the
' grayscale grids those fingerprints are made of. ImgOpsFingerPrintCompare turns the template's
' stored strings into arrays on first use and fills in missing template or page data. It then
' applies two optional gates in order: a coarse colour-distribution check over a 2x2 grid, then a
' zone-by-zone band check whose score goes into level. ImgOpsGetImageFingerPrint turns a bitmap
' into a grid of inverted luminance values. ImgOpsCompareImagesZonal scores two such grids by how
' often their zones sit on the same side of a threshold under three row offsets.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports MelnoRo

Namespace ThImgOps

    Partial Public Class ThGdip

        ''' <summary>
        ''' Returns False at the first failing gate or on any exception, and True otherwise. Detail
        ''' gains one line per checked cell, and level is written only when the zonal gate runs, so
        ''' callers keep their own value otherwise.
        ''' </summary>
        Public Shared Function ImgOpsFingerPrintCompare(oThRecognitionTemplate As ThImgRecognitionTemplate, oThDocumentPage As ThDocumentPage, ByRef level As Decimal, ByRef detail As String) As Boolean
            Try
                ' Sizes the colour-distribution grid at 2x2, so page fingerprint cells are pooled
                ' into four quadrants.
                Dim iCDZones = 2
                If oThRecognitionTemplate.oTemplateFingerprintsZones Is Nothing Then
                    oThRecognitionTemplate.oTemplateFingerprintsZones = ImgOpsStringToArray(oThRecognitionTemplate.TemplateFingerprintsZones)
                End If
                ' The template's distribution is rebuilt from its image only when it is missing
                ' and the file exists; the bitmap is disposed right after, so the file is not held
                ' open.
                If oThRecognitionTemplate.TemplateFingerprintsColorDistribution Is Nothing AndAlso IO.File.Exists(oThRecognitionTemplate.TemplateImagePath) Then
                    Dim oTempBitmap As Bitmap = ImgOpsGetReadOnlyBitmapFromFile(oThRecognitionTemplate.TemplateImagePath, "FromStream")
                    ImgOpsFingerPrintSet(oTempBitmap, 20, 20, 2, oThRecognitionTemplate, Nothing)
                    oTempBitmap.Dispose()
                End If
                ' Either page array being absent triggers FingerPrintGet, which must run before
                ' any indexing below.
                If oThDocumentPage.oPageFingerPrintColorDist Is Nothing OrElse oThDocumentPage.oPageFingerPrint Is Nothing Then
                    oThDocumentPage.FingerPrintGet()
                End If
                If oThRecognitionTemplate.ColorDistributionToleranceLevel > 0 Then
                    Dim aiTotalArea As Integer
                    Dim aiToleranceArea(iCDZones - 1, iCDZones - 1) As Integer
                    If oThRecognitionTemplate.TemplateFingerprintIgnoredZones > 0 Then
                        ' Both loops stop one short of the upper bound, so the last row and column
                        ' never count toward the quadrants.
                        For i = 0 To oThDocumentPage.oPageFingerPrint.GetUpperBound(0) - 1
                            For j = 0 To oThDocumentPage.oPageFingerPrint.GetUpperBound(1) - 1
                                If oThRecognitionTemplate.oTemplateFingerprintsZones(i, j) = 1 Then
                                    ' Dividing by the upper bound maps each index to quadrant 0 or
                                    ' 1; with an upper bound of 20, i=10 gives 0.5, which
                                    ' Math.Round sends to 0 (round to even), while i=11 gives 0.55
                                    ' and lands in 1.
                                    Dim x0 As Integer = CInt(Math.Round(i / oThDocumentPage.oPageFingerPrint.GetUpperBound(0)))
                                    Dim y0 As Integer = CInt(Math.Round(j / oThDocumentPage.oPageFingerPrint.GetUpperBound(1)))
                                    aiToleranceArea(x0, y0) = aiToleranceArea(x0, y0) + oThDocumentPage.oPageFingerPrint(i, j)
                                    aiTotalArea = aiTotalArea + oThDocumentPage.oPageFingerPrint(i, j)
                                End If
                            Next j
                        Next i
                        For i = 0 To aiToleranceArea.GetUpperBound(0)
                            For j = 0 To aiToleranceArea.GetUpperBound(1)
                                ' Turns each quadrant sum into a percentage of the total, for
                                ' example 30 of 120 becomes 25. A zero total yields NaN, which
                                ' CDec rejects, so the Catch returns False.
                                aiToleranceArea(i, j) = Convert.ToInt32(CDec(aiToleranceArea(i, j) / aiTotalArea * 100))
                            Next
                        Next i
                    Else
                        ' Without ignored zones, the page's precomputed distribution is used
                        ' directly and must already be a 2x2 Integer array.
                        aiToleranceArea = CType(oThDocumentPage.oPageFingerPrintColorDist, Integer(,))
                    End If
                    If oThRecognitionTemplate.oTemplateFingerprintsColorDistribution Is Nothing Then
                        oThRecognitionTemplate.oTemplateFingerprintsColorDistribution = ImgOpsStringToArray(oThRecognitionTemplate.TemplateFingerprintsColorDistribution)
                    End If
                    For i = 0 To aiToleranceArea.GetUpperBound(0)
                        For j = 0 To aiToleranceArea.GetUpperBound(1)
                            ' With tolerance 5, a page value of 25 against a template value of 31
                            ' differs by 6 and fails, and the remaining quadrants are not checked.
                            If Math.Abs(aiToleranceArea(i, j) - oThRecognitionTemplate.oTemplateFingerprintsColorDistribution(i, j)) > oThRecognitionTemplate.ColorDistributionToleranceLevel Then
                                detail &= "Color Distribution (" & CStr(i + 1) & "," & CStr(j + 1) & "): " & CStr(aiToleranceArea(i, j)) & " vrs " & oThRecognitionTemplate.oTemplateFingerprintsColorDistribution(i, j) & " FAILED" & vbCrLf
                                Return False
                            Else
                                detail &= "Color Distribution (" & CStr(i + 1) & "," & CStr(j + 1) & "): " & CStr(aiToleranceArea(i, j)) & " vrs " & oThRecognitionTemplate.oTemplateFingerprintsColorDistribution(i, j) & " Ok" & vbCrLf
                            End If
                        Next j
                    Next i
                End If
                ' dMaxInvalidZones accumulates match credit (0.25, 0.5 or 1 per zone) despite its
                ' name, while iIW counts zones that earned none.
                Dim dMaxInvalidZones As Decimal
                Dim iIW As Integer = 0
                ' Number of zero-credit zones allowed before failing; 40 valid zones at a matching
                ' level of 80 allow CInt(40 * 0.2) = 8.
                Dim iMaxZonalMatching As Integer = CInt(oThRecognitionTemplate.TemplateFingerprintValidZones * ((100 - oThRecognitionTemplate.GlobalZonalMatchingLvl) / 100))
                If oThRecognitionTemplate.GlobalZonalMatchingLvl > 0 Then
                    If oThRecognitionTemplate.oTemplateFingerprints Is Nothing Then
                        oThRecognitionTemplate.oTemplateFingerprints = ImgOpsStringToArray(oThRecognitionTemplate.TemplateFingerprints)
                    End If
                    ' Unlike the colour loops, these run through the upper bounds inclusive.
                    For i = 0 To oThDocumentPage.oPageFingerPrint.GetUpperBound(0)
                        For j = 0 To oThDocumentPage.oPageFingerPrint.GetUpperBound(1)
                            If oThRecognitionTemplate.oTemplateFingerprintsZones(i, j) = 1 Then
                                ' Template thresholds are tested in order, 1Q, then 2Q, then the
                                ' plain median, so the first one exceeded picks the band, and the
                                ' page value is then graded against the page's own 1Q and median.
                                If oThRecognitionTemplate.oTemplateFingerprints(i, j) > oThRecognitionTemplate.TemplateMedianValue1Q Then
                                    If oThDocumentPage.oPageFingerPrint(i, j) > oThDocumentPage.iMedianValue1Q Then
                                        dMaxInvalidZones += 1
                                    ElseIf oThDocumentPage.oPageFingerPrint(i, j) > oThDocumentPage.iMedianValue Then
                                        dMaxInvalidZones += 0.25
                                    Else
                                        iIW += 1
                                    End If
                                ElseIf oThRecognitionTemplate.oTemplateFingerprints(i, j) > oThRecognitionTemplate.TemplateMedianValue2Q Then
                                    If oThDocumentPage.oPageFingerPrint(i, j) > oThDocumentPage.iMedianValue1Q Then
                                        dMaxInvalidZones += 0.5
                                    ElseIf oThDocumentPage.oPageFingerPrint(i, j) > oThDocumentPage.iMedianValue Then
                                        dMaxInvalidZones += 0.5
                                    Else
                                        iIW += 1
                                    End If
                                ElseIf oThRecognitionTemplate.oTemplateFingerprints(i, j) > oThRecognitionTemplate.TemplateMedianValue Then
                                    If oThDocumentPage.oPageFingerPrint(i, j) > oThDocumentPage.iMedianValue1Q Then
                                        dMaxInvalidZones += 0.5
                                    ElseIf oThDocumentPage.oPageFingerPrint(i, j) > oThDocumentPage.iMedianValue Then
                                        dMaxInvalidZones += 1
                                    Else
                                        iIW += 1
                                    End If
                                Else
                                    ' Values below 5 on both sides count as agreeing, which also
                                    ' keeps the ratio below from depending on near-empty cells.
                                    If (oThRecognitionTemplate.oTemplateFingerprints(i, j) < 5) AndAlso (oThDocumentPage.oPageFingerPrint(i, j) < 5) Then
                                        dMaxInvalidZones += 1
                                    Else
                                        ' Compares template and page values, each scaled by its
                                        ' own median, as a percentage of that median. A negative
                                        ' difference also falls under "< 15", so it earns full credit.
                                        Select Case (oThRecognitionTemplate.oTemplateFingerprints(i, j) / oThRecognitionTemplate.TemplateMedianValue - oThDocumentPage.oPageFingerPrint(i, j) / oThDocumentPage.iMedianValue) * 100
                                            Case Is < 15
                                                dMaxInvalidZones += 1
                                            Case Is < 25
                                                dMaxInvalidZones += 0.5
                                            Case Is < 30
                                                dMaxInvalidZones += 0.25
                                            Case Else
                                                iIW += 1
                                        End Select
                                    End If
                                End If
                            End If
                            ' Checked after every cell, including cells outside the zones, so the
                            ' function fails as soon as the count passes the limit.
                            If iIW > iMaxZonalMatching Then
                                detail = detail & "Zonal Recognition (" & i + 1 & "," & j + 1 & "): " & iIW & " Invalid Zones FAILED" & vbCrLf
                                Return False
                            End If
                        Next j
                    Next i
                    ' Credit over valid zones; 30 credit across 40 valid zones gives a level of
                    ' 0.75.
                    level = dMaxInvalidZones / oThRecognitionTemplate.TemplateFingerprintValidZones
                    detail &= "Zonal Recognition: " & CStr(level) & " OK" & vbCrLf
                End If
                Return True
            Catch oException As Exception
                ' Logs the message; every exception, including a bad index or cast, ends as a
                ' plain False.
                DralanexTrackLog("DRALANEX", "FingerPrintCompare", 1, 1, oException.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Produces its grid through imageFingerPrint rather than through a return value; cells are
        ''' indexed as (x, y).
        ''' </summary>
        Public Shared Function ImgOpsGetImageFingerPrint(oBitmap As Bitmap, resizex As Integer, resizey As Integer, ByRef imageFingerPrint As Object)

            Dim intTemplate(resizex - 1, resizey - 1) As Integer
            Dim intCDData(4, 4) As Integer
            Dim nColor As Color
            Dim intTempValue As Integer
            Dim objTemplateImage As Bitmap

            ' The thumbnail is one pixel larger in each direction than the grid, so that after
            ' skipping the border the interior x index runs 1 to resizex-1 and fits the array.
            objTemplateImage = CType(ImgOpsGetThumbnailFromBitmap(False, oBitmap, resizex + 1, resizey + 1), Bitmap)
            For i = 0 To (objTemplateImage.Height - 1)
                For j = 0 To (objTemplateImage.Width - 1)
                    nColor = objTemplateImage.GetPixel(j, i)
                    ' Weighted luminance; R=G=B=200 gives 200, which is stored inverted as 55, so
                    ' darker pixels get larger values.
                    intTempValue = CInt((nColor.R * 0.3) + (nColor.G * 0.59) + (nColor.B * 0.11))
                    ' Border pixels are skipped, leaving row 0 and column 0 of the grid at zero.
                    If (j > 0 AndAlso j < objTemplateImage.Width - 1 AndAlso i > 0 AndAlso i < objTemplateImage.Height - 1) Then
                        intTemplate(j, i) = Math.Abs(255 - intTempValue)
                    End If
                Next j
            Next i

            imageFingerPrint = intTemplate
            objTemplateImage.Dispose()
        End Function

        ''' <summary>
        ''' The arrays arrive as Object, so indexing and GetUpperBound are bound at run time. The
        ''' result is the best agreement ratio over three offsets, or 0 when either fingerprint is
        ''' Nothing.
        ''' </summary>
        Public Shared Function ImgOpsCompareImagesZonal(fingerPrint1 As Object, fingerPrint2 As Object, templateFingerprintsZones As Object, firstToleranceLevel As Decimal, secondToleranceLevel As Decimal, globalToleranceLevel As Decimal) As Decimal
            Dim invalidZone As Boolean = True
            Dim CPD(2) As Decimal
            Dim CWT(2) As Decimal
            Dim totalZones, threshold1, threshold2 As Long
            If (Not fingerPrint1 Is Nothing AndAlso Not fingerPrint2 Is Nothing) Then
                ' Both thresholds start at 0; they are passed through Integer locals and then
                ' copied back into the Long thresholds used below.
                Dim firstValue As Integer = CInt(threshold1)
                Dim secondValue As Integer = CInt(threshold2)
                ImgOpsCompareRegionDistribution(fingerPrint1, fingerPrint2, templateFingerprintsZones, firstValue, secondValue)
                threshold2 = secondValue
                threshold1 = firstValue
                ' With invalidZone set, the outer border is trimmed; an upper bound of 20 gives i
                ' from 1 to 18.
                For i = 0 + IIf(invalidZone, 1, 0) To fingerPrint1.GetUpperBound(0) - 1 - IIf(invalidZone, 1, 0)
                    For j = 0 + IIf(invalidZone, 1, 0) To fingerPrint1.GetUpperBound(1) - 1 - IIf(invalidZone, 1, 0)
                        If templateFingerprintsZones(i, j) = 1 Then
                            ' Compares each zone with the cell one row earlier in the second
                            ' fingerprint; a value equal to its threshold counts as neither above
                            ' nor below.
                            If (i > 1 AndAlso fingerPrint1(i, j) > threshold1 And fingerPrint2(i - 1, j) > threshold2) Or (fingerPrint1(i, j) < threshold1 And fingerPrint2(i - 1, j) < threshold2) Then
                                CPD(0) += 1
                            End If
                            If (fingerPrint1(i, j) > threshold1 And fingerPrint2(i, j) > threshold2) Or (fingerPrint1(i, j) < threshold1 And fingerPrint2(i, j) < threshold2) Then
                                CPD(1) += 1
                            End If
                            ' Same test against the cell one row later; CPD(1) above is the
                            ' unshifted case.
                            If (i < fingerPrint1.GetUpperBound(1) AndAlso fingerPrint1(i, j) > threshold1 And fingerPrint2(i + 1, j) > threshold2) Or (fingerPrint1(i, j) < threshold1 And fingerPrint2(i + 1, j) < threshold2) Then
                                CPD(2) += 1
                            End If
                            totalZones += 1
                        End If
                    Next j
                Next i
                Try
                    If totalZones <> 0 Then
                        For z As Integer = 0 To 2
                            ' The denominator subtracts one row's worth of cells unless only one
                            ' zone was counted; 50 zones with an upper bound of 20 give 29, so 20
                            ' matches score about 0.69.
                            If CPD(z) / IIf(totalZones = 1, totalZones, totalZones - fingerPrint1.GetUpperBound(0) - 1) > ImgOpsCompareImagesZonal Then
                                ImgOpsCompareImagesZonal = CPD(z) / IIf(totalZones = 1, totalZones, totalZones - fingerPrint1.GetUpperBound(0) - 1)
                            End If
                        Next z
                    End If
                Catch ex As Exception
                    ' Logs and keeps whatever best ratio was reached before the exception.
                    DralanexTrackLog("DRALANEX", "ThGdip.CompareImagesZonal", 1, 1, ex.Message)
                End Try
            End If
        End Function

    End Class

End Namespace
