Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Threading
Imports netDumbster.smtp
Imports RenbeVio.Accounting.DataEntities
Imports RenbeVio.Accounting.Security
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each fact, so the constructor seeds fresh databases for every
''' test.
''' </summary>
Public Class SecurityManagerTests

    Private ReadOnly _adminId As Guid = Guid.NewGuid
    Private ReadOnly _accountId As Integer

    Public Sub New()
        ' Each instance points both contexts at new random temp files. Environment variables are
        ' process-wide, so the contexts SecurityManager opens itself use these files too.
        Environment.SetEnvironmentVariable("AccountDBEntities", "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".db"))
        Environment.SetEnvironmentVariable("DAAssistantEntities", "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".db"))
        Using db As New AccountDBEntities
            db.Database.EnsureCreated()
            ' User "user" with password "secret" is linked through BSCId 7 to TowMagic user 7.
            Dim account As New Accounts With {.UserName = "user", .Password = SecurityManager.SaltAndHashPassword("secret")}
            db.AdminUsers.Add(New AdminUsers With {.UserId = _adminId, .Login = "admin", .Password = SecurityManager.SaltAndHashPassword("secret")})
            db.AccountServices.Add(New AccountServices With {.BSCId = 7, .Accounts = account})
            db.SaveChanges()
            ' AccountId is only known once SaveChanges has run.
            _accountId = account.AccountId
        End Using
        Using db As New DAAssistantEntities
            db.Database.EnsureCreated()
            db.DAAUser.Add(New DAAUser With {.User_id = 7, .email = "tow@example.com", .Password = "tow", .BeaconProds = 5})
            ' Users 8 and 9 match no BSCId, so neither has a linked account.
            db.DAAUser.Add(New DAAUser With {.User_id = 8, .email = "other@example.com", .Password = "tow", .BeaconProds = 3})
            db.DAAUser.Add(New DAAUser With {.User_id = 9, .email = "lost@example.com", .Password = "tow", .BeaconProds = 4})
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Fails the test unless the thread principal is a BeaconPrincipal, then returns its Guid text.
    ''' </summary>
    Private Shared Function CurrentName() As String
        Return Assert.IsType(Of BeaconPrincipal)(Thread.CurrentPrincipal).Identity.Name
    End Function

    Private Function Account() As Accounts
        Using db As New AccountDBEntities
            ' A new context reads from the database, so it sees rows written by SecurityManager's
            ' own contexts.
            Return db.Accounts.Find(_accountId)
        End Using
    End Function

    <Fact>
    Public Sub SaltAndHashPasswordGivesTheSameHashForTheSameSalt()
        Dim hashed = SecurityManager.SaltAndHashPassword("secret")
        ' The test treats the decoded hash as 16 leading bytes followed by the salt; hashing again
        ' with that salt must reproduce the whole string, and a change of one letter's case must
        ' not.
        Dim salt = Convert.FromBase64String(hashed).Skip(16).ToArray
        Assert.Equal(hashed, SecurityManager.SaltAndHashPassword("secret", salt))
        Assert.NotEqual(hashed, SecurityManager.SaltAndHashPassword("secreT", salt))
    End Sub

    <Fact>
    Public Sub ValidatePasswordAcceptsOnlyTheRightPassword()
        Dim hashed = SecurityManager.SaltAndHashPassword("secret")
        Assert.True(SecurityManager.ValidatePassword("secret", hashed))
        Assert.False(SecurityManager.ValidatePassword("wrong", hashed))
        ' A value of only 10 bytes, shorter than the 16 bytes treated as the hash above, must be
        ' refused.
        Assert.False(SecurityManager.ValidatePassword("secret", Convert.ToBase64String(New Byte(9) {})))
    End Sub

    <Fact>
    Public Sub SetIdentityPutsTheGuidOnTheThread()
        Dim id = Guid.NewGuid
        SecurityManager.SetIdentity(id)
        Assert.Equal(id.ToString, CurrentName)
    End Sub

    <Fact>
    Public Sub RegisterSchedulerGivesAnIdentityOfItsOwn()
        SecurityManager.RegisterScheduler()
        Dim scheduler = CurrentName()
        SecurityManager.UserLogin("user", "secret")
        Assert.NotEqual(scheduler, CurrentName)
        ' The scheduler's identity must not be Guid.Empty and must differ from the identity a user
        ' login sets afterwards.
        Assert.NotEqual(Guid.Empty.ToString, scheduler)
    End Sub

    <Fact>
    Public Sub AdminLoginStoresTheTokenAndSetsTheAdminsIdentity()
        Dim token = SecurityManager.AdminLogin("admin", "secret")
        Using db As New AccountDBEntities
            Dim admin = db.AdminUsers.Find(_adminId)
            Assert.Equal(token, admin.LoginToken)
            Assert.NotNull(admin.LastLogin)
        End Using
        ' AdminLogin also puts the admin's UserId on the thread.
        Assert.Equal(_adminId.ToString, CurrentName)
    End Sub

    <Fact>
    Public Sub AdminLoginRefusesAWrongPasswordAndAnUnknownLogin()
        Assert.Throws(Of SecurityException)(Function() SecurityManager.AdminLogin("admin", "wrong"))
        Assert.Throws(Of SecurityException)(Function() SecurityManager.AdminLogin("nobody", "secret"))
    End Sub

    <Fact>
    Public Sub ValidateAdminAcceptsALiveTokenOnly()
        Dim token = SecurityManager.AdminLogin("admin", "secret")
        ' Resetting the identity first makes the check below prove that ValidateAdmin itself
        ' restores the admin's identity.
        SecurityManager.SetIdentity(Guid.Empty)
        Assert.True(SecurityManager.ValidateAdmin(token))
        Assert.Equal(_adminId.ToString, CurrentName)
        ' A random Guid matches no stored token.
        Assert.False(SecurityManager.ValidateAdmin(Guid.NewGuid))
    End Sub

    <Fact>
    Public Sub LogoutAdminEndsTheSession()
        Dim token = SecurityManager.AdminLogin("admin", "secret")
        SecurityManager.LogoutAdmin(token)
        Assert.False(SecurityManager.ValidateAdmin(token))
        ' Guid.Empty must be refused as well.
        Assert.False(SecurityManager.ValidateAdmin(Guid.Empty))
    End Sub

    <Fact>
    Public Sub UserLoginByUserNameStoresTheToken()
        Dim token = SecurityManager.UserLogin("user", "secret")
        Dim stored = Account()
        Assert.Equal(token, stored.LoginToken)
        Assert.NotNull(stored.LastLogin)
        Assert.Throws(Of SecurityException)(Function() SecurityManager.UserLogin("user", "wrong"))
    End Sub

    <Fact>
    Public Sub UserLoginByEmailGoesThroughTowMagic()
        Dim token = SecurityManager.UserLogin("tow@example.com", "tow")
        ' The e-mail login resolves to the account linked to user 7, and the token is stored
        ' there.
        Assert.Equal(token, Account.LoginToken)
        Assert.Throws(Of SecurityException)(Function() SecurityManager.UserLogin("tow@example.com", "wrong"))
        ' The password is right, but user 8 has no linked account, so the login throws.
        Assert.Throws(Of SecurityException)(Function() SecurityManager.UserLogin("other@example.com", "tow"))
    End Sub

    <Fact>
    Public Sub TowMagicLoginMailsTheOperatorsWhenNoAccountIsLinked()
        ' A netDumbster SMTP server on loopback at a random port; SMTP_HOST and SMTP_PORT direct
        ' the mail from SecurityManager to it.
        Using server = Configuration.Configure().WithAddress(IPAddress.Loopback).WithRandomPort().Build()
            Environment.SetEnvironmentVariable("SMTP_HOST", "localhost")
            Environment.SetEnvironmentVariable("SMTP_PORT", server.Configuration.Port.ToString)
            ' User 9 has no linked account, so the call returns False and exactly one mail
            ' arrives, whose subject contains the id 9 from MissingTowMagicNotice.
            Assert.False(SecurityManager.TowMagicLogin("lost@example.com", "tow", 0))
            Assert.Contains("9", Assert.Single(server.ReceivedEmail).Subject)
        End Using
    End Sub

    <Fact>
    Public Sub ValidateUserAcceptsALiveTokenOnly()
        Dim token = SecurityManager.UserLogin("user", "secret")
        ' Same pattern as the admin check: after being reset to Guid.Empty, the identity must be
        ' replaced by ValidateUser.
        SecurityManager.SetIdentity(Guid.Empty)
        Assert.True(SecurityManager.ValidateUser(token))
        Assert.NotEqual(Guid.Empty.ToString, CurrentName)
        Assert.False(SecurityManager.ValidateUser(Guid.NewGuid))
    End Sub

    <Fact>
    Public Sub LogoutUserEndsTheSession()
        Dim token = SecurityManager.UserLogin("user", "secret")
        SecurityManager.LogoutUser(token)
        Assert.False(SecurityManager.ValidateUser(token))
        Assert.False(SecurityManager.ValidateUser(Guid.Empty))
    End Sub

End Class
