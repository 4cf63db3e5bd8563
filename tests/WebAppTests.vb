Imports System.IO
Imports Microsoft.Web.Administration
Imports Xunit

''' <summary>
''' The IIS steps of the install, its rollback and the upgrade, and the rules that list the
''' applications that an upgrade may take.
''' </summary>
Public Class WebAppTests

    ''' <summary>
    ''' The string that GetConnectionString is expected to build for SQL01 and pd with Windows
    ''' authentication; it is compared as text, so its key order and spelling matter.
    ''' </summary>
    Private Const CONSTR As String = "Data Source=SQL01;Initial Catalog=pd;Integrated Security=True"

    <Fact>
    Public Sub InstallCreatesPoolAndApplication()
        Using iis As New IisFolder()
            ' The web.config starts with a different pddb string, and the assert on
            ' ConnectionString expects Create to replace it with the one passed in.
            Dim folder = iis.AppFolder("pd", IisFolder.Pddb("Data Source=.;Initial Catalog=x"), IisFolder.AuthType("Local"))

            Dim database As New DatabaseInstaller(Nothing) With {.Server = "SQL01", .Database = "pd"}

            WebAppPool.Create("pd")
            ' A pool made without a user is expected to run as Network Service, and one made with
            ' a user to keep that user.
            WebAppPool.Create("pd-user", "CORP\svc", "secret")
            WebApp.Create(IisFolder.SITE, "pd", folder, "pd", database.GetConnectionString())

            Dim app = iis.ReadApp("/pd")
            Assert.True(app.IsValid)
            Assert.Equal("pd", app.Name)
            Assert.Equal(folder, app.Path)
            Assert.Equal(CONSTR, app.ConnectionString)
            Assert.Equal("SQL01", app.DatabaseHost)
            Assert.Equal("pd", app.DatabaseName)
            Assert.Equal("pd", app.Pool.Name)
            Assert.Equal("Network Service", app.Pool.Username)
            Assert.Equal("CORP\svc", iis.ReadPool("pd-user").Username)
        End Using
    End Sub

    <Fact>
    Public Sub RollbackRemovesApplicationAndPool()
        Using iis As New IisFolder()
            Dim folder = iis.AppFolder("pd", IisFolder.Pddb(CONSTR), IisFolder.AuthType("Local"))
            WebAppPool.Create("pd")
            WebApp.Create(IisFolder.SITE, "pd", folder, "pd", CONSTR)

            ' Removing an application or pool that does not exist is expected to pass without
            ' error, and the default pool must stay.
            WebApp.Remove(IisFolder.SITE, "pd")
            WebAppPool.Remove("pd")
            WebApp.Remove(IisFolder.SITE, "missing")
            WebAppPool.Remove("missing")

            Using server As New ServerManager()
                Assert.Null(server.Sites(IisFolder.SITE).Applications("/pd"))
                Assert.Null(server.ApplicationPools("pd"))
                Assert.NotNull(server.ApplicationPools("DefaultAppPool"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UpgradeWritesConnectionStringAndStopsAndStartsPool()
        Using iis As New IisFolder()
            ' A clear entry, which has no name, comes before the application's own.
            Dim folder = iis.AppFolder("pd", <connectionStrings><clear/><add name="pddb" connectionString="Data Source=old;Initial Catalog=pd"/></connectionStrings>, IisFolder.AuthType("Windows"))
            WebAppPool.Create("pd")
            WebApp.Create(IisFolder.SITE, "pd", folder, "pd", "Data Source=old;Initial Catalog=pd")

            WebApp.Update(IisFolder.SITE, "pd", CONSTR)
            Assert.Equal(CONSTR, iis.ReadApp("/pd").ConnectionString)
            ' Reads the raw file, so Update must have written the new string to disk, not just
            ' changed what is read back.
            Assert.Contains("SQL01", File.ReadAllText(Path.Combine(folder, "web.config")))

            WebAppPool.Stop("pd")
            ' Each state is read through a new ServerManager, so Stop and Start must have put it
            ' into applicationHost.config.
            Assert.Equal(ObjectState.Stopped, iis.PoolState("pd"))
            WebAppPool.Start("pd")
            Assert.Equal(ObjectState.Started, iis.PoolState("pd"))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyApplicationsWithPddbAndAuthenticationTypeAreValid()
        Using iis As New IisFolder()
            Dim noPddb = iis.AppFolder("a", IisFolder.AuthType("Local"))
            Dim noType = iis.AppFolder("b", IisFolder.Pddb(CONSTR))
            ' Folder c has no authentication:type setting but does have a system.web
            ' authentication element, and is still expected to be valid.
            Dim modeNone = iis.AppFolder("c", IisFolder.Pddb(CONSTR),
                                         <system.web><authentication mode="None"/></system.web>)
            Using server As New ServerManager()
                For Each folder In {noPddb, noType, modeNone}
                    ' The applications are added straight through ServerManager, so nothing in
                    ' their web.config comes from WebApp.Create.
                    server.Sites(IisFolder.SITE).Applications.Add("/" & Path.GetFileName(folder), folder).ApplicationPoolName = "DefaultAppPool"
                Next
                server.CommitChanges()
            End Using

            ' The root application points at the temporary root, which holds no web.config, so it
            ' is expected to be invalid.
            Assert.False(iis.ReadApp("/").IsValid)
            Assert.False(iis.ReadApp("/a").IsValid)
            Assert.False(iis.ReadApp("/b").IsValid)
            Assert.True(iis.ReadApp("/c").IsValid)
        End Using
    End Sub

End Class
