''' <summary>
''' Plain data holder for two distance values, a count and a rectangle.
''' </summary>
Public Class CkOffSetAdjustments
    Public DistanceAvg As Long
    Public DistanceMedia As Long
    Public Count As Long
    Public Rectangle As Rectangle
End Class
