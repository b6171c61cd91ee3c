' Provides one public hook function for each desktop, batch, document-viewer and service event.
' The host passes its batch, document, page, field and viewer objects in, mostly by reference.
' Every hook here returns True without reading or changing its arguments or the public fields
' below, so each event goes ahead unchanged. The halt fields are shared public state that no code
' in this class sets or reads.
Option Explicit On
Imports DraviVo
Namespace DralanexScripting
Public Class DralanexScript

    ''Use the next properties to stop the script operation

    Public bHalt As Boolean
    ''Use the following message to execute another script before Captika execute the function
    Public sHaltMsg As String


    ''Use the next properties to store information for the next script execution
    Public lHaltOnDoc As Long
    ''' <summary>
    ''' Long is 64-bit in VB.NET. Like lHaltOnDoc, this field holds 0 until something assigns it.
    ''' </summary>
    Public lHaltOnPage As Long
    ''' <summary>
    ''' Holds Nothing until assigned, so code that reads it should not expect an empty string.
    ''' </summary>
    Public sHaltOnField As String


#Region "Desktop"

    ''' <summary>
    ''' The ByRef Object parameter lets a hook replace the caller's reference, not just change the
    ''' object it points to. No hook here does so.
    ''' </summary>
    Public Function Desktop_ScanningStart(ByRef ObdeRo As Object) As Object
        Return True
    End Function

    Public Function Desktop_PublishRequested(ByRef ObdeRo As Object, ByRef oDralanexBatch As ThBatch) As Object
        Return True
    End Function

    Public Function Desktop_CaptureFilesystem(ByRef ObdeRo As Object) As Object
        Return True
    End Function

    Public Function Desktop_WorksetConfigurationGet(ByRef ObdeRo As Object) As Object
        Return True
    End Function

    ''' <summary>
    ''' Criteria is a ByRef String, so assigning to it inside the hook would change the caller's
    ''' variable.
    ''' </summary>
    Public Function Desktop_WorksetThubanWFClicke(ByRef ObdeRo As Object, ByRef Criteria As String) As Object
        Return True
    End Function

#End Region
#Region "Batch"

    ''' <summary>
    ''' The web service result arrives as a String, not a parsed document. This hook returns True
    ''' without examining it.
    ''' </summary>
    Public Function WebServiceValidation(ByRef oDralanexDocument As ThDocument, ByRef oXMLDOCWebServiceResult As String) As Object
        Return True
    End Function

    Public Function Batch_BatchCreate(ByRef oDralanexBatch As ThBatch) As Object
        Return True
    End Function

    ''' <summary>
    ''' A Function with no access modifier is Public in a VB class, so this hook and the batch hooks
    ''' after it are as reachable as the desktop hooks.
    ''' </summary>
    Function Batch_PageAdd(ByRef oDralanexBatch As ThBatch, ByRef oDralanexDocumentPage As ThDocumentPage) As Object


        Return True
    End Function


    Function Batch_PageAdded(ByRef oDralanexBatch As ThBatch, ByRef oDralanexDocumentPage As ThDocumentPage) As Object
        Return True
    End Function


    Function Batch_DocumentAdded(ByRef oDralanexDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_DocumentFileAdded(ByRef oDralanexDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_DocumentThubanAdded(ByRef oDralanexDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_DocumentValidate(ByRef oDralanexDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_DocumentValidated(ByRef oDralanexDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_PageValidate(ByRef oDralanexDocumentPage As ThDocumentPage) As Object
        Return True
    End Function

    Function Batch_PageValidated(ByRef oDralanexDocumentPage As ThDocumentPage) As Object
        Return True
    End Function

    Function Batch_DocumentsRecognized(ByRef oDralanexBatch As ThBatch) As Object
        Return True
    End Function

    Function Batch_DocumentsSeparate(ByRef oDralanexBatch As ThBatch) As Object
        Return True
    End Function

    Function Batch_DocumentsSeparated(ByRef oDralanexBatch As ThBatch) As Object
        Return True
    End Function

    Function Batch_Release(ByRef oDralanexBatch As ThBatch) As Object
        Return True
    End Function

    ''' <summary>
    ''' The release instructions type is written with the MelnoRo qualifier rather than resolved
    ''' through the DraviVo import alone.
    ''' </summary>
    Function Batch_DocumentPublish(ByRef oDralanexBatch As ThBatch, ByRef oDralanexDocument As ThDocument, ByRef oDralanexReleaseInstructions As MelnoRo.ThBatchReleaseInstructions) As Object
        Return True
    End Function

    Function Batch_Released(ByRef oDralanexBatch As ThBatch) As Object
        Return True
    End Function

#End Region
#Region "Document Viewer"

    Public Function DocViewer_PageLoad(ByRef oDralanexDocumentPage As ThDocumentPage) As Object
        Return True
    End Function

    Public Function DocViewer_PageLoaded(ByRef oDralanexDocumentPage As ThDocumentPage, ByRef oDralanexDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function


    Public Function DocViewer_DocumentLoad(ByRef oDralanexDocument As ThDocument) As Object
        Return True
    End Function

    Public Function DocViewer_DocumentLoaded(ByRef oDralanexDocument As ThDocument, ByRef oDralanexDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function

    Public Function DocViewer_DocumentClose(ByRef oDralanexDocument As ThDocument, ByRef oDralanexDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function

    ''' <summary>
    ''' Unlike the other viewer hooks, this one gets only an order value, passed ByVal as Object.
    ''' Nothing the hook assigns to it reaches the caller.
    ''' </summary>
    Public Function DocViewer_DocumentClosed(ByVal iDralanexDocumentOrder As Object) As Object
        Return True
    End Function

    ''' <summary>
    ''' All four field hooks share this signature: viewer, field and an untyped visual field object.
    ''' Each currently returns True whatever the focus or key state.
    ''' </summary>
    Public Function DocViewer_FieldGotFocus(ByRef oDralanexDocumentViewer As ThDocumentViewer, ByRef oDralanexField As ThField, ByRef oVisualFieldObj As Object) As Object
        Return True
    End Function

    Public Function DocViewer_FieldLostFocus(ByRef oDralanexDocumentViewer As ThDocumentViewer, ByRef oDralanexField As ThField, ByRef oVisualFieldObj As Object) As Object
        Return True
    End Function

    Public Function DocViewer_FieldKeyUp(ByRef oDralanexDocumentViewer As ThDocumentViewer, ByRef oDralanexField As ThField, ByRef oVisualFieldObj As Object) As Object
        Return True
    End Function

    Public Function DocViewer_FieldValueChanged(ByRef oDralanexDocumentViewer As ThDocumentViewer, ByRef oDralanexField As ThField, ByRef oVisualFieldObj As Object) As Object
        Return True
    End Function

    ''' <summary>
    ''' All three custom button hooks take the same document and viewer pair and return True.
    ''' </summary>
    Public Function DocViewer_CustomButton1(ByRef oDralanexDocument As ThDocument, ByRef oDralanexDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function

    Public Function DocViewer_CustomButton2(ByRef oDralanexDocument As ThDocument, ByRef oDralanexDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function
    Public Function DocViewer_CustomButton3(ByRef oDralanexDocument As ThDocument, ByRef oDralanexDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function

#End Region
#Region "Services"


    ''' <summary>
    ''' This is the only hook with no parameters, so it can act only through the class's own fields.
    ''' </summary>
    Function SrvWorksetProcess_BeforeCapture() As Object
        Return True
    End Function

#End Region



    ''' <summary>
    ''' Returns Boolean rather than Object and takes the document ByVal. sErrMsg is ByRef but is
    ''' never assigned, so the caller's message keeps whatever value it had before the call.
    ''' </summary>
    Public Function PreclassifyDoc(ByVal ckDocument As DraviVo.ThDocument, ByVal sInstructions As String, ByRef sErrMsg As String) As Boolean
        Return True

    End Function
End Class
End Namespace
