' Stand-in for IIS's Microsoft.Web.Administration (IIS can't be had here): only the members R320Loader calls.
' It reads and writes IIS's own configuration file on the unit's C: drive.
Imports System.Xml.Linq

Namespace Microsoft.Web.Administration

    Public Class ServerManager
        Private Const ConfigPath As String = "C:\Windows\System32\inetsrv\config\applicationHost.config"
        Private ReadOnly Config As XDocument = XDocument.Load(ConfigPath)

        ''' <summary>
        ''' Only lookup by name here: IIS's Sites is a SiteCollection that can also be enumerated,
        ''' counted and added to.
        ''' </summary>
        Public ReadOnly Property Sites(name As String) As Site
            Get
                For Each element In Config.Root.Element("system.applicationHost").Element("sites").Elements("site")
                    If String.Equals(CStr(element.Attribute("name")), name, StringComparison.OrdinalIgnoreCase) Then Return New Site(element)
                Next
                Return Nothing
            End Get
        End Property

        Public Sub CommitChanges()
            Config.Save(ConfigPath)
        End Sub
    End Class

    ' An element of the file, with its attributes and IIS's default for each one left out.
    Public Class ConfigurationElement
        Protected ReadOnly Element As XElement

        Friend Sub New(element As XElement)
            Me.Element = element
        End Sub

        Protected Property Value(name As String, Optional byDefault As String = Nothing) As String
            Get
                Dim attribute = Element.Attribute(name)
                Return If(attribute Is Nothing, byDefault, attribute.Value)
            End Get
            Set(value As String)
                Element.SetAttributeValue(name, value)
            End Set
        End Property

        Protected Function Child(name As String) As XElement
            If Element.Element(name) Is Nothing Then Element.Add(New XElement(name))
            Return Element.Element(name)
        End Function
    End Class

    Public Class Site
        Inherits ConfigurationElement

        Friend Sub New(element As XElement)
            MyBase.New(element)
        End Sub

        Public Property ServerAutoStart As Boolean
            Get
                Return CBool(Value("serverAutoStart", "true"))
            End Get
            Set(value As Boolean)
                Me.Value("serverAutoStart") = value.ToString.ToLower
            End Set
        End Property

        Public ReadOnly Property LogFile As SiteLogFile
            Get
                Return New SiteLogFile(Child("logFile"), "true")
            End Get
        End Property

        Public ReadOnly Property TraceFailedRequestsLogging As SiteTraceFailedRequestsLogging
            Get
                Return New SiteTraceFailedRequestsLogging(Child("traceFailedRequestsLogging"), "false")
            End Get
        End Property

        Public ReadOnly Property Applications As ApplicationCollection
            Get
                Return New ApplicationCollection(Element)
            End Get
        End Property
    End Class

    Public Class SiteLogFile
        Inherits ConfigurationElement
        Private ReadOnly EnabledByDefault As String

        Friend Sub New(element As XElement, enabledByDefault As String)
            MyBase.New(element)
            Me.EnabledByDefault = enabledByDefault
        End Sub

        Public Property Enabled As Boolean
            Get
                Return CBool(Value("enabled", EnabledByDefault))
            End Get
            Set(value As Boolean)
                Me.Value("enabled") = value.ToString.ToLower
            End Set
        End Property
    End Class

    Public Class SiteTraceFailedRequestsLogging
        Inherits SiteLogFile

        Friend Sub New(element As XElement, enabledByDefault As String)
            MyBase.New(element, enabledByDefault)
        End Sub
    End Class

    Public Class ApplicationCollection
        Inherits ConfigurationElement
        Implements IEnumerable(Of Application)

        Friend Sub New(site As XElement)
            MyBase.New(site)
        End Sub

        ''' <summary>
        ''' The path is added without any check here, whereas IIS's Add refuses a path that an
        ''' application of the site already has.
        ''' </summary>
        Public Function Add(path As String, physicalPath As String) As Application
            Dim app As New XElement("application", New XAttribute("path", path),
                New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", physicalPath)))
            Element.Add(app)
            Return New Application(app)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Application) Implements IEnumerable(Of Application).GetEnumerator
            Return Element.Elements("application").Select(Function(app) New Application(app)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Application
        Inherits ConfigurationElement

        Friend Sub New(element As XElement)
            MyBase.New(element)
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return Value("path")
            End Get
        End Property

        Public Property ApplicationPoolName As String
            Get
                Return Value("applicationPool")
            End Get
            Set(value As String)
                Me.Value("applicationPool") = value
            End Set
        End Property

        Public Property EnabledProtocols As String
            Get
                Return Value("enabledProtocols")
            End Get
            Set(value As String)
                Me.Value("enabledProtocols") = value
            End Set
        End Property
    End Class

End Namespace
