Imports System.Net.NetworkInformation
Imports Xunit

' Boots that apply an update package, commit and reboot, through R320Loader.exe and the start command.
Public Class UpdateTests
    Private ReadOnly Unit As New Unit

    ''' <summary>
    ''' Files under DRIVE_C and DRIVE_D land on the unit's C and D. A leading "-" marks a file to
    ''' remove, so C/OLD.TXT must go. RUN_ONCE.TXT and STARTUP.TXT must not end up on C.
    ''' </summary>
    Private Sub PutGuiPackage()
        Unit.Text("D/GUIUPDATE/DRIVE_C/DORVONIA/R320GUI/NEW.TXT") = "new"
        Unit.Text("D/GUIUPDATE/DRIVE_C/-OLD.TXT") = ""
        Unit.Text("D/GUIUPDATE/DRIVE_C/RUN_ONCE.TXT") = ""
        Unit.Text("D/GUIUPDATE/DRIVE_C/STARTUP.TXT") = ""
        Unit.Text("D/GUIUPDATE/DRIVE_D/NEWD.TXT") = "new"
        Unit.Text("C/OLD.TXT") = "old"
    End Sub

    <Fact>
    Public Sub UnprotectedUnitAppliesTheGuiPackageBeforeTheServerPackageAndReboots()
        PutGuiPackage()
        Unit.Text("D/SVRUPDATE/DRIVE_C/SVR.TXT") = "new"
        ' RegServer.exe records its run in ran.txt, so the boot can be shown to run it exactly
        ' once.
        Unit.Program("C/DORVONIA/R320SVR/RegServer.exe")
        Unit.Text("C/DORVONIA/R320SVR/DANSrvNet4.exe") = ""
        ' xdotool waits, for at most a minute, for a visible window named "R320 Loader" during the
        ' boot. An exit code of 0 means the notice did appear.
        Using notice = Unit.Xdotool("search --sync --onlyvisible --name ""^R320 Loader$""")
            Unit.Boot()
            notice.WaitForExit()
            Assert.Equal(0, notice.ExitCode)
        End Using

        Assert.Equal({"new", "new", Nothing, Nothing, Nothing, Nothing},
                     {"C/DORVONIA/R320GUI/NEW.TXT", "D/NEWD.TXT", "C/OLD.TXT", "C/RUN_ONCE.TXT", "C/STARTUP.TXT", "C/SVR.TXT"}.Select(Function(name) Unit.Text(name)))
        Assert.Equal("C/DORVONIA/R320SVR/RegServer.exe" & vbLf, Unit.Text("ran.txt"))
        ' The GUI package folder is emptied while the server package is left for a later boot.
        Assert.Empty(IO.Directory.GetFileSystemEntries(IO.Path.Combine(Unit.Folder, "D/GUIUPDATE")))
        Assert.Equal("new", Unit.Text("D/SVRUPDATE/DRIVE_C/SVR.TXT"))
        ' The expected unit name is "320" and the first 12 characters of the first non-loopback,
        ' non-tunnel MAC. For example, MAC 00155D0A1B2C gives 32000155D0A1B2C. With no MAC the
        ' name is 32012345678.
        Dim mac = NetworkInterface.GetAllNetworkInterfaces().FirstOrDefault(Function(nic) nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso
            nic.NetworkInterfaceType <> NetworkInterfaceType.Tunnel)?.GetPhysicalAddress().ToString()
        Assert.Equal(If(mac = "", "32012345678", "320" & Left(mac, 12)) & vbLf, Unit.Text("state/name"))
        Assert.Equal("SVRUPDATE" & vbTab & "D:\SVRUPDATE" & vbLf & "ACTIVE" & vbTab & "D:\Active" & vbLf, Unit.Text("state/shares"))
        Assert.Equal("ENABLED" & vbLf, Unit.Text("state/ewf"))
        Assert.EndsWith("EWF ENABLED at the next boot" & vbLf & "reboot" & vbLf, Unit.Text("state/log"))

        ' The second boot starts with EWF off, and only then is the server package applied and its
        ' folder emptied.
        Unit.Text("state/ewf") = "DISABLED"
        Unit.Boot()
        Assert.Equal("new", Unit.Text("C/SVR.TXT"))
        Assert.Empty(IO.Directory.GetFileSystemEntries(IO.Path.Combine(Unit.Folder, "D/SVRUPDATE")))
    End Sub

    <Fact>
    Public Sub AFailedCopyShowsTheErrorAndKeepsThePackage()
        ' C/BAD is a file where the package has a folder, so the copy fails. The message box must
        ' be answered, the package is kept, and the boot still ends in a reboot.
        Unit.Text("D/GUIUPDATE/DRIVE_C/BAD/NEW.TXT") = "new"
        Unit.Text("C/BAD") = "a file where the package has a folder"
        Unit.BootThroughABox()
        Assert.Equal("new", Unit.Text("D/GUIUPDATE/DRIVE_C/BAD/NEW.TXT"))
        Assert.EndsWith("reboot" & vbLf, Unit.Text("state/log"))
    End Sub

    <Fact>
    Public Sub ProtectedUnitWithAChangeTurnsEWFOffAndReboots()
        PutGuiPackage()
        ' With EWF on, a pending package is not applied. EWF is set off for the next boot, the
        ' overlay is committed, and the unit reboots, so NEW.TXT is still absent.
        Unit.Text("state/ewf") = "ENABLED"
        Unit.Boot()
        Assert.Equal("DISABLED" & vbLf, Unit.Text("state/ewf"))
        Assert.EndsWith("EWF DISABLED at the next boot" & vbLf & "EWF overlay committed" & vbLf & "reboot" & vbLf, Unit.Text("state/log"))
        Assert.Null(Unit.Text("C/DORVONIA/R320GUI/NEW.TXT"))
    End Sub

    <Fact>
    Public Sub KeepEWFOffEndsTheBootWithoutEWFOrReboot()
        ' KeepEWFOff.txt ends the boot after the shares with no reboot line. The firewall port has
        ' still been opened and EWF stays off.
        Unit.Text("D/ACTIVE/KeepEWFOff.txt") = ""
        Unit.Boot()
        Assert.EndsWith("share ACTIVE of D:\Active" & vbLf, Unit.Text("state/log"))
        Assert.Contains("TCPModbus Port", Unit.Text("state/firewall.txt"))
        Assert.Equal("DISABLED" & vbLf, Unit.Text("state/ewf"))
    End Sub
End Class
