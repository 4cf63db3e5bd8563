' Reports the application's version and writes errors and notes to a log file. GetVersion takes
' the assembly's file version and raises it to at least the BaseVersion metadata value, failing if
' that metadata is absent. LogError and LogInfo both append to one shared log file.
' UnhandledException logs a dispatcher exception, shows its message, then ends the process.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Threading

Public Class App
    Const LOG_FILE As String = "setup.log.txt"

    Public Shared Function GetVersion() As Version
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(GetType(App).Assembly.Location)
        Dim build_version As Version
        Dim base_version As Version


        build_version = New Version(info.FileVersion)

        ' Make sure the build was greater than the base version
        base_version = GetBaseVersion()
        If build_version <= base_version Then build_version = base_version

        Return build_version
    End Function

    Friend Shared Sub LogError(ex As Exception)
        ' The relative file name resolves against the current directory, and each entry is framed
        ' by line breaks.
        File.AppendAllText(LOG_FILE, vbCrLf & ex.ToString & vbCrLf)
    End Sub

    Friend Shared Sub LogInfo(text As String)
        File.AppendAllText(LOG_FILE, vbCrLf & text & vbCrLf)
    End Sub

    Private Shared Function GetBaseVersion() As Version
        Dim app_assembly As Reflection.Assembly = GetType(App).Assembly

        ' The key matches case-insensitively, the first match wins, and its value must parse as a
        ' Version.
        For Each attr As AssemblyMetadataAttribute In app_assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)()
            If String.Equals(attr.Key, "BaseVersion", StringComparison.OrdinalIgnoreCase) Then
                Return New Version(attr.Value)
            End If
        Next

        Throw New ApplicationException("BaseVersion not found.")
    End Function

    Private Sub UnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs)
        LogError(e.Exception)
        MessageBox.Show($"Unhandled Exception: {e.Exception.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        ' Ends the process at once with exit code 1, so that a caller sees the failure.
        Environment.Exit(1)
    End Sub

End Class
