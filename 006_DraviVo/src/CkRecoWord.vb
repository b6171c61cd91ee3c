Public Class CkRecoWord
    Implements IComparable(Of CkRecoWord)

    Public ReadString As String
    Public Top As Integer
    Public Left As Integer
    Public Width As Integer
    Public Height As Integer
    Public PageNextWord As CkRecoWord
    Public PagePrevWord As CkRecoWord
    Public PageUppwardWord As CkRecoWord
    Public PageDownwardWord As CkRecoWord


    Public Function CompareTo(ByVal other As CkRecoWord) As Integer _
       Implements System.IComparable(Of CkRecoWord).CompareTo
        ' CInt(True) is -1, so any other word compares as -1; only the same instance gives 0.
        Return CInt(Me IsNot other)
    End Function

End Class
