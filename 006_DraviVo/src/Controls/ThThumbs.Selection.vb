Option Strict Off

Partial Public Class ThThumbs
    ''' <summary>Pages selected in the thumbnails (click, Ctrl/Shift-click, select all).</summary>
    Public Selection As New List(Of ThDocumentPage)
    ''' <summary>Pages copied or cut, waiting to be pasted.</summary>
    Public SelectionClipboard As New List(Of ThDocumentPage)
    ''' <summary>Pages that pass the current ShowCriteria (Nothing until computed for the batch).</summary>
    Public ShowCriteriaPagesList As List(Of ThDocumentPage)
    ''' <summary>Pages and documents added to the batch while it was being filled, inserted once filling ends.</summary>
    Private oBatchAddPostPagesIns As New List(Of ThDocumentPage)
    Private oBatchAddPostDocsIns As New List(Of ThDocument)
    ''' <summary>The page of the frame last clicked (to tell a second click on the same frame).</summary>
    Private MouseFrameClicked As Object
    ''' <summary>Batches of the current workset still waiting to be released.</summary>
    Public Property TotalPending As Integer

    Private Sub RefreshTotalPending(workset As String)
        Try
            TotalPending = If(ThImgOps.ThGdip.oUserCredential Is Nothing, 0, ThImgOps.ThGdip.oUserCredential.BatchGetLists(workset, True).Count)
        Catch ex As Exception
            TotalPending = 0
        End Try
    End Sub
End Class
