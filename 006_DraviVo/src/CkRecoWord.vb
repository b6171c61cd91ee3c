''' <summary>
''' Holds one recognized word's text and pixel box plus links to neighbouring words, and orders
''' words by top edge, then left edge.
''' </summary>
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


    ''' <summary>
    ''' A Nothing argument returns 1, so Nothing sorts before every word.
    ''' </summary>
    Public Function CompareTo(ByVal other As CkRecoWord) As Integer _
       Implements System.IComparable(Of CkRecoWord).CompareTo
        ' Words are ordered by their position on the page: top first, then left.
        If other Is Nothing Then Return 1
        Dim result As Integer = Me.Top.CompareTo(other.Top)
        If result <> 0 Then Return result
        ' Only reached on equal Top; e.g. Left 50 against Left 20 returns positive, placing the
        ' Left-20 word first.
        Return Me.Left.CompareTo(other.Left)
    End Function

End Class
