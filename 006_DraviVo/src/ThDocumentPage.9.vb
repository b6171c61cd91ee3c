Option Compare Text
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports talvaTia
Imports ckWorksetConfig
Imports DralanexCore
Imports Functions
Imports MelnoRo.ckcLicense
Imports MelnoRo.Localizations

''' <summary>
''' Dralanex representation of a physic page inside a document
''' Dralanex has the concept of document pages. This means only one physic page as referenced to digitalization session. 
''' In the other hand a document page. A document page can be represented by multiple physic pages. 
''' Think in PDF documents. They may have multiple "phisical" pages. But this document may be a contract. With pages two and three represents same contract. So this physic page are in same document page
''' </summary>
Partial Public Class ThDocumentPage
    Inherits ckPage


    ''' <summary>
    ''' Renderizes a document PDF page. We suppose there is one exported PDF with one page. And ikt will be renderized to a document image
    ''' </summary>
    ''' <param name="sRenderConfig">Renderization parameter. Like PNG150, PNG200BW</param>
    ''' <param name="replaceDocImage">If True the doc image will be replaced, in anyother case we will create a image with same name as PDF and same path as PDF +  "_RENDER_" + sRenderConfig</param>
    ''' <param name="renderizedImagePath">Renderized image path or false</param>
    ''' <param name="sError">SRenderizedImagery in case of error</param>
    ''' <remarks>This function is used when documents in Repository are deleted for not usability in archived form. Only PDF version is kept</remarks>
    Public Function RenderizePageFromPdf(Optional ByVal sRenderConfig As String = "PNG150",
                                 Optional ByRef replaceDocImage As Boolean = True,
                                 Optional ByRef renderizedImagePath As String = "",
                                 Optional ByRef sError As String = "") As Boolean
        Try
            Dim ocWorksetConfig As ckWorksetConfig = Nothing

            ' An empty config falls back to the workset setting, or to PNG150 when no workset
            ' config can be read.
            If sRenderConfig = "" AndAlso InstructionsGet(ocWorksetConfig) = True Then
                sRenderConfig = ocWorksetConfig.ExportPDFRenderize
            ElseIf sRenderConfig = "" Then
                sRenderConfig = "PNG150"
            End If

            If DllLibPDFBox.RenderizationCheckConfig(sRenderConfig) = False Then
                TrackLog("DRALANEX", "ckPage.RenderizePDF", 4, 4, "Invalid PDF renderization changed to PNG150")
            End If

            ' A page without a stored PDF cannot be rendered. sError explains the failure to the
            ' caller.
            If PagePDFPath = "" OrElse File.Exists(PagePDFPath) = False Then
                sError = "There is not PDF pages asociated with page to be renderized"
                Return False
            End If

            ' The name depends on the physical page ID and the render config. Each config
            ' therefore gets its own file, for example ID_RENDER_PNG150.TIF beside the PDF. An
            ' existing file is reused without rendering again.
            renderizedImagePath = Path.Combine(Path.GetDirectoryName(PagePDFPath), PagePhysicalID & "_" & "RENDER" & "_" & sRenderConfig & ".TIF")
            If File.Exists(renderizedImagePath) = False Then
                If DllLibPDFBox.RenderizePageFromPDF(sRenderConfig, PagePDFPath, renderizedImagePath, sError) = False Then
                    Return False
                End If
                ' The renderer's success flag alone is not trusted; the output file must also
                ' exist.
                If File.Exists(renderizedImagePath) = False Then
                    sError = "Control renderized image exist failed"
                    Return False
                End If
            End If


            If replaceDocImage = True Then

                PagePath = renderizedImagePath
                ' Dimensions are re-read from the new image before PageChanged is raised, so
                ' listeners see the rendered size and not the old one.
                ImageDimensionsGet(Nothing)

                RaiseEvent PageChanged(PageOrder)

            End If
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Scripting Execute on a page. This function can execute not image related scripting functions. This function is usefull to execute "Fields" retrieval functions
    ''' </summary>
    ''' <param name="sVbScripting">Vb Scripting to be called</param>
    ''' <param name="sVbScriptingFunctionName">Scripting function inside sVbScripting to be called</param>
    ''' <param name="bShowErrMsg">If True and error is generated, an MessageBox will be generated for displayed error</param>
    ''' <param name="oUseThisImage">Using this image, bitmap, for scripting function call</param>
    ''' <param name="oRecoTemplate">Dralanex recognition template engaged with image processing </param>
    ''' <param name="oVBScriptingObj">If we want script error, this gets be valid kVBScripting object</param>
    ''' <param name="bHalt">Halt processing</param>
    ''' <param name="sHaltMsg">Error or halt message that explains halt scripting</param>
    ''' <remarks>This funtions tries to execute sVbScript, a Vb script, name sVbScriptingFunction and passing instructions params defined in sInstructionParams. There is DraviVo: Sent to bDralanexPage, and sent to bRecoTemplate
    ''' with sImageProcessing
    ''' Also a Microsoft Forms RichTextBox object should be activated in script code, to avoid this object. 
    ''' </remarks>
    Public Function ScriptingExecute(sVbScripting As String, sVbScriptingFunctionName As String, Optional ByVal bShowErrMsg As Boolean = False, Optional ByRef oUseThisImage As Bitmap = Nothing, Optional ByRef oRecoTemplate As ThImgRecognitionTemplate = Nothing, Optional ByRef oVBScriptingObj As RichTextBox = Nothing, Optional ByRef bHalt As Boolean = False, Optional ByRef sHaltMsg As String = "") As Boolean
        Try
            Dim sError As String = ""
            Dim iErrLines As Integer = 0

            ' The halt outputs are reset on every call, so values from an earlier call never leak
            ' through, even when the script is empty.
            bHalt = False
            sHaltMsg = ""

            If sVbScripting = "" Then Return True

            'asigns things
            Dim oListParamsKey As New List(Of String)
            Dim oListParamsValue As New List(Of Object)

            ' Scripts read their inputs by these key names, so renaming a key breaks existing
            ' scripts.
            oListParamsKey.Add("oDralanexDocumentPage")
            oListParamsValue.Add(Me)

            If oUseThisImage IsNot Nothing Then
                oListParamsKey.Add("oBitmap")
                oListParamsValue.Add(oUseThisImage)
            End If

            ' oRecoTemplate is always passed, even when Nothing, while oBitmap is passed only when
            ' an image is given.
            oListParamsKey.Add("oRecoTemplate")
            oListParamsValue.Add(oRecoTemplate)


            If ckScripting.DralanexScripting.ExecuteScripting(sVbScripting, sVbScriptingFunctionName, oListParamsKey, oListParamsValue, bHalt, sHaltMsg, 0, 0, "", sError, iErrLines) = False Then
                If oVBScriptingObj Is Nothing = False Then
                    If iErrLines = 0 Then iErrLines = 1
                    Dim iSelStart As Integer = oVBScriptingObj.GetFirstCharIndexFromLine(iErrLines - 1)
                    Dim ilen As Integer = oVBScriptingObj.Lines(iErrLines - 1).Length

                    oVBScriptingObj.SelectionStart = iSelStart
                    oVBScriptingObj.SelectionLength = ilen

                    oVBScriptingObj.Refresh()

                End If

                If bShowErrMsg = True Then ckMessageBox(ckLocalizations.ThThumbs_ScriptingError & ": " & sVbScriptingFunctionName & vbCrLf & sError, MessageBoxButtons.OKCancel, "Dralanex Software", 0)
                ' A halt message set by the script itself is kept. Only an empty one is replaced
                ' with the engine error.
                If sHaltMsg = "" Then sHaltMsg = sError
                Return False
            End If


            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            Return False
        End Try
    End Function


    Public Function FingerPrintGet() As Boolean
        Try

            If File.Exists(PagePath) = False Then Return False

            ' The bitmap is disposed on leaving the Using block. The fingerprint is stored on this
            ' page object, which is passed as the last argument.
            Using oImgBmp As Bitmap = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
                Call ThImgOps.ThGdip.ImgOpsFingerPrintSet(oImgBmp, 20, 20, 2, Nothing, Me)
            End Using

            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets a finger print of a bitmap, it also returns the finger print attached to the Dralanex object
    ''' </summary>
    ''' <param name="oUseThisImage">Bitmap for finger print</param>
    ''' <returns>True or false</returns>
    Public Function FingerPrintGet(ByRef oUseThisImage As Bitmap) As Boolean
        Try
            If oUseThisImage Is Nothing Then
                ' When no bitmap is given, the one loaded here goes back to the caller through the
                ' ByRef parameter and is not disposed in this method.
                oUseThisImage = ThImgOps.ThGdip.ImgOpsGetReadOnlyBitmapFromFile(PagePath, "FromStream")
            End If
            Return ThImgOps.ThGdip.ImgOpsFingerPrintSet(oUseThisImage, 20, 20, 2, Nothing, Me)
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores as image zone the boldest bloks of a page
    ''' </summary>
    ''' <param name="growPercentageTollerance">The tolerance % of letter block grow take it from 0 to 1 0.3 for example</param>
    ''' <param name="oUseThisImage">If we use an exsiting image rather than the first page image</param>
    ''' <param name="numOfZones">Number of boldest zones to be retrieved</param>
    ''' <returns>True or false</returns>
    Public Function FingerPrintGetBoldestBlocks(Optional growPercentageTollerance As Decimal = 0.3,
                                                Optional oUseThisImage As Bitmap = Nothing,
                                                Optional numOfZones As Integer = 3) As Boolean
        Try
            Dim normalize As Boolean = True

            Dim bImageLoadedHere As Boolean = oUseThisImage Is Nothing
            If oPageFingerPrint Is Nothing Then FingerPrintGet(oUseThisImage)
            If PageWidth = 0 Then PageWidth = oUseThisImage.Width
            If PageHeight = 0 Then PageHeight = oUseThisImage.Height
            If bImageLoadedHere AndAlso oUseThisImage IsNot Nothing Then oUseThisImage.Dispose()

            'Why divided by 21? Finger print of an imagen is divided in blocks usually it is 20
            'And finger print goes from 0 to 20 size, so no nedd to add +1 because it goes from 0 to 20, 21 
            'values no 20
            Dim blockSizeX As Double = PageWidth / 21
            Dim blockSizeY As Double = PageHeight / 21

            If oImageZones Is Nothing Then oImageZones = New List(Of ImageZone)

            'Clean zones
cleanZones:
            ' Items are removed while a For Each is running over the same list, and a List cannot
            ' change during enumeration. After each removal the GoTo starts a fresh loop, until no
            ' "BoldestBlock" zones are left. With Option Compare Text the type match ignores case.
            For Each oImageZone In oImageZones
                If oImageZone.Type = "BoldestBlock" Then
                    oImageZones.Remove(oImageZone)
                    GoTo cleanZones
                End If
            Next

            Dim zoneMaxSize As Integer
            Dim zoneMaxPoint As Point
            For i = 1 To numOfZones

                zoneMaxSize = 0
                zoneMaxPoint = New Point(0, 0)

                ' GetUpperBound(0) - 1 leaves the last row and the last column of the fingerprint
                ' unscanned.
                For zoneX = 0 To oPageFingerPrint.GetUpperBound(0) - 1
                    For zoneY = 0 To oPageFingerPrint.GetUpperBound(1) - 1

                        If zoneMaxSize < oPageFingerPrint(zoneX, zoneY) Then

                            ' Skips any peak cell whose top-left pixel falls inside a zone already
                            ' in the list. Without this, every pass of the outer loop would pick
                            ' the same densest block.
                            For Each zone In oImageZones
                                If (zoneX * blockSizeX >= zone.x And zoneX * blockSizeX <= zone.x + zone.Width) AndAlso
                                   (zoneY * blockSizeY >= zone.y And zoneY * blockSizeY <= zone.y + zone.Height) Then
                                    GoTo nextZoneTry
                                End If
                            Next

                            zoneMaxSize = oPageFingerPrint(zoneX, zoneY)
                            zoneMaxPoint = New Point(zoneX, zoneY)
                        End If

nextZoneTry:

                    Next
                Next

                'Register found bloks
                'x y w h
                Dim iNearX = 0, iNearY = 0
                Dim iNearXW = 0, iNearYH = 0

                ' Grows the zone left while a neighbour is above the peak times (1 - tolerance /
                ' 100). Example: peak 50 with tolerance 0.3 gives a limit of 49.85. The first test
                ' compares the peak cell with itself, so a positive peak not on an edge always
                ' grows by at least one block. The other loops grow up, right and down, and stop
                ' at index 0 or 19.
                Do While zoneMaxPoint.X + iNearX > 0 And
                    oPageFingerPrint(zoneMaxPoint.X + iNearX, zoneMaxPoint.Y) >
                    oPageFingerPrint(zoneMaxPoint.X, zoneMaxPoint.Y) *
                    (1 - growPercentageTollerance / 100)
                    iNearX -= 1

                Loop
                Do While zoneMaxPoint.Y + iNearY > 0 And
                    oPageFingerPrint(zoneMaxPoint.X, zoneMaxPoint.Y + iNearY) >
                    oPageFingerPrint(zoneMaxPoint.X, zoneMaxPoint.Y) *
                    (1 - growPercentageTollerance / 100)
                    iNearY -= 1

                Loop
                Do While zoneMaxPoint.X + iNearXW < 19 And
                    oPageFingerPrint(zoneMaxPoint.X + iNearXW, zoneMaxPoint.Y) >
                    oPageFingerPrint(zoneMaxPoint.X, zoneMaxPoint.Y) *
                    (1 - growPercentageTollerance / 100)
                    iNearXW += 1

                Loop
                Do While zoneMaxPoint.Y + iNearYH < 19 And
                    oPageFingerPrint(zoneMaxPoint.X, zoneMaxPoint.Y + iNearYH) >
                    oPageFingerPrint(zoneMaxPoint.X, zoneMaxPoint.Y) *
                    (1 - growPercentageTollerance / 100)
                    iNearYH += 1

                Loop

                Dim oImageZone As New ImageZone

                oImageZone.x = CInt((zoneMaxPoint.X + iNearX) * blockSizeX)
                oImageZone.y = CInt((zoneMaxPoint.Y + iNearY) * blockSizeY)
                ' The width counts the peak block plus the blocks grown on each side. Example:
                ' peak column 5, iNearX = -2, iNearXW = 1, block 100 px gives x = 300 and width =
                ' (1 + 2 + 1) * 100 = 400.
                oImageZone.Width = CInt((1 + Math.Abs(iNearX) + iNearXW) * blockSizeX)
                oImageZone.Height = CInt((1 + Math.Abs(iNearY) + iNearYH) * blockSizeY)
                oImageZone.Type = "BoldestBlock"
                oImageZone.Name = "BoldestBlock" & i
                oImageZones.Add(oImageZone)

            Next

            'Blocks saved normaliced 
            If normalize = True Then
                For Each oImageZone In oImageZones
                    If oImageZone.Type = "BoldestBlock" Then
                        oImageZone.x = CInt((oImageZone.x / PageWidth) * 10000)
                        oImageZone.y = CInt((oImageZone.y / PageHeight) * 10000)
                        oImageZone.Width = CInt((oImageZone.Width / PageWidth) * 10000)
                        oImageZone.Height = CInt((oImageZone.Height / PageHeight) * 10000)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Normalized instruction sent a Rectangle in pixels of page image
    ''' </summary>
    ''' <param name="coordinateInstruction">The instruction to be decipher"coordinates in the form of 
    ''' Fix,iX,iY,iWidth,iHeight</param>
    ''' <returns>Rectangle</returns>
    Public Function ImageZoneDecipherCoordinates(coordinateInstruction As String) As Rectangle

        Dim newImageZone As New Rectangle(0, 0, 0, 0)
        Dim searchIn As New Rectangle(0, 0, 0, 0)
        Dim foundZone As New Rectangle(0, 0, 0, 0)

        Try

            If coordinateInstruction = "" Then Return New Rectangle(0, 0, 0, 0)

            If PageWidth = 0 OrElse PageHeight = 0 Then ImageDimensionsGet(Nothing)

            Dim imageZonePageWidth As Integer
            Dim imageZonePageHeight As Integer

            ' With a rotation of 1 or 3 the page is a quarter turn from its stored image, so width
            ' and height are swapped before scaling.
            If PostRotation = 0 OrElse PostRotation = 2 Then
                imageZonePageHeight = PageHeight
                imageZonePageWidth = PageWidth
            Else
                imageZonePageHeight = PageWidth
                imageZonePageWidth = PageHeight
            End If

            ' Four plain values are taken as pixels. Five or more start with a tag, and Option
            ' Compare Text makes the tag match ignore case. A non-numeric value throws, and the
            ' outer catch returns an empty rectangle.
            Dim coordinates() As String = Split(coordinateInstruction, ",", -1, CompareMethod.Text)

            Select Case coordinates.Count

                Case 0 To 3

                    Return New Rectangle(0, 0, 0, 0)

                Case 4

                    newImageZone.X = CInt(coordinates(0))
                    newImageZone.Y = CInt(coordinates(1))
                    newImageZone.Width = CInt(coordinates(2))
                    newImageZone.Height = CInt(coordinates(3))

                    'ImageZone enumeration with relative ImageZoneBars
                    Return newImageZone

                Case Else

                    Select Case coordinates(0)

                        Case "Fix"

                            newImageZone.X = CInt(coordinates(1))
                            newImageZone.Y = CInt(coordinates(2))
                            newImageZone.Width = CInt(coordinates(3))
                            newImageZone.Height = CInt(coordinates(4))

                            Return newImageZone

                        Case "Per"

                            ' "Per" values are on a 0..10000 scale. Example:
                            ' Per,5000,2500,1000,1000 on a 2000 x 3000 page gives 1000, 750, 200,
                            ' 300.
                            newImageZone.X = CInt(CInt(coordinates(1)) / 10000 * imageZonePageWidth)
                            newImageZone.Y = CInt(CInt(coordinates(2)) / 10000 * imageZonePageHeight)
                            newImageZone.Width = CInt(CInt(coordinates(3)) / 10000 * imageZonePageWidth)
                            newImageZone.Height = CInt(CInt(coordinates(4)) / 10000 * imageZonePageHeight)

                            Return newImageZone

                        Case "Anc"

                            newImageZone.X = CInt(CInt(coordinates(1)) / 10000 * imageZonePageWidth)
                            newImageZone.Y = CInt(CInt(coordinates(2)) / 10000 * imageZonePageHeight)
                            newImageZone.Width = CInt(CInt(coordinates(3)) / 10000 * imageZonePageWidth)
                            newImageZone.Height = CInt(CInt(coordinates(4)) / 10000 * imageZonePageHeight)

                            Try
                                ' The sixth field has the form Type:Name:x-y-w-h. Any missing or
                                ' non-numeric part throws, and the catch below returns the "Per"
                                ' rectangle.
                                Dim anchorParts() As String = Split(coordinates(5), ":", -1, CompareMethod.Text)
                                Dim anclaRefType As String = anchorParts(0)
                                Dim oZoneName As String = anchorParts(1)

                                anchorParts = Split(anchorParts(2), "-", -1, CompareMethod.Text)
                                searchIn.X = CInt(anchorParts(0))
                                searchIn.Y = CInt(anchorParts(1))
                                searchIn.Width = CInt(anchorParts(2))
                                searchIn.Height = CInt(anchorParts(3))

                                Select Case anclaRefType

                                    Case "Barcode"
                                        'oBarcodes should parseit
                                        For Each oField As ThFieldValue In Me.Fields
                                            ' There is no Exit For, so when several fields match,
                                            ' the last one wins. The same holds for the zone-name
                                            ' loop below.
                                            If oField.FieldName = oZoneName AndAlso oField.FieldSource = "Barcode" Then
                                                Dim points = Split(oField.FieldSourceCoordinates, ",", -1, CompareMethod.Text)
                                                foundZone = New Rectangle(
                                                CInt(points(0)),
                                                CInt(points(1)),
                                                CInt(points(2)),
                                                CInt(points(3)))
                                            End If
                                        Next

                                    Case "BoldestBlock"
                                        ' The boldest blocks are computed on demand, so the anchor
                                        ' names "BoldestBlock1", "BoldestBlock2" and so on exist
                                        ' before the search.
                                        If Me.oImageZones Is Nothing Then Me.FingerPrintGetBoldestBlocks()
                                        If Me.oImageZones.Count = 0 Then Me.FingerPrintGetBoldestBlocks()

                                        'Treat search as image zone name
                                        For Each oZone As ImageZone In oImageZones
                                            If oZone.Name = oZoneName Then
                                                foundZone = New Rectangle(oZone.x, oZone.y, oZone.Width, oZone.Height)
                                            End If
                                        Next

                                    Case Else

                                End Select

                                ' If no anchor matched, the plain "Per" rectangle computed above
                                ' is returned.
                                If foundZone.X = 0 AndAlso foundZone.Y = 0 AndAlso foundZone.Height = 0 AndAlso foundZone.Height = 0 Then Return newImageZone

                                If searchIn.X <> 0 Then newImageZone.X = CInt(newImageZone.X * foundZone.X / searchIn.X)
                                If searchIn.Y <> 0 Then newImageZone.Y = CInt(newImageZone.Y * foundZone.Y / searchIn.Y)

                                ' Shifts the zone by the gap between where the anchor was expected
                                ' (searchIn) and where it was found, in 0..10000 units. Example:
                                ' coordinate 5000, searchIn.X 4000, found 4500 gives 5500, then it
                                ' is scaled to the page width.
                                newImageZone.X = CInt((CInt(coordinates(1)) - searchIn.X + foundZone.X) / 10000 * imageZonePageWidth)
                                newImageZone.Y = CInt((CInt(coordinates(2)) - searchIn.Y + foundZone.Y) / 10000 * imageZonePageHeight)

                            Catch ex As Exception
                                Return newImageZone
                            End Try

                            Return newImageZone

                        Case "Zon"

                    End Select

            End Select


        Catch ex As Exception
            ckConfig.TrackEx(ex, 1, "")
            Return New Rectangle(0, 0, 0, 0)
        End Try

    End Function

End Class
