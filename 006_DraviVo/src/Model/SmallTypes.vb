Option Strict Off

''' <summary>Answer of ThUserCredentials.PublishFolder: the next workset, the fields to return and the result ("OK"/"END").</summary>
Public Class WorksetResponse
    Public Result As String = ""
    Public NextWorkset As String = ""
    Public Fields As String = ""
End Class

''' <summary>A digital signature definition (&lt;root&gt;DigitalSignatures\&lt;name&gt;.xml), returned by ThGdip.DigitalSignatureSignatureGet.</summary>
Public Class ThCaptikaSignInstructions
End Class

''' <summary>One recognised element of a page, the parameter type of ThThumbs.Show_RecognizeResults.</summary>
Public Class XpsElemParams
End Class
