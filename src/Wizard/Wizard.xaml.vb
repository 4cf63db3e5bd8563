' Runs a paged setup wizard whose pages are the tabs of WizTabControl. Next and Back move between
' them, and Next checks each page's entries through Setup.Application or Setup.Database before
' moving on. The Options page picks the install or upgrade branch from Setup.Install. Slow work
' runs on background threads started by StartTask: listing SQL servers at startup, and running
' Setup.Execute after Finish. Those threads reach the UI only through Dispatcher.Invoke. Progress
' text is split between an info paragraph and an error paragraph so that errors stay below all
' info.
Imports System.ComponentModel
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Imports Microsoft.WindowsAPICodePack.Dialogs

Public Class Wizard

    ''' <summary>
    ''' Both paragraphs live for the window's lifetime and only grow, so info and error lines stay
    ''' grouped in the order each was written.
    ''' </summary>
    Private ReadOnly InfoBlock As Paragraph = New Paragraph With {.Margin = New Thickness(0)}
    Private ReadOnly ErrorBlock As Paragraph = New Paragraph With {.Margin = New Thickness(0)}

    ''' <summary>
    ''' Field initializers run before the constructor body, so Setup gets this window before
    ''' InitializeComponent has created any named controls.
    ''' </summary>
    Private _Setup As New Setup(Me)

    Public ReadOnly Property Setup As Setup
        Get
            Return _Setup
        End Get
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ProgressText.Document.Blocks.Clear()
        ' InfoBlock is added first, so all info output renders above all error output, even if an
        ' error is written earlier.
        ProgressText.Document.Blocks.Add(InfoBlock)
        ProgressText.Document.Blocks.Add(ErrorBlock)
        ' Server discovery runs off the UI thread so the window appears at once, and InitSQL fills
        ' DatabaseHost later.
        StartTask(AddressOf InitSQL)
    End Sub
    ''' <summary>
    ''' The Friend Append overloads may be called from any thread. Each one marshals to the UI
    ''' thread with Dispatcher.Invoke, which blocks the caller until the text is added. The
    ''' parameterless forms add an empty line.
    ''' </summary>
    Friend Sub AppendError()
        Dispatcher.Invoke(Sub() AppendError(New LineBreak()))
    End Sub
    Friend Sub AppendError(ByVal msg As String)
        Dispatcher.Invoke(Sub() AppendError(New Run(msg) With {.Foreground = Brushes.Red}, New LineBreak()))
    End Sub
    Friend Sub AppendInfo()
        Dispatcher.Invoke(Sub() AppendInfo(New LineBreak()))
    End Sub
    Friend Sub AppendInfo(ByVal msg As String)
        Dispatcher.Invoke(Sub() AppendInfo(New Run(msg), New LineBreak()))
    End Sub
    Friend Sub AppendInfoBold(ByVal msg As String)
        Dispatcher.Invoke(Sub() AppendInfo(New Bold(New Run(msg)), New LineBreak()))
    End Sub
    ''' <summary>
    ''' A Hyperlink outside a navigation host does not navigate by itself, so RequestNavigate is
    ''' routed to NavigateLink. If New Uri throws on a malformed url, Dispatcher.Invoke rethrows the
    ''' exception to the caller.
    ''' </summary>
    Friend Sub AppendInfoLink(ByVal text As String, ByVal url As String)
        Dispatcher.Invoke(Sub()
                              Dim hyperlink As New Hyperlink(New Run(text)) With {.NavigateUri = New Uri(url)}
                              AddHandler hyperlink.RequestNavigate, New Navigation.RequestNavigateEventHandler(AddressOf NavigateLink)
                              AppendInfo(hyperlink, New LineBreak())
                          End Sub)
    End Sub
    ''' <summary>
    ''' The lambdas above resolve to these ParamArray overloads because their arguments are Inline
    ''' objects, not strings. They therefore run only on the UI thread.
    ''' </summary>
    Private Sub AppendError(ByVal ParamArray inlines As Inline())
        ErrorBlock.Inlines.AddRange(inlines)
        ProgressText.ScrollToEnd()
    End Sub
    Private Sub AppendInfo(ByVal ParamArray inlines As Inline())
        InfoBlock.Inlines.AddRange(inlines)
        ProgressText.ScrollToEnd()
    End Sub
    Friend Sub SetAction(ByVal msg As String)
        Dispatcher.Invoke(Sub() ProgressLabel.Content = msg)
    End Sub
    ''' <summary>
    ''' Unlike the Append methods, this shows the box directly with the window as owner, so it has
    ''' to be called from the UI thread.
    ''' </summary>
    Friend Sub ShowError(ByVal msg As String)
        MessageBox.Show(Me, msg, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub
    ''' <summary>
    ''' The selected tab index is cast straight to WizardPage, so enum values must match the tab
    ''' order.
    ''' </summary>
    Private Function GetPage() As WizardPage
        Return CType(WizTabControl.SelectedIndex, WizardPage)
    End Function
    ''' <summary>
    ''' The arguments are Cancel, Back, Next and Finish. Options has no Back, and the confirm pages
    ''' swap Next for Finish. Execute disables all four until Execute re-enables Finish. Every other
    ''' page allows all but Finish.
    ''' </summary>
    Private Sub SetPage(ByVal page As WizardPage)
        WizTabControl.SelectedIndex = page
        Select Case page
            Case WizardPage.Options
                SetEnabled(True, False, True, False)
            Case WizardPage.Install_Confirm
                SetEnabled(True, True, False, True)
            Case WizardPage.Upgrade_Confirm
                SetEnabled(True, True, False, True)
            Case WizardPage.Execute
                SetEnabled(False, False, False, False)
            Case Else
                SetEnabled(True, True, True, False)
        End Select
    End Sub
    Private Sub SetEnabled(ByVal enableCancel As Boolean, ByVal enableBack As Boolean, ByVal enableNext As Boolean, ByVal enableFinish As Boolean)
        WizCancel.IsEnabled = enableCancel
        WizBack.IsEnabled = enableBack
        WizNext.IsEnabled = enableNext
        WizFinish.IsEnabled = enableFinish
    End Sub

    ''' <summary>
    ''' Back mirrors Next without validating. From Administrator it returns to Azure_Proxy only when
    ''' IsAzureAuth is set, matching the page Next skips.
    ''' </summary>
    Private Sub WizardBackClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Select Case GetPage()
            Case WizardPage.Install_Application
                SetPage(WizardPage.Options)
            Case WizardPage.Install_Application_Pool
                SetPage(WizardPage.Install_Application)
            Case WizardPage.Install_Authentication
                SetPage(WizardPage.Install_Application_Pool)
            Case WizardPage.Install_Azure_Proxy
                SetPage(WizardPage.Install_Authentication)
            Case WizardPage.Install_Administrator
                If (Setup.Application.IsAzureAuth) Then
                    SetPage(WizardPage.Install_Azure_Proxy)
                Else
                    SetPage(WizardPage.Install_Authentication)
                End If
            Case WizardPage.Install_Database
                SetPage(WizardPage.Install_Administrator)
            Case WizardPage.Install_Database_Connect
                SetPage(WizardPage.Install_Database)
            Case WizardPage.Install_Database_Execute
                SetPage(WizardPage.Install_Database_Connect)
            Case WizardPage.Install_Confirm
                SetPage(WizardPage.Install_Database_Execute)

            Case WizardPage.Upgrade_Application
                SetPage(WizardPage.Options)
            Case WizardPage.Upgrade_Database
                SetPage(WizardPage.Upgrade_Application)
            Case WizardPage.Upgrade_Confirm
                SetPage(WizardPage.Upgrade_Database)
        End Select
    End Sub
    ''' <summary>
    ''' Each step moves on only when its validator returns True. Otherwise the wizard stays on the
    ''' current page.
    ''' </summary>
    Private Sub WizardNextClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Select Case GetPage()
            Case WizardPage.Options
                If (Setup.Install) Then
                    SetPage(WizardPage.Install_Application)
                Else
                    SetPage(WizardPage.Upgrade_Application)
                End If
            Case WizardPage.Install_Application
                If (Setup.Application.ValidateAppSettings()) Then
                    SetPage(WizardPage.Install_Application_Pool)
                End If
            Case WizardPage.Install_Application_Pool
                If (Setup.Application.ValidateAppPoolSettings()) Then
                    SetPage(WizardPage.Install_Authentication)
                End If
            Case WizardPage.Install_Authentication
                If (Setup.Application.ValidateAuthSettings()) Then
                    ' Non-Azure authentication skips the proxy page entirely.
                    If (Setup.Application.IsAzureAuth) Then
                        SetPage(WizardPage.Install_Azure_Proxy)
                    Else
                        SetPage(WizardPage.Install_Administrator)
                    End If
                End If
            Case WizardPage.Install_Azure_Proxy
                If (Setup.Application.ValidateProxySettings()) Then
                    SetPage(WizardPage.Install_Administrator)
                End If
            Case WizardPage.Install_Administrator
                If (Setup.Application.ValidateAdminSettings()) Then
                    SetPage(WizardPage.Install_Database)
                End If
            Case WizardPage.Install_Database
                If (Setup.Database.ValidateDatabaseSettings()) Then
                    SetPage(WizardPage.Install_Database_Connect)
                End If
            Case WizardPage.Install_Database_Connect
                If (Setup.Database.ValidateConnectSettings()) Then
                    SetPage(WizardPage.Install_Database_Execute)
                End If
            Case WizardPage.Install_Database_Execute
                If (Setup.Database.ValidateExecuteSettings()) Then
                    ' The settings control is filled just before the confirm page is shown, so it
                    ' reflects the values that were validated.
                    UpdateSettings()
                    SetPage(WizardPage.Install_Confirm)
                End If

            Case WizardPage.Upgrade_Application
                If (Setup.Application.ValidateUpgradeSettings()) Then
                    SetPage(WizardPage.Upgrade_Database)
                End If
            Case WizardPage.Upgrade_Database
                ' The upgrade branch reuses the install branch's execute-settings check.
                If (Setup.Database.ValidateExecuteSettings()) Then
                    UpdateSettings()
                    SetPage(WizardPage.Upgrade_Confirm)
                End If
        End Select
    End Sub
    Private Sub WizardCancelClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Close()
    End Sub
    ''' <summary>
    ''' Finish serves twice. On a confirm page it starts execution. After Execute relabels it
    ''' "Exit", it shuts the application down.
    ''' </summary>
    Private Sub WizardFinishClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Select Case GetPage()
            Case WizardPage.Install_Confirm, WizardPage.Upgrade_Confirm
                SetPage(WizardPage.Execute)
                StartTask(AddressOf Execute)
            Case WizardPage.Execute
                App.Current.Shutdown()
        End Select
    End Sub
    ''' <summary>
    ''' Runs on a background thread started by WizardFinishClick. Once Setup.Execute returns, the
    ''' indeterminate bar is set to full and only Finish is left enabled.
    ''' </summary>
    Private Sub Execute()
        Setup.Execute()
        Dispatcher.Invoke(Sub()
                              ProgressBar.IsIndeterminate = False
                              ProgressBar.Value = 100
                              WizFinish.Content = "Exit"
                              SetEnabled(False, False, False, True)
                          End Sub)
    End Sub
    ''' <summary>
    ''' The summary control matching the chosen mode is handed to Setup.
    ''' </summary>
    Private Sub UpdateSettings()
        If (Setup.Install) Then
            Setup.SetInstallSettings(InstallSettings)
        Else
            Setup.SetUpgradeSettings(UpgradeSettings)
        End If
    End Sub

    ''' <summary>
    ''' PasswordBox.Password cannot be data-bound, so each change handler copies the value into
    ''' Setup by hand.
    ''' </summary>
    Private Sub AdminPasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Setup.Application.AdminPassword = AdminPassword.Password
    End Sub
    Private Sub CS_PasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Setup.Database.CS_Password = CS_Password.Password
    End Sub
    ''' <summary>
    ''' DBI_Password and DBU_Password both write DBX_Password, so whichever box changed last sets
    ''' the value.
    ''' </summary>
    Private Sub DBI_PasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Setup.Database.DBX_Password = DBI_Password.Password
    End Sub
    Private Sub DBU_PasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Setup.Database.DBX_Password = DBU_Password.Password
    End Sub
    Private Sub PoolPasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Setup.Application.PoolPassword = PoolPassword.Password
    End Sub
    Private Sub ProxyPasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Setup.Application.ProxyPassword = ProxyPassword.Password
    End Sub
    Private Sub NavigateLink(ByVal sender As Object, ByVal e As Navigation.RequestNavigateEventArgs)
        ' The link's absolute URI is started as a process. Marking the event handled stops further
        ' routing.
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The picker opens at the current BasePath, or at Common Documents when that is blank or
    ''' whitespace. BasePath changes only when the dialog returns Ok.
    ''' </summary>
    Private Sub SelectFolderClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Using dialog As New CommonOpenFileDialog()
            If (Not String.IsNullOrWhiteSpace(Setup.Application.BasePath)) Then
                dialog.InitialDirectory = Setup.Application.BasePath
            Else
                dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
            End If
            dialog.Title = "Destination Folder"
            dialog.EnsureFileExists = True
            dialog.EnsurePathExists = True
            dialog.EnsureValidNames = True
            dialog.IsFolderPicker = True
            dialog.Multiselect = False
            If (dialog.ShowDialog() = CommonFileDialogResult.Ok) Then
                Setup.Application.BasePath = dialog.FileName
            End If
        End Using
    End Sub

    Private Sub ToggleMode(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The Finish button's label follows the mode toggle.
        WizFinish.Content = If(Setup.Install, "Install", "Upgrade")
    End Sub
    Private Sub WindowClosing(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim page = GetPage()
        ' Every page before the Execute (Progress) tab asks for confirmation before closing.
        If (page < WizardPage.Execute) Then
            If (MessageBox.Show("Are you sure you want to exit?", "Exit Setup", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes) Then
                e.Cancel = True
            End If
        End If
        ' On the Execute page closing is always refused, so the window cannot close while
        ' execution runs. Leaving goes through Finish and Shutdown instead.
        If (page = WizardPage.Execute) Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Any error is logged and DatabaseHost is left without items. When servers are found, the
    ''' first one is preselected.
    ''' </summary>
    Private Sub InitSQL()
        Try
            Dim srvList As List(Of String) = DatabaseInstaller.GetServerNames()
            Dispatcher.Invoke(Sub()
                                  DatabaseHost.ItemsSource = srvList
                                  DatabaseHost.SelectedIndex = If(srvList.Count > 0, 0, -1)
                              End Sub)
        Catch ex As Exception
            App.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Background threads do not keep the process alive once the application shuts down.
    ''' </summary>
    Private Sub StartTask(ByVal task As ThreadStart)
        Dim thread As New Thread(task)
        thread.IsBackground = True
        thread.Start()
    End Sub
End Class
