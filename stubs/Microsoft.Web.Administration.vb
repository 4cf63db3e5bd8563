' Stand-in for Microsoft.Web.Administration (IIS's management API), which the package registry here
' does not serve and which needs IIS. It keeps IIS's configuration store in XML files: the
' applicationHost.config named by the environment variable APPHOST_CONFIG (else the one in the
' current directory) and the web.config in each application's folder. Only the members that the
' setup calls are here. A pool's running state is kept as a "state" attribute of its element.

Imports System.IO

Namespace Microsoft.Web.Administration

    Public Enum ManagedPipelineMode
        Integrated
        Classic
    End Enum

    Public Enum ProcessModelIdentityType
        LocalSystem
        LocalService
        NetworkService
        SpecificUser
        ApplicationPoolIdentity
    End Enum

    Public Enum ObjectState
        Starting
        Started
        Stopping
        Stopped
        Unknown
    End Enum

    ''' <summary>
    ''' One loaded configuration file. It is written by CommitChanges, web.config only when changed.
    ''' </summary>
    Friend NotInheritable Class ConfigFile

        Friend ReadOnly Server As ServerManager
        Friend ReadOnly Path As String
        Friend ReadOnly Document As XDocument
        Friend Changed As Boolean

        Friend Sub New(server As ServerManager, path As String, document As XDocument)
            Me.Server = server
            Me.Path = path
            Me.Document = document
        End Sub

        ''' <summary>
        ''' The element at a path such as "system.web/authentication" below the root, made when
        ''' missing; an empty one is written only with a change of the file.
        ''' </summary>
        Friend Function Section(sectionPath As String) As XElement
            ' Any section path is made here when missing; IIS instead throws for a section that
            ' its schema does not declare.
            Return sectionPath.Split("/"c).Aggregate(Document.Root, AddressOf Child)
        End Function

        ''' <summary>
        ''' The child element of that name, made when missing.
        ''' </summary>
        Friend Shared Function Child(parent As XElement, name As String) As XElement
            Dim element = parent.Element(name)
            If element Is Nothing Then
                element = New XElement(name)
                parent.Add(element)
            End If
            Return element
        End Function

        Friend Sub Save()
            Document.Save(Path)
            Changed = False
        End Sub

    End Class

    Public Class ConfigurationElement

        Friend ReadOnly Element As XElement
        Friend ReadOnly File As ConfigFile
        Private ReadOnly SchemaAttributes As String()

        ''' <param name="schemaAttributes">The attributes that IIS's schema gives this element.</param>
        Friend Sub New(element As XElement, file As ConfigFile, ParamArray schemaAttributes As String())
            Me.Element = element
            Me.File = file
            Me.SchemaAttributes = schemaAttributes
        End Sub

        Public ReadOnly Property ElementTagName As String
            Get
                Return Element.Name.LocalName
            End Get
        End Property

        ''' <summary>
        ''' Nothing for an attribute that neither the schema nor the file knows.
        ''' </summary>
        Public ReadOnly Property Attributes(name As String) As ConfigurationAttribute
            Get
                If Element.Attribute(name) Is Nothing AndAlso Not SchemaAttributes.Contains(name) Then Return Nothing
                Return GetAttribute(name)
            End Get
        End Property

        ''' <summary>
        ''' The attribute's text, or Nothing when the file does not hold it.
        ''' </summary>
        Default Public Property Item(name As String) As Object
            Get
                ' Gives only the text the file holds: an absent attribute reads as Nothing rather
                ' than its schema default, and a Boolean or number comes back as a string, unlike
                ' IIS, which returns typed values and throws for a name outside the schema.
                Return Element.Attribute(name)?.Value
            End Get
            Set(value As Object)
                SetAttributeValue(name, value)
            End Set
        End Property

        Public Function GetAttribute(name As String) As ConfigurationAttribute
            Return New ConfigurationAttribute(Me, name)
        End Function

        Public Sub SetAttributeValue(name As String, value As Object)
            ' Booleans are written as IIS writes them, "true" or "false".
            Element.SetAttributeValue(name, If(TypeOf value Is Boolean, value.ToString().ToLowerInvariant(), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
            File.Changed = True
        End Sub

        Public Function GetCollection() As ConfigurationElementCollection
            Return New ConfigurationElementCollection(Element, File)
        End Function

        Friend Function GetEnum(Of T As Structure)(name As String, defaultValue As T) As T
            Dim value As T = Nothing
            Return If([Enum].TryParse(CStr(Me(name)), True, value), value, defaultValue)
        End Function

    End Class

    Public NotInheritable Class ConfigurationAttribute

        Private ReadOnly Owner As ConfigurationElement
        Private ReadOnly Name As String

        Friend Sub New(owner As ConfigurationElement, name As String)
            Me.Owner = owner
            Me.Name = name
        End Sub

        Public Property Value As Object
            Get
                Return Owner(Name)
            End Get
            Set(value As Object)
                Owner.SetAttributeValue(Name, value)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The child elements of one tag (of any tag when it is Nothing), looked up by their key
    ''' attribute, ignoring case; Nothing when missing.
    ''' </summary>
    Public Class ConfigurationElementCollectionBase(Of T As ConfigurationElement)
        Implements IEnumerable(Of T)

        Friend ReadOnly Parent As XElement
        Friend ReadOnly File As ConfigFile
        Private ReadOnly TagName As String
        Private ReadOnly KeyName As String
        Private ReadOnly Wrap As Func(Of XElement, T)

        Friend Sub New(parent As XElement, file As ConfigFile, tagName As String, keyName As String, wrap As Func(Of XElement, T))
            Me.Parent = parent
            Me.File = file
            Me.TagName = tagName
            Me.KeyName = keyName
            Me.Wrap = wrap
        End Sub

        Default Public ReadOnly Property Item(key As String) As T
            Get
                Return Me.FirstOrDefault(Function(x) String.Equals(CStr(x(KeyName)), key, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Sub Remove(element As T)
            element.Element.Remove()
            File.Changed = True
        End Sub

        Protected Function AddElement(key As String) As T
            ' A key that is already present is added again here; IIS throws on adding a duplicate
            ' collection entry.
            Dim element As New XElement(TagName, New XAttribute(KeyName, key))
            Parent.Add(element)
            File.Changed = True
            Return Wrap(element)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Parent.Elements().Where(Function(x) TagName Is Nothing OrElse x.Name.LocalName = TagName).Select(Wrap).GetEnumerator()
        End Function

        Private Function GetUntypedEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    Public NotInheritable Class ConfigurationElementCollection
        Inherits ConfigurationElementCollectionBase(Of ConfigurationElement)

        Friend Sub New(parent As XElement, file As ConfigFile)
            MyBase.New(parent, file, Nothing, "name", Function(x) New ConfigurationElement(x, file))
        End Sub

    End Class

    Public NotInheritable Class ConfigurationSection
        Inherits ConfigurationElement

        Friend Sub New(element As XElement, file As ConfigFile)
            MyBase.New(element, file)
        End Sub

    End Class

    ''' <summary>
    ''' An application's web.config.
    ''' </summary>
    Public NotInheritable Class Configuration

        Private ReadOnly File As ConfigFile

        Friend Sub New(file As ConfigFile)
            Me.File = file
        End Sub

        Public Function GetSection(sectionPath As String) As ConfigurationSection
            Return New ConfigurationSection(File.Section(sectionPath), File)
        End Function

    End Class

    Public NotInheritable Class ServerManager
        Implements IDisposable

        Friend Const POOLS As String = "system.applicationHost/applicationPools"

        Private ReadOnly AppHost As ConfigFile
        Private ReadOnly WebConfigs As New Dictionary(Of String, ConfigFile)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            Dim configPath As String = Environment.GetEnvironmentVariable("APPHOST_CONFIG")
            If String.IsNullOrEmpty(configPath) Then configPath = Path.Combine(Environment.CurrentDirectory, "applicationHost.config")
            AppHost = New ConfigFile(Me, configPath, XDocument.Load(configPath))
        End Sub

        Public ReadOnly Property Sites As ConfigurationElementCollectionBase(Of Site)
            Get
                Return New ConfigurationElementCollectionBase(Of Site)(AppHost.Section("system.applicationHost/sites"), AppHost, "site", "name", Function(x) New Site(x, AppHost))
            End Get
        End Property

        Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
            Get
                Return New ApplicationPoolCollection(AppHost.Section(POOLS), AppHost)
            End Get
        End Property

        ''' <summary>
        ''' Writes applicationHost.config and each web.config that was changed.
        ''' </summary>
        Public Sub CommitChanges()
            AppHost.Save()
            For Each config In WebConfigs.Values.Where(Function(x) x.Changed)
                config.Save()
            Next
        End Sub

        ''' <summary>
        ''' The same file is given for each call, so that its changes reach CommitChanges.
        ''' </summary>
        Friend Function OpenWebConfig(configPath As String) As Configuration
            Dim config As ConfigFile = Nothing
            If Not WebConfigs.TryGetValue(configPath, config) Then
                config = New ConfigFile(Me, configPath, If(IO.File.Exists(configPath), XDocument.Load(configPath), New XDocument(New XElement("configuration"))))
                WebConfigs(configPath) = config
            End If
            Return New Configuration(config)
        End Function

        ''' <summary>
        ''' Changes that were not committed are dropped with this object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public NotInheritable Class Site
        Inherits ConfigurationElement

        Friend Sub New(element As XElement, file As ConfigFile)
            MyBase.New(element, file, "name")
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(Me("name"))
            End Get
        End Property

        Public ReadOnly Property Applications As ApplicationCollection
            Get
                Return New ApplicationCollection(Element, File)
            End Get
        End Property

    End Class

    Public NotInheritable Class ApplicationCollection
        Inherits ConfigurationElementCollectionBase(Of Application)

        Friend Sub New(parent As XElement, file As ConfigFile)
            MyBase.New(parent, file, "application", "path", Function(x) New Application(x, file))
        End Sub

        ''' <summary>
        ''' Adds the application with its root virtual directory.
        ''' </summary>
        Public Function Add(path As String, physicalPath As String) As Application
            Dim app = AddElement(path)
            app.Element.Add(New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", physicalPath)))
            Return app
        End Function

        ''' <summary>
        ''' The characters that an application's path may not hold: those that a URL or a folder
        ''' name does not take.
        ''' </summary>
        Public Shared Function InvalidApplicationPathCharacters() As Char()
            Return "\?;:@&=+$,|""<>*".ToCharArray()
        End Function

    End Class

    Public NotInheritable Class Application
        Inherits ConfigurationElement

        Friend Sub New(element As XElement, file As ConfigFile)
            MyBase.New(element, file, "path", "applicationPool", "preloadEnabled")
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return CStr(Me("path"))
            End Get
        End Property

        Public Property ApplicationPoolName As String
            Get
                Return If(CStr(Me("applicationPool")), String.Empty)
            End Get
            Set(value As String)
                Me("applicationPool") = value
            End Set
        End Property

        Public ReadOnly Property VirtualDirectories As ConfigurationElementCollectionBase(Of VirtualDirectory)
            Get
                Return New ConfigurationElementCollectionBase(Of VirtualDirectory)(Element, File, "virtualDirectory", "path", Function(x) New VirtualDirectory(x, File))
            End Get
        End Property

        ''' <summary>
        ''' The web.config in the folder of the application's root virtual directory.
        ''' </summary>
        Public Function GetWebConfiguration() As Configuration
            Dim folder = Environment.ExpandEnvironmentVariables(VirtualDirectories("/").PhysicalPath)
            Return File.Server.OpenWebConfig(IO.Path.Combine(folder, "web.config"))
        End Function

    End Class

    Public NotInheritable Class VirtualDirectory
        Inherits ConfigurationElement

        Friend Sub New(element As XElement, file As ConfigFile)
            MyBase.New(element, file, "path", "physicalPath")
        End Sub

        Public ReadOnly Property PhysicalPath As String
            Get
                Return CStr(Me("physicalPath"))
            End Get
        End Property

    End Class

    Public NotInheritable Class ApplicationPoolCollection
        Inherits ConfigurationElementCollectionBase(Of ApplicationPool)

        Friend Sub New(parent As XElement, file As ConfigFile)
            MyBase.New(parent, file, "add", "name", Function(x) New ApplicationPool(x, file))
        End Sub

        Public Function Add(name As String) As ApplicationPool
            Return AddElement(name)
        End Function

    End Class

    Public NotInheritable Class ApplicationPool
        Inherits ConfigurationElement

        Friend Sub New(element As XElement, file As ConfigFile)
            MyBase.New(element, file, "name", "managedRuntimeVersion", "managedPipelineMode", "autoStart", "startMode")
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(Me("name"))
            End Get
        End Property

        Public Property AutoStart As Boolean
            Get
                Return Not String.Equals(CStr(Me("autoStart")), "false", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(value As Boolean)
                Me("autoStart") = value
            End Set
        End Property

        Public Property ManagedPipelineMode As ManagedPipelineMode
            Get
                Return GetEnum("managedPipelineMode", ManagedPipelineMode.Integrated)
            End Get
            Set(value As ManagedPipelineMode)
                Me("managedPipelineMode") = value.ToString()
            End Set
        End Property

        Public Property ManagedRuntimeVersion As String
            Get
                Return If(CStr(Me("managedRuntimeVersion")), "v4.0")
            End Get
            Set(value As String)
                Me("managedRuntimeVersion") = value
            End Set
        End Property

        Public ReadOnly Property ProcessModel As ApplicationPoolProcessModel
            Get
                Return New ApplicationPoolProcessModel(ConfigFile.Child(Element, "processModel"), File)
            End Get
        End Property

        ''' <summary>
        ''' Started until stopped.
        ''' </summary>
        Public ReadOnly Property State As ObjectState
            Get
                Return GetEnum("state", ObjectState.Started)
            End Get
        End Property

        ''' <summary>
        ''' Start and Stop here only write the state into applicationHost.config; IIS starts or
        ''' stops the pool's worker processes through the Windows Process Activation Service and
        ''' keeps no running state in configuration.
        ''' </summary>
        Public Function Start() As ObjectState
            SaveState(ObjectState.Started)
            Return State
        End Function

        Public Function [Stop]() As ObjectState
            SaveState(ObjectState.Stopped)
            Return State
        End Function

        ''' <summary>
        ''' The state is no configuration that waits for CommitChanges: it is written at once, and
        ''' beside it nothing else that is pending.
        ''' </summary>
        Private Sub SaveState(value As ObjectState)
            Me("state") = value.ToString()
            Dim saved As New ConfigFile(File.Server, File.Path, XDocument.Load(File.Path))
            Dim pools As New ApplicationPoolCollection(saved.Section(ServerManager.POOLS), saved)
            pools(Name)("state") = value.ToString()
            saved.Save()
        End Sub

    End Class

    Public NotInheritable Class ApplicationPoolProcessModel
        Inherits ConfigurationElement

        Friend Sub New(element As XElement, file As ConfigFile)
            MyBase.New(element, file, "identityType", "userName", "password")
        End Sub

        Public Property IdentityType As ProcessModelIdentityType
            Get
                Return GetEnum("identityType", ProcessModelIdentityType.ApplicationPoolIdentity)
            End Get
            Set(value As ProcessModelIdentityType)
                Me("identityType") = value.ToString()
            End Set
        End Property

        Public Property UserName As String
            Get
                Return CStr(Me("userName"))
            End Get
            Set(value As String)
                Me("userName") = value
            End Set
        End Property

        Public Property Password As String
            Get
                Return CStr(Me("password"))
            End Get
            Set(value As String)
                Me("password") = value
            End Set
        End Property

    End Class

End Namespace
