' Reads one IIS application through Microsoft.Web.Administration and exposes its name, physical
' path, pool and the database named by its pddb connection string. Shared methods create, remove
' or update an application and write that connection string. The constructor stops early when the
' name, the path or the connection string is missing, which leaves the database fields and
' Settings unset and IsValid false. Populate copies a valid application's values into a Setup for
' an upgrade.
Imports System.Runtime.CompilerServices
Imports Microsoft.Web.Administration
Imports System.Data.SqlClient

Public NotInheritable Class WebApp

    Friend Sub New(ByVal app As Application, ByVal pool As WebAppPool)

        Me.Pool = pool

        Name = GetName(app)
        Path = GetPath(app)

        ' The site root and applications without a virtual directory are skipped here.
        If String.IsNullOrWhiteSpace(Name) OrElse String.IsNullOrWhiteSpace(Path) Then
            Return
        End If

        Dim config As Configuration = app.GetWebConfiguration()

        ConnectionString = GetConnectionString(config)
        If String.IsNullOrWhiteSpace(ConnectionString) Then
            Return
        End If

        ' The builder parses the stored text, and its DataSource and InitialCatalog become
        ' DatabaseHost and DatabaseName.
        Dim connection As New SqlConnectionStringBuilder(ConnectionString)

        DatabaseHost = connection.DataSource
        DatabaseName = connection.InitialCatalog

        Settings = New WebAuthSettings(config)
        ' IsValid is read-only, so it is set through its backing field and mirrors
        ' WebAuthSettings.IsValid.
        _IsValid = Settings.IsValid

    End Sub

    Public Property Name As String
    Public Property Path As String
    Public Property Pool As WebAppPool
    Public Property DatabaseHost As String
    Public Property DatabaseName As String

    Friend Property ConnectionString As String
    Friend Property Settings As WebAuthSettings
    Friend ReadOnly Property IsValid As Boolean

    Friend Shared ReadOnly Property InvalidPathChars As Char()
        Get
            Return ApplicationCollection.InvalidApplicationPathCharacters()
        End Get
    End Property

    Friend Shared Sub Create(ByVal siteName As String,
                             ByVal appName As String,
                             ByVal fullPath As String,
                             ByVal poolName As String,
                             ByVal constr As String)

        Using server As New ServerManager

            ' The application path is /appName under the named site; nothing is written until
            ' CommitChanges runs.
            Dim newapp As Application = server.Sites(siteName).
                    Applications.Add($"/{appName}", fullPath)

            newapp.ApplicationPoolName = poolName

            'enable preload for better first load performance
            If newapp.Attributes("preloadEnabled") IsNot Nothing Then
                ' Set only when the attribute lookup returns one, so a schema without
                ' preloadEnabled is left alone.
                newapp.SetAttributeValue("preloadEnabled", True)
            End If

            ' The connection string goes into the new application's web configuration, so its
            ' files must already contain the pddb entry.
            SetConnectionString(newapp, constr)

            server.CommitChanges()

        End Using

    End Sub

    Friend Shared Sub Remove(ByVal siteName As String, ByVal appName As String)

        Using server As New ServerManager

            Dim site As Site = server.Sites(siteName)

            Dim app As Application = site.Applications($"/{appName}")
            ' A missing application is ignored, and CommitChanges still runs.
            If app IsNot Nothing Then
                site.Applications.Remove(app)
            End If

            server.CommitChanges()

        End Using

    End Sub

    Friend Shared Sub Update(ByVal siteName As String, ByVal appName As String, ByVal constr As String)

        Using server As New ServerManager

            Dim app As Application = server.Sites(siteName).Applications($"/{appName}")

            SetConnectionString(app, constr)

            server.CommitChanges()

        End Using

    End Sub

    Friend Sub Populate(setup As Setup)

        setup.Database.Server = DatabaseHost
        setup.Database.Database = DatabaseName
        setup.Application.AppName = Name
        ' Settings is set only when the constructor passed every early return, so this is meant
        ' for applications whose IsValid is true.
        Settings.Populate(setup.Application)

    End Sub

    Private Shared Function GetName(ByVal app As Application) As String

        Dim appPath As String = app.Path
        ' Example: /docs gives docs, while the root path / gives Nothing, which makes the
        ' constructor return early.
        If appPath Is Nothing OrElse appPath = "/" Then
            Return Nothing
        ElseIf appPath.StartsWith("/") Then
            Return appPath.Substring(1)
        Else
            Return appPath
        End If

    End Function

    Private Shared Function GetPath(ByVal app As Application) As String

        ' Only the first virtual directory is used; with none, the path is Nothing.
        Dim dir As VirtualDirectory = app.VirtualDirectories.FirstOrDefault()
        Return dir?.PhysicalPath

    End Function

    Private Shared Function GetConnectionString(ByVal config As Configuration) As String

        'find the connectionStrings section

        Dim constrs As ConfigurationElementCollection = config.
            GetSection("connectionStrings").
            GetCollection()

        ' Matches an add element whose name is exactly pddb, with case-sensitive comparison; when
        ' nothing matches, the method returns Nothing.
        Dim entry As ConfigurationElement =
            constrs.FirstOrDefault(Function(e)
                                       Return e.ElementTagName.Equals("add") AndAlso
                                              e.GetAttribute("name").Value.Equals("pddb")
                                   End Function)

        Dim attr As ConfigurationAttribute = entry?.GetAttribute("connectionString")

        Return CStr(attr?.Value)

    End Function

    Private Shared Sub SetConnectionString(ByVal app As Application, ByVal constr As String)

        'update connection string

        Dim constrs As ConfigurationElementCollection = app.
            GetWebConfiguration().
            GetSection("connectionStrings").GetCollection()

        ' An "add" entry named "pddb" must already exist in the application's configuration,
        ' because First throws when none is found.
        Dim attr As ConfigurationAttribute = constrs.
            First(Function(e) e.ElementTagName.Equals("add") AndAlso e.GetAttribute("name").Value.Equals("pddb")).
            GetAttribute("connectionString")

        If attr IsNot Nothing Then
            attr.Value = constr
        End If

    End Sub

End Class
