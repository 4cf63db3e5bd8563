''' <summary>
''' Coordinates one setup run: it owns the web server view, the application installer and the
''' database installer, and routes their messages to the wizard. Execute picks install or upgrade
''' from the Install flag. Either path handles the database before the application, stops at the
''' first failure and reports it on the wizard. Each step is wrapped so that an exception is logged
''' with its full text and the matching rollback runs, while a plain False result skips rollback.
''' The summary methods rebuild a grid from both installers.
''' </summary>
Public NotInheritable Class Setup

    Friend Sub New(ByVal wizard As Wizard)

        ' Each installer receives this Setup and reaches the wizard, the web server and the other
        ' installer through it.
        _Wizard = wizard
        _Web = New WebServer
        _Application = New ApplicationInstaller(Me)
        _Database = New DatabaseInstaller(Me)
        _ProductVersion = $"LorroZa v{App.GetVersion()}"

    End Sub

    ''' <summary>
    ''' Defaults to true; when it is false, Execute runs the upgrade path.
    ''' </summary>
    Public Property Install As Boolean = True

    Public ReadOnly Property Application As ApplicationInstaller
    Public ReadOnly Property Database As DatabaseInstaller
    Public ReadOnly Property Web As WebServer
    Public ReadOnly Property ProductVersion As String

    Friend ReadOnly Property Wizard As Wizard

    Friend Function Execute() As Boolean

        If Not Install Then
            Return ExecuteUpgrade()
        End If

        Return ExecuteInstall()

    End Function

    Friend Sub AppendError()
        Wizard.AppendError()
    End Sub

    Friend Sub AppendError(ByVal msg As String)
        Wizard.AppendError(msg)
    End Sub

    Friend Sub AppendInfo()
        Wizard.AppendInfo()
    End Sub

    Friend Sub AppendInfo(ByVal msg As String)
        Wizard.AppendInfo(msg)
    End Sub

    Friend Sub AppendInfoBold(ByVal msg As String)
        Wizard.AppendInfoBold(msg)
    End Sub

    Friend Sub AppendInfoLink(ByVal text As String, ByVal url As String)
        Wizard.AppendInfoLink(text, url)
    End Sub

    Friend Sub SetAction(ByVal msg As String)
        Wizard.SetAction(msg)
    End Sub

    Friend Sub SetInstallSettings(ByVal grid As Windows.Controls.Grid)

        ' Both collections are cleared because the grid helpers place each element on the last row
        ' definition, so leftover rows would push the new summary below old content.
        grid.Children.Clear()
        grid.RowDefinitions.Clear()

        Application.AddInstallSettings(grid)
        Database.AddInstallSettings(grid)

    End Sub

    Friend Sub SetUpgradeSettings(ByVal grid As Windows.Controls.Grid)

        grid.Children.Clear()
        grid.RowDefinitions.Clear()

        ' Web.Populate runs before the rows are built, so any values it writes into this Setup
        ' appear in the upgrade summary.
        Web.Populate(Me)

        Application.AddUpgradeSettings(grid)
        Database.AddUpgradeSettings(grid)

    End Sub

    Private Function ExecuteInstall() As Boolean

        SetAction("Installing Database ...")
        ' The database goes first; when it fails, the application step never starts.
        If Not InstallDatabase() Then
            AppendError()
            AppendError("Database installation failed.")
            SetAction("Database Installation Failed")
            Return False
        End If

        SetAction("Installing Application ...")
        If Not InstallApplication() Then
            AppendError()
            AppendError("Application installation failed.")
            SetAction("Application Installation Failed")
            Return False
        End If

        AppendInfo()
        AppendInfoBold("Installation successful.")
        SetAction("Installation Successful")

        AppendInfo()
        AppendInfoLink("Click here to open the application.",
                        $"http://localhost:/{Application.AppName}/manage")

        Return True

    End Function

    Private Function ExecuteUpgrade() As Boolean

        SetAction("Upgrading Database ...")
        ' Database.Upgrade stops the application pool first, so the database is upgraded while the
        ' application is down.
        If Not UpgradeDatabase() Then
            AppendError()
            AppendError("Database upgrade failed.")
            SetAction("Database Upgrade Failed")
            Return False
        End If

        SetAction("Upgrading Application ...")
        If Not UpgradeApplication() Then
            AppendError()
            AppendError("Application upgrade failed.")
            SetAction("Application Upgrade Failed")
            Return False
        End If

        AppendInfo()
        AppendInfo("Upgrade successful.")
        SetAction("Upgrade Successful")

        AppendInfo()
        AppendInfoLink("Click here to open the application.",
                       $"http://localhost:/{Application.AppName}/manage")


        Return True

    End Function

    Private Function InstallApplication() As Boolean

        AppendInfo()
        AppendInfoBold("Installing application ...")
        AppendInfo()

        Try

            Return Application.Install()

        Catch ex As Exception
            AppendError()
            AppendError(ex.ToString())
            Application.InstallRollback()
            Return False
        End Try

    End Function

    Private Function InstallDatabase() As Boolean

        AppendInfoBold("Installing database ...")

        Try

            Return Database.Install()

        Catch ex As Exception
            AppendError()
            AppendError(ex.ToString())
            ' Rollback runs only on an exception; a False return from Install leaves no rollback.
            Database.InstallRollback()
            Return False
        End Try

    End Function

    Private Function UpgradeApplication() As Boolean

        AppendInfo()
        AppendInfoBold("Upgrading application ...")
        AppendInfo()

        Try

            Return Application.Upgrade()

        Catch ex As Exception
            AppendError()
            AppendError(ex.ToString())
            Application.UpgradeRollback()
            Return False
        End Try

    End Function

    Private Function UpgradeDatabase() As Boolean

        AppendInfo()
        AppendInfoBold("Upgrading database ...")
        AppendInfo()

        Try

            Return Database.Upgrade()

        Catch ex As Exception
            AppendError()
            AppendError(ex.ToString())
            Database.UpgradeRollback()
            Return False
        End Try

    End Function

End Class
