' Holds the database choices a setup wizard collects, checks them, turns them into summary rows
' and a SqlClient connection string, and hands the actual install or upgrade to PDDBX. Two
' credential groups are kept apart: the CS_ properties describe how the installed application will
' connect, and the DBX_ properties describe the account that runs the installation itself. Setters
' raise PropertyChanged through InstallerBase so bound controls refresh, and derived flags are
' raised together with the values they depend on. Setup calls Install or Upgrade and, when one
' throws, the matching rollback.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Windows.Controls

Public NotInheritable Class DatabaseInstaller
    Inherits InstallerBase

    Private _databaseName As String
    Private _CS_sqlAuth As Boolean
    ''' <summary>
    ''' Starts true, so the account running this process is the default for the installation.
    ''' </summary>
    Private _DBX_windows As Boolean = True
    Private _DBX_runAs As Boolean
    Private _DBX_sqlAuth As Boolean

    Public Property Server As String
    Public Property Database As String
        Set(value As String)
            ' Trimming here means the checks and the connection string see the name without
            ' surrounding spaces; a null value stays null, and the getter turns it into an empty
            ' string so callers never receive Nothing.
            _databaseName = value?.Trim()
            OnPropertyChanged(NameOf(Database))
        End Set
        Get
            Return If(_databaseName, String.Empty)
        End Get
    End Property

    Public Property CS_SqlAuth As Boolean
        Set(value As Boolean)
            _CS_sqlAuth = value
            OnPropertyChanged(NameOf(CS_SqlAuth))
        End Set
        Get
            Return _CS_sqlAuth
        End Get
    End Property

    Public Property CS_Username As String
    Public Property CS_Password As String

    Friend Sub New(ByVal setup As Setup)
        MyBase.New(setup)
    End Sub

    Private ReadOnly Property CS_Auth As String
        Get
            Return If(CS_SqlAuth, "SQL Server", "Windows")
        End Get
    End Property

    Private ReadOnly Property CS_User As String
        Get
            ' With SQL authentication the typed user is shown; otherwise the connection runs as
            ' the application pool, so the pool identity is shown instead.
            Return If(CS_SqlAuth, CS_Username, Setup.Application.PoolIdentity)
        End Get
    End Property

    Public Property DBX_Windows As Boolean
        Set(value As Boolean)
            _DBX_windows = value
            OnPropertyChanged(NameOf(DBX_Windows))
            ' DBX_User_Enabled is derived from the run-as and SQL flags, so each of the three
            ' setters raises it as well; without that, bound controls would keep a stale enabled
            ' state.
            OnPropertyChanged(NameOf(DBX_User_Enabled))
        End Set
        Get
            Return _DBX_windows
        End Get
    End Property

    Public Property DBX_Windows_RunAs As Boolean
        Set(value As Boolean)
            _DBX_runAs = value
            OnPropertyChanged(NameOf(DBX_Windows_RunAs))
            OnPropertyChanged(NameOf(DBX_User_Enabled))
        End Set
        Get
            Return _DBX_runAs
        End Get
    End Property

    Public Property DBX_SqlAuth As Boolean
        Set(value As Boolean)
            _DBX_sqlAuth = value
            OnPropertyChanged(NameOf(DBX_SqlAuth))
            OnPropertyChanged(NameOf(DBX_User_Enabled))
        End Set
        Get
            Return _DBX_sqlAuth
        End Get
    End Property

    Public ReadOnly Property DBX_User_Enabled As Boolean
        Get
            ' True when an explicit account must be typed, either to run as another Windows user
            ' or to log in with SQL authentication; ValidateExecuteSettings uses the same test.
            Return DBX_Windows_RunAs OrElse DBX_SqlAuth
        End Get
    End Property

    Public Property DBX_Username As String
    Public Property DBX_Password As String

    Private ReadOnly Property DBX_Auth As String
        Get
            Return If(DBX_SqlAuth, "SQL Server", "Windows")
        End Get
    End Property

    Private ReadOnly Property DBX_User As String
        Get
            Return If(DBX_Windows, $"{Environment.UserDomainName}\{Environment.UserName}", DBX_Username)
        End Get
    End Property

    Friend Function Install() As Boolean

        ' A new PDDBX is built from the shared Setup on each call, and its result is returned
        ' unchanged.
        Dim tool As New PDDBX(Setup)
        Return tool.Install()

    End Function

    Friend Sub InstallRollback()
    End Sub

    Friend Function Upgrade() As Boolean

        ' The pool is stopped before the upgrade runs; UpgradeRollback starts it again when Setup
        ' catches an exception from this method.
        AppendInfo("Stopping application pool ...")
        WebAppPool.Stop(Setup.Web.SelectedApp.Pool.Name)

        Dim tool As New PDDBX(Setup)
        Return tool.Upgrade()

    End Function

    Friend Sub UpgradeRollback()
        'start the application pool
        AppendInfo("Starting application pool ...")
        WebAppPool.Start(Setup.Web.SelectedApp.Pool.Name)
    End Sub


    Friend Sub AddInstallSettings(ByVal grid As Grid)

        grid.Add("Database")
        grid.Add("Host", Server)
        grid.Add("Name", Database)

        grid.Add("Connection")
        grid.Add("Authentication", CS_Auth)
        ' A newly created pool connects as CS_User, while an existing pool is described by the
        ' username of the pool at Setup.Application.PoolIndex.
        If Setup.Application.CreatePool Then
            grid.Add("Username", CS_User)
        Else
            grid.Add("Identity", Setup.Web.Pools(Setup.Application.PoolIndex).Username)
        End If

        grid.Add("Installation")
        grid.Add("Authentication", DBX_Auth)
        grid.Add("Username", DBX_User)

    End Sub

    Friend Sub AddUpgradeSettings(ByVal grid As Grid)

        grid.Add("Database")
        grid.Add("Host", Server)
        grid.Add("Name", Database)

        grid.Add("Upgrade")
        grid.Add("Authentication", DBX_Auth)
        grid.Add("Username", DBX_User)

    End Sub

    Friend Function ValidateDatabaseSettings() As Boolean

        ' Checks stop at the first failure, so only one error is shown at a time.
        If String.IsNullOrWhiteSpace(Server) Then
            ShowError($"{GetString("DatabaseHost")} Is required.")
            Return False
        End If

        If String.IsNullOrWhiteSpace(Database) Then
            ShowError($"{GetString("DatabaseName")} Is required.")
            Return False
        End If
        ' The setter has already trimmed the name, so ' Master ' is rejected too; the comparison
        ' ignores case under the current culture.
        If Database.Equals("master", StringComparison.CurrentCultureIgnoreCase) Then
            ShowError($"{GetString("DatabaseName")} 'master' is not allowed.")
            Return False
        End If

        Return True

    End Function

    Friend Function ValidateConnectSettings() As Boolean

        ' Credentials are required only with SQL authentication; with Windows authentication the
        ' method always succeeds.
        If CS_SqlAuth Then

            If String.IsNullOrWhiteSpace(CS_Username) Then
                ShowError($"{GetString("CS_Username")} is required.")
                Return False
            End If

            If String.IsNullOrWhiteSpace(CS_Password) Then
                ShowError($"{GetString("CS_Password")} is required.")
                Return False
            End If

        End If

        Return True

    End Function

    Friend Function ValidateExecuteSettings() As Boolean

        If DBX_User_Enabled Then

            If String.IsNullOrWhiteSpace(DBX_Username) Then
                ShowError($"{GetString("DBX_Username")} is required.")
                Return False
            End If

            If String.IsNullOrWhiteSpace(DBX_Password) Then
                ShowError($"{GetString("DBX_Password")} is required.")
                Return False
            End If

        End If

        Return True

    End Function

    Friend Function GetConnectionString() As String

        ' Example: Server db01, Database Docs and Windows authentication give Data
        ' Source=db01;Initial Catalog=Docs;Integrated Security=True, while SQL authentication sets
        ' Integrated Security to False and adds User ID and Password.
        Dim constr As New SqlConnectionStringBuilder With {
            .DataSource = Server,
            .InitialCatalog = Database,
            .IntegratedSecurity = Not CS_SqlAuth
        }

        If CS_SqlAuth Then
            constr.UserID = CS_Username
            constr.Password = CS_Password
        End If

        Return constr.ToString()

    End Function

    Friend Shared Function GetServerNames() As List(Of String)

        Dim list As New List(Of String)

        'enumerate the servers
        Dim names As DataTable = SqlDataSourceEnumerator.Instance.GetDataSources()

        Dim serverNameCol As DataColumn = names.Columns("ServerName")
        Dim instanceCol As DataColumn = names.Columns("InstanceName")
        Dim versionCol As DataColumn = names.Columns("Version")

        For Each row As DataRow In names.Rows

            Dim serverName As String = row(serverNameCol).ToString()
            Dim instance As String = row(instanceCol).ToString()

            Dim version As String = row(versionCol).ToString()

            ' Rows without a version are kept; otherwise the major number must be at least 11, so
            ' 10.50.1600.1 is dropped and 11.0.2100.60 is kept. Version text that Version cannot
            ' parse raises an exception out of this method.
            If String.IsNullOrWhiteSpace(version) OrElse New Version(version).Major >= 11 Then
                If Not String.IsNullOrWhiteSpace(instance) Then
                    list.Add(serverName & "\" & instance)
                Else
                    list.Add(serverName)
                End If
            End If

        Next
        list.Sort()
        ' Inserted after sorting so that (local) always stays first; duplicate names from the
        ' enumerator are kept.
        list.Insert(0, "(local)")

        Return list

    End Function

End Class
