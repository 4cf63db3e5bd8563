Imports System.IO.Compression

''' <summary>
''' Each tool lives in a folder named after the subclass under the current directory, extracted on
''' first use from a zip of the same name.
''' </summary>
Friend MustInherit Class ToolBase

#Region " Constants "

  ''' <summary>
  ''' 300000 ms is 5 minutes. It applies both to the run and again to the wait after Kill.
  ''' </summary>
  Private Const PROCESS_TIMEOUT As Integer = 300000

#End Region

#Region " Fields "

  Protected ReadOnly Setup As Setup

#End Region

#Region " Properties "

  Protected ReadOnly Property Application As ApplicationInstaller
    Get
      Return Me.Setup.Application
    End Get
  End Property
  Protected ReadOnly Property Database As DatabaseInstaller
    Get
      Return Me.Setup.Database
    End Get
  End Property
  Protected ReadOnly Property ToolName As String
    Get
      Return Me.GetType.Name
    End Get
  End Property
  Protected ReadOnly Property ToolPath As String
    Get
      ' Depends on Environment.CurrentDirectory; changing the current directory changes where
      ' tools are found and extracted.
      Return System.IO.Path.Combine(Environment.CurrentDirectory, Me.ToolName)
    End Get
  End Property

#End Region

#Region " Constructor "

  Protected Sub New(setup As Setup)
    Me.Setup = setup
  End Sub

#End Region

#Region " Functions "

  Protected Sub AppendInfo(Optional msg As String = Nothing)
    Me.Setup.AppendInfo(msg)
  End Sub
  Protected Sub AppendError(Optional msg As String = Nothing)
    Me.Setup.AppendError(msg)
  End Sub

#End Region

#Region " Tool Functions "

  ''' <summary>
  ''' Escapes a value for a quoted argument, so that a quote or a trailing backslash in it does not
  ''' end the argument: a"b\ becomes a\"b\\ between the quotes.
  ''' </summary>
  Protected Shared Function Escape(value As String) As String
    value = System.Text.RegularExpressions.Regex.Replace(If(value, String.Empty), "(\\*)""", "$1$1\""")
    Return System.Text.RegularExpressions.Regex.Replace(value, "(\\+)\z", "$1$1")
  End Function

  Protected Sub ExtractTool()
    ' An existing folder is reused without checking its contents, so the zip is not extracted
    ' again.
    If Not System.IO.Directory.Exists(Me.ToolPath) Then
      Dim zipPath = Me.ToolPath & ".zip"
      System.IO.Directory.CreateDirectory(Me.ToolPath)
      ZipFile.ExtractToDirectory(zipPath, Me.ToolPath)
    End If
  End Sub

#End Region

#Region " Process Functions "

  Protected Function RunProcess(args As String, Optional username As String = Nothing, Optional password As String = Nothing) As Integer
    Using proc As New Process()
      proc.StartInfo = Me.GetStartInfo(args, username, password)
      ' Only standard output is captured. A Nothing Data value marks the end of the stream and
      ' is skipped.
      AddHandler proc.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then Me.AppendInfo(e.Data)

      proc.Start()
      proc.BeginOutputReadLine()

      ' On timeout the process is killed and an exception is thrown instead of returning an exit
      ' code.
      If Not proc.WaitForExit(PROCESS_TIMEOUT) Then
        proc.Kill()
        proc.WaitForExit(PROCESS_TIMEOUT)
        Throw New Exception(String.Format("{0} process timed out.", Me.ToolName))
      End If

      Return proc.ExitCode
    End Using
  End Function

  Private Function GetStartInfo(args As String, username As String, password As String) As ProcessStartInfo
    Dim exePath = System.IO.Path.Combine(Me.ToolPath, System.IO.Path.ChangeExtension(Me.ToolName, ".exe"))
    Dim ret As New ProcessStartInfo(exePath, args) With {
      .CreateNoWindow = True,
      .RedirectStandardOutput = True,
      .UseShellExecute = False,
      .WorkingDirectory = Me.ToolPath
    }

    ' Credentials are applied only when both values are non-blank. "corp\svc" splits at the
    ' first backslash into Domain "CORP" and UserName "svc".
    If Not String.IsNullOrWhiteSpace(username) AndAlso Not String.IsNullOrWhiteSpace(password) Then
      Dim i = username.IndexOf("\")
      If i < 0 Then
        ret.UserName = username
      Else
        ret.Domain = username.Substring(0, i).ToUpper()
        ret.UserName = username.Substring(i + 1)
      End If
      ' ProcessStartInfo.Password takes a SecureString, so the password is copied in character
      ' by character.
      ret.Password = New System.Security.SecureString()
      For Each c In password
        ret.Password.AppendChar(c)
      Next
    End If

    Return ret
  End Function

#End Region

End Class
