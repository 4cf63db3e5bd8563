Friend NotInheritable Class PDSEC
  Inherits ToolBase

#Region " Constructors "

  Friend Sub New(setup As Setup)
    MyBase.New(setup)
  End Sub

#End Region

#Region " Methods "

  Friend Function AddAdmin() As Boolean
    Dim args As String = "add user"

    args = String.Format("{0} ""{1}""", args, Escape(Me.Application.AdminUsername))
    args = String.Format("{0} ""{1}""", args, Escape(Me.Application.AdminEmail))
    If Me.Application.IsLocalAuth Then
      args = String.Format("{0} ""/password={1}""", args, Escape(Me.Application.AdminPassword))
    End If
    args = String.Format("{0} ""/db={1}""", args, Escape(Me.Database.Database))
    args = String.Format("{0} /admin", args)
    args = String.Format("{0} /nologo", args)
    args = String.Format("{0} /q", args)

    Return Me.Execute(args, True)
  End Function

  Friend Function SetAuthMode() As Boolean
    ' When we have been started using RunAs, we want to handle the database 
    '  and application configuration settings differently. Processing them
    '  together would cause the application to be processed with the SQL
    '  user instead of the application pool user.

    If Me.Database.DBX_Windows_RunAs Then
      ' The database pass runs first, under the DBX account. The application pass runs only if
      ' it succeeds, as the current user.
      Return SetAuthMode(True) AndAlso SetAuthMode(False)
    Else
      Return SetAuthMode(Nothing)
    End If

  End Function

  ''' <summary>
  ''' dbOnly Nothing sends both database and application arguments without /dbonly or /nodb. True
  ''' sends database arguments with /dbonly; False sends application arguments with /nodb. Azure
  ''' takes precedence over Local, and Local over Windows.
  ''' </summary>
  Friend Function SetAuthMode(dbOnly As Boolean?) As Boolean
    Dim authMode = If(Me.Application.IsAzureAuth, "azure", If(Me.Application.IsLocalAuth, "local", "windows"))

    Dim args As String = String.Format("set auth {0}", authMode)

    If Not dbOnly.HasValue OrElse dbOnly.Value Then
      args = String.Format("{0} ""/db={1}""", args, Escape(Me.Database.Database))
      If dbOnly.HasValue Then
        args = String.Format("{0} /dbonly", args)
      End If
    End If


    If Not dbOnly.HasValue OrElse Not dbOnly.Value Then
      args = String.Format("{0} ""/site={1}""", args, Me.Application.SiteName)
      args = String.Format("{0} ""/app={1}""", args, Me.Application.AppName)

      If Me.Application.IsAzureAuth Then
        args = String.Format("{0} ""/app-id={1}""", args, Me.Application.ApplicationID)
        args = String.Format("{0} ""/tenant-id={1}""", args, Me.Application.TenantID)

        ' Port, username and password are sent only when a proxy URL is set, and then even when
        ' they are empty.
        If Not String.IsNullOrWhiteSpace(Me.Application.ProxyURL) Then
          args = String.Format("{0} ""/proxy-url={1}""", args, Escape(Me.Application.ProxyURL))
          args = String.Format("{0} ""/proxy-port={1}""", args, Me.Application.ProxyPort)
          args = String.Format("{0} ""/proxy-username={1}""", args, Escape(Me.Application.ProxyUsername))
          args = String.Format("{0} ""/proxy-password={1}""", args, Escape(Me.Application.ProxyPassword))
        End If
      End If
      If dbOnly.HasValue Then
        args = String.Format("{0} /nodb", args)
      End If
    End If

    args = String.Format("{0} /nologo", args)
    args = String.Format("{0} /q", args)
    ' Nothing is treated as database work, but the parameterless SetAuthMode passes Nothing only
    ' when RunAs is off.
    Return Me.Execute(args, If(dbOnly.HasValue, dbOnly.Value, True))
  End Function

  Friend Function SetLicenseKey() As Boolean
    Dim args As String = "set license-key"

    args = String.Format("{0} ""{1}""", args, Me.Application.LicenseKey)
    args = String.Format("{0} /nologo", args)
    args = String.Format("{0} /q", args)

    Return Me.Execute(args, True)
  End Function

  ''' <summary>
  ''' Success is exit code 0 only; unlike PDDBX, no error text is appended here.
  ''' </summary>
  Private Function Execute(args As String, dbOnly As Boolean) As Boolean
    ExtractTool()

    Dim r As Integer
    ' The DBX credentials are used only for database-bound calls when RunAs is on.
    If dbOnly AndAlso Me.Database.DBX_Windows_RunAs Then
      r = Me.RunProcess(args, Me.Database.DBX_Username, Me.Database.DBX_Password)
    Else
      r = Me.RunProcess(args)
    End If

    Return (r = 0)
  End Function

#End Region

End Class
