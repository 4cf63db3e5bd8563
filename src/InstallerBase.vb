' Base for the installer classes: it keeps the shared Setup, forwards log messages and errors to
' it, raises PropertyChanged for data binding, and looks up display text in the application
' resources.
Imports System.ComponentModel
Imports System.Windows

Public MustInherit Class InstallerBase
    Implements INotifyPropertyChanged

    Protected ReadOnly Setup As Setup

    Protected Sub New(ByVal setup As Setup)
        Me.Setup = setup
    End Sub

    Protected Sub AppendError()
        Setup.AppendError()
    End Sub

    Protected Sub AppendError(ByVal msg As String)
        Setup.AppendError(msg)
    End Sub

    Protected Sub AppendInfo()
        Setup.AppendInfo()
    End Sub

    Protected Sub AppendInfo(ByVal msg As String)
        Setup.AppendInfo(msg)
    End Sub

    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' FindResource throws when the key is missing, so every key passed here must exist in the
    ''' application resources.
    ''' </summary>
    Protected Function GetString(ByVal key As String) As String
        Return CStr(Application.Current.FindResource(key))
    End Function

    Protected Sub ShowError(ByVal msg As String)
        Setup.Wizard.ShowError(msg)
    End Sub

End Class
