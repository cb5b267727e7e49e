Imports Xunit

' The VNC, Edgeport and IP change checks through the unit's batch files (stand-ins).
Public Class DeviceTests
    ''' <summary>
    ''' xUnit makes a new instance of the class for each fact, so each fact gets a freshly copied
    ''' unit folder and R320_UNIT points at it.
    ''' </summary>
    Private ReadOnly Unit As New Unit

    <Fact>
    Public Sub VncOnAutomaticStartIsSetToDemandStartUnlessProtected()
        ' A protected call still answers True while TightVNC is on automatic start, but it leaves
        ' state/tvn unchanged. Only the unprotected call switches it to demand start. After that
        ' there is nothing left to do, so the check answers False.
        Assert.True(R320Loader.R320Loader.CheckVNCManual(True))
        Assert.Equal("AUTO_START" & vbLf, Unit.Text("state/tvn"))
        Assert.True(R320Loader.R320Loader.CheckVNCManual(False))
        Assert.Equal("DEMAND_START" & vbLf, Unit.Text("state/tvn"))
        Assert.False(R320Loader.R320Loader.CheckVNCManual(False))
    End Sub

    <Fact>
    Public Sub FourPortEdgeportIsRemappedUnlessProtected()
        ' The fresh file is kept so the protected call can be shown to leave the port mapping as
        ' it was.
        Dim fresh = Unit.Text("state/edgeport")
        Assert.True(R320Loader.R320Loader.CheckEdgePortConfig(True))
        Assert.Equal(fresh, Unit.Text("state/edgeport"))
        Assert.True(R320Loader.R320Loader.CheckEdgePortConfig(False))
        Assert.Equal("Edgeport/4" & vbLf & "Port 01: COM24" & vbLf & "Port 02: COM25" & vbLf & "Port 03: COM26" & vbLf & "Port 04: COM27" & vbLf,
                     Unit.Text("state/edgeport"))
        Assert.False(R320Loader.R320Loader.CheckEdgePortConfig(False))
    End Sub

    <Fact>
    Public Sub EightPortEdgeportIsRemappedWithReMapEP()
        ' The eight ports start on COM3 to COM10 (port + 2) and must end on COM24 to COM31 (port +
        ' 23). For example, port 01 goes from COM3 to COM24.
        Unit.Text("state/edgeport") = "Edgeport/8" & vbLf & String.Join(vbLf, Enumerable.Range(1, 8).Select(Function(port) $"Port 0{port}: COM{port + 2}")) & vbLf
        Assert.True(R320Loader.R320Loader.CheckEdgePortConfig(False))
        Assert.Equal("Edgeport/8" & vbLf & String.Join(vbLf, Enumerable.Range(1, 8).Select(Function(port) $"Port 0{port}: COM{port + 23}")) & vbLf,
                     Unit.Text("state/edgeport"))
        Assert.Contains("ports 01-08", Unit.Text("state/log"))
    End Sub

    <Fact>
    Public Sub IPChangeIsRunOnceUnlessProtected()
        ' With no SetIPAddr.bat the check answers False.
        Assert.False(R320Loader.R320Loader.CheckIPAddr(False))
        Unit.Program("D/ACTIVE/SetIPAddr.bat")
        ' Protected, the check reports the pending IP change but runs nothing, so ran.txt is never
        ' made.
        Assert.True(R320Loader.R320Loader.CheckIPAddr(True))
        Assert.Null(Unit.Text("ran.txt"))
        ' Unprotected, it runs the batch file once and then removes it, which is why the change
        ' happens only once.
        Assert.True(R320Loader.R320Loader.CheckIPAddr(False))
        Assert.Equal("D/ACTIVE/SetIPAddr.bat" & vbLf, Unit.Text("ran.txt"))
        Assert.Null(Unit.Text("D/ACTIVE/SetIPAddr.bat"))
    End Sub
End Class
