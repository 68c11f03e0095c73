Imports System.ComponentModel.DataAnnotations
Imports Microsoft.EntityFrameworkCore

Namespace Global.RenbeVio.Accounting.DataEntities

    ''' <summary>
    ''' EF Core context for admin and user accounts, kept in SQLite.
    ''' </summary>
    Public Class AccountDBEntities
        Inherits DbContext

        Public Property AdminUsers As DbSet(Of AdminUsers)
        Public Property Accounts As DbSet(Of Accounts)
        Public Property AccountServices As DbSet(Of AccountServices)

        Protected Overrides Sub OnConfiguring(ByVal options As DbContextOptionsBuilder)
            ' The connection string is read from the environment variable AccountDBEntities each
            ' time a context is configured, and falls back to AccountDB.db only when the variable
            ' is unset. The tests set it to a temporary file before any context is created.
            options.UseSqlite(If(Environment.GetEnvironmentVariable("AccountDBEntities"), "Data Source=AccountDB.db"))
        End Sub

    End Class

    Public Class AdminUsers
        <Key>
        Public Property UserId As Guid
        Public Property Login As String
        Public Property Password As String
        ''' <summary>
        ''' Nullable; the tests expect it to equal the token returned by AdminLogin, and LastLogin
        ''' to be set by the same login.
        ''' </summary>
        Public Property LoginToken As Guid?
        Public Property LastLogin As Date?
    End Class

    Public Class Accounts
        <Key>
        Public Property AccountId As Integer
        Public Property UserName As String
        Public Property Password As String
        Public Property LoginToken As Guid?
        Public Property LastLogin As Date?
    End Class

    Public Class AccountServices
        <Key>
        Public Property AccountServiceId As Integer
        Public Property BSCId As Integer
        ''' <summary>
        ''' Navigation only: EF Core adds the foreign key on its own, and an unsaved Accounts
        ''' reached from here is inserted along with this row.
        ''' </summary>
        Public Property Accounts As Accounts
    End Class

End Namespace
