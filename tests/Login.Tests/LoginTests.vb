Imports Functions.Security

' The login modes of ThUserCredentials.Login, as the desktop's frmLogin calls it (OK_Click: user, password, domain box).
Public Class InternalLoginTests

    ''' <summary>
    ''' Internal-mode config with two users: bob with the given stored password and worksets, and
    ''' admin with a hashed password and the admin token.
    ''' </summary>
    Private Shared Function ConfigWithUser(stored As String) As ThDralanexConfig
        Dim cfg = NewConfig(AuthenticationMode.Internal)
        ' The workset string has a space-padded entry and a trailing "|"; the first test expects
        ' exactly {"Invoices","Orders"} from it.
        cfg.AuthenticationDralanexUsers.Add(New ThDralanexUser With {.UserID = "bob", .UserName = "Bob", .UserPass = stored,
                                                                     .UserWorksets = "Invoices| Orders |"})
        cfg.AuthenticationDralanexUsers.Add(New ThDralanexUser With {.UserID = "admin", .UserPass = PasswordHasher.Hash("admin-pass"),
                                                                     .UserTokenAdmin = True})
        Return cfg
    End Function

    <Fact>
    Public Sub Internal_user_logs_in_with_its_worksets()
        ConfigWithUser(PasswordHasher.Hash("bob-pass1"))
        Dim user As New ThUserCredentials()
        Dim err = ""
        ' "BOB" is matched against the configured id "bob", and UserName must hold the id as
        ' configured; err is passed as the assertion message so a failure shows the reason.
        Assert.True(user.Login("BOB", "bob-pass1", "", err), err)
        Assert.Equal("bob", user.UserName)                          ' the id as configured
        Assert.False(user.bIsAdmin)
        Assert.Equal({"Invoices", "Orders"}, user.UserWorksetRights)

        Dim admin As New ThUserCredentials()
        Assert.True(admin.Login("admin", "admin-pass", "", err), err)
        Assert.True(admin.bIsAdmin)
        ' admin has no UserWorksets set, so its rights list is empty.
        Assert.Empty(admin.UserWorksetRights)
    End Sub

    <Fact>
    Public Sub Internal_user_with_a_wrong_password_or_unknown_name_is_refused_alike()
        ConfigWithUser(PasswordHasher.Hash("bob-pass1"))
        Dim user As New ThUserCredentials()
        Dim err = ""
        Assert.False(user.Login("bob", "bob-pass2", "", err))
        Assert.Equal(InternalAuthenticator.GenericFailureMessage, err)
        ' After a refused login on the same object, no workset rights remain.
        Assert.Empty(user.UserWorksetRights)
        err = ""
        ' An unknown name gets the same GenericFailureMessage as a wrong password, so the message
        ' does not tell which one was wrong.
        Assert.False(user.Login("nobody", "bob-pass1", "", err))
        Assert.Equal(InternalAuthenticator.GenericFailureMessage, err)
    End Sub

    <Fact>
    Public Sub A_plain_text_password_is_hashed_and_saved_at_the_first_login()
        ' A stored value without the hash prefix is accepted as plain text.
        Dim cfg = ConfigWithUser("legacy-pw")
        Dim user As New ThUserCredentials()
        Dim err = ""
        Assert.True(user.Login("bob", "legacy-pw", "", err), err)
        Dim stored = cfg.AuthenticationDralanexUsers(0).UserPass
        ' After the first successful login the stored value is a "|PwdV1|" hash, and the same
        ' string is in the file at ConfigFilePath.
        Assert.StartsWith("|PwdV1|", stored)
        Assert.Contains(stored, File.ReadAllText(cfg.ConfigFilePath))      ' saved in Dralanex.cfg
        ' A second login must verify against the new hash without rehashing it.
        Assert.True(New ThUserCredentials().Login("bob", "legacy-pw", "", err), err)
        Assert.Equal(stored, cfg.AuthenticationDralanexUsers(0).UserPass)    ' a current hash stays as it is
    End Sub

    <Fact>
    Public Sub A_user_without_a_stored_password_is_refused()
        ' An empty stored password refuses any password offered.
        ConfigWithUser("")
        Dim err = ""
        Assert.False(New ThUserCredentials().Login("bob", "anything", "", err))
        Assert.Equal(InternalAuthenticator.GenericFailureMessage, err)
    End Sub

    ' No authentication: frmLogin hides the login panel and enters as "Anonymous" (btnEnterWithoutLogin); Login lets nobody in.
    <Fact>
    Public Sub Without_authentication_Login_lets_no_user_in()
        Dim cfg = ConfigWithUser(PasswordHasher.Hash("bob-pass1"))
        ' The mode changes after the users are added, so even valid credentials are refused.
        cfg.AuthenticationMode = AuthenticationMode.NoAuthentication
        Dim err = ""
        Assert.False(New ThUserCredentials().Login("bob", "bob-pass1", "", err))
        Assert.Equal(InternalAuthenticator.GenericFailureMessage, err)
    End Sub
End Class

' Windows domain: the domain box (AuthenticationDomainDefault) names the LDAP server and base; the user's groups decide.
Public Class WindowsLoginTests
    Implements IClassFixture(Of LdapDirectory)
    Private ReadOnly ldap As LdapDirectory

    ''' <summary>
    ''' xUnit creates one LdapDirectory for this class and passes it in, so every test here shares
    ''' the same slapd and relay.
    ''' </summary>
    Public Sub New(ldap As LdapDirectory)
        Me.ldap = ldap
    End Sub

    Private Function Config() As ThDralanexConfig
        Dim cfg = NewConfig(AuthenticationMode.Windows)
        ' The relay's address; each test passes it to Login as the domain argument, as the login
        ' form does.
        cfg.AuthenticationDomainDefault = ldap.Domain
        ' Group lists are "|"-delimited names: alice and root are in Scanners, root is also in the
        ' admin group, and carol is only in Sales.
        cfg.AuthenticationDomainUserGroups = "|Scanners|"
        cfg.AuthenticationDomainAdminGroups = "|DralanexAdmins|"
        Return cfg
    End Function

    <Fact>
    Public Sub Domain_user_of_a_user_group_logs_in()
        Dim cfg = Config()
        Dim user As New ThUserCredentials()
        Dim err = ""
        Assert.True(user.Login("alice", "alice-pw", cfg.AuthenticationDomainDefault, err), err)
        Assert.Equal("alice", user.UserName)
        Assert.False(user.bIsAdmin)
    End Sub

    <Fact>
    Public Sub Domain_user_of_an_admin_group_logs_in_as_admin()
        Dim cfg = Config()
        Dim user As New ThUserCredentials()
        Dim err = ""
        ' root is in both groups, and membership of the admin group makes bIsAdmin true.
        Assert.True(user.Login("root", "root-pw", cfg.AuthenticationDomainDefault, err), err)
        Assert.True(user.bIsAdmin)
    End Sub

    <Fact>
    Public Sub Domain_user_with_a_wrong_password_is_refused()
        Dim cfg = Config()
        Dim err = ""
        Assert.False(New ThUserCredentials().Login("alice", "wrong", cfg.AuthenticationDomainDefault, err))
        ' The message carries slapd's error from the failed bind.
        Assert.Equal("WindowsLogin: Invalid Credentials", err)     ' slapd refused the bind
    End Sub

    <Fact>
    Public Sub Domain_user_of_no_allowed_group_is_refused()
        Dim cfg = Config()
        Dim err = ""
        Dim user As New ThUserCredentials()
        Assert.False(user.Login("carol", "carol-pw", cfg.AuthenticationDomainDefault, err))
        ' carol's bind succeeds, but she is in no listed group, so Login refuses her with an empty
        ' message and leaves UserName unset.
        Assert.Equal("", err)
        Assert.Null(user.UserName)
    End Sub
End Class
