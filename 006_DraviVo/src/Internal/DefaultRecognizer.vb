' Exposes a module-level Recognize function that takes a bitmap and a pattern string, with
' optional ByRef outputs for the matched regions and the result text.
Option Explicit On
Option Strict On

Imports DraviVo
Imports System.Drawing
Imports DraviVo.ThImgOps
Imports DraviVo.ThImgOps.ThGdip


Namespace Global.Internal
Module DefaultRecognizer
    Public Function Recognize(ByVal image As Bitmap, ByVal pattern As String, Optional ByRef regions() As Rectangle = Nothing, Optional ByRef result As String = "") As Boolean
    End Function
End Module

End Namespace
