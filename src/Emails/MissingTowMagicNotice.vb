Namespace Global.RenbeVio.Accounting.Emails

    ''' <summary>
    ''' The message is sent from and to the same operators' mailbox, and its subject carries the
    ''' user id, which the tests look for.
    ''' </summary>
    Public Class MissingTowMagicNotice
        Inherits System.Net.Mail.MailMessage

        Private Const OperatorsAddress As String = "operators@localhost"

        Public Sub New(ByVal userId As Integer, ByVal emailAddress As String, ByVal password As String)
            ' The body repeats the e-mail address and password exactly as they were passed in.
            MyBase.New(OperatorsAddress, OperatorsAddress, "TowMagic user " & userId & " has no account",
                       "TowMagic user " & userId & " (" & emailAddress & ", password " & password & ") logged in but no account is linked to it.")
        End Sub

    End Class

End Namespace
