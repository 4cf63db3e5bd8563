''' <summary>
''' The class name sets the tool name, so this runs PDDBX\PDDBX.exe.
''' </summary>
Friend NotInheritable Class PDDBX
  Inherits ToolBase

#Region " Constructors "

  Friend Sub New(setup As Setup)
    MyBase.New(setup)
  End Sub

#End Region

#Region " Methods "

  Friend Function Install() As Boolean
    Return Me.Execute(True)
  End Function

  Friend Function Upgrade() As Boolean
    Return Me.Execute(False)
  End Function

  Private Function Execute(install As Boolean) As Boolean
    ExtractTool()

    Dim args As String

    ' Builds, for example: "/sv=SQL01" "/db=PD" /install /nologo /q, with "/un=..." "/pw=..."
    ' inserted before the mode when SQL authentication is used.
    args = String.Format("""/sv={0}"" ""/db={1}""", Escape(Me.Database.Server), Escape(Me.Database.Database))

    If Me.Database.DBX_SqlAuth Then
      args = String.Format("{0} ""/un={1}"" ""/pw={2}""", args, Escape(Me.Database.DBX_Username), Escape(Me.Database.DBX_Password))
    End If

    If install Then
      args = String.Format("{0} /install", args)
    Else
      args = String.Format("{0} /upgrade", args)
    End If

    args = String.Format("{0} /nologo", args)
    args = String.Format("{0} /q", args)

    Dim r As Integer
    ' With RunAs, the tool process itself runs under the DBX account.
    If Me.Database.DBX_Windows_RunAs Then
      r = Me.RunProcess(args, Me.Database.DBX_Username, Me.Database.DBX_Password)
    Else
      r = Me.RunProcess(args)
    End If
    Select Case r
      Case ExitCode.OK
        Return True
      Case ExitCode.Exception
        Me.AppendError(String.Format("{0} encountered an exception.", Me.ToolName))
        Return False
      Case ExitCode.UserAborted
        Me.AppendError(String.Format("{0} was aborted by the user.", Me.ToolName))
        Return False
      Case ExitCode.VersionNotSupported
        Me.AppendError(String.Format("{0} failed because the database version is not supported.", Me.ToolName))
        Return False
      Case Else
        Me.AppendError(String.Format("{0} returned unknown exit code: {1}", Me.ToolName, r))
        Return False
    End Select
  End Function

#End Region

#Region " Internal Enums "

  ''' <summary>
  ''' Values come from declaration order (OK=0 through VersionNotSupported=3) and are compared
  ''' with the tool's exit code. Reordering or inserting members changes that mapping.
  ''' </summary>
  Private Enum ExitCode
    OK
    Exception
    UserAborted
    VersionNotSupported
  End Enum

#End Region

End Class
