' Decodes image zone instructions into pixel rectangles and encodes rectangles back into that
' form, using units of one ten-thousandth of the page width or height. It also measures the page
' image, scans it for vertical ink runs, tracks recognition halt state across the page, document
' and batch chain, and copies page settings. Decoding depends on PageWidth and PageHeight, which
' ImageDimensionsGet fills from PagePath when either is zero. The anchored form may also run
' boldest block fingerprinting to fill oImageZones, and ImageFindLine runs FingerPrintGet first
' when no median value is set. Option Compare Text makes the tag and reference type matches below
' case-insensitive, so "fix" and "Fix" both match.
Option Compare Text
Imports System.Drawing.Imaging

Imports System.IO
Imports System.Windows.Forms
Imports MelnoRo
Imports Functions.ckConfig
Imports DraviVo.ThImgOps.ThGdip
Public Class ThDocumentPage
    Inherits talvaTia.ckPage
    'v 12
    'Each Page knows about dual images for the same page because of 
    'possible pre-Rotation for correction needed for digitizing


    ''' <summary>
    ''' Parses an image zone for its corrdinates
    ''' </summary>
    ''' <param name="coordinateInstruction"> if Per %, instruction string <example>Fix,x,y,w,h</example> <example>Per,x,y,w,h</example> 
    ''' <para>Anc = Anchored to reference "Barcode", BoldestBlock,FingerPrintZone, FingerPrintLine[],Stamp, Stapleholes, Page Wideword, etc..
    ''' <example>Anc,%x,%y,%w,%h,RefType:RefName:xoffset-yoffset-width-height</example></para>
    ''' </param>
    ''' <returns>Zero bounds rectangle if fail/exception/anomaly
    ''' Image zone coordinate in FIX pixels, Anchor, as they exists in oImageZones by name
    ''' </returns>
    ''' <remarks></remarks>

    Public Function ImageZoneDecipherCoordinatesPer(coordinateInstruction As String) As Rectangle
        ' rPercentages is the rectangle that gets returned. refRectangle stays all-zero unless an
        ' anchor reference is found, and the not-found test further down relies on that.
        Dim rReturnRectangle, rPercentages As Rectangle
        Dim coord(), refCoord() As String
        Dim refName As String
        Dim refRectangle As New Rectangle
        Dim nonSearchableRect As New Rectangle

        Try
            ' Nothing for a Rectangle structure is the all-zero rectangle, the same result as the
            ' failure paths.
            If coordinateInstruction = "" Then
                Return Nothing
            End If
            ' Every scaled branch below multiplies by page size, so missing dimensions are read
            ' from the file at PagePath first.
            If PageWidth = 0 OrElse PageHeight = 0 Then ImageDimensionsGet(Nothing)
            coord = Split(coordinateInstruction, ",")
            ' Fewer than four tokens is rejected. Exactly four is an untagged list of scaled
            ' values. Five or more must start with a tag.
            Select Case coord.Count
                Case 0 To 3
                    Return New Rectangle(0, 0, 0, 0)
                Case 4 'Covers Fix and Per Image Zone
                    ' Each value is in ten-thousandths of the page dimension. For example,
                    ' "5000,2500,1000,500" on a 2000x3000 page gives X=1000, Y=750, W=200, H=150,
                    ' and each Double result is rounded to Integer on assignment.
                    rPercentages.X = CInt(coord(0)) * PageWidth / 10000
                    rPercentages.Y = CInt(coord(1)) * PageHeight / 10000
                    rPercentages.Width = CInt(coord(2)) * PageWidth / 10000
                    rPercentages.Height = CInt(coord(3)) * PageHeight / 10000
                    Return rPercentages

                Case Else
                    Select Case coord(0)
                        Case "Fix"
                            ' Same scaling as the untagged form, with the tag token skipped.
                            rPercentages.X = CInt(coord(1)) * PageWidth / 10000
                            rPercentages.Y = CInt(coord(2)) * PageHeight / 10000
                            rPercentages.Width = CInt(coord(3)) * PageWidth / 10000
                            rPercentages.Height = CInt(coord(4)) * PageHeight / 10000
                            Return rPercentages
                        Case "Per"
                            ' Values are taken as given, with no page scaling. A non-numeric token
                            ' throws, and the outer handler returns the zero rectangle.
                            rPercentages.X = (coord(1))
                            rPercentages.Y = (coord(2))
                            rPercentages.Width = (coord(3))
                            rPercentages.Height = (coord(4))
                            Return rPercentages
                        Case "Anc"
                            ' The plain scaled position is kept as the fallback if the reference
                            ' cannot be found or parsed.
                            rPercentages.X = CInt(coord(1)) / 10000 * PageWidth
                            rPercentages.Y = CInt(coord(2)) / 10000 * PageHeight
                            rPercentages.Width = CInt(coord(3)) / 10000 * PageWidth
                            rPercentages.Height = CInt(coord(4)) / 10000 * PageHeight
                            Try
                                'Anc,10,10,100,10,Barcode:x
                                refCoord = Split(coord(5), ":")
                                Dim refType As String = refCoord(0)
                                refName = refCoord(1)
                                refCoord = Split(refCoord(2), "-")
                                ' nonSearchableRect is the position the reference was expected at.
                                ' Its X and Y are combined directly with the coord values further
                                ' down, so they share that unit.
                                nonSearchableRect.X = refCoord(0)
                                nonSearchableRect.Y = refCoord(1)
                                nonSearchableRect.Width = refCoord(2)
                                nonSearchableRect.Height = refCoord(3)
                                Select Case refType
                                    Case "Barcode"
                                        ' Every field is scanned, so if several fields match the
                                        ' name and source, the last one wins. Only the first four
                                        ' comma tokens of its coordinates are used.
                                        For Each fld As ThFieldValue In Fields
                                            If fld.FieldName = refName AndAlso fld.FieldSource = "Barcode" Then
                                                'fld.FieldSourceCoordinates:  150,350,50,20,";  150, 430, 50, 20;30
                                                Dim coor = Split(fld.FieldSourceCoordinates, ",")
                                                refRectangle = New Rectangle(coor(0), coor(1), coor(2), coor(3))
                                            End If
                                        Next
                                    Case "BoldestBlock"
                                        ' The zone list is built on demand with fixed parameters,
                                        ' whether it is missing or empty, before names are
                                        ' matched. The last matching zone wins.
                                        If oImageZones Is Nothing Then FingerPrintGetBoldestBlocks(0.3D, Nothing, 3)
                                        If oImageZones.Count = 0 Then FingerPrintGetBoldestBlocks(0.3D, Nothing, 3)

                                        For Each iz As ImageZone In oImageZones
                                            If iz.Name = refName Then
                                                refRectangle = New Rectangle(iz.x, iz.y, iz.Width, iz.Height)
                                            End If
                                        Next
                                End Select
                                ' An all-zero reference means no match was found, or the reference
                                ' type was neither Barcode nor BoldestBlock. In that case the
                                ' unanchored, page-scaled rectangle is returned.
                                If refRectangle.X = 0 AndAlso refRectangle.Y = 0 AndAlso refRectangle.Height = 0 AndAlso refRectangle.Height = 0 Then
                                    'NOT FOUND, RETURNING PER
                                    Return rPercentages
                                Else
                                    'New Perspective (adjustments)
                                    If nonSearchableRect.X <> 0 Then rPercentages.X = rPercentages.X * refRectangle.X / nonSearchableRect.X
                                    ' A zero expected X or Y skips this ratio step, since the final
                                    ' position below does not depend on it.
                                    If nonSearchableRect.Y <> 0 Then rPercentages.Y = rPercentages.Y * refRectangle.Y / nonSearchableRect.Y
                                    ' Shifts the requested point by the distance between the found
                                    ' and the expected reference, then scales. For example, coord
                                    ' 1000, expected 800 and found 900 give 1100, which is 220 px
                                    ' on a 2000 px wide page. Width and height keep their plain
                                    ' scaling.
                                    rPercentages.X = (CType(coord(1), Integer) - nonSearchableRect.X + refRectangle.X) / 10000 * PageWidth
                                    rPercentages.Y = (CType(coord(2), Integer) - nonSearchableRect.Y + refRectangle.Y) / 10000 * PageHeight
                                End If
                            Catch ex As Exception
                                ' A parse failure inside the anchor handling falls back to the
                                ' page-scaled rectangle rather than the zero one.
                                Return rPercentages
                            End Try
                            Return rPercentages
                        ' An unknown tag leaves the function with no Return, so it yields the
                        ' default zero Rectangle.
                        Case Else
                    End Select
            End Select


        Catch ex As Exception
            ' Any other failure, such as a non-numeric token, is logged and gives the zero
            ' rectangle.
            TrackEx(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inverse of the untagged four-token form. Pixels are converted to ten-thousandths of the page
    ''' size, for example X=1000 on a 2000 px wide page gives 5000. Unlike the decoder, this method
    ''' does not load dimensions first, so the page size must already be set.
    ''' </summary>
    Public Function ImageZoneCipherPer(rRectange As Rectangle) As String
        Dim sPercentage As String, sX, sY, sW, sH As Integer

        Try
            'SAMPLE 6708,4481,2727,1743,
            sX = rRectange.X / PageWidth * 10000
            sY = rRectange.Y / PageHeight * 10000
            sW = rRectange.Width / PageWidth * 10000
            sH = rRectange.Height / PageHeight * 10000

            sPercentage = sX & "," & sY & "," & sW & "," & sH
            Return sPercentage
        Catch ex As Exception
            ' On failure the error is logged and an empty string is returned, which the decoder in
            ' turn maps to the zero rectangle.
            TrackLog("DRALANEX", "ckPage.ImgZoneCipher", Functions.ckConfig.LogWarn, Functions.ckConfig.LogError, ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns a specific ImageZone from the Collection by specific index
    ''' </summary>
    ''' <param name="iZoneIndex"></param>
    ''' <returns></returns>
    Public Function ImageZonesGet(iZoneIndex As Int32) As ImageZone
        Try
            ' A bad index or an unset collection is caught and logged, and the function then
            ' returns Nothing because no Return follows the Catch.
            Return Me.oImageZones(iZoneIndex)
        Catch ex As Exception
            TrackEx(ex)
        End Try
    End Function


    Public Function ImageZonesCount() As Integer
        ' oImageZones must already be set. There is no null check or on-demand build here, unlike
        ' the anchored decoder.
        Return Me.oImageZones.Count
    End Function
    ''' <summary>
    ''' Fills PageHeight, PageWidth and PageCompression from the given bitmap, or else from the file
    ''' at PagePath. A missing file leaves them unchanged but still returns True, so False only
    ''' signals an exception.
    ''' </summary>
    Public Function ImageDimensionsGet(oUseThisImage As Bitmap) As Boolean

        Try
            If oUseThisImage Is Nothing Then
                If File.Exists(PagePath) Then

                    Using oTMP As Bitmap = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                        Me.PageHeight = oTMP.Height
                        Me.PageWidth = oTMP.Width
                        ' PageCompression receives the pixel format name.
                        Me.PageCompression = oTMP.PixelFormat.ToString
                        oTMP.Dispose()
                    End Using
                End If
            Else
                Me.PageHeight = oUseThisImage.Height
                Me.PageWidth = oUseThisImage.Width
                Me.PageCompression = oUseThisImage.PixelFormat.ToString
            End If
            Return True
        Catch ex As Exception
            TrackEx(ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Scans each pixel column from top to bottom for runs of ink that tolerate short white gaps.
    ''' Each run longer than minLengthLine becomes a one-pixel-wide rectangle. Because the parameter
    ''' is ByRef, a bitmap loaded here from PagePath is handed back to the caller.
    ''' </summary>
    Public Function ImageFindLine(Optional ByRef oUseThisImage As Bitmap = Nothing) As List(Of Rectangle)
        Dim start As Point
        Dim rectas As New List(Of Rectangle)
        Dim inLine As Boolean
        Dim depth As Long 'horizontal
        Dim gap As Long 'vertical
        Dim minLengthLine As Long = 10
        Dim maxGapInLine As Long = 5

        Try
            If oUseThisImage Is Nothing Then
                If Not File.Exists(PagePath) Then
                    Return Nothing
                End If
                oUseThisImage = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")

            End If
            ' The median value from fingerprinting acts as a readiness check. If it is still zero
            ' after one attempt, no scan is made.
            If Me.iMedianValue = 0 Then Me.FingerPrintGet(oUseThisImage)
            If Me.iMedianValue = 0 Then Return Nothing
            For i As Integer = 0 To oUseThisImage.Width - 1
                inLine = False
                depth = 0
                gap = 0
                For j As Integer = 0 To oUseThisImage.Height - 1
                    ' GetPixel is called once per pixel, so cost grows with width times height.
                    Dim color As Color = oUseThisImage.GetPixel(i, j)
                    ' Grey level is computed with 0.3/0.59/0.11 weights, and any pixel whose level
                    ' rounds below 255 counts as ink.
                    If Math.Abs(255 - CInt(color.R * 0.3 + color.G * 0.59 + color.B * 0.11)) > 0 Then
                        If Not inLine Then
                            inLine = True
                            start = New Point(i, j)
                        End If
                        depth += 1
                        gap = 0
                    Else
                        gap += 1
                        ' Example: ink on rows 10 to 30, then white on rows 31 to 36. At row 36
                        ' the gap is 6, which exceeds 5, and the depth of 21 exceeds 10. The
                        ' height is 36-6-10+1 = 21, covering rows 10 to 30.
                        If gap > maxGapInLine Then
                            If depth > minLengthLine Then
                                rectas.Add(New Rectangle(start.X, start.Y, 1, CInt(j - gap - start.Y + 1)))
                            End If
                            ' The state is reset whether or not the run was long enough to keep.
                            inLine = False
                            depth = 0
                            gap = 0
                        End If
                    End If
                    ' On the last row, an open run long enough to keep is closed the same way, so
                    ' runs touching the bottom edge are not lost.
                    If j >= oUseThisImage.Height - 1 Then
                        If depth > minLengthLine Then
                            If inLine Then
                                rectas.Add(New Rectangle(start.X, start.Y, 1, CInt(j - gap - start.Y + 1)))
                            End If
                        End If
                    End If
                Next
            Next
            Return rectas
        Catch ex As Exception
            TrackEx(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' A set of methos to keep track of host state error
    ''' This halts reocognition at any level (page, form, fields...until resolved)
    ''' This is set clean at the begining of every reco.
    ''' Text Reading of the form is set clean from the beginning of form capture state. 
    ''' It is then shared with the RECO state so that batching can take place in a controlled way
    ''' when needed.
    ''' </summary>

    Public Function RecoStateClean() As Boolean
        ' Clears the halt flag and message at page, document and batch level together, skipping
        ' any parent that is missing.
        Me.RecoHalt = False
        Me.RecoHaltMsg = ""
        If Me.DocumentParentGet IsNot Nothing Then
            Me.DocumentParentGet.RecoHalt = False
            Me.DocumentParentGet.RecoHaltMsg = ""
            If Me.DocumentParentGet.BatchParentGet IsNot Nothing Then
                Me.DocumentParentGet.BatchParentGet.RecoHalt = False
                Me.DocumentParentGet.BatchParentGet.RecoHaltMsg = ""
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sets only the page level. RecoStateGet still reports a halt from the document or batch level
    ''' independently.
    ''' </summary>
    Public Function RecoStateSet(halt As Boolean, haltMsg As String) As Boolean
        Me.RecoHalt = halt
        Me.RecoHaltMsg = haltMsg
        Return True
    End Function

    ''' <summary>
    ''' Checks for state at Page, Document, Batch leve.
    ''' </summary>
    ''' <param name="errMsg">Reco Error that caused the halt, if any</param>
    ''' <returns>True if there any halt reco at the Page, Document or Batch level</returns>
    Public Function RecoStateGet(ByRef errMsg As String) As Boolean
        ' Checks page, then document, then batch, and returns the message of the first halted
        ' level found.
        If RecoHalt Then
            errMsg = RecoHaltMsg
            Return True
        ElseIf Me.DocumentParentGet IsNot Nothing AndAlso Me.DocumentParentGet.RecoHalt Then
            errMsg = Me.DocumentParentGet.RecoHaltMsg
            Return True
        ElseIf Me.DocumentParentGet IsNot Nothing AndAlso Me.DocumentParentGet.BatchParentGet IsNot Nothing _
        AndAlso Me.DocumentParentGet.BatchParentGet.RecoHalt Then
            errMsg = Me.DocumentParentGet.BatchParentGet.RecoHaltMsg
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies the listed page settings onto a new instance. RecoHalt, RecoHaltMsg and Fields are
    ''' not assigned here.
    ''' </summary>
    Public Function Clone() As ThDocumentPage
        Dim oClone As New ThDocumentPage
        oClone.DualStreamPageAutoSwitch = Me.DualStreamPageAutoSwitch
        oClone.iMedianValue = Me.iMedianValue
        oClone.iMedianValue1Q = Me.iMedianValue1Q
        oClone.iMedianValue2Q = Me.iMedianValue2Q
        oClone.NeedReview = Me.NeedReview
        oClone.oImageZones = Me.oImageZones
        oClone.oPageFingerPrint = Me.oPageFingerPrint
        oClone.oPageFingerPrintColorDist = Me.oPageFingerPrintColorDist
        oClone.PageBackColor = Me.PageBackColor

        oClone.PageCompression = Me.PageCompression
        oClone.PageFingerPrint = Me.PageFingerPrint
        oClone.PageHeight = Me.PageHeight
        oClone.PageHidden = Me.PageHidden
        oClone.PageInitialOrder = Me.PageInitialOrder
        oClone.PageOrder = Me.PageOrder
        oClone.PagePath = Me.PagePath
        oClone.PagePathDualPage = Me.PagePathDualPage
        oClone.PagePDFPath = Me.PagePDFPath
        oClone.PagePhysicalID = Me.PagePhysicalID
        oClone.PageRawFormat = Me.PageRawFormat
        oClone.PageRecognizedAnalized = Me.PageRecognizedAnalized
        oClone.PageRecognizedConfig = Me.PageRecognizedConfig
        oClone.PageRecognizedTemplate = Me.PageRecognizedTemplate
        oClone.PageRecognizedTimeConsumed = Me.PageRecognizedTimeConsumed
        oClone.PageResolutionX = Me.PageResolutionX
        oClone.PageResolutionY = Me.PageResolutionY
        oClone.PageSize = Me.PageSize
        oClone.PageType = Me.PageType
        oClone.PageWidth = Me.PageWidth
        oClone.PostRotation = Me.PostRotation
        ' Sharing the parent lets the clone reach the same document and batch for halt state and
        ' instructions.
        oClone.DocumentParentSet(Me.DocumentParentGet)
        Return oClone
    End Function


#Region "Configuration Get and Set"

    Public Function ShowMessage(message As String, messageTitle As String) As Boolean
        ' Uses the OK button and type 0 defaults, discards the dialog result, and always returns
        ' True.
        ShowMessage(message, , messageTitle)
        Return True
    End Function
    Private Function ShowMessage(ByVal message As String, Optional ByVal iButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal messageTitle As String = "Dralanex Software", Optional ByVal [Ctype] As Integer = 0) As DialogResult
        Return Functions.ckConfig.UiShowMsg(Nothing, "ckDoc", message, iButtons, messageTitle, [Ctype])
    End Function
    ''' <summary>
    ''' Reads the release instructions from the batch two levels up. When there is no document or
    ''' batch parent it returns False and leaves oInstructions as it was.
    ''' </summary>
    Public Function InstructionsGet(ByRef oInstructions As ckWorksetConfig) As Boolean
        If Me.DocumentParentGet IsNot Nothing AndAlso Me.DocumentParentGet.BatchParentGet IsNot Nothing Then
            oInstructions = Me.DocumentParentGet.BatchParentGet.oThBatchReleaseInstructions
            Return True
        Else : Return False
        End If
    End Function

#End Region


End Class
