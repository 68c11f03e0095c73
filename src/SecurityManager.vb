Imports RenbeVio.Accounting.DataEntities
Imports System.Security.Cryptography
Imports System.Text


Public Class SecurityManager

    ''' <summary>
    ''' One shared instance is thrown for both an unknown login and a wrong password, so callers get
    ''' the same message either way.
    ''' </summary>
    Private Shared _invalidEntryException As New System.Security.SecurityException("Invalid login or password.")
    Private Shared _accountInUseException As System.Security.SecurityException
    ''' <summary>
    ''' Every user login and user validation sets this fixed identity instead of the account's own
    ''' id; RegisterScheduler uses _schedulerGuid the same way.
    ''' </summary>
    Private Shared _userGuid As New Guid("6f1c2a0e-3d4b-4e8a-9b1f-2c7d5e8a0b11")
    Private Shared _schedulerGuid As New Guid("b2e4d6f8-1a3c-4e5b-8d7f-9a0c1e3b5d22")
    ''' <summary>
    ''' Returns Base64(digest || salt). With a 5-byte salt the result is 16 + 5 = 21 bytes, which is
    ''' 28 Base64 characters. Passing the same salt back reproduces the same string for the same
    ''' password, and ValidatePassword depends on that.
    ''' </summary>
    Public Shared Function SaltAndHashPassword(ByVal password As String, Optional ByVal salt() As Byte = Nothing) As String

        Dim randy As New Random
        Dim hashValue() As Byte
        Dim hashAndSaltConcatenated() As Byte
        Dim valueToHash() As Byte
        Dim passwordAsBytes() As Byte

        Dim saltBytes() As Byte = Nothing
        If salt Is Nothing Then
            ' randy.Next(4, 8) yields 4 to 7, and New Byte(k - 1) has k elements, so a fresh salt
            ' is 4 to 7 bytes long.
            saltBytes = New Byte(randy.Next(4, 8) - 1) {}
            Using rng As New RNGCryptoServiceProvider
                rng.GetNonZeroBytes(saltBytes)
            End Using
        Else
            saltBytes = salt
        End If
        ' ASCIIEncoding.UTF8 is the shared UTF-8 encoding, so non-ASCII characters become
        ' multi-byte sequences rather than '?'.
        passwordAsBytes = ASCIIEncoding.UTF8.GetBytes(password)
        'Build the preHash
        valueToHash = New Byte(passwordAsBytes.Length + saltBytes.Length - 1) {}
        ' The hash input is the password bytes first, then the salt bytes.
        For i As Integer = 0 To passwordAsBytes.Length - 1
            valueToHash(i) = passwordAsBytes(i)
        Next
        For i As Integer = 0 To saltBytes.Length - 1
            valueToHash(passwordAsBytes.Length + i) = saltBytes(i)
        Next

        'Hash It
        Using hasher As HashAlgorithm = New MD5CryptoServiceProvider
            hashValue = hasher.ComputeHash(valueToHash)
        End Using
        ' Digest first, then salt. ValidatePassword relies on this order when it splits at byte
        ' 16.
        hashAndSaltConcatenated = New Byte(hashValue.Length + saltBytes.Length - 1) {}
        For i As Integer = 0 To hashValue.Length - 1
            hashAndSaltConcatenated(i) = hashValue(i)
        Next
        For i As Integer = 0 To saltBytes.Length - 1
            hashAndSaltConcatenated(hashValue.Length + i) = saltBytes(i)
        Next
        Return Convert.ToBase64String(hashAndSaltConcatenated)

    End Function

    Public Shared Function ValidatePassword(ByRef password As String, ByRef hashedPassword As String) As Boolean

        Dim passCheck As String
        ' A stored value that is not valid Base64 throws FormatException here, and this method
        ' does not catch it.
        Dim hashAndSaltConcatenated() As Byte = Convert.FromBase64String(hashedPassword)
        ' 128 / 8 is floating division giving 16.0, which is converted to the Integer 16, the
        ' digest length.
        Dim hashLength As Integer = (128 / 8)
        Dim saltBytes() As Byte
        ' A value shorter than a digest cannot hold a salt. An exactly 16-byte value gives an
        ' empty salt, so the password is hashed alone.
        If hashAndSaltConcatenated.Length < hashLength Then
            Return False
        End If

        'now snip off the hash
        ReDim saltBytes(0 To hashAndSaltConcatenated.Length - hashLength - 1)
        For i As Integer = 0 To saltBytes.Length - 1
            saltBytes(i) = hashAndSaltConcatenated(hashLength + i)
        Next

        passCheck = SaltAndHashPassword(password, saltBytes)
        ' Equal strings mean the digest and the salt bytes both match.
        Return (hashedPassword = passCheck)
    End Function

    ''' <summary>
    ''' Replaces Thread.CurrentPrincipal for the calling thread only.
    ''' </summary>
    Public Shared Sub SetIdentity(ByVal identity As Guid)

        Dim newPrincipal As New BeaconPrincipal(New BeaconIdentity(identity))
        Threading.Thread.CurrentPrincipal = newPrincipal

    End Sub

    Public Shared Sub RegisterScheduler()
        SetIdentity(_schedulerGuid)
    End Sub

    ''' <summary>
    ''' Returns a new session token, or throws _invalidEntryException if the login is unknown or the
    ''' password is wrong. Overwriting LoginToken means an earlier token for the same admin no
    ''' longer matches in ValidateAdmin.
    ''' </summary>
    Public Shared Function AdminLogin(ByVal username As String, ByVal password As String) As Guid
        Dim results = Guid.Empty

        Using db As AccountDBEntities = New AccountDBEntities
            Dim admin As AdminUsers = Nothing
            Dim found = (From admins In db.AdminUsers
                       Where admins.Login = username)
            ' found is a query, so Count and First each run against the database.
            If Not found Is Nothing AndAlso found.Count > 0 Then
                Dim foundAdmin = found.First
                If ValidatePassword(password, foundAdmin.Password) Then
                    admin = found.First
                    results = Guid.NewGuid
                    admin.LoginToken = results
                    admin.LastLogin = Date.Now
                    SetIdentity(admin.UserId)
                    db.SaveChanges()
                Else
                    Throw _invalidEntryException
                End If
            Else
                Throw _invalidEntryException
            End If


        End Using



        Return results
    End Function

    ''' <summary>
    ''' Any admin row holding this token passes, and the thread takes that admin's UserId; LastLogin
    ''' is not consulted.
    ''' </summary>
    Public Shared Function ValidateAdmin(ByVal sessionId As Guid) As Boolean
        Using db As AccountDBEntities = New AccountDBEntities
            Dim found = (From admins In db.AdminUsers
                       Where admins.LoginToken = sessionId)

            If found.Count > 0 Then
                SetIdentity(found.First.UserId)
                Return True
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' An unmatched token does nothing; a matched one has its LoginToken cleared so later
    ''' ValidateAdmin calls fail.
    ''' </summary>
    Public Shared Sub LogoutAdmin(ByVal sessionId As Guid)
        Using db As AccountDBEntities = New AccountDBEntities

            Dim admin As AdminUsers = Nothing
            Dim found = (From admins In db.AdminUsers
                       Where admins.LoginToken = sessionId)

            If found.Count > 0 Then
                admin = found.First
                admin.LoginToken = Nothing
                db.SaveChanges()
            End If

        End Using
    End Sub

    Public Shared Function UserLogin(ByVal username As String, ByVal password As String) As Guid
        Dim results = Guid.Empty
        Dim looksGood As Boolean = False

        Using db As AccountDBEntities = New AccountDBEntities
            Dim account As Accounts = Nothing
            ' On the "@" path, looksGood and accountId both come from TowMagicLogin. If it fails,
            ' accountId stays 0 and looksGood is False, so the final check throws.
            If username.Contains("@") Then
                'now we TowMagic this
                Dim accountId As Integer = 0
                looksGood = TowMagicLogin(username, password, accountId)
                Dim found = (From accounts In db.Accounts
                             Where accounts.AccountId = accountId)
                If found.Count = 1 Then
                    account = found.First

                End If
            Else
                Dim found = (From accounts In db.Accounts
               Where accounts.UserName = username)
                ' The password is checked against the first match, but the account is kept only if
                ' exactly one row has that username.
                Dim foundAccount = found.FirstOrDefault
                If foundAccount IsNot Nothing Then
                    looksGood = ValidatePassword(password, foundAccount.Password)
                End If
                If found.Count = 1 AndAlso looksGood Then
                    account = found.First
                End If
            End If
            'should just have a good 'ole account.
            If Not account Is Nothing AndAlso looksGood Then

                results = Guid.NewGuid
                account.LoginToken = results
                account.LastLogin = Date.Now
                SetIdentity(_userGuid)
                db.SaveChanges()
            Else
                Throw _invalidEntryException
            End If

        End Using
        Return results
    End Function

    ''' <summary>
    ''' Succeeds only when exactly one DAAUser row matches the email and the password as given, and
    ''' BeaconProds has bit value 4 set. For example, 6 (binary 110) passes and 3 (binary 011) does
    ''' not. On success, accountId receives the linked account.
    ''' </summary>
    Public Shared Function TowMagicLogin(ByVal emailAddress As String, ByVal password As String, ByRef accountId As Integer) As Boolean

        Using db As New DAAssistantEntities

            Dim results = (From users In db.DAAUser
                         Where users.email = emailAddress AndAlso users.Password = password AndAlso users.BeaconProds.HasValue AndAlso (users.BeaconProds.Value And 4) = 4)
            If results.Count = 1 Then
                Dim userId As Integer = results.First.User_id
                Dim foundId As Integer = GetAccountIdFromTowMagicService(userId)
                ' -1 means zero or several accounts are linked. A notice email is then sent and
                ' the login fails.
                If foundId <> -1 Then
                    accountId = foundId
                    Return True

                Else
                    'considering how the system is set up, this would be very, very bad
                    Dim warning As System.Net.Mail.MailMessage = New RenbeVio.Accounting.Emails.MissingTowMagicNotice(userId, emailAddress, password)
                    SendEmail(warning)
                    Return False
                End If
            Else


                Return False
            End If

        End Using
    End Function

    ''' <summary>
    ''' Follows AccountServices rows whose BSCId equals userId to their Accounts. Exactly one is
    ''' required, otherwise -1 is returned.
    ''' </summary>
    Private Shared Function GetAccountIdFromTowMagicService(ByVal userId As Integer) As Integer
        Dim linkedAccounts As IQueryable(Of Accounts)
        Using db As New AccountDBEntities

            linkedAccounts = (From services In db.AccountServices
                Where services.BSCId = userId
                Select services.Accounts)
            If linkedAccounts.Count = 1 Then
                Return linkedAccounts.First.AccountId
            End If
            Return -1
        End Using
    End Function

    ''' <summary>
    ''' Any account holding this token passes and sets the shared _userGuid identity, not a
    ''' per-account one.
    ''' </summary>
    Public Shared Function ValidateUser(ByVal sessionId As Guid) As Boolean
        Using db As AccountDBEntities = New AccountDBEntities
            Dim found = (From accounts In db.Accounts
                   Where accounts.LoginToken = sessionId)

            If found.Count > 0 Then
                SetIdentity(_userGuid)
                Return True
            Else
                Return False
            End If

        End Using
    End Function

    Private Shared Sub SendEmail(ByRef email As System.Net.Mail.MailMessage)
        Try

            ' Host and port come from SMTP_HOST and SMTP_PORT, defaulting to localhost and 25.
            ' Every exception, including a non-numeric port, is swallowed, so callers carry on
            ' whether or not the mail was sent.
            Using smtp As New Net.Mail.SmtpClient(If(Environment.GetEnvironmentVariable("SMTP_HOST"), "localhost"), CInt(If(Environment.GetEnvironmentVariable("SMTP_PORT"), "25")))
                smtp.Send(email)
            End Using
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Mirrors LogoutAdmin for accounts: an unknown token is ignored, and a known one is cleared so
    ''' ValidateUser rejects it afterwards.
    ''' </summary>
    Public Shared Sub LogoutUser(ByVal sessionId As Guid)
        Dim account As Accounts = Nothing
        Using db As AccountDBEntities = New AccountDBEntities
            Dim found = (From accounts In db.Accounts
                       Where accounts.LoginToken = sessionId)

            If found.Count > 0 Then
                account = found.First
                account.LoginToken = Nothing
                db.SaveChanges()
            End If

        End Using
    End Sub

End Class
