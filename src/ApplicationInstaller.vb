' Holds the settings collected for installing or upgrading a web application and carries out the
' install and upgrade steps. The AppName, BasePath and PoolName setters trim input and raise
' change notifications for the derived FullPath and CreatePool. The AppName setter also copies the
' name into the pool name and database name while those are blank or still equal the previous
' name. Validate methods each check one group of settings and stop at the first error they show,
' and AddInstallSettings and AddUpgradeSettings write a summary into a grid. Install and Upgrade
' run their steps in a fixed order, each step records itself in Operations, and the rollback
' methods undo only recorded steps.
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Controls

''' <summary>
''' Container class for application install settings.
''' </summary>
Public NotInheritable Class ApplicationInstaller
    Inherits InstallerBase
    Private _appName As String
    Private _basePath As String
    Private _poolName As String
    Private _customAccount As Boolean
    Private _isLocalAuth As Boolean
    Private _isAzureAuth As Boolean

    '
    ' Enumeration to track completed operations for custom rollback.
    '
    Private Enum Operation
        BackupFolder
        CreateApp
        CreateAppPool
        ExtractFiles
    End Enum

    ''' <summary>
    ''' Each step adds its value only after its work returns without an exception, so a step that
    ''' throws is not recorded and rollback leaves it alone; being a set, a repeated step is
    ''' recorded once.
    ''' </summary>
    Private ReadOnly Operations As New HashSet(Of Operation)

    Private _SiteName As String
    Private _LicenseKey As String
    Private _PoolIndex As Integer
    Private _PoolUsername As String
    Private _PoolPassword As String
    Private _IsWindowsAuth As Boolean
    Private _ApplicationID As String
    Private _TenantID As String
    Private _ProxyURL As String
    Private _ProxyPort As String
    Private _ProxyUsername As String
    Private _ProxyPassword As String
    Private _AdminEmail As String
    Private _AdminUsername As String
    Private _AdminPassword As String

    Public Property SiteName As String
        Get
            Return _SiteName
        End Get
        Set(ByVal value As String)
            _SiteName = value
        End Set
    End Property

    Public Property AppName As String
        Get
            Return If(_appName, String.Empty)
        End Get
        Set(value As String)
            ' The old name is kept so the checks below can tell whether PoolName and the database
            ' name still follow the app name: with app and pool both "Alpha", renaming the app to
            ' "Beta" makes the pool "Beta", but a pool the user typed as "Shared" stays "Shared".
            Dim prev = _appName
            ' A Nothing value stays Nothing here, and the getter then returns an empty string.
            _appName = value?.Trim()
            OnPropertyChanged("AppName")
            ' FullPath is computed from AppName and has no field of its own, so bindings must be
            ' told it changed.
            OnPropertyChanged("FullPath")
            If String.IsNullOrWhiteSpace(PoolName) OrElse String.Equals(PoolName, prev) Then
                PoolName = AppName
            End If
            If String.IsNullOrWhiteSpace(Setup.Database.Database) OrElse String.Equals(Setup.Database.Database, prev) Then
                Setup.Database.Database = AppName
            End If
        End Set
    End Property

    Public Property BasePath As String
        Get
            Return If(_basePath, String.Empty)
        End Get
        Set(value As String)
            _basePath = value?.Trim()
            OnPropertyChanged("BasePath")
            OnPropertyChanged("FullPath")
        End Set
    End Property

    ''' <summary>
    ''' Example: BasePath "C:\apps" and AppName "Alpha" give "C:\apps\Alpha". A blank BasePath gives
    ''' an empty string, and a blank name or one with characters from WebApp.InvalidPathChars falls
    ''' back to BasePath, so Path.Combine only receives names that pass that check.
    ''' </summary>
    Public ReadOnly Property FullPath As String
        Get
            If String.IsNullOrWhiteSpace(BasePath) Then
                Return String.Empty
            ElseIf String.IsNullOrWhiteSpace(AppName) Then
                Return BasePath
            ElseIf AppName.IndexOfAny(WebApp.InvalidPathChars) >= 0 Then
                Return BasePath
            Else
                ' GetFullPath makes the combined path absolute, resolving a relative BasePath
                ' against the current directory.
                Return Path.GetFullPath(Path.Combine(BasePath, AppName))
            End If
        End Get
    End Property

    Public Property LicenseKey As String
        Get
            Return _LicenseKey
        End Get
        Set(value As String)
            _LicenseKey = value
        End Set
    End Property

    Public Property PoolIndex As Integer
        Get
            Return _PoolIndex
        End Get
        Set(value As Integer)
            _PoolIndex = value
        End Set
    End Property

    Public Property PoolName As String
        Get
            Return If(_poolName, String.Empty)
        End Get
        Set(value As String)
            _poolName = value?.Trim()
            OnPropertyChanged("PoolName")
            OnPropertyChanged("CreatePool")
        End Set
    End Property

    Public ReadOnly Property CreatePool As Boolean
        Get
            ' A negative PoolIndex means a new pool; zero or more selects an entry of
            ' Setup.Web.Pools, as AddInstallSettings reads it.
            Return PoolIndex < 0
        End Get
    End Property

    Public Property CustomAccount As Boolean
        Get
            ' Reads False whenever an existing pool is chosen, even if the stored flag is True, so
            ' pool credentials are then ignored by CreateAppPool, PoolIdentity and pool
            ' validation.
            Return _customAccount AndAlso CreatePool
        End Get
        Set(value As Boolean)
            _customAccount = value
            OnPropertyChanged("CustomAccount")
        End Set
    End Property

    Public Property PoolUsername As String
        Get
            Return _PoolUsername
        End Get
        Set(value As String)
            _PoolUsername = value
        End Set
    End Property

    Public Property PoolPassword As String
        Get
            Return _PoolPassword
        End Get
        Set(value As String)
            _PoolPassword = value
        End Set
    End Property

    Friend ReadOnly Property PoolIdentity As String
        Get

            ' This is the text shown in the summary; "Network Service" is only a label here and is
            ' not passed to WebAppPool.Create.
            If CustomAccount Then
                Return PoolUsername
            End If
            Return "Network Service"
        End Get
    End Property

    Public Property IsAzureAuth As Boolean
        Get
            Return _isAzureAuth
        End Get
        Set(value As Boolean)
            _isAzureAuth = value
            OnPropertyChanged(NameOf(IsAzureAuth))
        End Set
    End Property

    Public Property IsWindowsAuth As Boolean
        Get
            Return _IsWindowsAuth
        End Get
        Set(value As Boolean)
            _IsWindowsAuth = value
        End Set
    End Property

    Public Property IsLocalAuth As Boolean
        Get
            Return _isLocalAuth
        End Get
        Set(value As Boolean)
            _isLocalAuth = value
            OnPropertyChanged(NameOf(IsLocalAuth))
        End Set
    End Property

    Public Property ApplicationID As String
        Get
            Return _ApplicationID
        End Get
        Set(value As String)
            _ApplicationID = value
        End Set
    End Property

    Public Property TenantID As String
        Get
            Return _TenantID
        End Get
        Set(value As String)
            _TenantID = value
        End Set
    End Property

    Public Property ProxyURL As String
        Get
            Return _ProxyURL
        End Get
        Set(value As String)
            _ProxyURL = value
        End Set
    End Property

    Public Property ProxyPort As String
        Get
            Return _ProxyPort
        End Get
        Set(value As String)
            _ProxyPort = value
        End Set
    End Property

    Public Property ProxyUsername As String
        Get
            Return _ProxyUsername
        End Get
        Set(value As String)
            _ProxyUsername = value
        End Set
    End Property

    Public Property ProxyPassword As String
        Get
            Return _ProxyPassword
        End Get
        Set(value As String)
            _ProxyPassword = value
        End Set
    End Property

    Public Property AdminEmail As String
        Get
            Return _AdminEmail
        End Get
        Set(value As String)
            _AdminEmail = value
        End Set
    End Property

    Public Property AdminUsername As String
        Get
            Return _AdminUsername
        End Get
        Set(value As String)
            _AdminUsername = value
        End Set
    End Property

    Public Property AdminPassword As String
        Get
            Return _AdminPassword
        End Get
        Set(value As String)
            _AdminPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to creating a new pool with Windows authentication, and starts from the base path
    ''' and site chosen in Setup.Web; SiteName is Nothing when no site is selected.
    ''' </summary>
    Friend Sub New(setup As Setup)
        MyBase.New(setup)
        PoolIndex = -1
        IsWindowsAuth = True
        BasePath = setup.Web.BasePath
        SiteName = setup.Web.SelectedSite?.Name
    End Sub

    ''' <summary>
    ''' Steps run as files, pool, application, authentication, administrator. An exception from the
    ''' first three propagates out, while authentication or administrator failure returns False;
    ''' either way the completed steps stay until InstallRollback undoes them.
    ''' </summary>
    Friend Function Install() As Boolean
        ' Extract app files.
        ExtractAppFiles(FullPath)

        ' Create optional app pool.
        If CreatePool Then
            ' Runs before CreateApplication, which is given PoolName.
            CreateAppPool()
        End If

        ' Create application.
        CreateApplication()

        ' Authentication and administrator setup are not recorded in Operations, so
        ' InstallRollback does not undo them.
        If Not ConfigureAuth() Then
            Return False
        End If

        ' Add administrator
        If Not ConfigureAdmin() Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Undoes in reverse order of creation: application, then pool, then files. Each delete checks
    ''' Operations, so after a partial failure only what was actually made is removed.
    ''' </summary>
    Friend Sub InstallRollback()
        DeleteApplication()
        DeleteAppPool()
        ' DeleteAppFiles logs rather than rethrows, so a failed delete does not abort the
        ' rollback.
        DeleteAppFiles(FullPath)
    End Sub

    ''' <summary>
    ''' Moves the existing folder aside to "&lt;path&gt;.bak", extracts the new files into the same
    ''' path, configures authentication, updates the application and starts its pool. If
    ''' ConfigureAuth returns False, the backup stays and UpgradeRollback can restore it.
    ''' </summary>
    Friend Function Upgrade() As Boolean
        ' Back up app folder.
        BackupAppFolder(Setup.Web.SelectedApp.Path)
        ' Extract app files.
        ExtractAppFiles(Setup.Web.SelectedApp.Path)

        If Not ConfigureAuth() Then
            Return False
        End If

        ' Update application properties.
        WebApp.Update(SiteName, AppName, Setup.Web.SelectedApp.ConnectionString)

        ' Start application pool.
        AppendInfo()
        AppendInfo("Starting application pool ...")
        WebAppPool.Start(Setup.Web.SelectedApp.Pool.Name)

        Return True
    End Function

    ''' <summary>
    ''' The pool is stopped before the folder is restored and started again afterwards, whether or
    ''' not a backup was recorded.
    ''' </summary>
    Friend Sub UpgradeRollback()
        ' Stop app pool.
        AppendInfo("Stopping application pool ...")
        WebAppPool.Stop(Setup.Web.SelectedApp.Pool.Name)
        ' Restore app folder.
        RestoreAppFolder(Setup.Web.SelectedApp.Path)
        ' Start app pool.
        AppendInfo("Starting application pool ...")
        WebAppPool.Start(Setup.Web.SelectedApp.Pool.Name)
    End Sub

    ''' <summary>
    ''' Sections are added in the order application, pool, authentication, administrator. No
    ''' password is ever added to the grid.
    ''' </summary>
    Friend Sub AddInstallSettings(grid As Grid)
        '
        ' Add application setings.
        '
        grid.Add("Application")
        grid.Add("Site", SiteName)
        grid.Add("Name", AppName)
        grid.Add("Path", FullPath)

        '
        ' Add pool settings.
        '
        grid.Add("Application Pool")
        grid.Add("Name", PoolName)
        If CreatePool Then
            grid.Add("Identity", PoolIdentity)
        Else
            ' Only reached when PoolIndex is zero or more, since CreatePool is False then.
            grid.Add("Identity", Setup.Web.Pools(PoolIndex).Username)
        End If

        '
        ' Add authentication settings.
        '
        Dim mode As String
        ' Azure takes priority over Local; IsWindowsAuth is not read, and Windows is the fallback
        ' when neither flag is set.
        If IsAzureAuth Then
            mode = "Azure Active Directory"
        ElseIf IsLocalAuth Then
            mode = "Local"
        Else
            mode = "Windows"
        End If
        grid.Add("Authentication")
        grid.Add("Mode", mode)
        If IsAzureAuth Then
            grid.Add(GetString("AppID"), ApplicationID)
            grid.Add(GetString("TenantID"), TenantID)
            ' Proxy rows appear only when a proxy URL is set, and the username only when given.
            If Not String.IsNullOrWhiteSpace(ProxyURL) Then
                grid.Add("Proxy")
                grid.Add(GetString("ProxyURL"), ProxyURL)
                grid.Add(GetString("ProxyPort"), ProxyPort)
                If Not String.IsNullOrWhiteSpace(ProxyUsername) Then
                    grid.Add(GetString("ProxyUsername"), ProxyUsername)
                End If
            End If
        End If

        '
        ' Add administrator settings.
        '
        grid.Add("Administrator")
        grid.Add(GetString("AdminEmail"), AdminEmail)
        grid.Add(GetString("AdminUsername"), AdminUsername)
    End Sub

    ''' <summary>
    ''' Reads the selection in Setup.Web rather than this object's fields; SelectedSite and
    ''' SelectedApp must not be Nothing, which ValidateUpgradeSettings checks.
    ''' </summary>
    Friend Sub AddUpgradeSettings(grid As Grid)
        '
        ' Add application setings.
        '
        grid.Add("Application")
        grid.Add("Site", Setup.Web.SelectedSite.Name)
        grid.Add("Name", Setup.Web.SelectedApp.Name)
        grid.Add("Path", Setup.Web.SelectedApp.Path)

        '
        ' Add pool settings.
        '
        grid.Add("Application Pool")
        grid.Add("Name", Setup.Web.SelectedApp.Pool.Name)
        grid.Add("Identity", Setup.Web.SelectedApp.Pool.Username)
    End Sub

    ''' <summary>
    ''' Checks run in order, and only the first failure is shown. With "C:\apps" existing, the name
    ''' "Alpha" passes when "C:\apps\Alpha" is missing or empty, since extraction creates the
    ''' folder, but fails when it holds any file or folder.
    ''' </summary>
    Friend Function ValidateAppSettings() As Boolean
        If String.IsNullOrWhiteSpace(SiteName) Then
            ShowError($"{GetString("WebSite")} is required.")
            Return False

        ElseIf String.IsNullOrWhiteSpace(AppName) Then
            ShowError($"{GetString("AppName")} is required.")
            Return False

        ElseIf AppName.IndexOfAny(WebApp.InvalidPathChars) >= 0 Then
            Dim chars = String.Join(" ", New String(WebApp.InvalidPathChars))
            ShowError($"{GetString("AppName")} may not contain: {chars}")
            Return False

        ElseIf String.IsNullOrWhiteSpace(BasePath) Then
            ShowError($"{GetString("DestFolder")} is required.")
            Return False

        ElseIf BasePath.StartsWith("\\") Then
            ShowError($"{GetString("DestFolder")} must not be a UNC path.")
            Return False

        ElseIf Not Directory.Exists(BasePath) Then
            ShowError($"{GetString("DestFolder")} does not exist.")
            Return False

        ElseIf Directory.Exists(FullPath) AndAlso Directory.EnumerateFileSystemEntries(FullPath).Any() Then
            ShowError($"{ GetString("AppPath") } must be an empty folder.{vbCrLf}Select a different {GetString("AppName")} or {GetString("DestFolder")}.")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A pool name is required even when an existing pool is chosen; credentials are checked only
    ''' for a new pool with a custom account.
    ''' </summary>
    Friend Function ValidateAppPoolSettings() As Boolean
        If String.IsNullOrWhiteSpace(PoolName) Then
            ShowError($"{GetString("AppPool")} is required.")
            Return False
        ElseIf CreatePool AndAlso CustomAccount Then
            If String.IsNullOrWhiteSpace(PoolUsername) Then
                ShowError($"{GetString("PoolUsername")} is required.")
                Return False
            ElseIf String.IsNullOrWhiteSpace(PoolPassword) Then
                ShowError($"{GetString("PoolPassword")} is required.")
                Return False
            End If
        End If

        Return True
    End Function

    Friend Function ValidateAuthSettings() As Boolean
        ' Each ID must be non-blank and parse as a GUID; parsedId is only a scratch target and its
        ' value is discarded.
        If IsAzureAuth Then
            If String.IsNullOrWhiteSpace(ApplicationID) Then
                ShowError($"{GetString("AppID")} is required.")
                Return False
            End If
            Dim parsedId As Guid
            If Not Guid.TryParse(ApplicationID, parsedId) Then
                ShowError($"{GetString("AppID")} must be a valid GUID.")
                Return False
            End If
            If String.IsNullOrWhiteSpace(TenantID) Then
                ShowError($"{GetString("TenantID")} is required.")
                Return False
            End If
            If Not Guid.TryParse(TenantID, parsedId) Then
                ShowError($"{GetString("TenantID")} must be a valid GUID.")
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs only when a proxy URL is set. The port must parse as an Int32, so "8080" passes but
    ''' "80a" or a blank port fails, and zero or negative numbers also pass. A password is required
    ''' only when a username is given.
    ''' </summary>
    Friend Function ValidateProxySettings() As Boolean
        If Not String.IsNullOrWhiteSpace(ProxyURL) Then
            Dim port As Integer
            If Not Integer.TryParse(ProxyPort, port) Then
                ShowError($"{GetString("ProxyPort")} must be a valid integer.")
                Return False
            End If
            If Not String.IsNullOrWhiteSpace(ProxyUsername) Then
                If String.IsNullOrWhiteSpace(ProxyPassword) Then
                    ShowError($"{GetString("ProxyPassword")} is required.")
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Email and username are always required, and the password only for local authentication.
    ''' </summary>
    Friend Function ValidateAdminSettings() As Boolean
        If String.IsNullOrWhiteSpace(AdminEmail) Then
            ShowError($"{GetString("AdminEmail")} is required.")
            Return False
        End If
        If String.IsNullOrWhiteSpace(AdminUsername) Then
            ShowError($"{GetString("AdminUsername")} is required.")
            Return False
        End If
        If IsLocalAuth AndAlso String.IsNullOrWhiteSpace(AdminPassword) Then
            ShowError($"{GetString("AdminPassword")} is required.")
            Return False
        End If

        Return True
    End Function

    Friend Function ValidateLicenseKey() As Boolean
        If String.IsNullOrWhiteSpace(LicenseKey) Then
            ShowError($"{GetString("LicenseKey")} is required.")
            Return False
        End If

        Return True
    End Function

    Friend Function ValidateUpgradeSettings() As Boolean
        If Setup.Web.SelectedSite Is Nothing Then
            ShowError($"{GetString("WebSite")} is required.")
            Return False
        End If

        If Setup.Web.SelectedApp Is Nothing Then
            ShowError($"{GetString("AppName")} is required.")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Example: "C:\apps\Alpha" becomes "C:\apps\Alpha.bak", replacing any older backup. The step
    ''' is recorded only after the move succeeds.
    ''' </summary>
    Private Sub BackupAppFolder(path As String)
        AppendInfo("Backing up application folder ...")
        MoveFolder(path, path & ".bak")
        Operations.Add(Operation.BackupFolder)
    End Sub

    Private Sub RestoreAppFolder(path As String)
        If Operations.Contains(Operation.BackupFolder) Then
            AppendInfo("Restoring application folder ...")
            ' MoveFolder first deletes the folder at path, which holds the newly extracted files,
            ' and then moves the backup back.
            MoveFolder(path & ".bak", path)
        End If
    End Sub

    ''' <summary>
    ''' Directory.Move throws if the destination exists, so the destination and everything under it
    ''' is deleted first.
    ''' </summary>
    Private Sub MoveFolder(srcPath As String, dstPath As String)
        If Directory.Exists(dstPath) Then
            Directory.Delete(dstPath, True)
        End If
        Directory.Move(srcPath, dstPath)
    End Sub

    Private Sub ExtractAppFiles(path As String)
        AppendInfo("Extracting application files ...")
        ' CreateDirectory does nothing if the folder exists. The archive path is relative and
        ' resolves against the current directory, and ExtractToDirectory throws if a file it would
        ' write already exists.
        Directory.CreateDirectory(path)
        ZipFile.ExtractToDirectory("LorroZa.zip", path)
        Operations.Add(Operation.ExtractFiles)
    End Sub

    Private Sub DeleteAppFiles(path As String)
        ' Deletion runs only if extraction was recorded and the folder still exists. Errors are
        ' logged and not rethrown.
        If Operations.Contains(Operation.ExtractFiles) AndAlso Directory.Exists(path) Then
            AppendInfo("Deleting application files ...")
            Try
                Directory.Delete(path, True)
            Catch ex As Exception
                AppendError(ex.ToString())
                AppendError("Failed to delete application files!")
            End Try
        End If
    End Sub

    Private Sub CreateApplication()
        AppendInfo("Creating application ...")
        ' The connection string is read from Setup.Database at the moment the application is
        ' created.
        WebApp.Create(SiteName, AppName, FullPath, PoolName, Setup.Database.GetConnectionString())
        Operations.Add(Operation.CreateApp)
    End Sub

    Private Function ConfigureAuth() As Boolean
        ' During install SetAuthMode is called with no argument, otherwise with False, and its
        ' result is passed straight back.
        If Setup.Install Then
            Return New PDSEC(Setup).SetAuthMode()
        Else
            Return New PDSEC(Setup).SetAuthMode(False)
        End If

    End Function

    Private Function ConfigureAdmin() As Boolean
        Return New PDSEC(Setup).AddAdmin
    End Function

    Private Function SetLicenseKey() As Boolean
        Return New PDSEC(Setup).SetLicenseKey()
    End Function

    Private Sub DeleteApplication()
        If Operations.Contains(Operation.CreateApp) Then
            AppendInfo("Removing application ...")
            ' Removal uses the current SiteName and AppName, so it targets whatever those hold
            ' when rollback runs.
            WebApp.Remove(SiteName, AppName)
        End If
    End Sub

    Private Sub CreateAppPool()
        AppendInfo("Creating application pool ...")
        ' Without a custom account the pool is created with Nothing for both username and
        ' password.
        If CustomAccount Then
            WebAppPool.Create(PoolName, PoolUsername, PoolPassword)
        Else
            WebAppPool.Create(PoolName, Nothing, Nothing)
        End If
        Operations.Add(Operation.CreateAppPool)
    End Sub

    Private Sub DeleteAppPool()
        ' Also requires CreatePool, so a pool the user chose from existing ones is never removed.
        If Operations.Contains(Operation.CreateAppPool) AndAlso CreatePool Then
            AppendInfo("Removing application pool ...")
            WebAppPool.Remove(PoolName)
        End If
    End Sub

End Class
