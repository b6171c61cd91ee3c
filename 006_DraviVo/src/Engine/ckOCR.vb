Option Strict Off
Imports System.IO

''' <summary>
''' Tesseract OCR engine used by ThOCRLib. It hands the work on to the tesseract command-line program
''' (on PATH, or in the folder named by the DRALANEX_TESSERACT environment variable).
''' </summary>
Public Class ckOCR

    Public Enum ThProcessMsgType
        ERRORS = 1
        WARNING = 3
        INFORMATION = 5
    End Enum

    Public Enum ThLogLevel
        ERRORS = 1
        NORMAL = 3
        DETAIL = 5
    End Enum

    ''' <summary>
    ''' Reads the text of an image. hocr: raw data is the hOCR document, else plain text.
    ''' outputPdf (a path without ".pdf"): also writes &lt;outputPdf&gt;.pdf with a text layer (text only when invisibleText).
    ''' </summary>
    Public Shared Function ReadFromPath(tessdataPath As String, language As String, filePath As String, pageMode As String,
                                        timeOutSec As Integer, hocr As Boolean, outputPdf As String, invisibleText As Boolean,
                                        ByRef rawData As String, ByRef layoutScript As String, ByRef errMsg As String) As Boolean
        ' Declared outside Try so Finally can remove the temporary outputs even after an
        ' exception.
        Dim outBase As String = ""
        Try
            If Not File.Exists(filePath) Then
                errMsg = "ckOCR.ReadFromPath: file not found: " & filePath
                Return False
            End If
            ' The paths go to another program: on Mono/Linux the program's "\" separators are turned into "/".
            If Path.DirectorySeparatorChar = "/"c Then
                filePath = filePath.Replace("\", "/") : tessdataPath = tessdataPath.Replace("\", "/") : outputPdf = outputPdf.Replace("\", "/")
            End If
            If language = "" Then language = "eng"
            ' Page segmentation mode 3 is tesseract's fully automatic mode, used when none or a
            ' non-number is given.
            If pageMode = "" OrElse Not IsNumeric(pageMode) Then pageMode = "3"
            If timeOutSec <= 0 Then timeOutSec = 60
            ' tesseract adds each output's extension itself, so outBase has none: a base of p1
            ' yields p1.pdf and p1.hocr.
            outBase = If(outputPdf <> "", outputPdf, Path.Combine(Path.GetTempPath(), "ckocr_" & Guid.NewGuid().ToString("N")))
            Dim args As String = """" & filePath & """ """ & outBase & """"
            ' Trailing separators are trimmed so the quoted path does not end in a backslash that
            ' would escape the closing quote.
            If tessdataPath <> "" AndAlso Directory.Exists(tessdataPath) Then args &= " --tessdata-dir """ & tessdataPath.TrimEnd("\"c, "/"c) & """"
            args &= " -l " & language & " --psm " & pageMode
            If outputPdf <> "" Then
                If invisibleText Then args &= " -c textonly_pdf=1"
                ' With a PDF both outputs are requested: the PDF stays for the caller and the hOCR
                ' fills rawData.
                args &= " pdf hocr"
            ElseIf hocr Then
                args &= " hocr"
            End If

            Dim exe As String = "tesseract"
            Dim folder As String = Environment.GetEnvironmentVariable("DRALANEX_TESSERACT")
            If folder <> "" Then exe = Path.Combine(folder, exe)
            Dim psi As New ProcessStartInfo(exe, args) With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True, .RedirectStandardOutput = True}
            Using p As Process = Process.Start(psi)
                ' Both streams are drained asynchronously so tesseract cannot block on a full pipe
                ' while it is waited on.
                Dim stdErr = p.StandardError.ReadToEndAsync()
                p.StandardOutput.ReadToEndAsync()
                ' timeOutSec is in seconds, so the default 60 waits up to 60000 ms before the
                ' process is killed.
                If Not p.WaitForExit(timeOutSec * 1000) Then
                    Try : p.Kill() : Catch : End Try
                    errMsg = "ckOCR.ReadFromPath: time-out after " & timeOutSec & " s"
                    Return False
                End If
                If p.ExitCode <> 0 Then
                    errMsg = "ckOCR.ReadFromPath: tesseract exit " & p.ExitCode & ": " & stdErr.Result
                    Return False
                End If
            End Using

            ' Plain text goes to .txt; hOCR, requested directly or along with the PDF, goes to
            ' .hocr.
            Dim resultFile As String = outBase & If(hocr OrElse outputPdf <> "", ".hocr", ".txt")
            If Not File.Exists(resultFile) Then
                errMsg = "ckOCR.ReadFromPath: result not found: " & resultFile
                Return False
            End If
            rawData = File.ReadAllText(resultFile)
            ' layoutScript carries the hOCR only and stays empty for plain text.
            layoutScript = If(hocr OrElse outputPdf <> "", rawData, "")
            ' Only the hOCR is removed; the PDF is left for the caller.
            If outputPdf <> "" Then File.Delete(resultFile)
            Return True
        Catch ex As Exception
            errMsg = "ckOCR.ReadFromPath: " & ex.Message
            Return False
        Finally
            ' Temporary outputs are removed only when no PDF was requested, because with outputPdf
            ' the files carry the caller's name.
            If outputPdf = "" AndAlso outBase <> "" Then
                For Each ext In {".txt", ".hocr"}
                    Try
                        If File.Exists(outBase & ext) Then File.Delete(outBase & ext)
                    Catch
                    End Try
                Next
            End If
        End Try
    End Function
End Class
