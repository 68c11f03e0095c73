Imports System.ComponentModel.DataAnnotations
Imports Microsoft.EntityFrameworkCore

Namespace Global.RenbeVio.Accounting.DataEntities

    ''' <summary>
    ''' Separate context on its own SQLite file, chosen the same way through the environment
    ''' variable DAAssistantEntities.
    ''' </summary>
    Public Class DAAssistantEntities
        Inherits DbContext

        Public Property DAAUser As DbSet(Of DAAUser)

        Protected Overrides Sub OnConfiguring(ByVal options As DbContextOptionsBuilder)
            options.UseSqlite(If(Environment.GetEnvironmentVariable("DAAssistantEntities"), "Data Source=DAAssistant.db"))
        End Sub

    End Class

    Public Class DAAUser
        <Key>
        Public Property User_id As Integer
        Public Property email As String
        Public Property Password As String
        Public Property BeaconProds As Integer?
    End Class

End Namespace
