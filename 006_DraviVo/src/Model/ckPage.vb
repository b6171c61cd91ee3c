Option Strict Off
Imports System.Xml.Serialization
Imports DraviVo

Namespace Global.talvaTia
    ''' <summary>
    ''' Base of DraviVo.ThDocumentPage (as talvaTia.ckBatch and ckDoc are of ThBatch and ThDocument): the page's
    ''' stored data (files, order, image facts, recognition result, fingerprints, field values) and its parent document.
    ''' Serialised with the batch in BatchDefinition.xml.
    ''' </summary>
    <Serializable()>
    Public Class ckPage
        ''' <summary>
        ''' Not public, so XML serialisation skips it. After BatchDefinition.xml is read back it
        ''' stays Nothing until DocumentParentSet is called, and ThDocumentPage.OriginalFileGet then
        ''' falls back to PagePath.
        ''' </summary>
        Private oDocumentParent As ThDocument

        Public PageOrder As Integer
        Public PageInitialOrder As Integer
        Public PagePhysicalID As String = ""
        Public PagePath As String = ""
        Public PagePDFPath As String = ""
        Public PagePathDualPage As String = ""
        Public PageWidth As Integer
        Public PageHeight As Integer
        Public PageSize As Integer
        Public PageCompression As String = ""
        Public PageType As String = ""
        Public PageRawFormat As String = ""
        Public PageResolutionX As String = ""
        Public PageResolutionY As String = ""
        Public PageBackColor As String = ""
        Public PageHidden As Boolean
        Public PostRotation As Integer
        Public NeedReview As Boolean
        Public DualStreamPageAutoSwitch As Boolean
        Public PageRecognizedConfig As String = ""
        Public PageRecognizedTemplate As String = ""
        Public PageRecognizedAnalized As Boolean
        Public PageRecognizedTimeConsumed As Double
        Public PageFingerPrint As String = ""
        Public PageFingerPrintColorDist As String = ""
        Public iMedianValue As Decimal
        Public iMedianValue1Q As Decimal
        Public iMedianValue2Q As Decimal
        ''' <summary>
        ''' Created with the page, so a new page starts with an empty list rather than Nothing; the
        ''' serialiser adds the stored field values to it when a batch is loaded.
        ''' </summary>
        Public Fields As New List(Of ThFieldValue)
        ''' <summary>
        ''' The XmlIgnore members are runtime state only and are not written to BatchDefinition.xml.
        ''' After a reload the object members are Nothing, and the initialised list, flag and
        ''' message are back at their defaults.
        ''' </summary>
        <XmlIgnore()> Public oPageFingerPrint As Object
        <XmlIgnore()> Public oPageFingerPrintColorDist As Object
        <XmlIgnore()> Public oImageZones As List(Of ImageZone)
        <XmlIgnore()> Public ListOfORCResults As New List(Of ThOCRResults)
        <XmlIgnore()> Public RecoHalt As Boolean
        <XmlIgnore()> Public RecoHaltMsg As String = ""

        Public Sub DocumentParentSet(oDocument As ThDocument)
            oDocumentParent = oDocument
        End Sub
        Public Function DocumentParentGet() As ThDocument
            Return oDocumentParent
        End Function

        ''' <summary>The path without its extension ("C:\b\00001_ORIGINAL.TIF" gives "C:\b\00001_ORIGINAL").</summary>
        Public Function PathGetRoot(filePath As String) As String
            ' Nothing and empty both give "", so callers such as ExtractionsGet can append to the
            ' result without a null check.
            If String.IsNullOrEmpty(filePath) Then Return ""
            ' Both separators count, so forward-slash paths work too.
            Dim iSep As Integer = Math.Max(filePath.LastIndexOf("\"c), filePath.LastIndexOf("/"c))
            Dim iDot As Integer = filePath.LastIndexOf("."c)
            ' The dot counts only when it comes after the last separator. For "C:\b.x\00001", iSep
            ' is 6 and iDot is 4, so the whole path comes back unchanged rather than being cut to
            ' "C:\b".
            If iDot > iSep Then Return filePath.Substring(0, iDot)
            Return filePath
        End Function

        Public Function TrackLog(app As String, sModule As String, logLevel As Integer, logState As Integer, description As String) As Boolean
            ' Passes the arguments straight to the shared logger and returns its result.
            Return Functions.ckConfig.TrackLog(app, sModule, logLevel, logState, description)
        End Function

        Public Function ckMessageBox(message As String, Optional buttons As MessageBoxButtons = MessageBoxButtons.OK,
                                     Optional title As String = "Dralanex Software", Optional iType As Integer = 0) As DialogResult
            ' Has no owner window and gives "ckPage" as the source name.
            Return Functions.ckConfig.UiShowMsg(Nothing, "ckPage", message, buttons, title, iType)
        End Function
    End Class
End Namespace
