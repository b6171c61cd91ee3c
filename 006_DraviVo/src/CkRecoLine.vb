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
        Words = New List(Of CkRecoWord)
        BaseLineOrigin = ""
    End Sub

    Public Function WordCount(ByVal wordString As String) As Integer
        Try
            Dim nCount As Integer = 0
            For Each w As CkRecoWord In Words
                ' Option Compare Text makes this match ignore case, so "Total" and "TOTAL" both
                ' count.
                If w.ReadString = wordString Then
                    nCount += 1
                End If
            Next

            Return nCount
        Catch ex As Exception
            DraviVo.ThImgOps.ThGdip.DralanexTrackLog("DRALANEX", "DralanexRecoLine.WordCount", 1, 1, ex.Message)
            Return 0
        End Try
    End Function

    Public Function CompareTo(ByVal other As CkRecoLine) As Integer _
    Implements System.IComparable(Of CkRecoLine).CompareTo
        ' CInt(True) is -1 in VB, so this returns 0 only for the same instance and -1 for any
        ' other line.
        Return CInt(Me IsNot other)
    End Function

End Class
