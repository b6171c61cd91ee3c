' Drives PDF tools packaged as Java jars to split PDFs into single pages, render or extract page
' images, read text layers and overlay one PDF on another, then gathers the results into a
' PDFExtractionResult. Each tool call builds a "-jar" argument string from the jar chosen by
' PdfBoxPath or PDFBoxDralanexPath and passes it to Functions.ckConfig.ShellSafeExecute with a
' timeout. Success is then judged by files on disk: a named output, a changed folder file count,
' or a .ok marker. ExtractAllPagesAndThumbsFromPDF is the main entry point: it works on a copy
' named Extract.pdf, picks a branch from the prefix of thumbsQuality, and walks the numbered files
' <name>-1.pdf, <name>-2.pdf... until one is missing. Methods whose Catch block does not return
' end with the Boolean default False.
Option Compare Text

Imports System.IO.File
Imports System.IO.Stream
Imports System.IO
Imports System.Collections.Generic
Imports System.Diagnostics 'Proccessinfo

''' <summary>
''' Option Compare Text makes =, &lt;&gt;, Select Case and the default InStr comparisons
''' case-insensitive, so "png150" matches "PNG150". String.StartsWith is still case-sensitive, so
''' the prefix tests such as "SMART|" only match upper-case settings.
''' </summary>
Public Class DllLibPDFBox


#Region "COMMON"

    ''' <summary>
    ''' Probes the executable folder for a fixed list of jar names in order and returns the full
    ''' path of the first one present, or "" when none exists; callers treat "" as no tool. The
    ''' getter runs on every access, so each read repeats the File.Exists probes.
    ''' </summary>
    Public Shared ReadOnly Property PdfBoxPath As String
        Get
            If File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-Latest.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-Latest.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.26.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.26.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "DralanexPDFSmart.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "DralanexPDFSmart.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.22.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.22.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.21.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.21.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.19.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.19.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.15.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.15.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.13.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.13.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.11.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.11.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.8.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.8.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.6.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.6.jar"
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the full path of DralanexPDFSmart.jar when it is present; its second branch returns
    ''' an argument fragment naming a class path and main class rather than a file path. With
    ''' neither file present it logs and returns "".
    ''' </summary>
    Public Shared ReadOnly Property PDFBoxDralanexPath As String
        Get
            If File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "DralanexPDFSmart.jar") Then
                Return Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "DralanexPDFSmart.jar"
            ElseIf File.Exists(Functions.ckConfig.DralanexPathExeGet & Path.DirectorySeparatorChar & "pdfbox-app-2.0.21.jar") Then
                Return "-cp pdfbox-app-2.0.22.jar" & Path.PathSeparator & "jai-imageio-core-1.4.0.jar org.apache.pdfbox.tools.PDFBox"
            Else
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DRALANEX", 1, 1, "No pdfbox jar found to use!")
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs one jar subcommand chosen by sTextParserStrategy and, for the text strategies, reads
    ''' the UTF-8 file it writes into sTextLayer. The output file has a GUID name, so concurrent
    ''' calls get distinct files, and the Finally block deletes it on every path, leaving the text
    ''' only in sTextLayer. Returns False with errMsg when no jar is found, the shell call fails, or
    ''' the output file is missing.
    ''' </summary>
    Public Shared Function TextLayerGet(ByVal sPdfSourcePath As String,
                                             Optional ByVal sTextParserStrategy As String = "PDFSmartLayer",
                                             Optional ByVal rTextParserZone As Drawing.Rectangle = Nothing,
                                      Optional ByRef sTextLayer As String = "",
                                      Optional ByRef errMsg As String = "") As Boolean

        ' Example: strategy "PDFSmartLayerSorted" gives <root>Temp\PDFSmartLayerSorted-<guid>.txt;
        ' RootPathGet is joined directly to "Temp", so it must end with a separator.
        Dim sTextLayerFilePath As String = Functions.ckConfig.RootPathGet & "Temp" & Path.DirectorySeparatorChar & sTextParserStrategy & "-" & Guid.NewGuid.ToString & ".txt"
        ' Executor kind handed to ShellSafeExecute; the page and thumbnail methods below pass 1
        ' instead.
        Dim iTypeExecutor As Integer = 3
        Dim sCommandProgram As String = ""
        Dim TimeOutSec As Integer

        Try
            ' Timeout taken from configuration; the signature strategy replaces it with a fixed 30
            ' seconds below.
            TimeOutSec = Functions.ckConfig.oDralanexConfig.TimeOutPDFExtractLayer

            ' The check uses PdfBoxPath for every strategy, including the two that then switch to
            ' PDFBoxDralanexPath, so those still need one of the general jars present.
            If DllLibPDFBox.PdfBoxPath = "" Then
                errMsg = "PDFb.TextLayerGet: Not valid .jar path"
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFTextGetLayer", 3, 3, errMsg)
                Return False
            End If

            Dim sJarPath = DllLibPDFBox.PdfBoxPath
            ' Zonal extraction and signature reading run their StripText and ReadSignatures
            ' subcommands from the jar given by PDFBoxDralanexPath.
            If sTextParserStrategy = "PDFSmartLayerZonal" Then
                sJarPath = DllLibPDFBox.PDFBoxDralanexPath
            End If
            If sTextParserStrategy = "PDFReadSignatures" Then
                sJarPath = DllLibPDFBox.PDFBoxDralanexPath
            End If

            Select Case sTextParserStrategy
                Case "PDFSmartLayerZonal"
                    ' rTextParserZone supplies x, y, height and width. When the caller omits it,
                    ' Nothing gives an empty Rectangle, so the command carries -x 0 -y 0 -h 0 -w
                    ' 0.
                    sCommandProgram = "-jar " & """" & sJarPath & """" & " StripText -x " & rTextParserZone.X & " -y " & rTextParserZone.Y & " -h " & rTextParserZone.Height & " -w " & rTextParserZone.Width & " -sort " & """" & sPdfSourcePath & """" & " """ & sTextLayerFilePath & """"
                Case "PDFSmartLayerSorted", "PDFSmartLayerSorted+OCR"
                    ' The +OCR suffix changes nothing in the command built here; both spellings
                    ' produce the same ExtractText call.
                    sCommandProgram = "-jar " & """" & sJarPath & """" & " ExtractText -encoding UTF-8 -sort " & """" & sPdfSourcePath & """" & " """ & sTextLayerFilePath & """"
                Case "PDFSmartLayerSortedHtml", "PDFSmartLayerSortedHtml+OCR"
                    sCommandProgram = "-jar " & """" & sJarPath & """" & " ExtractText -encoding UTF-8 -html -sort " & """" & sPdfSourcePath & """" & " """ & sTextLayerFilePath & """"
                Case "PDFReadSignatures"
                    TimeOutSec = 30
                    sCommandProgram = "-jar " & """" & sJarPath & """" & " ReadSignatures " & """" & sPdfSourcePath & """"
                    ' ReadSignatures gets no output argument, so the result is read from
                    ' <folder>\<name>.TXT beside the source PDF. Because sTextLayerFilePath now
                    ' points there, the Finally block deletes that file as well.
                    sTextLayerFilePath = Path.GetDirectoryName(sPdfSourcePath) & "\" & Path.GetFileNameWithoutExtension(sPdfSourcePath) & ".TXT"
                Case "PDFDeleteImages"
                    ' DeleteImages gets no output path; the GUID text path stays unused.
                    sCommandProgram = "-jar " & """" & sJarPath & """" & " DeleteImages " & """" & sPdfSourcePath & """" & " imageOrder -1"
                Case Else
                    ' Any other strategy, including the default "PDFSmartLayer", runs a plain
                    ' ExtractText without -sort or -encoding.
                    sCommandProgram = "-jar " & """" & sJarPath & """" & " ExtractText " & """" & sPdfSourcePath & """" & " """ & sTextLayerFilePath & """"
            End Select
            ' On failure, errMsg holds whatever ShellSafeExecute set; nothing is logged here.
            If Not Functions.ckConfig.ShellSafeExecute(iTypeExecutor, "", sCommandProgram, TimeOutSec, Nothing, errMsg) Then
                Return False
            End If
            ' DeleteImages changes the PDF itself and writes no text file.
            If sTextParserStrategy = "PDFDeleteImages" Then Return True
            ' A successful exit is not enough: the text file must also exist. An empty file still
            ' counts as success, with sTextLayer = "".
            If File.Exists(sTextLayerFilePath) Then
                sTextLayer = File.ReadAllText(sTextLayerFilePath, System.Text.Encoding.UTF8)
                Return True
            Else
                errMsg = "TextLayerGet Failed : " & sPdfSourcePath & " Failed: " & sCommandProgram
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFLayerGet", 3, 3, errMsg)
                Return False
            End If
        Catch ex As Exception
            ' The Catch block does not return, so after logging the function ends with the default
            ' False and sTextLayer keeps its previous value.
            errMsg = "ExtractPageWithPbx: " & ex.Message & " Failed: " & sCommandProgram
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFLayerGet", 3, 3, errMsg)
        Finally
            ' Cleanup errors are swallowed so that a locked file cannot turn a successful read
            ' into an exception.
            Try
                If File.Exists(sTextLayerFilePath) Then File.Delete(sTextLayerFilePath)
            Catch ex As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Merges sPdf2Overlay onto sPdfSourcePath with the DralanexOverlay subcommand and writes
    ''' sPdfFinalSandwich. sPosition follows -position unchanged and defaults to "foreground".
    ''' Success means the shell call succeeded and the output file exists.
    ''' </summary>
    Public Shared Function PDFOverlay(ByVal sPdfSourcePath As String, ByVal sPdf2Overlay As String, ByVal sPdfFinalSandwich As String, Optional ByVal sPosition As String = "foreground", Optional ByRef TimeOutSec As Integer = 15, Optional ByRef errMsg As String = "") As Boolean
        Dim iTypeExecutor As Integer = 3
        Dim sCommandProgram As String
        Try
            ' TimeOutSec is ByRef, so a zero passed in a variable is replaced by 15 and the caller
            ' sees 15 afterwards.
            If TimeOutSec = 0 Then
                TimeOutSec = 15
            End If

            ' Only PDFBoxDralanexPath is tried here; when it is empty the call stops before any
            ' command is built.
            Dim sJarPath = DllLibPDFBox.PDFBoxDralanexPath
            If sJarPath = "" Then
                errMsg = "PDFbox.PDFOverlay: Not valid .jar path"
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFTextGetLayer", 3, 3, errMsg)
                Return False
            End If

            sCommandProgram = "-jar " & """" & sJarPath & """" & " DralanexOverlay " & """" & sPdfSourcePath & """" & " """ & sPdf2Overlay & """" & " -position " & sPosition & " """ & sPdfFinalSandwich & """"

            If Not Functions.ckConfig.ShellSafeExecute(iTypeExecutor, "", sCommandProgram, TimeOutSec, Nothing, errMsg) Then
                Return False
            End If
            ' If the output is missing after a successful shell call, the call is treated as
            ' failed and the full command is logged.
            If File.Exists(sPdfFinalSandwich) Then Return True
            errMsg = "PDFb.Overlay Failed : " & sPdfSourcePath & " Failed: " & sCommandProgram
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFbox.PDFOverlay", 3, 3, errMsg)
            Return False
        Catch ex As Exception
            errMsg = "PDFbox.PDFOverlay: " & ex.Message & " Failed: " & sCommandProgram
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "PDFbox.PDFOverlay", 3, 3, errMsg)
        Finally
            Try
                ' PDFOverlay here reads the function's own return variable. On the exception path
                ' nothing assigns it, so it stays False and any partly written sandwich file is
                ' deleted.
                If Not PDFOverlay Then
                    If File.Exists(sPdfFinalSandwich) Then File.Delete(sPdfFinalSandwich)
                End If
            Catch ex As Exception

            End Try
        End Try
    End Function


    ''' <summary>
    ''' Validates a render setting in place. It strips a SMART| or ICONS| prefix and accepts
    ''' IMAGESSOFT, IMAGES and IMAGESJPG as they are; any other value needs a PNG or TIF prefix and
    ''' a nonzero number read from characters 4 to 6. Any other value is rewritten to "PNG150" and
    ''' False is returned, so callers log the change and carry on with the new value. Because the
    ''' parameter is ByRef Object with late-bound members, a String argument is copied back with the
    ''' stripped or replaced text.
    ''' </summary>
    Public Shared Function RenderizationCheckConfig(ByRef sRenderization As Object) As Boolean
        ' A Nothing argument makes the first late-bound call throw; the empty Catch then leaves
        ' the value unchanged and the function returns the default False.
        Try
            ' The prefix is removed even when the rest is valid, so "SMART|PNG200" comes back as
            ' "PNG200" with True.
            If sRenderization.StartsWith("SMART|") Or sRenderization.StartsWith("ICONS|") Then
                sRenderization = sRenderization.Substring(6)
            End If
            If sRenderization = "IMAGESSOFT" OrElse sRenderization = "IMAGES" OrElse sRenderization = "IMAGESJPG" Then Return True
            Dim iDPI As Integer = 0
            Dim bChkDPI As Boolean = True
            ' Mid reads at most three characters from position 4. "PNG300" gives 300, "TIF001"
            ' gives 1 and passes, "PNG1200" reads "120" and passes, "PNG" is too short, and
            ' "PNGxyz" fails TryParse.
            If sRenderization.Length < 5 OrElse Not Integer.TryParse(Mid(sRenderization, 4, 3), iDPI) Then
                bChkDPI = False
            Else
                ' A zero number such as "PNG000" is rejected even though its prefix is valid.
                If iDPI = 0 Then
                    bChkDPI = False
                ElseIf Mid(sRenderization, 1, 3) <> "PNG" AndAlso Mid(sRenderization, 1, 3) <> "TIF" Then
                    bChkDPI = False
                End If
            End If
            If bChkDPI Then Return True

            ' Fallback for every rejected value: for example, "SMART|NONE" becomes "NONE", fails
            ' the length test and is replaced here.
            sRenderization = "PNG150"
            Return False
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Renders every page of pdfFilePath to images, or extracts its embedded images, with one jar
    ''' call. The PDF's folder is passed to ShellSafeExecute along with the command. PNG and TIF
    ''' settings run PDFToImage with a resolution and colour mode; IMAGES and IMAGESJPG run
    ''' ExtractImages. Success requires the shell call to succeed and the folder's file count to
    ''' change, which is why stale outputs are deleted first.
    ''' </summary>
    Public Shared Function ExtractPagesThumbs(ByVal thumbsQuality As String, ByVal pdfFilePath As String, ByRef errMsg As String) As Boolean
        Dim executedCommand As String = ""
        Dim iCountResolution As Integer = 1
        Dim sRes, sImagingCapabilities As String
        Dim iCount As Integer = 1
        Try
            Dim sJarPath = DllLibPDFBox.PdfBoxPath
            ' A file with no extension is renamed on disk to <path>.pdf. The parameter is ByVal,
            ' so the caller still holds the old name, which no longer exists.
            If Path.GetExtension(pdfFilePath) = "" Then
                File.Move(pdfFilePath, pdfFilePath & ".pdf")
                pdfFilePath = pdfFilePath & ".pdf"
            End If

            If File.Exists(pdfFilePath) Then
                ' Deletes <name>1.jpg, <name>2.jpg... in order and stops at the first gap.
                ' Example: with a1.jpg and a3.jpg present, only a1.jpg is removed.
                Dim sFileOutput As String = Path.GetDirectoryName(pdfFilePath) & "\" & Path.GetFileNameWithoutExtension(pdfFilePath) & iCount & ".jpg"
                While File.Exists(sFileOutput)
                    File.Delete(sFileOutput)
                    iCount = iCount + 1
                    sFileOutput = Path.GetDirectoryName(pdfFilePath) & "\" & Path.GetFileNameWithoutExtension(pdfFilePath) & iCount & ".jpg"
                End While
            Else
                errMsg = "File no exists: " & pdfFilePath
                Return False
            End If


            Dim iWaitTime As Integer = 15

            Dim iFilesInDir As Integer
            Try
                ' Any error while reading the configured timeout falls back to 15 seconds and is
                ' logged.
                iWaitTime = Functions.ckConfig.oDralanexConfig.TimeOutPDFExtractImages
            Catch ex As Exception
                iWaitTime = 15
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "Pbox.ExtractPagesThumbs", 4, 4, "Error setting timeout from config file")
            End Try

            ' Baseline for the success test after the run; it counts every file in the folder, not
            ' only images.
            iFilesInDir = Directory.GetFiles(Path.GetDirectoryName(pdfFilePath)).Count

            ' An empty setting means PNG150; any other value goes through
            ' RenderizationCheckConfig, which can strip a prefix or replace the value.
            If thumbsQuality = "" Then
                thumbsQuality = "PNG150"
            Else
                If Not DllLibPDFBox.RenderizationCheckConfig(thumbsQuality) Then
                    ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ExtractPagesThumbs", 4, 4, "Invalid PDF renderization changed to " & thumbsQuality)
                End If
            End If

            ' IMAGES and IMAGESJPG skip this block, keep a multiplier of 1 and leave sRes unset,
            ' since their commands never use it.
            If thumbsQuality <> "IMAGES" AndAlso thumbsQuality <> "IMAGESJPG" Then
                sRes = Mid(thumbsQuality, 4, 3)
                ' The resolution is scaled to a timeout multiplier. "300"/200 = 1.5, which CInt
                ' rounds to 2, and PNG doubles it, so PNG300 waits 4 × iWaitTime. "150"/200 = 0.75
                ' rounds to 1. CInt uses banker's rounding, so 500/200 = 2.5 gives 2. Text that is
                ' not a number, such as "GES" from IMAGESSOFT, counts as 0, so the multiplier is 1
                ' and the Case Else below renders at 150.
                iCountResolution = CInt(Val(sRes) / 200)
                If iCountResolution < 1 Then iCountResolution = 1
                sImagingCapabilities = Mid(thumbsQuality, 1, 3)
                Select Case sImagingCapabilities
                    Case "PNG"
                        ' PNG renders in rgb and doubles the multiplier, while TIF renders bilevel
                        ' without doubling, so TIF300 waits 2 × iWaitTime against 4 × for PNG300.
                        sImagingCapabilities = "rgb"
                        iCountResolution = iCountResolution * 2
                    Case "TIF"
                        sImagingCapabilities = "bilevel"
                    Case Else
                        ' Assigning the Integer 150 to the String sRes yields "150".
                        sRes = 150
                        sImagingCapabilities = "rgb"
                        ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ExtractPagesThumbs", 4, 4, "Invalid PDF renderization changed to PNG150")
                End Select
            End If

            Select Case thumbsQuality
                Case "IMAGES"
                    executedCommand = "-jar " & """" & sJarPath & """" & " ExtractImages " & """" & pdfFilePath & """"
                Case "IMAGESJPG"
                    ' IMAGESJPG adds -directJPEG to the same ExtractImages call.
                    executedCommand = "-jar " & """" & sJarPath & """" & " ExtractImages -directJPEG " & """" & pdfFilePath & """"
                Case Else
                    ' Example: "TIF300" gives PDFToImage -dpi 300 -color bilevel on the quoted PDF
                    ' path.
                    executedCommand = "-jar " & """" & sJarPath & """" & " PDFToImage -dpi " & sRes & " -color " & sImagingCapabilities & " " & """" & pdfFilePath & """"
            End Select
            If Not Functions.ckConfig.ShellSafeExecute(1, "", executedCommand, iWaitTime * iCountResolution, Path.GetDirectoryName(pdfFilePath), errMsg) Then Return False

            ' An unchanged file count means no output appeared; it returns False with no message
            ' added here.
            If iFilesInDir = Directory.GetFiles(Path.GetDirectoryName(pdfFilePath)).Count Then
                Return False
            End If

            Return True
        Catch ex As Exception
            ' The Catch block does not return, so the function ends with the default False.
            errMsg = "ExtractPagesThumbs: " & ex.Message & " ExecutedCommand:" & executedCommand
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ExtractPagesThumbs", 3, 3, errMsg)
        End Try
    End Function

    ''' <summary>
    ''' Splits sPdfSourcePath into one PDF per page with PDFSplit -split 1, working in the source's
    ''' folder; the loops in ExtractAllPagesAndThumbsFromPDF look for these pages as
    ''' &lt;name&gt;-1.pdf, &lt;name&gt;-2.pdf and so on. Success is judged only by a change in the
    ''' folder's file count, so page files left over under the same names would not raise it;
    ''' ExtractAllPagesAndThumbsFromPDF deletes them first.
    ''' </summary>
    Public Shared Function ExtractPages(ByVal sPdfSourcePath As String, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim sJarPath = DllLibPDFBox.PdfBoxPath

            Dim iFilesInDir As Integer = Directory.GetFiles(Path.GetDirectoryName(sPdfSourcePath)).Count
            ' Default of 10 seconds, kept if reading TimeOutPDFExtractPages throws.
            Dim iWaitTime As Integer = 10
            Try
                iWaitTime = Functions.ckConfig.oDralanexConfig.TimeOutPDFExtractPages
            Catch ex As Exception
                iWaitTime = 10
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ExtractPageWithPbx", 3, 3, "Error setting timeout from config file")
            End Try
            Dim sCommandProgram As String = "-jar " & """" & sJarPath & """" & " PDFSplit -split 1 " & """" & sPdfSourcePath & """"
            If Not Functions.ckConfig.ShellSafeExecute(1, "", sCommandProgram, iWaitTime, Path.GetDirectoryName(sPdfSourcePath), errMsg) Then Return False

            If iFilesInDir = Directory.GetFiles(Path.GetDirectoryName(sPdfSourcePath)).Count Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            errMsg = "ExtractPageWithPbx: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs the DralanexExport subcommand on the source in one call; the caller then looks for
    ''' per-page files and a &lt;name&gt;.ok marker beside it. extractStrategy follows -render, and
    ''' the resolution and colour come from thumbsQuality. Success needs four things: the shell call
    ''' succeeds, the folder's file count grows, &lt;name&gt;.ok becomes available within the
    ''' timeout, and a source that was alone in its folder gains more than one file.
    ''' </summary>
    Public Shared Function ExtractAllSmart(ByVal sPdfSourcePath As String, ByVal extractStrategy As String, ByVal thumbsQuality As String, Optional ByRef errMsg As String = "") As Boolean
        Try
            Dim sJarPath = DllLibPDFBox.PDFBoxDralanexPath
            Dim iFilesInDir As Integer 'No pages generated

            Dim iWaitTime As Integer = 15
            Dim sRes, sImagingCapabilities As String
            Dim iCountResolution As Integer

            iFilesInDir = Directory.GetFiles(Path.GetDirectoryName(sPdfSourcePath)).Count

            Try
                ' The export uses the page-split timeout; if reading it throws, the value falls
                ' back to 10 seconds.
                iWaitTime = Functions.ckConfig.oDralanexConfig.TimeOutPDFExtractPages
            Catch ex As Exception
                iWaitTime = 10
                ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ExtractAllWithPbx", 3, 3, "Error setting timeout from config file")
            End Try

            iCountResolution = 1
            ' A SMART| setting reaches RenderizationCheckConfig with its prefix and comes back
            ' stripped, so "SMART|TIF400" becomes "TIF400". "SMART|NONE" and "SMART|ICONS" both
            ' come back as "PNG150".
            If thumbsQuality = "" Then
                thumbsQuality = "PNG150"
            Else
                If Not DllLibPDFBox.RenderizationCheckConfig(thumbsQuality) Then
                    ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ExtractPagesThumbs", 4, 4, "Invalid PDF renderization changed to " & thumbsQuality)
                End If
            End If

            sRes = Mid(thumbsQuality, 4, 3)
            ' Unlike ExtractPagesThumbs there is no IMAGES branch here, so IMAGES, IMAGESJPG and
            ' IMAGESSOFT all reach Case Else and export at 150 in rgb.
            iCountResolution = CInt(Val(sRes) / 200)
            If iCountResolution < 1 Then iCountResolution = 1
            sImagingCapabilities = Mid(thumbsQuality, 1, 3)
            Select Case sImagingCapabilities
                Case "PNG"
                    sImagingCapabilities = "rgb"
                    iCountResolution = iCountResolution * 2
                Case "TIF"
                    sImagingCapabilities = "bilevel"
                Case Else
                    sRes = 150
                    sImagingCapabilities = "rgb"
                    ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ExtractPagesThumbs", 4, 4, "Invalid PDF renderization changed to PNG150")
            End Select


            ' Example: source a.pdf, strategy "smart" and setting "SMART|PNG200" give
            ' DralanexExport "a.pdf" -render smart -dpi 200 -color rgb.
            Dim sCommandProgram As String = "-jar " & """" & sJarPath & """" & " DralanexExport " & """" & sPdfSourcePath & """" & " -render " & extractStrategy & " -dpi " & sRes & " -color " & sImagingCapabilities
            If Not Functions.ckConfig.ShellSafeExecute(1, "", sCommandProgram, iWaitTime, Path.GetDirectoryName(sPdfSourcePath), errMsg) Then Return False

            If iFilesInDir = Directory.GetFiles(Path.GetDirectoryName(sPdfSourcePath)).Count Then
                Return False
            End If

            ' Waits up to iWaitTime for <name>.ok; if it never becomes available, the text of
            ' <name>.err, when present, replaces errMsg.
            If Not Functions.ckConfig.TimeOutFileCheckAvailability(Path.GetDirectoryName(sPdfSourcePath) & "\" & Path.GetFileNameWithoutExtension(sPdfSourcePath) & ".ok", True, 0, 0, "", iWaitTime, "PdfBox.SmartExtract", errMsg) Then
                If File.Exists(Path.GetDirectoryName(sPdfSourcePath) & "\" & Path.GetFileNameWithoutExtension(sPdfSourcePath) & ".err") Then
                    errMsg = "ExtractPageWithPbxSmart: IntegrityChk Failed: Err: " & File.ReadAllText(Path.GetDirectoryName(sPdfSourcePath) & "\" & Path.GetFileNameWithoutExtension(sPdfSourcePath) & ".err")
                End If
                Return False
            End If

            ' Special case for a source that was alone in its folder: exactly two files afterwards
            ' counts as failure, and the text of a <name>.txt beside the source, if present,
            ' becomes the message.
            If iFilesInDir = 1 Then
                If Directory.GetFiles(Path.GetDirectoryName(sPdfSourcePath)).Count = 2 Then
                    If File.Exists(Path.GetDirectoryName(sPdfSourcePath) & "\" & Path.GetFileNameWithoutExtension(sPdfSourcePath) & ".txt") Then
                        errMsg = "ExtractPageWithPbxSmart: IntegrityChk Failed: Err: " & File.ReadAllText(Path.GetDirectoryName(sPdfSourcePath) & "\" & Path.GetFileNameWithoutExtension(sPdfSourcePath) & ".txt")
                    Else
                        errMsg = "ExtractPageWithPbxSmart: IntegrityChk Failed: only 2 files detected"
                    End If

                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ' The Catch block sets errMsg and falls through to the default False.
            errMsg = "ExtractPageWithPbxSmart: " & ex.Message
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Prepares the working copy Extract.pdf in exportToDirectory and then branches on the prefix
    ''' of thumbsQuality. ENVELOPE returns a single icon, PDFIUM delegates to ckPdfium, and
    ''' PDFBOX|1STPAGE| renders only the first page. SMART| or ICONS| runs the one-call export; any
    ''' other value splits pages and renders thumbnails with two jar calls. In the last two paths
    ''' pages are found by probing Extract-1.pdf, Extract-2.pdf... and each one becomes a
    ''' PDFExtraction in pdfExtraction.PDFPages with PagePath, ImagePath and ImageOrigin.
    ''' </summary>
    Public Shared Function ExtractAllPagesAndThumbsFromPDF(ByVal filePath As String, ByVal exportToDirectory As String, ByVal thumbsQuality As String, ByRef pdfExtraction As PDFExtractionResult, ByRef errMsg As String) As Boolean

        'SMART|
        'ICONS|
        'Config.xml value of btnPdfRenderization.Text	PNG150 PNG200 PNG300 TIF300 TIF400 TIF600 TIF001 (Ignored).
        'btnPdfRenderization.Text "IMAGESSOFT" "IMAGES" "IMAGESJPG"

        Try
            Dim pageCount As Long = 1
            ' exportToDirectory is joined without a separator, so it must end with one; for
            ' example, C:\Work\ gives C:\Work\Extract.pdf.
            Dim extractCPath As String = exportToDirectory & "Extract.pdf"


            If System.IO.Directory.Exists(exportToDirectory) = False Then Directory.CreateDirectory(exportToDirectory)

            ' An existing Extract.pdf is kept, not replaced from filePath; only its earlier
            ' outputs Extract1.jpg... and Extract-1.pdf... are deleted, each run stopping at the
            ' first gap. Leftovers would otherwise extend the page loops, which stop at the first
            ' missing number, and would hide new files from the file-count checks.
            If File.Exists(extractCPath) Then
                pageCount = 1
                While File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & pageCount & ".jpg")
                    File.Delete(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & pageCount & ".jpg")
                    pageCount = pageCount + 1
                End While

                pageCount = 1
                While File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & ".pdf")
                    File.Delete(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & ".pdf")
                    pageCount = pageCount + 1
                End While
            Else
                ' File.Copy without overwrite; this branch runs only when the target is absent.
                File.Copy(filePath, extractCPath)
            End If


            'Main process...
            pdfExtraction = New PDFExtractionResult

            If thumbsQuality.StartsWith("ENVELOPE") Then

                Dim newPDFPage As New PDFExtraction
                Dim sNewPath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-Icon.pdf"
                ' The embedded resource image is saved under a .pdf name and listed as the only
                ' page image. No page PDF is produced, and iSignatures is set to 1 and marked
                ' checked without reading the document.
                My.Resources.btnWorkbenchPDF.Save(sNewPath)

                newPDFPage.ImagePath = sNewPath
                newPDFPage.ImageOrigin = "ICON"
                pdfExtraction.PDFPages.Add(newPDFPage)
                pdfExtraction.iSignatures = 1
                pdfExtraction.bSignaturesChecked = True

                Return True


            ElseIf thumbsQuality.StartsWith("PDFIUM") Then
                ' This engine receives the original filePath, not Extract.pdf, and fills
                ' pdfExtraction itself.
                Return New Functions.ckPdfium().extractAllPagesAndThumbsFromPDF(filePath, exportToDirectory, thumbsQuality, pdfExtraction, errMsg)

            ElseIf thumbsQuality.StartsWith("PDFBOX|1STPAGE|") Then
                Dim newPDFPage As New PDFExtraction
                Dim sNewPath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-1stPage.png"
                Dim sRenderizationFormat As String = "PNG150"
                ' "PDFBOX|1STPAGE|" is 15 characters, so Substring(15) is the setting after it:
                ' "PDFBOX|1STPAGE|TIF400" gives "TIF400". The length test needs at least two
                ' characters after the prefix; a single character keeps PNG150.
                If Len(thumbsQuality) > 16 Then sRenderizationFormat = thumbsQuality.Substring(15)

                ' RenderizePageFromPDF renders Extract.pdf in a temp folder, copies out only the
                ' first page image, and fails if Extract-1stPage.png already exists.
                If Not RenderizePageFromPDF(sRenderizationFormat, extractCPath, sNewPath, errMsg) Then Return False

                newPDFPage.ImagePath = sNewPath
                newPDFPage.ImageOrigin = "RENDER_" & sRenderizationFormat
                pdfExtraction.PDFPages.Add(newPDFPage)
                pdfExtraction.iSignatures = 1
                pdfExtraction.bSignaturesChecked = True

                Return True
            End If

            If thumbsQuality.StartsWith("SMART|") OrElse thumbsQuality.StartsWith("ICONS|") Then

                Dim sExtractionStrategy As String = "smart"
                Dim bWithRedenrization As Boolean = False
                ' Only SMART| settings other than SMART|NONE and SMART|ICONS may render missing
                ' page images on demand; ICONS| settings fall back to the icon.
                If thumbsQuality.StartsWith("SMART|") AndAlso thumbsQuality <> "SMART|NONE" AndAlso thumbsQuality <> "SMART|ICONS" Then
                    bWithRedenrization = True
                End If

                ' The path is rebuilt from its folder and file name, so the export runs on
                ' Extract.pdf inside exportToDirectory.
                If Not DllLibPDFBox.ExtractAllSmart(Path.GetDirectoryName(extractCPath) & "\" & Path.GetFileName(extractCPath), sExtractionStrategy, thumbsQuality, errMsg) Then
                    Return False
                End If
                'PAGES:3|SIGNATURES:2|ERRORS:0|COMPONENTS:0|RENDER:1|
                If File.Exists(Path.GetDirectoryName(extractCPath) & "\" & Path.GetFileNameWithoutExtension(extractCPath) & ".ok") Then
                    Dim sCadena, sOk As String
                    sOk = File.ReadAllText(Path.GetDirectoryName(extractCPath) & "\" & Path.GetFileNameWithoutExtension(extractCPath) & ".ok")
                    ' Parsing example: after "PAGES:" the text is "3|SIGNATURES:2|...", and Mid up
                    ' to the first "|" gives 3; SIGNATURES gives 2 the same way. A value with no
                    ' "|" after it makes Mid get a length of -1 and throw, and a non-number fails
                    ' CType; both end in the outer Catch.
                    If InStr(sOk, "PAGES:", CompareMethod.Text) > 0 AndAlso InStr(sOk, "SIGNATURES:", CompareMethod.Text) > 0 Then
                        sCadena = Mid(sOk, InStr(sOk, "PAGES:", CompareMethod.Text) + 6)
                        pdfExtraction.iNoPages = CType(Mid(sCadena, 1, InStr(sCadena, "|", CompareMethod.Text) - 1), Integer)
                        sCadena = Mid(sOk, InStr(sOk, "SIGNATURES:", CompareMethod.Text) + 11)
                        pdfExtraction.iSignatures = CType(Mid(sCadena, 1, InStr(sCadena, "|", CompareMethod.Text) - 1), Integer)
                        pdfExtraction.bSignaturesChecked = True
                    Else
                        errMsg = "PDFBox.ExtractAllSmart: invalid ok file " & sOk
                        Return False
                    End If
                End If

                pageCount = 1
                ' The loop stops at the first missing page number, so a gap hides every later
                ' page.
                While File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & ".pdf")

                    Dim newPDFPage As New PDFExtraction
                    newPDFPage.PagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & ".pdf"


                    'Renderizations
                    '-Renderized.jpg existente por renderizacion de undocumento
                    '-Extraction
                    '-Renderization generated
                    '- Icon

                    Dim pageImagePath As String = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.tiff"
                    ' Each page's image is chosen in this order: an existing -Renderized.jpg; an
                    ' extracted first image as tiff, tif, png, jpg, jpeg or bmp; a plain -<n>.tiff
                    ' labelled RENDER_150; an on-demand render; and finally the icon resource.
                    If File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Renderized.jpg") AndAlso
                     thumbsQuality <> "NONE" Then
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Renderized.jpg"
                        newPDFPage.ImagePath = pageImagePath
                        ' Substring(6) drops the SMART| or ICONS| prefix, so "SMART|PNG200" is
                        ' labelled RENDER_PNG200.
                        newPDFPage.ImageOrigin = "RENDER_" & thumbsQuality.Substring(6)
                    ElseIf File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.tiff") AndAlso
                     thumbsQuality <> "NONE" Then
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.tiff"
                        newPDFPage.ImagePath = pageImagePath
                        newPDFPage.ImageOrigin = "EXTRACTION"
                    ElseIf File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.tif") AndAlso
                     thumbsQuality <> "NONE" Then
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.tif"
                        newPDFPage.ImagePath = pageImagePath
                        newPDFPage.ImageOrigin = "EXTRACTION"
                    ElseIf File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.png") AndAlso
                     thumbsQuality <> "NONE" Then
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.png"
                        newPDFPage.ImagePath = pageImagePath
                        newPDFPage.ImageOrigin = "EXTRACTION"
                    ElseIf File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.jpg") AndAlso
                     thumbsQuality <> "NONE" Then
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.jpg"
                        newPDFPage.ImagePath = pageImagePath
                        newPDFPage.ImageOrigin = "EXTRACTION"
                    ElseIf File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.jpeg") AndAlso
                     thumbsQuality <> "NONE" Then
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.jpeg"
                        newPDFPage.ImagePath = pageImagePath
                        newPDFPage.ImageOrigin = "EXTRACTION"
                    ElseIf File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.bmp") AndAlso
                     thumbsQuality <> "NONE" Then
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-Extracted-1.bmp"
                        newPDFPage.ImagePath = pageImagePath
                        newPDFPage.ImageOrigin = "EXTRACTION"
                    ElseIf File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & ".tiff") AndAlso
                     thumbsQuality <> "NONE" Then
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & ".tiff"
                        newPDFPage.ImagePath = pageImagePath
                        newPDFPage.ImageOrigin = "RENDER_150"
                    ElseIf bWithRedenrization Then
                        Dim sRenderizationFormat As String = thumbsQuality.Substring(6)
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-RENDER.png"
                        ' Renders this page's own PDF; the call fails if -RENDER.png already
                        ' exists, and any failure here aborts the whole extraction with the page
                        ' number in errMsg.
                        If Not RenderizePageFromPDF(sRenderizationFormat, newPDFPage.PagePath, pageImagePath, errMsg) Then
                            errMsg = "Error renderizing page " & pageCount & " Err:" & errMsg
                            Return False
                        Else
                            newPDFPage.ImagePath = pageImagePath
                            newPDFPage.ImageOrigin = "RENDER_" & sRenderizationFormat
                        End If
                    Else
                        pageImagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & "-NONE.png"
                        My.Resources.btnWorkbenchPDF.Save(pageImagePath)

                        newPDFPage.ImagePath = pageImagePath
                        newPDFPage.ImageOrigin = "ICON"
                    End If

                    ' When the chosen image is missing and |SFTK| appears in the pipe-delimited
                    ' GeneralPDFEnginePriorizeList, ckImageProcess.ExtractPagesThumbs runs over
                    ' the whole Extract.pdf. If it succeeds, the page is still added with the path
                    ' that was found missing.
                    If Not File.Exists(pageImagePath) Then
                        errMsg = "PDFBox.ExtractAllPagesAndThumbsFromPDFSmart: Failed renderization page of page " & pageCount
                        If InStr("|" & Functions.ckConfig.oDralanexConfig.GeneralPDFEnginePriorizeList & "|", "|SFTK|", CompareMethod.Text) > 0 Then
                            errMsg = "" 'Error reseted
                            If Not Functions.ckImageProcess.ExtractPagesThumbs(thumbsQuality, extractCPath, errMsg) Then
                                Return False 'WHILE files
                            End If
                        Else
                            Return False 'WHILE files
                        End If
                    End If

                    pdfExtraction.PDFPages.Add(newPDFPage)
                    pageCount += 1

                    System.Threading.Thread.Sleep(10)
                End While

                ' iNoPages stays 0 when no .ok was parsed, which turns the count comparison off;
                ' when it is set, PAGES:3 against two page files found fails the call.
                If pdfExtraction.PDFPages.Count = 0 OrElse (pdfExtraction.iNoPages <> 0 AndAlso pdfExtraction.iNoPages <> pdfExtraction.PDFPages.Count) Then
                    'warning in case of integrity check 
                    errMsg = "PDFBox.ExtractAllPagesAndThumbsFromPDFSmart: Integrity check of documents failed. Pages: " & pdfExtraction.PDFPages.Count
                    Return False
                End If

                Return True
            End If

            ' Non-smart path: splitting first gives the loop below its page files; rendering
            ' follows unless thumbsQuality is "NONE", in which case each page gets the icon.
            If Not ExtractPages(Path.GetDirectoryName(extractCPath) & Path.DirectorySeparatorChar & Path.GetFileName(extractCPath), errMsg) Then
                Return False
            End If

            If thumbsQuality <> "NONE" Then
                ' If the jar render fails and |SFTK| is listed, ckImageProcess.ExtractPagesThumbs
                ' is tried and on success jumps straight to the loop; otherwise the failure ends
                ' the call.
                If Not ExtractPagesThumbs(thumbsQuality, extractCPath, errMsg) Then
                    If InStr("|" & Functions.ckConfig.oDralanexConfig.GeneralPDFEnginePriorizeList & "|", "|SFTK|", CompareMethod.Text) > 0 Then
                        errMsg = "" 'Error reseted
                        If Functions.ckImageProcess.ExtractPagesThumbs(thumbsQuality, extractCPath, errMsg) Then
                            GoTo StartsIteration
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
            End If

StartsIteration:

            pageCount = 1
            While File.Exists(exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & ".pdf")

                Dim newPDFPage As New PDFExtraction
                newPDFPage.PagePath = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & "-" & pageCount & ".pdf"

                ' Thumbnail names use the <name><n>.jpg pattern that ExtractPagesThumbs clears
                ' before rendering, with no dash: Extract2.jpg for page 2, unlike the page file
                ' Extract-2.pdf.
                Dim pageImagePath As String = exportToDirectory & Path.GetFileNameWithoutExtension(extractCPath) & pageCount & ".jpg"

                newPDFPage.ImagePath = pageImagePath

                If thumbsQuality = "NONE" Then
                    newPDFPage.ImageOrigin = "ICON"
                    My.Resources.btnWorkbenchPDF.Save(pageImagePath)
                End If

                ' A missing thumbnail triggers the same |SFTK| fallback, now once for each missing
                ' page; on success the page is labelled RENDER_SOFT_<setting> and keeps the path
                ' that was checked.
                If Not File.Exists(pageImagePath) Then
                    errMsg = "PDFBox.ExtractAllPagesAndThumbsFromPDF: Failed renderization page of page " & pageCount
                    If InStr("|" & Functions.ckConfig.oDralanexConfig.GeneralPDFEnginePriorizeList & "|", "|SFTK|", CompareMethod.Text) > 0 Then
                        errMsg = "" 'Error reseted
                        If Functions.ckImageProcess.ExtractPagesThumbs(thumbsQuality, extractCPath, errMsg) Then
                            newPDFPage.ImageOrigin = "RENDER_SOFT_" & thumbsQuality
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    ' Example: "PNG150" gives RENDER_PNG150. A setting rewritten inside
                    ' ExtractPagesThumbs is not seen here because thumbsQuality is passed to it
                    ' ByVal, so "PNGxyz" is labelled RENDER_PNGxyz.
                    newPDFPage.ImageOrigin = "RENDER_" & thumbsQuality
                End If

                pdfExtraction.PDFPages.Add(newPDFPage)
                pageCount += 1

                System.Threading.Thread.Sleep(10)
            End While

            ' Unlike the smart path there is no cross-check against a page count; only zero pages
            ' fails.
            If pdfExtraction.PDFPages.Count = 0 Then
                errMsg = "Integrity check of documents failed. Pages: " & pdfExtraction.PDFPages.Count
                Return False
            End If

            Return True
        Catch ex As Exception
            ' The Catch block sets errMsg and falls through to the default False.
            errMsg = "PDFBox.ExtractAllPagesAndThumbsFromPDF: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Produces one image of the first page of InputPDFPath at RenderizedFilePath: the PDF is
    ''' copied into a new temp folder, ExtractPagesThumbs runs there, and the first output is copied
    ''' out. The temp folder is removed in Finally on every path, so only the copied image remains.
    ''' The input must exist and the output path must not exist yet.
    ''' </summary>
    Public Shared Function RenderizePageFromPDF(ByVal sRenderizationFormat As String, ByRef InputPDFPath As String, ByRef RenderizedFilePath As String, Optional ByRef sError As String = "") As Boolean
        ' A new GUID folder for each call keeps parallel renders apart; it ends with a separator
        ' so file names can be appended directly.
        Dim sTmpPath As String = Functions.ckConfig.RootPathGet & "Temp" & Path.DirectorySeparatorChar & "ImportPFD" & Guid.NewGuid.ToString & Path.DirectorySeparatorChar
        Try
            ' A SMART| or ICONS| prefix is dropped so the setting matches the Select Case below.
            If sRenderizationFormat.StartsWith("SMART|") OrElse sRenderizationFormat.StartsWith("ICONS|") Then
                sRenderizationFormat = sRenderizationFormat.Substring(6)
            End If
            If Not File.Exists(InputPDFPath) Then
                sError = "File doesn't exist " & InputPDFPath
                Return False
            End If

            If File.Exists(RenderizedFilePath) Then
                sError = "File already exist " & RenderizedFilePath
                Return False
            End If

            If Directory.Exists(sTmpPath) Then Directory.Delete(sTmpPath, True)
            Directory.CreateDirectory(sTmpPath)

            ' The copy always ends in .PDF, so ExtractPagesThumbs never has to rename it, and
            ' every output is named after the input's base name.
            File.Copy(InputPDFPath, sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & ".PDF")

            If Not ExtractPagesThumbs(sRenderizationFormat, sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & ".PDF", sError) Then
                Return False
            End If

            Dim SourceExtractedImage As String = ""
            ' IMAGES output is looked for as <name>-1.<ext>, trying JPG, BMP, GIF, PNG, JPEG and
            ' TIF in that order. If none exists, sError is set and execution continues to the
            ' <name>1.jpg default below.
            Select Case sRenderizationFormat
                Case "IMAGES"
                    Dim ImageOutputType As New Generic.List(Of String)
                    ImageOutputType.Add("JPG")
                    ImageOutputType.Add("BMP")
                    ImageOutputType.Add("GIF")
                    ImageOutputType.Add("PNG")
                    ImageOutputType.Add("JPEG")
                    ImageOutputType.Add("TIF")
                    For Each sExt As String In ImageOutputType
                        If File.Exists(sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & "-1." & sExt) Then
                            SourceExtractedImage = sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & "-1." & sExt
                            Exit For
                        End If
                    Next
                    If SourceExtractedImage = "" Then
                        sError = "Not image was extracted from PDF: " & InputPDFPath
                    Else
                        GoTo ZoneKeepCopy
                    End If
                Case "IMAGESJPG"
                    SourceExtractedImage = sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & "-1.jpg"
                Case "IMAGESSOFT"
                    ' IMAGESSOFT ignores the jar output and converts the copied PDF to a single
                    ' TIFF with ckBarcode.BarcodeSoftekPdf2Tif.
                    Dim ckBC As New ckBarcode
                    SourceExtractedImage = sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & ".TIF"
                    ckBC.BarcodeSoftekPdf2Tif(sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & ".PDF", SourceExtractedImage, "ONEIMAGE")
                    ' The image is read from <name>1.tif, not from the path passed to the
                    ' converter.
                    SourceExtractedImage = sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & "1.tif"
                    GoTo ZoneKeepCopy
            End Select

            ' PNG and TIF settings only change -dpi and -color, and PDFToImage writes JPG by
            ' default. The first page is therefore read from <name>1.jpg, spelled as the tools
            ' write it, since a file system may match names case-sensitively.
            SourceExtractedImage = sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & "1.jpg"
ZoneKeepCopy:
            ' FileCheckAvailability decides whether the chosen image can be used. If it cannot,
            ' both branches return False; when the file does not exist, a one-image TIFF
            ' conversion runs and sError is set first.
            If Not ThImgOps.ThGdip.FileCheckAvailability(SourceExtractedImage, True, 1, 0, "") Then
                If Not File.Exists(SourceExtractedImage) Then
                    Dim ckBC As New ckBarcode
                    SourceExtractedImage = sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & ".TIF"
                    ckBC.BarcodeSoftekPdf2Tif(sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & ".PDF", SourceExtractedImage, "ONEIMAGE")
                    SourceExtractedImage = sTmpPath & Path.GetFileNameWithoutExtension(InputPDFPath) & "1.TIF"
                    sError = "PDF (" & InputPDFPath & ") contains more than one image"

                    Return False
                Else
                    Return False
                End If
            End If

            ' Copy without overwrite; the existence check at the start avoids a collision unless
            ' the file appeared in the meantime.
            File.Copy(SourceExtractedImage, RenderizedFilePath)

            Return True
        Catch ex As Exception
            ' Only the log receives the exception text; sError is left unchanged and the default
            ' False is returned.
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "ckPage.RenderizePageFromPDF", 1, 1, "Err: " & ex.Message)
        Finally
            ' Recursive delete of the whole temp folder, including the copied PDF and every
            ' rendered page.
            If Directory.Exists(sTmpPath) Then Directory.Delete(sTmpPath, True)
        End Try
    End Function

End Class
