''' <summary>
''' Names the wizard's pages, grouped into options, install steps, upgrade steps and execution, plus
''' three web authentication modes.
''' </summary>
Enum WizardPage
    Options

    Install_Application
    Install_Application_Pool
    Install_Authentication
    Install_Azure_Proxy
    Install_Administrator
    Install_Database
    Install_Database_Connect
    Install_Database_Execute
    Install_Confirm

    Upgrade_Application
    Upgrade_Database
    Upgrade_Confirm

    Execute
End Enum

Enum WebAuthMode
    Windows
    Local
    AzureAD
End Enum
