' Elvenix login mode: ThUserCredentials.Login with AuthenticationMode.Elvenix (the desktop's frmLogin calls it).
' The endpoint ends in /jsonServices: the login goes to the JSON service thubanLogin, the profile to ISP_CK_GETUSERPROFILE.
Public Class LoginTests

    <Fact>
    Public Sub Elvenix_login_opens_the_session_with_the_rights_of_the_server_profile()
        Using server As New StandIn()
            NewRoot(server)
            Dim user As New ThUserCredentials()
            Dim err = ""
            Assert.True(user.Login("alice", "s3cret", "", err), err)
            Assert.Equal("alice", user.UserName)
            Assert.Equal(AuthenticationMode.Elvenix, user.UserSystem)
            Assert.Equal(server.Url & "/jsonServices", user.ElvenixHttpEndPoint)
            Assert.True(user.bIsAdmin)                                  ' DRALANEX_ADM=Y in the profile
            Assert.Contains("WS1", user.UserWorksetRights)              ' a workset right of the profile
            ' the default rights were made on the server (ISP_CK_CREATE_RIGHT)
            Dim rights = File.ReadAllText(Path.Combine(server.Data, "rights.txt"))
            Assert.Contains("DRALANEX_CONFIG_ADD|", rights)
            Assert.Contains("DRALANEX_CONFIG_DEL|", rights)
        End Using
    End Sub

    <Fact>
    Public Sub Elvenix_login_with_a_wrong_password_is_refused()
        Using server As New StandIn()
            NewRoot(server)
            Dim user As New ThUserCredentials()
            Dim err = ""
            Assert.False(user.Login("alice", "wrong", "", err))
            Assert.Contains("User credentials are invalid", err)
            Assert.False(File.Exists(Path.Combine(server.Data, "rights.txt")))
        End Using
    End Sub
End Class
