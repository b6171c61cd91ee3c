''' <summary>
''' Plain holder for a service URL, user credentials and access token.
''' </summary>
Public Class ElvenixToken

    Public URL As String
    Public UserID As String
    Public UserPass As String

    ''' <summary>
    ''' Can be marked as Nothing, when the instance empty.
    ''' </summary>
    Public Token As String


    Public Sub New()

    End Sub

End Class
