' Crops a rectangular zone out of a page bitmap, runs the listed image filters over it, writes it
' to a uniquely named file under the temp OCR folder and hands that file to ReadOCR with the
' caller's Tesseract and clean-up settings. ApplyFilterToImage is the filtering step, and it
' reports problems through the shared errMsg. The remaining functions read Tesseract's tessdata
' folder to list trained languages and config files, or open one config file. Option Compare Text
' makes the string comparisons here case-insensitive.
Option Compare Text

Imports System.Drawing
Imports MelnoRo.Localizations

Partial Public Class ThOCRLib

#Region "OCR Zones"

    Public Shared Function ReadZoneOcrFromImage(ByRef ckPage As ThDocumentPage, bitmap As Bitmap, ocrZone As Rectangle, ocrZoneImageFilterList As List(Of String), tesseractLanguage As String, tesseractPageMode As String, tesseractConfigFiles As String, cleanUpRules As List(Of String), cleanUpRulesScripting As String, ocrOutput As String, ByRef ocrResult As ThOCRResults, Optional ByRef executionTime As Long = 0, Optional ByRef errMsg As String = "") As Boolean

        Dim selectionZoomFileName As String
        Dim selectionZoomFileFolder As String
        Dim selectionZoomFilePath As String

        selectionZoomFileFolder = ckConfig.RootPathGet & "Temp\OCRs\"
        ' A new GUID per call keeps concurrent zone reads from writing to the same file.
        selectionZoomFileName = Guid.NewGuid.ToString
        selectionZoomFilePath = selectionZoomFileFolder & selectionZoomFileName

        If Not System.IO.Directory.Exists(ckConfig.RootPathGet & "Temp\OCRs\") Then System.IO.Directory.CreateDirectory(ckConfig.RootPathGet & "Temp\OCRs\")

        ' An empty zone is rejected here because a Bitmap with a zero dimension cannot be created.
        If ocrZone.Width = 0 OrElse ocrZone.Height = 0 Then
            errMsg = ckLocalizations.ThOCRLibText4
            Return False
        End If

        If System.IO.File.Exists(selectionZoomFilePath & ".tif") Then System.IO.File.Delete(selectionZoomFilePath & ".tif")

        Using selectionZoomFile As New Bitmap(ocrZone.Width, ocrZone.Height)
            Using g As Graphics = Graphics.FromImage(selectionZoomFile)
                ' Copies the zone 1:1 to the bitmap's origin; a zone (100,50,300,40) gives a
                ' 300x40 image whose pixel (0,0) is source pixel (100,50).
                g.DrawImage(bitmap, New Rectangle(0, 0, ocrZone.Width, ocrZone.Height), ocrZone, GraphicsUnit.Pixel)
                ' The Boolean result is not checked; any filter message stays in errMsg, which is
                ' then passed on to ReadOCR.
                Call ApplyFilterToImage(selectionZoomFile, ocrZoneImageFilterList, errMsg)
                Using fs = IO.File.Create(selectionZoomFilePath & ".tif") : selectionZoomFile.Save(fs, Imaging.ImageFormat.Png) : End Using
                g.Dispose()
            End Using
            selectionZoomFile.Dispose()
        End Using

        ' ReadOCR receives the path of the file written above, so that file must exist before this
        ' call.
        Return ThOCRLib.ReadOCR(ckPage, selectionZoomFilePath & ".tif", ocrResult, tesseractLanguage, tesseractPageMode, tesseractConfigFiles, cleanUpRules, cleanUpRulesScripting, "Per,0,0,10000,10000", ocrOutput, executionTime, errMsg)

    End Function

    ''' <summary>
    ''' Returns language names taken from the .traineddata files; "eng.traineddata" becomes "eng".
    ''' If the folder is missing the list is empty, and on an exception it holds whatever was added
    ''' before the failure.
    ''' </summary>
    Public Shared Function GetAvailableDictionaries() As List(Of String)

        GetAvailableDictionaries = New List(Of String)

        Try
            If System.IO.Directory.Exists(TesseractPath & "\tessdata") Then
                Dim fileName As String
                For Each fname As String In System.IO.Directory.GetFiles(TesseractPath & "\tessdata")
                    If fname.ToUpper.EndsWith(".TRAINEDDATA") Then
                        fileName = System.IO.Path.GetFileNameWithoutExtension(fname)
                        GetAvailableDictionaries.Add(fileName)
                    End If
                Next
            End If
        Catch ex As Exception
            Return GetAvailableDictionaries
        End Try

    End Function

    ''' <summary>
    ''' There is no error handling here, so a missing configs folder raises an exception to the
    ''' caller. Names keep their extensions.
    ''' </summary>
    Public Shared Function GetAvailableConfigFiles() As List(Of String)

        GetAvailableConfigFiles = New List(Of String)
        Dim fileName As String
        For Each fname As String In System.IO.Directory.GetFiles(TesseractPath & "\tessdata\configs")
            fileName = System.IO.Path.GetFileName(fname)
            GetAvailableConfigFiles.Add(fileName)
        Next

    End Function

    Public Shared Function OpenConfigFile(configFileName)

        ' Opens the file with the program the shell associates with it; a missing file does
        ' nothing.
        If System.IO.File.Exists(TesseractPath & "\tessdata\configs\" & configFileName) Then Process.Start(TesseractPath & "\tessdata\configs\" & configFileName)

    End Function

    Public Shared Function ApplyFilterToImage(ByRef image As Bitmap, imageFilterList As List(Of String), ByRef errMsg As String) As Boolean

        Try
            If imageFilterList IsNot Nothing AndAlso imageFilterList.Count > 0 Then
                Dim imgFilt As ThImgFilters.ImageFilter = New ThImgFilters.ImageFilter(image)
                Call imgFilt.ApplyFiltersList(imageFilterList, errMsg)
                ' Success is judged only by errMsg being empty after the filters have run.
                If errMsg = "" Then Return True
                Return False
            Else
                ' A null or empty filter list leaves the image untouched and counts as success.
                Return True
            End If
        Catch ex As System.Exception
            errMsg = "ApplyFilterToImage: " & ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
