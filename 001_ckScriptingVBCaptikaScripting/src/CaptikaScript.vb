Option Explicit On
Imports DraviVo
''' <summary>
''' Each hook here returns True boxed as Object, which the host reads as success; no hook sets
''' bHalt, so every event passes through unchanged.
''' </summary>
Public Class CaptikaScript

    ''Use the next properties to stop the script operation

    Public bHalt As Boolean
    ''Use the following message to execute another script before Captika execute the function
    Public sHaltMsg As String


    ''Use the next properties to store information for the next script execution
    Public lHaltOnDoc As Long
    ''' <summary>
    ''' No hook in this class resets these fields, so a value set in one call stays on this instance
    ''' until a later call overwrites it.
    ''' </summary>
    Public lHaltOnPage As Long
    Public sHaltOnField As String


#Region "Desktop"

    Public Function Desktop_ScanningStart(ByRef ObdeRo As Object) As Object
        Return True
    End Function

    Public Function Desktop_PublishRequested(ByRef ObdeRo As Object, ByRef oCaptikaBatch As ThBatch) As Object
        Return True
    End Function

    Public Function Desktop_CaptureFilesystem(ByRef ObdeRo As Object) As Object
        Return True
    End Function

    Public Function Desktop_WorksetConfigurationGet(ByRef ObdeRo As Object) As Object
        Return True
    End Function

    Public Function Desktop_WorksetThubanWFClicke(ByRef ObdeRo As Object, ByRef Criteria As String) As Object
        Return True
    End Function

#End Region
#Region "Batch"

    ''' <summary>
    ''' The service result arrives as a String passed ByRef, so assigning to it replaces the
    ''' caller's value.
    ''' </summary>
    Public Function WebServiceValidation(ByRef oCaptikaDocument As ThDocument, ByRef oXMLDOCWebServiceResult As String) As Object
        Return True
    End Function

    Public Function Batch_BatchCreate(ByRef oCaptikaBatch As ThBatch) As Object
        Return True
    End Function

    ''' <summary>
    ''' Hooks without an access modifier are still Public, since that is the default for methods in
    ''' a Visual Basic class.
    ''' </summary>
    Function Batch_PageAdd(ByRef oCaptikaBatch As ThBatch, ByRef oCaptikaDocumentPage As ThDocumentPage) As Object


        Return True
    End Function


    Function Batch_PageAdded(ByRef oCaptikaBatch As ThBatch, ByRef oCaptikaDocumentPage As ThDocumentPage) As Object
        Return True
    End Function


    Function Batch_DocumentAdded(ByRef oCaptikaDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_DocumentFileAdded(ByRef oCaptikaDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_DocumentThubanAdded(ByRef oCaptikaDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_DocumentValidate(ByRef oCaptikaDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_DocumentValidated(ByRef oCaptikaDocument As ThDocument) As Object
        Return True
    End Function

    Function Batch_PageValidate(ByRef oCaptikaDocumentPage As ThDocumentPage) As Object
        Return True
    End Function

    Function Batch_PageValidated(ByRef oCaptikaDocumentPage As ThDocumentPage) As Object
        Return True
    End Function

    Function Batch_DocumentsRecognized(ByRef oCaptikaBatch As ThBatch) As Object
        Return True
    End Function

    Function Batch_DocumentsSeparate(ByRef oCaptikaBatch As ThBatch) As Object
        Return True
    End Function

    Function Batch_DocumentsSeparated(ByRef oCaptikaBatch As ThBatch) As Object
        Return True
    End Function

    Function Batch_Release(ByRef oCaptikaBatch As ThBatch) As Object
        Return True
    End Function

    ''' <summary>
    ''' All three arguments are ByRef, so reassigning any of them replaces the reference the caller
    ''' holds after this returns.
    ''' </summary>
    Function Batch_DocumentPublish(ByRef oCaptikaBatch As ThBatch, ByRef oCaptikaDocument As ThDocument, ByRef oCaptikaReleaseInstructions As ThBatchReleaseInstructions) As Object
        Return True
    End Function

    Function Batch_Released(ByRef oCaptikaBatch As ThBatch) As Object
        Return True
    End Function

#End Region
#Region "Document Viewer"

    Public Function DocViewer_PageLoad(ByRef oCaptikaDocumentPage As ThDocumentPage) As Object
        Return True
    End Function

    Public Function DocViewer_PageLoaded(ByRef oCaptikaDocumentPage As ThDocumentPage, ByRef oCaptikaDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function


    Public Function DocViewer_DocumentLoad(ByRef oCaptikaDocument As ThDocument) As Object
        Return True
    End Function

    Public Function DocViewer_DocumentLoaded(ByRef oCaptikaDocument As ThDocument, ByRef oCaptikaDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function

    Public Function DocViewer_DocumentClose(ByRef oCaptikaDocument As ThDocument, ByRef oCaptikaDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function

    ''' <summary>
    ''' Only the document order arrives, ByVal and untyped, so assigning to it does not reach the
    ''' caller.
    ''' </summary>
    Public Function DocViewer_DocumentClosed(ByVal iCaptikaDocumentOrder As Object) As Object
        Return True
    End Function

    Public Function DocViewer_FieldGotFocus(ByRef oCaptikaDocumentViewer As ThDocumentViewer, ByRef oCaptikaField As ThField, ByRef oVisualFieldObj As Object) As Object
        Return True
    End Function

    Public Function DocViewer_FieldLostFocus(ByRef oCaptikaDocumentViewer As ThDocumentViewer, ByRef oCaptikaField As ThField, ByRef oVisualFieldObj As Object) As Object
        Return True
    End Function

    Public Function DocViewer_FieldKeyUp(ByRef oCaptikaDocumentViewer As ThDocumentViewer, ByRef oCaptikaField As ThField, ByRef oVisualFieldObj As Object) As Object
        Return True
    End Function

    Public Function DocViewer_FieldValueChanged(ByRef oCaptikaDocumentViewer As ThDocumentViewer, ByRef oCaptikaField As ThField, ByRef oVisualFieldObj As Object) As Object
        Return True
    End Function

    Public Function DocViewer_CustomButton1(ByRef oCaptikaDocument As ThDocument, ByRef oCaptikaDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function

    Public Function DocViewer_CustomButton2(ByRef oCaptikaDocument As ThDocument, ByRef oCaptikaDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function
    Public Function DocViewer_CustomButton3(ByRef oCaptikaDocument As ThDocument, ByRef oCaptikaDocumentViewer As ThDocumentViewer) As Object
        Return True
    End Function

#End Region
#Region "Services"


    ''' <summary>
    ''' This takes no arguments, so any state it needs must come from this instance's fields.
    ''' </summary>
    Function SrvWorksetProcess_BeforeCapture() As Object
        Return True
    End Function

#End Region



    ''' <summary>
    ''' sErrMsg is ByRef, so text written to it reaches the caller; this version always returns True
    ''' and leaves it untouched.
    ''' </summary>
    Public Function PreclassifyDoc(ByVal ckDocument As DraviVo.ThDocument, ByVal sInstructions As String, ByRef sErrMsg As String) As Boolean
        Return True

    End Function
End Class
