Imports System.Data.SqlClient
Imports Xunit

Public Class DatabaseInstallerTests

    <Fact>
    Public Sub SqlAuthenticationPutsItsUserIntoTheConnectionString()
        ' The database name has spaces around it, yet the catalog is expected as pd, so
        ' GetConnectionString must trim it.
        Dim database As New DatabaseInstaller(Nothing) With {
            .Server = "SQL01", .Database = " pd ", .CS_SqlAuth = True, .CS_Username = "app", .CS_Password = "secret"}

        Dim constr As New SqlConnectionStringBuilder(database.GetConnectionString())

        ' With SQL authentication on, integrated security must be off and the given user and
        ' password must be the ones in the string.
        Assert.False(constr.IntegratedSecurity)
        Assert.Equal("app", constr.UserID)
        Assert.Equal("secret", constr.Password)
        Assert.Equal("pd", constr.InitialCatalog)
    End Sub

End Class
