Option Strict Off
Imports System.IO

''' <summary>
''' Face detection on a page image. It is handed on to the image-recognition service (ckAWS.RekognitionDetectFaces,
''' with the configuration's AmazonDefaultSecFile), which here is the stand-in of this machine.
''' </summary>
Public Class ThImageRecognition
    ''' <summary>faces gets the boxes of the faces found, in pixels of the image. False when none is found or on error.</summary>
    Public Shared Function RecognitionDetectFaces(oImage As Image, detectionType As String, ByRef faces As Rectangle(), ByRef errMsg As String) As Boolean
        faces = New Rectangle() {}
        If oImage Is Nothing Then Return False
        Dim sBase As String = Path.Combine(Path.GetTempPath(), "ckfaces_" & Guid.NewGuid().ToString("N"))
        Try
            oImage.Save(sBase & ".png", Imaging.ImageFormat.Png)
            Dim sSecFile As String = If(Functions.ckConfig.oDralanexConfig Is Nothing, "", Functions.ckConfig.oDralanexConfig.AmazonDefaultSecFile)
            Dim oResp = Functions.ckAWS.RekognitionDetectFaces(sBase & ".png", True, sBase & ".xml", sSecFile).GetAwaiter().GetResult()
            If oResp Is Nothing OrElse Not oResp.Success Then
                errMsg = If(oResp Is Nothing, "RecognitionDetectFaces: no response", oResp.Error)
                Return False
            End If
            Dim oPage As New CkRecoPage
            If Not File.Exists(sBase & ".xml") OrElse Not oPage.LoadFromTextPer(File.ReadAllText(sBase & ".xml"), oImage.Width, oImage.Height, errMsg) Then Return False
            faces = oPage.PageLines.Select(Function(l) New Rectangle(CInt(l.Left * oImage.Width / 10000), CInt(l.Top * oImage.Height / 10000),
                                                                     CInt(l.Width * oImage.Width / 10000), CInt(l.Height * oImage.Height / 10000))).ToArray()
            Return faces.Length > 0
        Catch ex As Exception
            errMsg = "RecognitionDetectFaces: " & ex.Message
            Return False
        Finally
            For Each ext In {".png", ".xml"}
                Try
                    If File.Exists(sBase & ext) Then File.Delete(sBase & ext)
                Catch
                End Try
            Next
        End Try
    End Function
End Class

''' <summary>Pattern search used by template recognition ("Face": the page holds at least one face).</summary>
Public Class ThOpenCV
    Public Shared Function ImageSearchPatterns(oImage As Bitmap, pattern As String, ByRef found As Rectangle(), ByRef errMsg As String) As Boolean
        Select Case pattern
            Case "Face", "Faces"
                Return ThImageRecognition.RecognitionDetectFaces(oImage, "Faces", found, errMsg)
            Case Else
                errMsg = "ImageSearchPatterns: unknown pattern " & pattern
                Return False
        End Select
    End Function
End Class
