' Holds one recognised text line as its words, read text, baseline and bounding box, and makes
' lines sortable by position. Option Compare Text makes every string "=" in this file ignore case,
' which sets how WordCount matches words.
Option Compare Text
Public Class CkRecoLine
    Implements IComparable(Of CkRecoLine)

    Public Words As List(Of CkRecoWord)
    Public ReadString As String
    Public BaseLine As Decimal
    Public BaseLineOrigin As String
    Public MaxWordHeight As Integer
    Public Top As Integer
    Public Left As Integer
    Public Width As Integer
    Public Height As Integer

    Public Sub New()
        ' Words starts empty, so WordCount can loop over it before any word is added.
        Words = New List(Of CkRecoWord)
        BaseLineOrigin = ""
    End Sub

    Public Function WordCount(ByVal wordString As String) As Integer
        Try
            Dim nCount As Integer = 0
            For Each w As CkRecoWord In Words
                ' The comparison ignores case, so "The" and "the" both count.
                If w.ReadString = wordString Then
                    nCount += 1
                End If
            Next

            Return nCount
        Catch ex As Exception
            ' Any exception is logged and yields 0, which callers cannot tell apart from no
            ' matches.
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DralanexRecoLine.WordCount", 1, 1, ex.Message)
            Return 0
        End Try
    End Function

    Public Function CompareTo(ByVal other As CkRecoLine) As Integer _
    Implements System.IComparable(Of CkRecoLine).CompareTo
        ' Lines order top to bottom, then left to right; a missing line sorts first.
        If other Is Nothing Then Return 1
        ' Top alone decides unless equal, so a line at Top 10, Left 500 sorts before one at Top
        ' 11, Left 0.
        If Me.Top <> other.Top Then Return Me.Top.CompareTo(other.Top)
        Return Me.Left.CompareTo(other.Left)
    End Function

End Class
