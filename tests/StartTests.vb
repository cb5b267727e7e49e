Imports Xunit

' The normal start of the R320 programs, through R320Loader.exe and the start command, on a unit that holds
' the R320 software and is through its first boot (protected, with nothing to change).
Public Class StartTests
    Private Const Server = "C/DORVONIA/R320SVR/BF315SVR.EXE", Gui = "C/DORVONIA/R320GUI/R320.EXE"
    Private ReadOnly Unit As New Unit

    Public Sub New()
        Unit.Program(Server)
        Unit.Program(Gui)
        Unit.Text("C/DORVONIA/R320SVR/SvrStartup.txt") = "BF315SVR.EXE" & vbCrLf
        Unit.Text("C/DORVONIA/R320GUI/GuiStartup.txt") = "R320.EXE" & vbCrLf
        Unit.Boot()
        Assert.Equal("ENABLED" & vbLf, Unit.Text("state/ewf"))
    End Sub

    <Fact>
    Public Sub ServerAndGuiStartAndTheGuiOnlyWithAMonitor()
        Unit.Text("D/ACTIVE/RemoteConnection.txt") = ""
        Unit.Boot()
        Assert.Equal(Server & vbLf & Gui & vbLf, Unit.Text("ran.txt"))
        Assert.EndsWith("reboot" & vbLf & "TightVNC server started" & vbLf, Unit.Text("state/log"))

        IO.File.Delete(IO.Path.Combine(Unit.Folder, "ran.txt"))
        IO.File.Delete(IO.Path.Combine(Unit.Folder, "D/ACTIVE/RemoteConnection.txt"))
        Unit.Boot(display:="")
        Assert.Equal(Server & vbLf, Unit.Text("ran.txt"))
        Assert.EndsWith("TightVNC server started" & vbLf, Unit.Text("state/log"))
    End Sub

    <Fact>
    Public Sub EmptySvrStartupShowsABoxAndStartsNoServer()
        Unit.Text("C/DORVONIA/R320SVR/SvrStartup.txt") = ""
        Unit.BootThroughABox()
        Assert.Equal(Gui & vbLf, Unit.Text("ran.txt"))
    End Sub
End Class
