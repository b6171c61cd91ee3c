' Declares an empty class; it only imports math and imaging namespaces.
Imports System.Math
Imports System.Drawing.Imaging
Public Class DllLibRecoOMR

End Class
