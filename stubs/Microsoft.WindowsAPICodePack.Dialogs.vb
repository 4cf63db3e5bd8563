' Stand-in for Microsoft.WindowsAPICodePack.Dialogs (the common file dialogs of the Windows API
' Code Pack), which the package registry here does not serve. Only the members that the wizard
' calls are here; its folder picker is Windows Forms' FolderBrowserDialog.

Imports System.Windows.Forms

Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum CommonFileDialogResult
        None
        Ok
        Cancel
    End Enum

    Public Class CommonOpenFileDialog
        Implements IDisposable

        Public Property InitialDirectory As String
        Public Property Title As String
        Public Property EnsureFileExists As Boolean
        Public Property EnsurePathExists As Boolean
        Public Property EnsureValidNames As Boolean
        Public Property IsFolderPicker As Boolean
        Public Property Multiselect As Boolean
        Public ReadOnly Property FileName As String

        ''' <summary>
        ''' Lets the user pick one existing folder, starting at InitialDirectory; FileName is set
        ''' only when the result is Ok.
        ''' </summary>
        Public Function ShowDialog() As CommonFileDialogResult
            Using dialog As New FolderBrowserDialog With {.SelectedPath = InitialDirectory, .Description = Title}
                If dialog.ShowDialog() <> DialogResult.OK Then Return CommonFileDialogResult.Cancel
                _FileName = dialog.SelectedPath
                Return CommonFileDialogResult.Ok
            End Using
        End Function

        ''' <summary>
        ''' Holds nothing: ShowDialog releases its dialog when it closes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
