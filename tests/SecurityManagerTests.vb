Imports System.IO
Imports RenbeVio.Accounting.DataEntities
Imports RenbeVio.Accounting.Security
Imports Xunit

Public Class SecurityManagerTests

    Private ReadOnly _adminId As Guid = Guid.NewGuid

    Public Sub New()
        Environment.SetEnvironmentVariable("AccountDBEntities", "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".db"))
        Using db As New AccountDBEntities
            db.Database.EnsureCreated()
            db.AdminUsers.Add(New AdminUsers With {.UserId = _adminId, .Login = "admin", .Password = SecurityManager.SaltAndHashPassword("secret")})
            db.SaveChanges()
        End Using
    End Sub

    <Fact>
    Public Sub AdminLoginGivesATokenThatValidates()
        Dim token = SecurityManager.AdminLogin("admin", "secret")
        Assert.NotEqual(Guid.Empty, token)
        Assert.True(SecurityManager.ValidateAdmin(token))
    End Sub

End Class
