Imports Xunit

' The EWF state and the reboot, through R320Loader's own functions on a stand-in unit.
Public Class WindowsTests
    Private ReadOnly Unit As New Unit

    <Fact>
    Public Sub IsEWFEnabledAnswersTheVolumesState()
        ' A fresh unit's EWF state does not read as enabled.
        Assert.False(R320Loader.R320Loader.IsEWFEnabled())
        Unit.Text("state/ewf") = "ENABLED"
        Assert.True(R320Loader.R320Loader.IsEWFEnabled())
    End Sub

    <Fact>
    Public Sub RebootComputerRebootsIntoTheNextBootsState()
        ' state/ewf.next is the state the reboot brings in, and it shows as current once
        ' RebootComputer returns.
        Unit.Text("state/ewf.next") = "ENABLED"
        R320Loader.R320Loader.RebootComputer()
        Assert.True(R320Loader.R320Loader.IsEWFEnabled())
        Assert.Equal("reboot" & vbLf, Unit.Text("state/log"))
    End Sub

    <Fact>
    Public Sub RebootComputerWithShutdownPowersOff()
        Unit.Text("state/ewf.next") = "ENABLED"
        ' Powering off does not bring in ewf.next, so EWF still reads as not enabled.
        R320Loader.R320Loader.RebootComputer(True)
        Assert.False(R320Loader.R320Loader.IsEWFEnabled())
        Assert.Equal("power off" & vbLf, Unit.Text("state/log"))
    End Sub
End Class
