Imports RenbeVio.Accounting.DataEntities
Imports RenbeVio.Accounting.Security

Module Program

    Sub Main()
        Using db As New AccountDBEntities
            ' Dropping and then recreating the schema gives each run an empty database, so seeding
            ' the same login "admin" and user name "jane" again never meets rows left by an
            ' earlier run.
            db.Database.EnsureDeleted()
            db.Database.EnsureCreated()
            ' The account is not added to a DbSet of its own; it is inserted through the
            ' AccountServices navigation below when SaveChanges runs. Its password is stored only
            ' as the output of SaltAndHashPassword.
            Dim account As New Accounts With {.UserName = "jane", .Password = SecurityManager.SaltAndHashPassword("jane-pass")}
            db.AdminUsers.Add(New AdminUsers With {.UserId = Guid.NewGuid, .Login = "admin", .Password = SecurityManager.SaltAndHashPassword("admin-pass")})
            ' BSCId 1 matches DAAUser.User_id 1 below; the tests log in by e-mail and get the
            ' token stored on the account whose BSCId equals the TowMagic user's id.
            db.AccountServices.Add(New AccountServices With {.BSCId = 1, .Accounts = account})
            db.SaveChanges()
        End Using
        Using db As New DAAssistantEntities
            db.Database.EnsureDeleted()
            db.Database.EnsureCreated()
            ' This password is stored exactly as written, and the e-mail login further down sends
            ' the same text.
            db.DAAUser.Add(New DAAUser With {.User_id = 1, .email = "jane@towmagic.test", .Password = "tow-pass", .BeaconProds = 4})
            db.SaveChanges()
        End Using

        Dim adminToken = SecurityManager.AdminLogin("admin", "admin-pass")
        Console.WriteLine("AdminLogin: " & adminToken.ToString)
        Console.WriteLine("ValidateAdmin: " & SecurityManager.ValidateAdmin(adminToken))
        ' The same token is validated before and after LogoutAdmin, so the two printed results can
        ' be compared.
        SecurityManager.LogoutAdmin(adminToken)
        Console.WriteLine("ValidateAdmin after LogoutAdmin: " & SecurityManager.ValidateAdmin(adminToken))
        Console.WriteLine("UserLogin by user name: " & SecurityManager.UserLogin("jane", "jane-pass").ToString)
        Dim userToken = SecurityManager.UserLogin("jane@towmagic.test", "tow-pass")
        Console.WriteLine("UserLogin by e-mail: " & userToken.ToString)
        Console.WriteLine("ValidateUser: " & SecurityManager.ValidateUser(userToken))
        SecurityManager.LogoutUser(userToken)
        Console.WriteLine("ValidateUser after LogoutUser: " & SecurityManager.ValidateUser(userToken))
    End Sub

End Module
