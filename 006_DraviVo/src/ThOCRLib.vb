' Wraps the Tesseract OCR engine for the rest of the program. Two shared properties resolve the
' engine folder and the default language from the shared config object, loading that object on
' first use. Each OCR entry point runs either through the in-process ckOCR.ReadFromPath call or by
' launching tesseract.exe; the command line is used only when the "|TesseractUseCmd|" general
' setting exists. ReadZoneOcrFromFile copies an image under a GUID name into the Temp\OCRs folder
' and passes the copy to ReadOCR. ReadOCR reads the result, applies clean-up rules and then
' deletes both the image it was given and the result file. ReadOcrToPdfTextLayer produces a
' searchable PDF and renames the companion hOCR file, and TesseractPathClearDirectory empties the
' temp folder.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.IO

Imports DraviVo.ThImgOps
Imports DraviVo.ThImgOps.ThGdip
Imports Functions
Imports Functions.ckConfig
Imports MelnoRo
Imports DralanexOCR


Partial Public Class ThOCRLib

    ''' <summary>
    ''' Timeout in seconds shared by the library call (narrowed with CInt), the shell launch and the
    ''' wait for the result file.
    ''' </summary>
    Public Shared TimeOutSec As Long = 180

    ''' <summary>
    ''' Assigning to TesseractPath inside this getter sets the return value; it does not recurse.
    ''' </summary>
    Public Shared Property TesseractPath() As String
        Get
            ' Loads the shared config on first access so the OCREngine read below does not hit
            ' Nothing.
            If ckConfig.oDralanexConfig Is Nothing Then
                ThImgOps.ThGdip.DralanexConfigGet(Nothing, "", "", False)
            End If

            ' A configured engine folder is used only if it still exists on disk.
            If ckConfig.oDralanexConfig.OCREngine <> "" AndAlso Directory.Exists(ckConfig.oDralanexConfig.OCREngine) Then
                TesseractPath = ckConfig.oDralanexConfig.OCREngine
            Else
                ' The folder found by the newest-engine search is written back into the config, so
                ' later reads skip the search while that folder exists.
                ckConfig.oDralanexConfig.OCREngine = ThOCRLib.TesseractGetNewstEngine() 'pongo el default
                TesseractPath = ckConfig.oDralanexConfig.OCREngine
            End If

            ' Callers append "tesseract.exe" directly, so the path always ends in a separator. If no
            ' engine folder is found the path is empty or Nothing and Last throws.
            If TesseractPath.Last <> Path.DirectorySeparatorChar Then TesseractPath = TesseractPath & Path.DirectorySeparatorChar
        End Get
        Set(Value As String)
            ' A folder that does not exist is ignored without any error, and the previously
            ' configured engine stays in place.
            If Directory.Exists(Value) Then
                If Value.Last <> "\" Then Value = Value & "\"
                If ckConfig.oDralanexConfig Is Nothing Then
                    ThImgOps.ThGdip.DralanexConfigGet(Nothing, "", "", False)
                End If
                ckConfig.oDralanexConfig.OCREngine = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This language is used by the command-line branch of ReadOCR when no language is given; it
    ''' falls back to "eng" while the config's OCRLibrary is empty.
    ''' </summary>
    Public Shared Property TesseractDefaultLibrary() As String
        Get
            If ckConfig.oDralanexConfig Is Nothing Then
                ThImgOps.ThGdip.DralanexConfigGet(Nothing, "", "", False)
            End If

            If ckConfig.oDralanexConfig.OCRLibrary <> "" Then
                TesseractDefaultLibrary = ckConfig.oDralanexConfig.OCRLibrary
            Else
                TesseractDefaultLibrary = "eng"
            End If
        End Get
        Set(Value As String)
            If ckConfig.oDralanexConfig Is Nothing Then
                ThImgOps.ThGdip.DralanexConfigGet(Nothing, "", "", False)
            End If
            ' The value is stored without any check, including an empty string, which makes the
            ' getter return "eng" again.
            ckConfig.oDralanexConfig.OCRLibrary = Value
        End Set
    End Property
    ''' <summary>
    ''' devuelve la versión mas actual de Tesseract
    ''' </summary>
    Public Shared Function TesseractGetNewstEngine() As String
        ' Candidate folders under the application's startup folder are listed newest first, and
        ' the first one that exists wins. For example, if only the 4.00 and 3.05 folders are
        ' present, the path ending in "tesseract-ocr-4.00\Tesseract-OCR\" is returned.
        Try
            Dim TesseractDirs As New List(Of String)

            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-5.50"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-5.33"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-5.31"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-5.30"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-5.20"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-5.10"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-5.01"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-5.00"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-4.00\Tesseract-OCR\"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-3.05-win32-portable\Tesseract-OCR\"))
            TesseractDirs.Add(Path.Combine(Application.StartupPath, "tesseract-ocr-3.02-win32-portable\Tesseract-OCR\"))

            ' The 5.x candidates have no trailing separator; the TesseractPath getter adds one.
            For Each dir As String In TesseractDirs
                If Directory.Exists(dir) Then
                    ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkOCRLib.TesseractGetNewstEngine", 3, 3, "OCRTess version changed to: " & dir)
                    Return dir
                End If
            Next

            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkOCRLib.TesseractGetNewstEngine", 3, 3, "OCRTess no version of Tesseract found in AppDir")
            ' An empty string means no engine was found. After an exception the function ends
            ' without a Return, so it yields Nothing.
            Return ""
        Catch ex As Exception
            ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "CkOCRLib.TesseractGetNewstEngine.Err", 3, 3, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the folder does not exist. Only files are deleted, not subfolders.
    ''' </summary>
    Public Shared Function TesseractPathClearDirectory() As Boolean
        Try
            Dim tempDirectory As String = ckConfig.RootPathGet & "Temp\OCRs\"
            If Directory.Exists(tempDirectory) Then
                Dim filesTemp() As String = Directory.GetFiles(tempDirectory)
                For Each fileTemp As String In filesTemp
                    File.Delete(fileTemp)
                Next fileTemp
            End If
            Return True
        Catch ex As Exception
            ' The first file that cannot be deleted stops the loop, so the files after it remain
            ' and the function returns False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the general UI language to a Tesseract code: "es" gives "spa", "en" gives "eng" and
    ''' anything else gives "spa". Under Option Compare Text, "ES" also matches. A non-empty value
    ''' is only trimmed, and the function returns nothing.
    ''' </summary>
    Public Shared Function GetDefaultLanguage(ByRef sOcrLanguage As String)
        'si el idioma d elas palabras claves esta vacio , le pongo uno por defaut
        If sOcrLanguage = "" Then
            If oDralanexConfig Is Nothing Then
                ThImgOps.ThGdip.DralanexConfigGet(Nothing, "", "", False)
            End If
            Select Case oDralanexConfig.GeneralLanguage
                Case "es"
                    sOcrLanguage = "spa"
                Case "en"
                    sOcrLanguage = "eng"
                Case Else
                    sOcrLanguage = "spa"
            End Select
        Else
            sOcrLanguage = Trim(sOcrLanguage)
        End If
    End Function

    ''' <summary>
    ''' Ejecuta unn ocr sobre una Imagen y pagina determinada
    ''' </summary>
    ''' <param name="oThPage">Pagina en la imagen a leer</param>
    ''' <param name="filePath">Imagen en formato tif a leer</param>
    Public Shared Function ReadOCR(ByRef oThPage As ThDocumentPage,
                                    filePath As String,
                                    ByRef OcrResults As ThOCRResults,
                                    tesseractLanguage As String,
                                    tesseractPageMode As String,
                                    tesseractConfigFiles As String,
                                    Optional cleanUpRules As List(Of String) = Nothing,
                                    Optional cleanUpRulesScripting As String = "",
                                    Optional cleanUpZone As String = "",
                                    Optional ByVal OCROutput As String = "TXT",
                                    Optional ByRef executionTime As Long = 0,
                                    Optional ByRef errMsg As String = "") As Boolean
        Dim ocrExtension As String
        Dim outputfilePath As String
        Dim executeString As String = ""
        ' This is evaluated before the Try, so an exception from the TesseractPath getter reaches
        ' the caller instead of being put into errMsg.
        Dim folderTesseractLang As String = Path.Combine(TesseractPath, "tessdata")

        Try
            If Not File.Exists(filePath) Then
                errMsg = "ReadOCR: File to ocr not found: " & filePath
                Return False
            End If

            If Not File.Exists(TesseractPath & "tesseract.exe") Then
                errMsg = MelnoRo.Localizations.ckLocalizations.ThOCRLibText1 & TesseractPath
                Return False
            End If

            ' The output base is the input path itself, so Tesseract writes for example
            ' "x.tif.txt" next to "x.tif".
            outputfilePath = filePath

            ' Keeps the text before the first hyphen of a label. For "6 - Single block", InStr
            ' returns 3, so Substring(0, 2) gives "6 ", which still converts to 6 in the Select
            ' below. A non-numeric value without a hyphen makes Substring throw, and the Catch
            ' turns that into errMsg.
            If Not IsNumeric(tesseractPageMode) Then tesseractPageMode = tesseractPageMode.Substring(0, InStr(tesseractPageMode, "-", CompareMethod.Text) - 1)

            ' The string is compared numerically. Mode 0 switches to orientation detection, and
            ' mode 11 becomes hOCR output with psm 1. Mode 4 and any other unlisted mode run as
            ' psm 1 with text output.
            Select Case tesseractPageMode
                Case 0
                    OCROutput = "OSD"
                    ocrExtension = ".osd"
                Case 1, 2, 3, 5, 6, 7, 8, 9, 10
                    ocrExtension = ".txt"
                Case 11
                    OCROutput = "HTML"
                    tesseractPageMode = 1
                    ocrExtension = ".hocr"
                Case Else
                    ocrExtension = ".txt"
                    tesseractPageMode = 1
            End Select

            ' Library path. ReadFromPath fills the raw data and layout script fields by reference
            ' and produces hOCR when the output is HTML. Returning here still runs the Finally
            ' block, so clean-up and file deletion happen on this path too.
            If Not ConfigGeneralSettingsExists("|TesseractUseCmd|") Then

                OcrResults = New ThOCRResults()
                If ckOCR.ReadFromPath(folderTesseractLang, tesseractLanguage, filePath, tesseractPageMode, CInt(TimeOutSec), IIf(OCROutput = "HTML", True, False), "", False, OcrResults.OCRResultRawData, OcrResults.OCRLayoutScript, errMsg) Then
                    Return True
                End If

                ThGdip.DralanexTrackLog("DRALANEX", "ThOCRLib.TesseractDll", 1, 1, errMsg)
                ' Clearing the results makes the Finally block skip clean-up after a failed
                ' library call.
                OcrResults = Nothing
                Return False

            End If

                '*******************************
                'Llamada via Consola del OCR
                '*******************************

            tesseractConfigFiles = Replace(tesseractConfigFiles, "|", " ")

            'si el idioma de las palabras claves esta vacio , le pongo uno por defaut
            If tesseractLanguage = "" Then
                ' This branch takes the configured OCR library, unlike ReadOcrToPdfTextLayer,
                ' which derives the language from the general UI language.
                tesseractLanguage = TesseractDefaultLibrary
            End If

            ' Removes a result left by an earlier run, so the existence check after execution can
            ' only see this run's output.
            If File.Exists(outputfilePath & ocrExtension) Then
                File.Delete(outputfilePath & ocrExtension)
            End If

            executeString = ""
            If ocrExtension = ".hocr" Then

                ' The trailing "hocr" config name makes Tesseract write the .hocr file, placed
                ' after any user config files.
                executeString = """" & filePath & """" & " """ & outputfilePath & """" & " --tessdata-dir " & """" & folderTesseractLang & """" _
                & " -l " & tesseractLanguage & " --psm " & tesseractPageMode & " " & tesseractConfigFiles & " hocr"
            ElseIf ocrExtension = ".osd" Then
                ' Orientation detection passes neither a language nor config files.
                executeString = """" & filePath & """" & " """ & outputfilePath & """" & " --tessdata-dir " & """" & folderTesseractLang & """" _
                & " --psm " & tesseractPageMode
            Else
                executeString = """" & filePath & """" & " """ & outputfilePath & """" & " --tessdata-dir " & """" & folderTesseractLang & """" _
                & " -l " & tesseractLanguage & " --psm " & tesseractPageMode & " " & tesseractConfigFiles
            End If

            ' The wait is on filePath plus the extension, which is the same file as outputfilePath
            ' plus the extension because both paths are equal.
            If ShellSafeExecute(1, TesseractPath & "tesseract.exe", executeString, TimeOutSec, Nothing, errMsg) AndAlso
                TimeOutFileCheckAvailability(filePath & ocrExtension, True, 0, 0, "", TimeOutSec, "ckOcrCmd.ReadOcr", errMsg) Then

                If File.Exists(outputfilePath & ocrExtension) Then
                    OcrResults = New ThOCRResults()
                    OcrResults.OCRResultRawData = File.ReadAllText(outputfilePath & ocrExtension)
                    Return True
                Else
                    ' This case does not return here. Control leaves the Try, and the function
                    ' ends with its default value False after the Finally block runs.
                    errMsg = "Read OCR: result file not found: " & outputfilePath & ocrExtension & " ExecutedCommand: " & executeString
                    ThGdip.DralanexTrackLog("DRALANEX", "ThOCRLib.ReadOCR", 3, 3, errMsg)
                End If

            Else
                Return False
            End If

            '*************************************
            'End    Llamada via Consola del OCR
            '************************************* 
        Catch ex As Exception
            ' The command line is included in the message so a failed launch can be reproduced. A
            ' second logging attempt is made if the first one throws. The function returns False
            ' by default.
            errMsg = "Read OCR: " & ex.Message & " ExecutedCommand: " & executeString
            Try
                ThGdip.DralanexTrackLog("DRALANEX", "ThOCRLib.ReadOCR", 3, 3, errMsg)
            Catch ex2 As Exception
                ThGdip.DralanexTrackLog("DRALANEX", "ThOCRLib.ReadOCR", 3, 3, errMsg)
            End Try
        Finally

            ' Runs on every exit where results exist, including the successful Return inside the
            ' Try.
            If Not OcrResults Is Nothing Then
                ' For hOCR, the raw markup is passed as its own argument instead of being copied
                ' into the cleaned field first.
                If OCROutput = "HTML" Then
                    StringCleanUp(OcrResults.OCRResultCleanedData, OcrResults.OCRResultRawData, cleanUpZone, cleanUpRules, cleanUpRulesScripting, oThPage, errMsg)
                Else
                    ' Guarantees StringCleanUp a rules list; the cleaned field starts as a copy of
                    ' the raw text, so the raw OCR text stays as the engine produced it.
                    If cleanUpRules Is Nothing Then cleanUpRules = New List(Of String)
                    OcrResults.OCRResultCleanedData = OcrResults.OCRResultRawData 'las reglas de clean UP no se lo quitamos al OCR
                    StringCleanUp(OcrResults.OCRResultCleanedData, "", cleanUpZone, cleanUpRules, cleanUpRulesScripting, oThPage, errMsg)
                End If
            End If

            ' outputfilePath is the input image, so every call consumes the file it was given.
            ' ReadZoneOcrFromFile relies on this by passing a throwaway copy.
            If File.Exists(outputfilePath) Then
                File.Delete(outputfilePath)
            End If

            ' Removes the result file once its text has been read into OcrResults.
            If File.Exists(outputfilePath & ocrExtension) Then
                File.Delete(outputfilePath & ocrExtension)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Ejecuta unn ocr sobre una Imagen y pagina determinada
    ''' </summary>
    Public Shared Function ReadOcrToPdfTextLayer(ByVal fileInput As String, ByRef fileOutputPDF As String, tesseractLanguage As String, tesseractPageMode As String, tesseractConfigFiles As String,
                                                 ByVal iTimeOutSec As Integer, invisibleText As Boolean,
                                               Optional cleanUpRules As List(Of String) = Nothing, Optional ByVal cleanUpRulesScripting As String = "",
                                               Optional ByRef executionTime As Long = 0,
                                               Optional ByRef errMsg As String = "") As Boolean

        Try
            ' A timeout of 0 means the shared TimeOutSec is used.
            If iTimeOutSec = 0 Then iTimeOutSec = TimeOutSec

            If Not File.Exists(fileInput) Then
                errMsg = "ReadOCRToPDFTextLayer: " & fileInput & " don't exits"
                Return False
            End If

            If Not File.Exists(TesseractPath & "tesseract.exe") Then
                errMsg = MelnoRo.Localizations.ckLocalizations.ThOCRLibText1 & TesseractPath
                Return False
            End If


            ' fileOutputPDF is a base path without an extension. For "C:\a\scan.tif" it becomes
            ' "C:\a\scan", and on success the caller gets back "C:\a\scan.pdf".
            If fileOutputPDF = "" Then
                fileOutputPDF = Path.GetDirectoryName(fileInput) & "\" & Path.GetFileNameWithoutExtension(fileInput)
            End If

            If File.Exists(fileOutputPDF & ".pdf") Then
                File.Delete(fileOutputPDF & ".pdf")
            End If

            ' Same label-stripping as ReadOCR, but an empty mode skips the Substring.
            If Not IsNumeric(tesseractPageMode) AndAlso tesseractPageMode <> "" Then tesseractPageMode = tesseractPageMode.Substring(0, InStr(tesseractPageMode, "-", CompareMethod.Text) - 1)

            ' Only modes 1-3 and 5-10 are kept. Modes 0, 4, 11 and any others run as psm 1,
            ' because this call always needs text layout for the PDF.
            Select Case tesseractPageMode
                Case 1, 2, 3, 5, 6, 7, 8, 9, 10
                Case Else
                    tesseractPageMode = 1
            End Select


            '**************************************
            'Llamada via Consola del OCR
            '**************************************
            tesseractConfigFiles = Replace(tesseractConfigFiles, "|", " ")

            'si el idioma de las palabras claves esta vacio , le pongo uno por defaut
            If tesseractLanguage = "" Then
                ' Here the default comes from the general UI language through GetDefaultLanguage,
                ' not from the configured OCR library.
                GetDefaultLanguage(tesseractLanguage)
            End If

            If Not ConfigGeneralSettingsExists("|TesseractUseCmd|") Then
                Dim ocrResults As New ThOCRResults
                ' The library call gets the PDF output base and the invisible-text flag, and
                ' always asks for hOCR.
                If ckOCR.ReadFromPath(Path.Combine(TesseractPath, "tessdata"), tesseractLanguage, fileInput, tesseractPageMode, iTimeOutSec, True, fileOutputPDF, invisibleText, ocrResults.OCRResultRawData, ocrResults.OCRLayoutScript, errMsg) Then

                    ' Naming rule for the hOCR file: strip the 11-character "_OCRLAYERED" suffix
                    ' and append "_hOCR_<lang>_11.hocr". For "C:\a\doc_OCRLAYERED" with "spa" this
                    ' gives "C:\a\doc_hOCR_spa_11.hocr". String.EndsWith is case-sensitive; Option
                    ' Compare Text does not affect it.
                    If fileOutputPDF.EndsWith("_OCRLAYERED") Then
                        Dim fileHocr As String = Path.GetFileName(fileOutputPDF).Substring(0, Len(Path.GetFileName(fileOutputPDF)) - 11) & "_hOCR_" & tesseractLanguage & "_11.hocr"
                        If File.Exists(Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr) Then
                            File.Delete(Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr)
                        End If
                        fileHocr = Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr
                    ElseIf fileOutputPDF.EndsWith("_OCRINVISIBLE") Then
                        ' Strips the 13-character "_OCRINVISIBLE" suffix and writes the raw hOCR
                        ' returned by the library under the derived name.
                        Dim fileHocr As String = Path.GetFileName(fileOutputPDF).Substring(0, Len(Path.GetFileName(fileOutputPDF)) - 13) & "_hOCR_" & tesseractLanguage & "_11.hocr"
                        If File.Exists(Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr) Then
                            File.Delete(Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr)
                        End If
                        fileHocr = Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr
                        File.WriteAllText(fileHocr, ocrResults.OCRResultRawData)
                    End If

                    ' The extension is appended only on success, so the caller receives the full
                    ' PDF path.
                    fileOutputPDF = fileOutputPDF & ".pdf"
                    Return True
                End If

                ' Logs the library error. The Finally block then removes any partially written
                ' PDF.
                ThGdip.DralanexTrackLog("DRALANEX", "ReadOcrToPdfTextLayer.TesseractDll", 1, 1, errMsg)
                Return False
            End If

            Dim folderTesseractLang As String = Path.Combine(TesseractPath, "tessdata")
            Dim executeString As String
            ' Asks Tesseract for both the PDF and HOCR outputs in one run; textonly_pdf=1 is added
            ' when the text layer must be invisible.
            executeString = """" & fileInput & """" & " """ & fileOutputPDF & """" & " --tessdata-dir " & """" & folderTesseractLang & """" _
                & " -l " & tesseractLanguage & " --psm " & tesseractPageMode & IIf(invisibleText, " -c textonly_pdf=1", "") & " " & tesseractConfigFiles & " PDF HOCR"

            ' Success requires both a clean process run and the PDF becoming available within the
            ' timeout.
            If ShellSafeExecute(1, TesseractPath & "tesseract.exe", executeString, TimeOutSec, Nothing, errMsg) AndAlso
                TimeOutFileCheckAvailability(fileOutputPDF & ".pdf", True, 0, 0, "", TimeOutSec, "ckOcrCmd.ReadOcr", errMsg) Then

                'cambiamos el nombre del hOCR
                If File.Exists(fileOutputPDF & ".hOCR") Then
                    If fileOutputPDF.EndsWith("_OCRLAYERED") Then
                        Dim fileHocr As String = Path.GetFileName(fileOutputPDF).Substring(0, Len(Path.GetFileName(fileOutputPDF)) - 11) & "_hOCR_" & tesseractLanguage & "_11.hocr"
                        If File.Exists(Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr) Then
                            File.Delete(Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr)
                        End If
                        ' FileSystem.RenameFile takes a bare new name, so fileHocr is kept without
                        ' a directory and the file stays beside the PDF.
                        Microsoft.VisualBasic.FileIO.FileSystem.RenameFile(fileOutputPDF & ".hOCR", fileHocr)

                    ElseIf fileOutputPDF.EndsWith("_OCRINVISIBLE") Then
                        Dim fileHocr As String = Path.GetFileName(fileOutputPDF).Substring(0, Len(Path.GetFileName(fileOutputPDF)) - 13) & "_hOCR_" & tesseractLanguage & "_11.hocr"
                        If File.Exists(Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr) Then
                            File.Delete(Path.GetDirectoryName(fileOutputPDF) & "\" & fileHocr)
                        End If
                        Microsoft.VisualBasic.FileIO.FileSystem.RenameFile(fileOutputPDF & ".hOCR", fileHocr)
                    End If
                End If
                fileOutputPDF = fileOutputPDF & ".pdf"
                Return True
            End If

            ' Reached when the process failed or the PDF did not appear in time.
            Return False

            '*************************************
            'End    Llamada via Consola del OCR
            '************************************* 
        Catch ex As Exception
            errMsg = "Read OCR: " & ex.Message
            Return False
        Finally
            Try
                ' The function-name variable is still False on every path that did not return
                ' True, so only failed runs remove the PDF.
                If Not ReadOcrToPdfTextLayer AndAlso File.Exists(fileOutputPDF & ".pdf") Then File.Delete(fileOutputPDF & ".pdf")
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs OCR on a copy of the page image, so the caller's file survives the deletion that
    ''' ReadOCR performs. The zone string is passed to ReadOCR as the clean-up zone.
    ''' </summary>
    Public Shared Function ReadZoneOcrFromFile(ByRef ckDocumentPage As ThDocumentPage,
                                               filePath As String,
                                               ocrZone As String,
                                               ocrZoneImageFilterList As List(Of String),
                                               ByRef ocrResult As ThOCRResults,
                                               tesseractLanguage As String,
                                               tesseractPageMode As String,
                                               tesseractConfigFiles As String,
                                               Optional cleanUpRules As List(Of String) = Nothing,
                                               Optional cleanUpRulesScripting As String = "",
                                               Optional ByVal ocrOutput As String = "",
                                               Optional ByRef executionTime As Long = 0,
                                               Optional ByRef errMsg As String = "") As Boolean

        'toma la pagina del ckDocumentPage y ejecuta el ocr seegun las especificaiones del ocrZone

        Dim nameOCRFile As String = RootPathGet & "Temp" & Path.DirectorySeparatorChar & "OCRs" & Path.DirectorySeparatorChar & Guid.NewGuid.ToString

        ' Creates the temp OCR folder on first use, before the copy needs it.
        If Not Directory.Exists(RootPathGet & "Temp\OCRs\") Then
            Directory.CreateDirectory(RootPathGet & "Temp\OCRs\")
        End If

        ' File.Copy refuses to overwrite, so a leftover file with the same name would make the
        ' copy throw.
        If File.Exists(nameOCRFile & ".tif") Then File.Delete(nameOCRFile & ".tif")
        ' An empty zone is replaced with a fixed default zone string before it is passed on.
        If ocrZone = "" Then
            ocrZone = "Per,1,1,10000,10000"
        End If

        'aqui esperamos que el doc esta en el path de TempView
        File.Copy(filePath, nameOCRFile & ".tif")
        ' This is outside any Try, so a failed copy throws to the caller. The empty ocrOutput
        ' default sends ReadOCR into its plain-text clean-up branch unless the page mode is 11.
        Return (ReadOCR(ckDocumentPage, nameOCRFile & ".tif", ocrResult, tesseractLanguage, tesseractPageMode, tesseractConfigFiles, cleanUpRules, cleanUpRulesScripting, ocrZone, ocrOutput, executionTime, errMsg))

    End Function

End Class
