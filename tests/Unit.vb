Imports System.IO
Imports Microsoft.VisualBasic.FileIO

' A fresh stand-in unit in a folder of its own, made as the start command makes one; the stand-ins of the test
' process (R320Loader's functions run in it) and of each boot play this unit.
Public Class Unit
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "r320-unit-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        FileSystem.CopyDirectory(Path.Combine(Repo, "stubs", "unit"), Folder)
        Directory.CreateDirectory(Path.Combine(Folder, "C"))
        Directory.CreateDirectory(Path.Combine(Folder, "D"))
        Environment.SetEnvironmentVariable("R320_UNIT", Folder)
    End Sub

    ' A program of the unit at name that, run, adds a line "name" to the unit's ran.txt.
    Public Sub Program(name As String)
        Text(name) = "#!/bin/sh" & vbLf & "echo '" & name & "' >> ""$R320_UNIT/ran.txt""" & vbLf
        Process.Start("chmod", "+x " & Path.Combine(Folder, name)).WaitForExit()
    End Sub

    ' Boots the unit once with the start command, on the tests' display or, with display "", on none; answers what
    ' the unit printed.
    Public Function Boot(Optional display As String = Nothing) As String
        Dim start As New ProcessStartInfo("env", $"DISPLAY={If(display, Environment.GetEnvironmentVariable("TEST_DISPLAY"))} timeout 120 bash ""{Path.Combine(Repo, "r320")}"" boot ""{Folder}""") With {
            .UseShellExecute = False, .RedirectStandardError = True}
        Using booted = Process.Start(start)
            Dim printed = booted.StandardError.ReadToEnd()
            booted.WaitForExit()
            Xunit.Assert.NotEqual(124, booted.ExitCode)
            Return printed
        End Using
    End Function

    ' Boots the unit once on the tests' display, where it must show a message box, and answers the box with Return.
    Public Sub BootThroughABox()
        Using closer = Xdotool("search --sync --name ^R320Loader$ key Return")
            Boot()
            closer.WaitForExit()
            Xunit.Assert.Equal(0, closer.ExitCode)
        End Using
    End Sub

    ' Starts xdotool with these arguments on the tests' display, for at most a minute.
    Public Shared Function Xdotool(arguments As String) As Process
        Return Process.Start("env", $"DISPLAY={Environment.GetEnvironmentVariable("TEST_DISPLAY")} timeout 60 xdotool {arguments}")
    End Function

    ' A file of the unit: "C/DORVONIA/..." on its drives, "state/..." of its Windows.
    Public Property Text(name As String) As String
        Get
            Dim file = Path.Combine(Folder, name)
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        End Get
        Set(value As String)
            Dim file = Path.Combine(Folder, name)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, value)
        End Set
    End Property
End Class
