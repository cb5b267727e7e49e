Imports Xunit

' CheckFirewallExceptions on the stand-in firewall and IIS of a unit that holds the R320 programs.
Public Class FirewallTests
    ''' <summary>
    ''' The path is relative to the unit folder, as Unit.Text takes it.
    ''' </summary>
    Private Const IisConfig = "C/Windows/System32/inetsrv/config/applicationHost.config"
    Private ReadOnly Unit As New Unit

    ''' <summary>
    ''' Empty files are enough, since only the programs' presence decides their exceptions. Deleting
    ''' one drops its entry, as the last fact shows.
    ''' </summary>
    Public Sub New()
        Unit.Text("C/DORVONIA/R320GUI/R320.EXE") = ""
        Unit.Text("C/DORVONIA/R320SVR/BF315SVR.EXE") = ""
        Unit.Text("C/DORVONIA/R320SVR/DANSrvNet4.exe") = ""
    End Sub

    ''' <summary>
    ''' Each stub save ends with a line break, so the empty entries are dropped.
    ''' </summary>
    Private Function Firewall() As String()
        Return Unit.Text("state/firewall.txt").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub ProtectedUnitIsCheckedButNotChanged()
        Dim firewall = Unit.Text("state/firewall.txt"), iis = Unit.Text(IisConfig)
        ' 1 means changes are needed. A protected unit reports them but must leave both the
        ' firewall and the IIS file byte for byte the same.
        Assert.Equal(1, R320Loader.R320Loader.CheckFirewallExceptions(True))
        Assert.Equal(firewall, Unit.Text("state/firewall.txt"))
        Assert.Equal(iis, Unit.Text(IisConfig))
    End Sub

    <Fact>
    Public Sub UnprotectedUnitGetsExceptionsPortRuleAndSite()
        Assert.Equal(1, R320Loader.R320Loader.CheckFirewallExceptions(False))
        ' Both sides are sorted because each stub save moves its own kind's lines to the end of
        ' the file, so the file order follows the order of the saves. The values follow the stub's
        ' property order: an app is Name, path, Scope 0, IpVersion 2, Enabled; the port is Name,
        ' 502, protocol 6, Scope 0, Enabled.
        Assert.Equal({
            "rule" & vbTab & "World Wide Web Services (HTTP Traffic-In)" & vbTab & "True",
            "app" & vbTab & "R320GUI" & vbTab & "C:\DORVONIA\R320GUI\R320.EXE" & vbTab & "0" & vbTab & "2" & vbTab & "True",
            "app" & vbTab & "R320SVR" & vbTab & "C:\DORVONIA\R320SVR\BF315SVR.EXE" & vbTab & "0" & vbTab & "2" & vbTab & "True",
            "app" & vbTab & "DANSRV4" & vbTab & "C:\DORVONIA\R320SVR\DANSRVNET4.EXE" & vbTab & "0" & vbTab & "2" & vbTab & "True",
            "port" & vbTab & "TCPModbus Port" & vbTab & "502" & vbTab & "6" & vbTab & "0" & vbTab & "True"}.OrderBy(Function(line) line),
            Firewall().OrderBy(Function(line) line))
        ' Single also asserts that the unit's IIS file still holds exactly one site.
        Dim site = XDocument.Parse(Unit.Text(IisConfig)).<configuration>.<system.applicationHost>.<sites>.<site>.Single()
        Assert.Equal({"Default Web Site", "true", "false", "false"},
                     {site.@name, site.@serverAutoStart, site.<logFile>.@enabled, site.<traceFailedRequestsLogging>.@enabled})
        Dim app = site.<application>.Single(Function(element) element.@path = "/R320XMLSvr")
        Assert.Equal({"DefaultAppPool", "http", "C:\DORVONIA\R320SVR\"},
                     {app.@applicationPool, app.@enabledProtocols, app.<virtualDirectory>.@physicalPath})

        ' A second run finds everything in place, so it answers 0.
        Assert.Equal(0, R320Loader.R320Loader.CheckFirewallExceptions(False))
    End Sub

    <Fact>
    Public Sub WithoutDanSrvTheGuiAndServerExceptionsAreComplete()
        ' Removing DANSrvNet4.exe leaves only the GUI and server exceptions. A first run adds
        ' them, and a second finds nothing missing.
        IO.File.Delete(IO.Path.Combine(Unit.Folder, "C/DORVONIA/R320SVR/DANSrvNet4.exe"))
        Assert.Equal(1, R320Loader.R320Loader.CheckFirewallExceptions(False))
        Assert.Equal(0, R320Loader.R320Loader.CheckFirewallExceptions(False))
        Assert.Equal(2, Firewall().Count(Function(line) line.StartsWith("app" & vbTab)))
    End Sub
End Class
