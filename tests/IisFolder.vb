Imports System.IO
Imports Microsoft.Web.Administration

' The tests change the process's environment, so they don't run in parallel.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A temporary folder with an applicationHost.config that holds the Default Web Site on the pool
''' DefaultAppPool, made the IIS stand-in's store through APPHOST_CONFIG.
''' </summary>
Friend NotInheritable Class IisFolder
    Implements IDisposable

    Friend Const SITE As String = "Default Web Site"

    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Friend Sub New()
        Directory.CreateDirectory(Root)
        Dim config = Path.Combine(Root, "applicationHost.config")
        File.WriteAllText(config,
            <configuration>
                <system.applicationHost>
                    <applicationPools>
                        <add name="DefaultAppPool" managedRuntimeVersion="v4.0" managedPipelineMode="Integrated"/>
                    </applicationPools>
                    <sites>
                        <site name=<%= SITE %>>
                            <application path="/" applicationPool="DefaultAppPool">
                                <virtualDirectory path="/" physicalPath=<%= Root %>/>
                            </application>
                        </site>
                    </sites>
                </system.applicationHost>
            </configuration>.ToString())
        Environment.SetEnvironmentVariable("APPHOST_CONFIG", config)
    End Sub

    ''' <summary>
    ''' A new folder that holds a web.config with the given content.
    ''' </summary>
    Friend Function AppFolder(name As String, ParamArray content As XElement()) As String
        Dim folder = Path.Combine(Root, name)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "web.config"), New XElement("configuration", content).ToString())
        Return folder
    End Function

    ''' <summary>
    ''' The application as the wizard lists it, read through a new ServerManager.
    ''' </summary>
    Friend Function ReadApp(appPath As String) As WebApp
        Using server As New ServerManager()
            Dim app = server.Sites(SITE).Applications(appPath)
            Return New WebApp(app, New WebAppPool(server.ApplicationPools(app.ApplicationPoolName)))
        End Using
    End Function

    Friend Function ReadPool(name As String) As WebAppPool
        Using server As New ServerManager()
            Return New WebAppPool(server.ApplicationPools(name))
        End Using
    End Function

    Friend Function PoolState(name As String) As ObjectState
        Using server As New ServerManager()
            Return server.ApplicationPools(name).State
        End Using
    End Function

    Friend Shared Function Pddb(constr As String) As XElement
        Return <connectionStrings><add name="pddb" connectionString=<%= constr %>/></connectionStrings>
    End Function

    Friend Shared Function AuthType(type As String) As XElement
        Return <appSettings><add key="authentication:type" value=<%= type %>/></appSettings>
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("APPHOST_CONFIG", Nothing)
        Directory.Delete(Root, True)
    End Sub

End Class
