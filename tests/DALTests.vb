Imports System.Data.SqlClient
Imports Xunit

Public Class DALTests

    <Fact>
    Public Sub SemicolonsInCredentialsStayInTheirValues()
        ' Both credentials hold semicolons; the asserts expect each to come back whole, and the
        ' password's Database=master text must not replace the catalog pd.
        Dim constr As New SqlConnectionStringBuilder(New DAL("SQL01", "pd", "app;x", "p;Database=master").ConnectionString)

        Assert.Equal("app;x", constr.UserID)
        Assert.Equal("p;Database=master", constr.Password)
        Assert.Equal("pd", constr.InitialCatalog)
    End Sub

End Class
