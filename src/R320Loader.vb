Imports Microsoft.Web.Administration
Imports System.Net.NetworkInformation
Imports System.Management
Imports System.IO

Module R320Loader
    ''' <summary>
    ''' SvrUpdate and GuiUpdate record which update package Main found on D: during this run. Main
    ''' copies them into frmRebootMsg before it shows that form.
    ''' </summary>
    Public SvrUpdate As Boolean = False
    Public GuiUpdate As Boolean = False
    ''' <summary>
    ''' CommitReq is raised by any check that finds a setting out of line, whether or not the check
    ''' then applied the change. Together with the two update flags it decides whether Main ends in
    ''' a reboot.
    ''' </summary>
    Public CommitReq As Boolean = False
    ''' <summary>
    ''' EWFProtected holds IsEWFEnabled's answer for this run and is passed to every check as EWFOn.
    ''' While it is True the checks only detect problems and write nothing.
    ''' </summary>
    Public EWFProtected As Boolean = False
    ''' <summary>
    ''' Debug gates the diagnostic message boxes. Real failures are reported with MsgBox whatever
    ''' its value.
    ''' </summary>
    Private Debug As Boolean = False

    ''' <summary>
    ''' Installed program folders are on C:, while the update drop folders and the ACTIVE folder are
    ''' on D:. The update paths end in a backslash so "DRIVE_C\" and "DRIVE_D\" can be appended
    ''' directly.
    ''' </summary>
    Public Const ServerFolder = "C:\DORVONIA\R320SVR\"
    Public Const GUIFolder = "C:\DORVONIA\R320GUI\"
    Public Const SvrUpdateFolder = "D:\SVRUPDATE\"
    Public Const GUIUpdateFolder = "D:\GUIUPDATE\"
    ''' <summary>
    ''' CopyFiles maps a package's DRIVE_C tree onto READDRIVE and its DRIVE_D tree onto WRITEDRIVE.
    ''' </summary>
    Public Const READDRIVE = "C:\"
    Public Const WRITEDRIVE = "D:\"
    ''' <summary>
    ''' ACTIVEDIR is appended to "D:\" for the status and script files the batch helpers exchange
    ''' with this module. It is also appended to the machine's UNC root when probing for the ACTIVE
    ''' share.
    ''' </summary>
    Public Const ACTIVEDIR = "ACTIVE\"
    Public Const RegOPCServer = "RegServer.exe"

    ''' <summary>
    ''' These flags are combined with Or in RebootComputer. A reboot uses 2 Or 4 = 6 and a shutdown
    ''' uses 1 Or 4 Or 8 = 13.
    ''' </summary>
    Public Const EWX_SHUTDOWN As Integer = 1
    Public Const EWX_REBOOT As Integer = 2
    Public Const EWX_FORCE As Integer = 4
    Public Const EWX_POWEROFF As Long = 8
    ''' <summary>
    ''' RebootComputer adds these for OpenProcessToken, 32 + 8 = 40, which equals Or because the
    ''' bits do not overlap.
    ''' </summary>
    Public Const TOKEN_ADJUST_PRIVILEGES As Integer = 32
    Public Const TOKEN_QUERY As Integer = 8
    Public Const SE_PRIVILEGE_ENABLED As Integer = 2
    Public Const SW_SHOWNORMAL As Integer = 1
    ''' <summary>
    ''' Each of the three EWF helpers compares EwfMgrOpenProtected's handle against this value.
    ''' </summary>
    Public Const INVALID_HANDLE_VALUE As Integer = -1
    Public Const SPI_SETUIEFFECTS As UInteger = 4159
    Public Const SPI_GETUIEFFECTS As UInteger = 4158
    Public Const SPIF_UPDATEINIFILE As UInteger = 1
    Public Const SPI_SETLISTBOXSMOOTHSCROLLING As UInteger = 4103
    Public Const SPIF_SENDCHANGE As UInteger = 2
    Public Const SPI_SETFONTSMOOTHING As UInteger = 75
    Public Const SPI_GETFONTSMOOTHING As UInteger = 74
    Public Const SPI_SETCURSORSHADOW As UInteger = 4123
    Public Const SPI_GETCURSORSHADOW As UInteger = 4122

    ''' <summary>
    ''' The volume is passed as a byte array rather than a String because these Declares use default
    ''' ANSI string marshaling. BuildUnicodeArray fills the buffer with a NUL-terminated UTF-16 path
    ''' by hand.
    ''' </summary>
    Declare Function EwfMgrOpenProtected Lib "ewfapi.dll" (ByVal Volume() As Byte) As Integer
    ''' <summary>
    ''' Returns a pointer to the volume's configuration block, or IntPtr.Zero. IsEWFEnabled reads
    ''' only its first two 32-bit words.
    ''' </summary>
    Declare Function EwfMgrGetProtectedVolumeConfig Lib "ewfapi.dll" (ByVal hDevice As Integer) As IntPtr
    Declare Function EwfMgrClose Lib "ewfapi.dll" (ByVal hDevice As Integer) As Boolean
    ''' <summary>
    ''' DisableEWF passes fCommit as False and then commits separately with EwfMgrCommit.
    ''' </summary>
    Declare Function EwfMgrDisable Lib "ewfapi.dll" (ByVal hDevice As Integer, ByVal fCommit As Boolean) As Boolean
    Declare Function EwfMgrEnable Lib "ewfapi.dll" (ByVal hDevice As Integer) As Boolean
    Declare Function EwfMgrCommit Lib "ewfapi.dll" (ByVal hDevice As Integer) As Boolean
    Declare Function GetComputerName Lib "Kernel32.dll" (ByVal NameBuff As Byte(), ByRef Size As Integer) As Boolean
    ''' <summary>
    ''' No CharSet is given, so NewName is marshaled as ANSI. The name Main builds is "320" plus hex
    ''' digits, so it stays within ASCII.
    ''' </summary>
    Declare Function SetComputerNameEx Lib "Kernel32.dll" (ByVal NameType As Integer, ByVal NewName As String) As Boolean
    Declare Function MessageBoxW Lib "user32.dll" (ByVal hWnd As Integer, ByVal Text As Byte(), ByVal Caption As Byte(), ByVal Flags As Integer) As Integer
    Declare Function ExitWindowsEx Lib "User32.dll" (ByVal Flags As Integer, ByVal Reason As Integer) As Boolean
    Declare Function OpenProcessToken Lib "Advapi32.dll" (ByVal ProcHandle As Integer, ByVal DesiredAccess As Integer, ByRef TokenHandle As Integer) As Boolean
    ''' <summary>
    ''' RebootComputer passes 0 for DisableAll, Bufferlen, PrevState and ReturnLen, so no previous
    ''' token state is returned.
    ''' </summary>
    Declare Function AdjustTokenPrivileges Lib "Advapi32.dll" (ByVal TokenHandle As Integer, ByVal DisableAll As Integer, ByRef NewState As TOKEN_PRIVILEGES, ByVal Bufferlen As Integer, ByVal PrevState As Integer, ByVal ReturnLen As Integer) As Boolean
    Declare Function LookupPrivilegeValue Lib "Advapi32.dll" (ByVal SystemName As String, ByVal Name As String, ByRef PLuid As LUID) As Boolean
    Declare Function CloseHandle Lib "Kernel32.dll" (ByVal handle As Integer) As Boolean
    Declare Function GetCurrentProcess Lib "Kernel32.dll" () As Integer
    Declare Function FlushFileBuffers Lib "Kernel32.dll" (ByVal Handle As Integer) As Boolean
    Declare Function SystemParametersInfo Lib "User32.dll" (ByVal Action As UInteger, ByVal Param As UInteger, ByVal Data As Boolean, ByVal WinIni As UInteger) As Integer

    ''' <summary>
    ''' Sequential layout with two 32-bit fields gives an 8-byte value that can be embedded in the
    ''' token structures below.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure LUID
        Dim LowPart As Integer
        Dim HighPart As Integer
    End Structure

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure LUID_AND_ATTRIBUTES
        ''' <summary>
        ''' This is the same LUID-plus-attributes pair that TOKEN_PRIVILEGES carries inline.
        ''' </summary>
        Dim theLuid As LUID
        Dim Attributes As Integer
    End Structure

    ''' <summary>
    ''' This flattens a token-privileges record with exactly one entry: a 4-byte count, an 8-byte
    ''' LUID and 4-byte attributes, 16 bytes in all. PrivilegeCount must therefore stay 1.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure TOKEN_PRIVILEGES
        Dim PrivilegeCount As Integer
        Dim theLuid As LUID
        Dim Attributes As Integer
    End Structure

    ''' <summary>
    ''' The NERR values are offsets from 2100, so NERR_DuplicateShare is 2118 and NERR_BufTooSmall
    ''' is 2123. Main tests NetShareAdd's result only for nonzero.
    ''' </summary>
    Public Enum NetError As Integer
        NERR_Success = 0
        ERROR_ACCESS_DENIED = 5
        ERROR_INVALID_PARAMETER = 87
        ERROR_INVALID_NAME = 123
        ERROR_INVALID_LEVEL = 124
        NERR_BASE = 2100
        NERR_UnknownDevDir = (NERR_BASE + 16)
        NERR_RedirectedPath = (NERR_BASE + 17)
        NERR_DuplicateShare = (NERR_BASE + 18)
        NERR_BufTooSmall = (NERR_BASE + 23)
    End Enum

    ''' <summary>
    ''' Special is bit 31 (&amp;H80000000) written as a signed value so the enum can stay As
    ''' Integer.
    ''' </summary>
    Public Enum ShareType As Integer
        Disk = 0
        Printer = 1
        Device = 2
        IPC = 3
        Temporary = &H40000000
        Special = -2147483648
    End Enum

    Public Enum SharePermissions As Integer
        ACCESS_NONE = 0
        ACCESS_READ = 1
        ACCESS_WRITE = 2
        ACCESS_CREATE = 4
        ACCESS_EXEC = 8
        ACCESS_DELETE = 16
        ACCESS_ATRIB = 32
        ACCESS_PERM = 64
        ''' <summary>
        ''' ACCESS_ALL ORs the seven low bits: 1+2+4+8+16+32+64 = 127. ACCESS_GROUP lies outside it.
        ''' </summary>
        ACCESS_ALL = (ACCESS_READ Or ACCESS_WRITE Or ACCESS_CREATE Or ACCESS_EXEC Or ACCESS_DELETE Or ACCESS_ATRIB Or ACCESS_PERM)
        ACCESS_GROUP = &H8000
    End Enum

    ''' <summary>
    ''' The field order follows the level-2 share record that NetShareAdd reads. Strings are
    ''' marshaled as wide-character pointers, matching the Unicode Declare below.
    ''' </summary>
    Public Structure SHARE_INFO_2
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> Public shi2_netname As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)> Public shi2_type As ShareType
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> Public shi2_remark As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)> Public shi2_permissions As SharePermissions
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)> Public shi2_max_uses As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)> Public shi2_current_uses As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> Public shi2_path As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> Public shi2_passwd As String

        ''' <summary>
        ''' Fills every field and always starts current uses at 0. The argument order differs from
        ''' the field order: maxUses comes before path, and permissions comes after it.
        ''' </summary>
        Public Sub New(ByVal netName As String, ByVal type As ShareType, ByVal remark As String, ByVal maxUses As Integer, ByVal path As String, ByVal permissions As SharePermissions, ByVal passwd As String)
            Me.shi2_netname = netName
            Me.shi2_type = type
            Me.shi2_remark = remark
            Me.shi2_permissions = permissions
            Me.shi2_max_uses = maxUses
            Me.shi2_current_uses = 0
            Me.shi2_path = path
            Me.shi2_passwd = passwd
        End Sub
    End Structure

    ''' <summary>
    ''' Level 2 tells NetShareAdd to read buf as SHARE_INFO_2. A zero return means success; Main
    ''' treats anything else as failure.
    ''' </summary>
    Declare Unicode Function NetShareAdd Lib "netapi32.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal servername As String, ByVal level As Integer, ByRef buf As SHARE_INFO_2, ByRef parm_err As Integer) As Integer

    ''' <summary>
    ''' Main runs in two phases keyed on EWFProtected: each check first reports whether a change is
    ''' needed, and changes are applied only on a run where the volume is unprotected. Every branch
    ''' ends in End or a reboot except the protected, nothing-to-change case. That case is the only
    ''' path that reaches the server and GUI launch at the bottom.
    ''' </summary>
    Sub Main()
        Try
            If Debug Then
                MsgBox("Starting R320Loader")
            End If
            ' A fixed ten-second pause comes before any status is read.
            System.Threading.Thread.Sleep(10000)
            ' Any failure inside IsEWFEnabled is reported as protected, which sends this run down
            ' the detect-only path.
            EWFProtected = IsEWFEnabled()
            If Debug Then
                MsgBox("EWFProtected = " & EWFProtected)
            End If

            ' This call always passes True, so it only detects missing firewall settings. They are
            ' written later by the CheckFirewallExceptions(False) call on an unprotected run.
            If CheckFirewallExceptions(True) > 0 Then
                If Debug Then
                    MsgBox("Firewall Exceptions Needed.")
                End If
                CommitReq = True
            End If
            If Debug Then
                MsgBox("Check Firewall exceptions done.")
            End If
            ' Each Check function returns True when its setting is out of line and applies the
            ' change itself only when EWFOn is False. CommitReq is raised either way, so the run
            ' ends in a reboot.
            If CheckVNCManual(EWFProtected) Then
                If Debug Then
                    MsgBox("VNC to Maunal needed.")
                End If
                CommitReq = True
            End If
            If CheckEdgePortConfig(EWFProtected) Then
                If Debug Then
                    MsgBox("Edgeport Config needed.")
                End If
                CommitReq = True
            End If
            If Debug Then
                MsgBox("Check Edgeport Config done.")
            End If
            If CheckIPAddr(EWFProtected) Then
                If Debug Then
                    MsgBox("IP Address change needed.")
                End If
                CommitReq = True
            End If

            'Build correct computer name from mac address
            Dim MacAddr As String = ""
            Dim NIC As System.Net.NetworkInformation.NetworkInterface
            Dim ComputerName As String
            Dim PhysAddr As Net.NetworkInformation.PhysicalAddress
            Try
                ' Takes the first interface that is neither loopback nor tunnel, even if it is
                ' down. Its address in hex without separators becomes the name suffix. For
                ' example, address 00-1A-2B-3C-4D-5E gives "001A2B3C4D5E" and the name
                ' "320001A2B3C4D5E".
                Dim nics() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces
                For Each NIC In nics
                    If NIC.NetworkInterfaceType = NetworkInterfaceType.Loopback Or NIC.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For
                    PhysAddr = NIC.GetPhysicalAddress
                    MacAddr = PhysAddr.ToString
                    ' An address of 12 characters or fewer is used whole, and only longer ones are
                    ' cut to 12. An empty address leaves MacAddr "" and selects the fixed fallback
                    ' name below.
                    If Len(MacAddr) <= 12 Then Exit For
                    MacAddr = Left(MacAddr, 12)
                    Exit For
                Next
                ' "320" plus 12 hex characters gives a 15-character name.
                If MacAddr <> "" Then
                    ComputerName = "320" & MacAddr
                Else
                    ComputerName = "32012345678"
                End If

                Dim ReturnCode As Integer

                'set computer name to Mac address
                Dim OldComputerName As String = My.Computer.Name
                ' The comparison is case-insensitive, so a name that differs only in case is not
                ' treated as a change.
                If UCase(ComputerName) <> UCase(OldComputerName) Then
                    If Not EWFProtected Then
                        ' Names are written only when unprotected. When protected, CommitReq alone
                        ' forces the disable-and-reboot pass so that a later run can write them.
                        ReturnCode = SetComputerNameEx(4, ComputerName)  'enable next reboot
                        ' SetComputerNameEx returns Booleans that convert to -1 for True. The
                        ' product is therefore nonzero only when both calls succeed: (-1) * (-1) =
                        ' 1.
                        ReturnCode = ReturnCode * SetComputerNameEx(5, ComputerName)    'set for this time too
                        If ReturnCode <> 0 And Debug Then
                            MsgBox("Computer name will be set to " & ComputerName & " on restart.  Was " & OldComputerName)
                        End If
                    End If
                    ' CommitReq is raised on any mismatch, so even a run that did rename the
                    ' machine ends in a reboot.
                    CommitReq = True
                End If
                If Debug Then
                    MsgBox("Computer Name check done.")
                End If

                Dim Result As Integer
                Dim shareInfo As SHARE_INFO_2
                Dim shareInfo2 As SHARE_INFO_2
                Dim Status2 As Integer

                ' The share is probed through the UNC path under the current name, and an
                ' unreachable path counts as a missing share. That raises CommitReq even on a
                ' protected run.
                If Not Directory.Exists("\\" & OldComputerName & "\SVRUPDATE\") Then
                    CommitReq = True
                    ' The local backing folder is created even when protected. Only the share
                    ' itself waits for an unprotected run.
                    If Not Directory.Exists("D:\SVRUPDATE") Then
                        Directory.CreateDirectory("D:\SVRUPDATE")
                    End If
                    If Not EWFProtected Then
                        shareInfo.shi2_netname = "SVRUPDATE"
                        shareInfo.shi2_type = ShareType.Disk
                        shareInfo.shi2_remark = ""
                        shareInfo.shi2_permissions = SharePermissions.ACCESS_ALL
                        shareInfo.shi2_max_uses = -1
                        shareInfo.shi2_current_uses = 0
                        shareInfo.shi2_path = "D:\SVRUPDATE"
                        shareInfo.shi2_passwd = Nothing

                        ' A nonzero status, such as 2118 for a duplicate share, is only shown in a
                        ' message. It neither changes CommitReq nor stops the run.
                        Result = NetShareAdd(OldComputerName, 2, shareInfo, 0)
                        If Result <> 0 Then
                            MsgBox("Create network share for SVRUPDATE failed")
                        End If

                    End If
                End If

                ' The same probe, create-folder and add-share sequence is repeated for ACTIVE, the
                ' folder that holds the batch helpers' output and the KeepEWFOff.txt and
                ' RemoteConnection.txt switches.
                If Not Directory.Exists("\\" & OldComputerName & "\" & ACTIVEDIR) Then
                    CommitReq = True
                    If Not Directory.Exists("D:\ACTIVE") Then
                        Directory.CreateDirectory("D:\ACTIVE")
                    End If
                    If Not EWFProtected Then
                        shareInfo2.shi2_netname = "ACTIVE"
                        shareInfo2.shi2_type = ShareType.Disk
                        shareInfo2.shi2_remark = ""
                        shareInfo2.shi2_permissions = SharePermissions.ACCESS_ALL
                        shareInfo2.shi2_max_uses = -1
                        shareInfo2.shi2_current_uses = 0
                        shareInfo2.shi2_path = "D:\Active"
                        shareInfo2.shi2_passwd = Nothing

                        Status2 = NetShareAdd(OldComputerName, 2, shareInfo2, 0)
                        If Status2 <> 0 Then
                            MsgBox("Create network share for ACTIVE failed")
                        End If
                    End If
                End If
                If Debug Then
                    MsgBox("Network share check done.")
                End If

            Catch e As Exception
                ' Errors from naming or sharing are swallowed (shown only under Debug), so the
                ' update and reboot logic below still runs.
                If Debug Then
                    MsgBox(e.ToString)
                End If
            End Try

            GuiUpdate = False
            ' A package counts only when its DRIVE_C subfolder exists. A package that carries only
            ' DRIVE_D is not detected.
            If Directory.Exists("D:\GUIUPDATE\" & "\DRIVE_C") Then
                If Debug Then
                    MsgBox("Found Update package in GUIUPDATE")
                End If
                GuiUpdate = True
            End If

            If Debug Then
                MsgBox("Client update check done.")
            End If

            ' Fail blocks deletion of the update folders later on. A package that failed to copy
            ' is kept and tried again on the next boot.
            Dim Fail As Boolean = False
            ' Files are copied only on an unprotected run. On a protected run the flag alone leads
            ' to the disable-and-reboot path, and the package stays on D: for the next run.
            If GuiUpdate And Not EWFProtected Then
                Try
                    CopyFiles(GUIUpdateFolder)
                Catch e As Exception
                    Fail = True
                    MsgBox(e.ToString)
                End Try
            End If

            SvrUpdate = False
            ' A GUI package takes precedence. The server package is not looked at on a run that
            ' found a GUI package, and its folder is left for a later run.
            If Not GuiUpdate And Directory.Exists("D:\SVRUPDATE\" & "\DRIVE_C") Then
                If Debug Then
                    MsgBox("Found Update package in SVRUPDATE")
                End If
                SvrUpdate = True
            End If

            If SvrUpdate And Not EWFProtected Then
                Try
                    CopyFiles(SvrUpdateFolder)
                Catch e As Exception
                    Fail = True
                    MsgBox(e.ToString)
                End Try
            End If

            If Debug Then
                MsgBox("Server Update check done.")
            End If

            ' Any detected change or any package leads to a reboot in both branches below.
            If (CommitReq Or SvrUpdate Or GuiUpdate) Then
                'do the re-boot thing
                frmRebootMsg.ConfigChg = CommitReq
                ' The form receives all three flags before it is shown. DoEvents lets it paint
                ' before the blocking EWF and reboot calls.
                frmRebootMsg.SvrUpdate = SvrUpdate
                frmRebootMsg.GuiUpdate = GuiUpdate
                frmRebootMsg.Show()
                System.Windows.Forms.Application.DoEvents()
                ' On the protected pass, EWF is turned off with its overlay committed and the
                ' machine reboots, so the next run sees EWFProtected False and applies everything.
                ' End stops the process even if RebootComputer fails and returns.
                If EWFProtected Then
                    DisableEWF()
                    System.Threading.Thread.Sleep(1000)
                    RebootComputer()
                    End
                Else

                    ' Registration runs only if both files exist. Shell waits up to 10000 ms for
                    ' it, with its window hidden.
                    If File.Exists("C:\DORVONIA\R320SVR\RegServer.exe") And File.Exists("C:\DORVONIA\R320SVR\DANSrvNet4.exe") Then
                        Shell("C:\DORVONIA\R320SVR\RegServer.exe", AppWinStyle.Hide, True, 10000)
                        If Debug Then
                            MsgBox("Registered DANSrvNet4")
                        End If
                    End If

                    ' This second firewall call applies the settings that the detect-only call
                    ' found missing.
                    CheckFirewallExceptions(False)

                    'commit changes
                    If Not File.Exists("D:\ACTIVE\KeepEWFOff.txt") Then
                        ' If D:\ACTIVE\KeepEWFOff.txt exists, End exits here instead. That skips
                        ' the folder cleanup and the reboot, leaves the volume unprotected and
                        ' leaves any packages in place.
                        EnableEWF()
                    Else
                        End
                    End If

                    'delete update folders
                    Try
                        ' The server folder is deleted only when no GUI package took this run and
                        ' no copy failed. It is then recreated empty in every case, so the share
                        ' keeps its target.
                        If Directory.Exists(SvrUpdateFolder) And Not GuiUpdate And Not Fail Then
                            My.Computer.FileSystem.DeleteDirectory(SvrUpdateFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        End If
                        My.Computer.FileSystem.CreateDirectory(SvrUpdateFolder)
                    Catch e As Exception
                        If Debug Then
                            MsgBox(e.ToString)
                        End If
                    End Try

                    Try
                        ' The GUI folder is likewise cleared unless a copy failed, and then
                        ' recreated empty.
                        If Directory.Exists(GUIUpdateFolder) And Not Fail Then
                            My.Computer.FileSystem.DeleteDirectory(GUIUpdateFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        End If
                        My.Computer.FileSystem.CreateDirectory(GUIUpdateFolder)
                    Catch e As Exception
                        MsgBox(e.ToString)
                    End Try

                    ' A short pause, then a reboot so the re-enabled EWF and the copied files take
                    ' effect.
                    System.Threading.Thread.Sleep(1000)
                    RebootComputer()
                    End
                End If
            Else
                ' With nothing to change but the volume unprotected, Main enables EWF (unless
                ' KeepEWFOff.txt exists) and reboots. A normal launch therefore never happens on
                ' an unprotected volume.
                If Not EWFProtected Then
                    'commit changes
                    If Not File.Exists("D:\ACTIVE\KeepEWFOff.txt") Then
                        EnableEWF()
                    Else
                        End
                    End If
                    System.Threading.Thread.Sleep(1000)
                    RebootComputer()
                    End
                End If
            End If

            ' This point is reached only on a protected run with nothing to change.
            ' RemoteConnection.txt in ACTIVE is the switch for running the remote-server script,
            ' and Shell waits for that script to finish.
            If File.Exists("D:\ACTIVE\RemoteConnection.txt") Then
                If Debug Then
                    MsgBox("Start TVN server")
                End If
                Shell("StartTvn.bat", AppWinStyle.Hide, True)
            End If

            If Debug Then
                MsgBox("Before start server.")
            End If

            ' The server command is the first line of SvrStartup.txt, run relative to
            ' ServerFolder. An empty file makes ReadLine return Nothing, which VB compares equal
            ' to "", so it is also reported as corrupt and nothing starts.
            If System.IO.File.Exists(ServerFolder & "SvrStartup.txt") = True Then
                Dim SrStrpFileIn As New System.IO.StreamReader(ServerFolder & "SvrStartup.txt")
                Dim StrtFile As String = SrStrpFileIn.ReadLine
                SrStrpFileIn.Close()
                If StrtFile = "" Then
                    MsgBox("SvrStartup.txt file is corrupt.")
                Else
                    Try
                        ' Wait is False, so Main moves on to the GUI step while the server keeps
                        ' running.
                        Shell(ServerFolder & StrtFile, AppWinStyle.NormalFocus, False)
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                End If
            Else
                MsgBox("No SvrStarup.txt file found in C:\DORVONIA\R320SVR.")
            End If
            ' A three-second pause separates the server launch from the GUI launch.
            System.Threading.Thread.Sleep(3000)

            If Debug Then
                MsgBox("Before start gui.")
            End If
            ' The GUI starts only when WMI reports an active monitor. Otherwise Main ends after
            ' the server launch.
            If isMonitorConnected() Then
                If System.IO.File.Exists(GUIFolder & "GuiStartup.txt") = True Then
                    ' The GUI command comes from the first line of GuiStartup.txt under GUIFolder,
                    ' handled the same way as the server's.
                    Dim sr As New System.IO.StreamReader(GUIFolder & "GuiStartup.txt")
                    Dim StrtFile As String = sr.ReadLine
                    sr.Close()
                    If StrtFile = "" Then
                        MsgBox("GuiStartup.txt is corrupt.")
                    Else
                        Try
                            Shell(GUIFolder & StrtFile, AppWinStyle.NormalFocus, False)
                        Catch ex As Exception
                            MsgBox(ex.ToString)
                        End Try
                    End If
                Else
                    MsgBox("No GuiStarup.txt file found in C:\DORVONIA\R320GUI.")
                End If
            End If
            End
        Catch e As Exception
            ' Any error not caught further in ends Main with a message box and no reboot.
            MsgBox(e.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Walks down from Drive through the first entry whose upper-cased name contains Prefix,
    ''' repeats inside that entry, and returns the chain relative to Drive. Drive must end in "\",
    ''' and Prefix must be upper-case to match. Example: with D:\UPD1\UPD2 and nothing matching
    ''' below it, ("D:\", "UPD") returns "UPD1\UPD2". With no match at the top, the loop runs until
    ''' Dir returns "", so "" is returned.
    ''' </summary>
    Private Function FindUpdateFolder(ByVal Drive As String, ByVal Prefix As String) As String
        Dim sFile As String = ""
        Dim sTemp As String = ""

        Try
            sFile = UCase(Dir(Drive, vbDirectory))
            Do While sFile <> ""
                If InStr(sFile, Prefix) > 0 Then
                    ' The recursive call restarts Dir's enumeration, so the function returns right
                    ' after it instead of continuing the outer loop.
                    sTemp = FindUpdateFolder(Drive & sFile & "\", Prefix)
                    If sTemp <> "" Then
                        sFile = sFile & "\" & sTemp
                    End If
                    FindUpdateFolder = sFile
                    Exit Function
                End If
                sFile = UCase(Dir())
            Loop
            FindUpdateFolder = sFile
        Catch ex As Exception
            MsgBox("Error in searching directories - " & ex.ToString)
            ' On error, the name reached so far at this level is returned.
            FindUpdateFolder = sFile
        End Try

    End Function

    ''' <summary>
    ''' Queries the monitor display-parameter class in root\wmi. The first instance with Active True
    ''' gives True. No instances, none active, or any error give False.
    ''' </summary>
    Private Function isMonitorConnected() As Boolean
        Try
            Dim strQuery As String = "select * from WmiMonitorBasicDisplayParams"
            Dim Results As Management.ManagementObjectCollection
            Dim moSearch As New Management.ManagementObjectSearcher("\root\wmi", strQuery)
            Dim moReturn As Management.ManagementObject
            Dim ret As Boolean
            Results = moSearch.Get
            For Each moReturn In Results
                ' Active comes back as an Object and is converted to Boolean by late binding.
                ret = moReturn("Active")
                If ret Then
                    Return True
                End If
            Next

            Return False

        Catch e As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens C: through the EWF API and reads the volume's configuration block. It returns False
    ''' only when the handle opens, a block comes back and the block's second 32-bit word is
    ''' nonzero. Every failure (invalid handle, null block, exception) returns True, so uncertainty
    ''' is treated as protected.
    ''' </summary>
    Public Function IsEWFEnabled() As Boolean
        Dim VolumeName As String
        Dim hDevice As Integer
        Dim EWFConfig(4) As Integer
        ' The 41-byte buffer holds the 6-character path as 12 UTF-16 bytes plus a 2-byte
        ' terminator.
        Dim VolumeBuff(40) As Byte
        Dim ReturnCode As Boolean
        Dim VolumeConfig As IntPtr
        Try
            VolumeName = "\\.\C:"
            ' For "\\.\C:" the buffer becomes 5C 00 5C 00 2E 00 5C 00 43 00 3A 00 00 00.
            BuildUnicodeArray(VolumeName, VolumeBuff)
            hDevice = EwfMgrOpenProtected(VolumeBuff)
            If hDevice = INVALID_HANDLE_VALUE Then
                MsgBox("In RPCLoader EwfMgrOpenProtected returned an invalid handle.")
                Return True
            End If
            VolumeConfig = EwfMgrGetProtectedVolumeConfig(hDevice)
            If VolumeConfig = IntPtr.Zero Then
                ReturnCode = EwfMgrClose(hDevice)
                Return True
            End If
            ' Only the first two 32-bit words of the block are copied, and the remaining array
            ' elements stay 0.
            Runtime.InteropServices.Marshal.Copy(VolumeConfig, EWFConfig, 0, 2)
            ' A zero in the second word makes the function report protection on.
            If EWFConfig(1) = 0 Then
                ReturnCode = EwfMgrClose(hDevice)
                Return True
            End If
            ReturnCode = EwfMgrClose(hDevice)
            Return False
        Catch e As Exception
            MsgBox("Get EWF Status Error: " & e.ToString)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Opens C:, flushes pending writes through the handle, asks EWF to enable, then closes the
    ''' handle. A failed flush is reported but does not stop the enable. It returns True only when
    ''' EwfMgrEnable succeeds, and Main reboots right after calling it.
    ''' </summary>
    Private Function EnableEWF() As Boolean
        Dim VolumeName As String
        Dim hDevice As Integer
        Dim VolumeBuff(40) As Byte
        Dim ReturnCode As Boolean
        Try
            VolumeName = "\\.\C:"
            BuildUnicodeArray(VolumeName, VolumeBuff)
            hDevice = EwfMgrOpenProtected(VolumeBuff)
            If hDevice = INVALID_HANDLE_VALUE Then
                MsgBox("EwfMgrOpenProtected failed - make sure volume exists.")
                Return False
            End If
            ReturnCode = FlushFileBuffers(hDevice)
            If Not ReturnCode Then
                MsgBox("FlushFileBuffers failed")
            End If
            ReturnCode = EwfMgrEnable(hDevice)
            If Not ReturnCode Then
                MsgBox("EwfMgrEnable failed")
                ReturnCode = EwfMgrClose(hDevice)
                Return False
            End If
            ReturnCode = EwfMgrClose(hDevice)
            Return True
        Catch e As Exception
            MsgBox(e.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disables with fCommit False, then commits with a separate EwfMgrCommit whose result is not
    ''' checked. True therefore means only that the disable call succeeded. Main reboots right
    ''' after.
    ''' </summary>
    Private Function DisableEWF() As Boolean
        Dim VolumeName As String
        Dim hDevice As Integer
        Dim VolumeBuff(40) As Byte
        Dim ReturnCode As Boolean
        Try
            VolumeName = "\\.\C:"
            BuildUnicodeArray(VolumeName, VolumeBuff)
            hDevice = EwfMgrOpenProtected(VolumeBuff)
            If hDevice = INVALID_HANDLE_VALUE Then
                MsgBox("EwfMgrOpenProtected failed - make sure volume exists.")
                Return False
            End If
            ReturnCode = EwfMgrDisable(hDevice, False)
            If Not ReturnCode Then
                MsgBox("EwfMgrDisable failed")
                ReturnCode = EwfMgrClose(hDevice)
                Return False
            End If
            ReturnCode = EwfMgrCommit(hDevice)
            ReturnCode = EwfMgrClose(hDevice)
            Return True
        Catch e As Exception
            MsgBox(e.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Enables SeShutdownPrivilege on this process's token, then calls ExitWindowsEx with forced
    ''' reboot (6) or, when Shutdown is True, forced power-off (13). Each failing step shows a
    ''' message and returns without rebooting. Main follows every call with End regardless.
    ''' </summary>
    Sub RebootComputer(Optional ByVal Shutdown As Boolean = False)
        Dim Process As Integer
        Dim Ret As Boolean
        Dim NewPriv As TOKEN_PRIVILEGES
        Dim PrivLuid As LUID
        Dim Token As Integer

        ' Get the current process
        Process = GetCurrentProcess()

        'Set the process privilege level
        Ret = OpenProcessToken(Process, TOKEN_ADJUST_PRIVILEGES + TOKEN_QUERY, Token)
        If Not Ret Then
            MsgBox("OpenProcessToken failed.")
            Ret = CloseHandle(Process)
            Exit Sub
        End If

        ' Get the Luid for the shutdown privilege
        Ret = LookupPrivilegeValue("", "SeShutdownPrivilege", PrivLuid)
        If Not Ret Then
            MsgBox("LookupPrivilege failed.")
            Ret = CloseHandle(Token)
            Ret = CloseHandle(Process)
            Exit Sub
        End If

        ' Setup the NewPriv parameter
        NewPriv.PrivilegeCount = 1
        NewPriv.theLuid = PrivLuid
        NewPriv.Attributes = SE_PRIVILEGE_ENABLED

        ' Using the Luid in NewPriv, set the process token to the 
        ' shutdown privilege level
        Ret = AdjustTokenPrivileges(Token, 0, NewPriv, 0, 0, 0)
        If Not Ret Then
            MsgBox("Adjust Privileges failed.")
            Ret = CloseHandle(Token)
            Ret = CloseHandle(Process)
            Exit Sub
        End If

        'Turn off the computer
        If Shutdown Then
            Ret = ExitWindowsEx(EWX_SHUTDOWN Or EWX_FORCE Or EWX_POWEROFF, 0)
        Else
            Ret = ExitWindowsEx(EWX_REBOOT Or EWX_FORCE, 0)
        End If
        If Not Ret Then
            MsgBox("Reboot failed")
        End If

    End Sub

    ''' <summary>
    ''' Writes Str into OutArray as UTF-16LE: each character's code in the low byte, zero in the
    ''' high byte, then a two-byte NUL terminator. OutArray needs an upper bound of at least
    ''' Len*2+1, or a message is shown and the array is left untouched. Example: "\\.\C:" has Len 6
    ''' and needs bound 13, and the callers' bound of 40 is enough.
    ''' </summary>
    Sub BuildUnicodeArray(ByVal Str As String, ByRef OutArray() As Byte)
        Dim Cnt, Len As Integer
        ' The local Len shadows the VB function, which is why the call is fully qualified.
        Len = Microsoft.VisualBasic.Len(Str)
        If UBound(OutArray) < ((Len * 2) + 1) Then
            MsgBox("Cannot fit string in buffer")
            Exit Sub
        End If
        For Cnt = 0 To ((Len) - 1)
            ' Asc yields a single-byte code, which equals the UTF-16 low byte for the ASCII volume
            ' path used here.
            OutArray(Cnt * 2) = Strings.Asc(Mid$(Str, Cnt + 1, 1))
            OutArray((Cnt * 2) + 1) = 0
        Next
        OutArray(Len * 2) = 0
        OutArray((Len * 2) + 1) = 0
    End Sub

    ''' <summary>
    ''' Applies one package: DRIVE_C\ onto C:\ and DRIVE_D\ onto D:\, each only if present.
    ''' UpdatePath must end in "\". Exceptions propagate to Main, which sets Fail.
    ''' </summary>
    Sub CopyFiles(ByVal UpdatePath As String)
        If Directory.Exists(UpdatePath & "DRIVE_C\") Then
            CopyFilesRecursive(UpdatePath & "DRIVE_C\", READDRIVE)
        End If
        If Directory.Exists(UpdatePath & "DRIVE_D\") Then
            CopyFilesRecursive(UpdatePath & "DRIVE_D\", WRITEDRIVE)
        End If
    End Sub

    'copies all files from source path (including any sub directories) to specified destination directory
    Private Sub CopyFilesRecursive(ByVal sSourcePath As String, ByVal sDestPath As String)

        ' Both paths must end in "\" because names are appended directly. Files are handled first.
        ' Then each subfolder is created at the destination if needed and processed recursively,
        ' so the tree is overlaid onto the destination and nothing is removed except by the "-"
        ' rule.
        Dim sFiles() As String
        Dim sDirs() As String
        Dim sFileShort As String
        Dim sDirShort As String
        Dim i As Integer

        sFiles = Directory.GetFiles(sSourcePath)

        If sFiles.GetLength(0) > 0 Then
            For i = 0 To sFiles.GetUpperBound(0)
                sFileShort = Path.GetFileName(sFiles(i))
                ' The destination name is this upper-cased form, so copied files land with
                ' upper-case names.
                sFileShort = UCase(sFileShort)
                ' The test runs on the upper-cased name, so it ignores case. Any name containing
                ' RUN_ONCE.TXT, such as "A_RUN_ONCE.TXT", is skipped, while STARTUP.TXT must match
                ' exactly.
                If InStr(sFileShort, "RUN_ONCE.TXT") < 1 And sFileShort <> "STARTUP.TXT" Then
                    ' A leading "-" marks a deletion and nothing is copied. For example,
                    ' "-OLD.DLL" in DRIVE_C\BIN\ removes C:\BIN\OLD.DLL if it exists.
                    If Strings.Left(sFileShort, 1) = "-" Then
                        'Trim leading "-" off delete file name and delete the file if it exists
                        sFileShort = Microsoft.VisualBasic.Right$(sFileShort, Microsoft.VisualBasic.Len(sFileShort) - 1)
                        If File.Exists(sDestPath + sFileShort) Then
                            File.Delete(sDestPath + sFileShort)
                        End If
                    Else
                        'never overwrite run_once.txt file, we copy it elsewhere when we launch.
                        'and don't over write Startup.txt file.
                        FileCopy(sFiles(i), sDestPath + sFileShort)
                        If Debug Then
                            MsgBox("Copied " & sFiles(i) & " to " & sDestPath + sFileShort)
                        End If
                    End If
                End If
            Next
        End If


        'copy all directories from source to destination
        sDirs = Directory.GetDirectories(sSourcePath)
        If Debug Then
            MsgBox("Found " & sDirs.GetLength(0) & " sub-folders.")
        End If

        If sDirs.GetLength(0) > 0 Then
            For i = 0 To sDirs.GetUpperBound(0)
                ' The trailing "\" keeps sDestPath + sDirShort usable as the next level's
                ' destination.
                sDirShort = Path.GetFileName(sDirs(i)) + "\"

                'if directory doesn't exist on destination, create it.
                If Not Directory.Exists(sDestPath + sDirShort) Then
                    Directory.CreateDirectory(sDestPath + sDirShort)
                End If

                CopyFilesRecursive(sDirs(i) + "\", sDestPath + sDirShort)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs RdTVNStatus.bat and scans TvnStatus.txt in D:\ACTIVE for a line containing both
    ''' START_TYPE and DEMAND_START. If found, it returns False because nothing is needed. If not
    ''' found, including when the file is absent, it runs SetTvnStartup.bat when unprotected and
    ''' returns True either way. An exception returns False, so a failing check never forces a
    ''' reboot.
    ''' </summary>
    Function CheckVNCManual(ByVal EWFOn As Boolean) As Boolean
        Try
            Dim DemandStart As Boolean = False
            Dim thisLine As String

            ' Shell waits for the batch file to finish, so the status file is complete before it
            ' is read.
            Shell("RdTVNStatus.bat", AppWinStyle.Hide, True)
            If System.IO.File.Exists("D:\" & ACTIVEDIR & "TvnStatus.txt") Then
                Dim sr As New System.IO.StreamReader("D:\" & ACTIVEDIR & "TvnStatus.txt")
                If Not sr Is Nothing Then
                    While sr.EndOfStream = False
                        thisLine = sr.ReadLine
                        If InStr(thisLine, "START_TYPE") > 0 And InStr(thisLine, "DEMAND_START") > 0 Then
                            DemandStart = True
                            If Debug Then
                                MsgBox("Found demand tvn start")
                            End If
                        End If
                    End While
                    sr.Close()
                End If
            End If
            If DemandStart Then
                Return False
            End If

            'need to enable demand start
            If Not EWFOn Then
                Shell("SetTvnStartup.bat", AppWinStyle.Hide, True)
                If Debug Then
                    MsgBox("Set Tvn start to manual")
                End If
            End If
            Return True
        Catch e As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks four groups of settings and, when EWFOn is False, writes corrections: three
    ''' authorized firewall programs, globally open port 502, the inbound HTTP rule, and the IIS
    ''' Default Web Site. Returns 1 when any group was out of line, fixed or not, and 0 otherwise.
    ''' Most steps have their own Try, so one failure does not stop later checks.
    ''' </summary>
    Function CheckFirewallExceptions(ByVal EWFOn As Boolean) As Integer
        Dim ReturnCode As Integer
        ReturnCode = 0
        'Find programs which are exempt from firewall
        Dim firewallProfile As Object
        Dim SomeApp As Object
        Dim i As Integer

        ' The firewall manager is late-bound. If it cannot be created, the exception leaves this
        ' function and ends Main through Main's outer handler.
        Dim firewallManager As Object = CreateObject("HNetCfg.FwMgr")
        firewallProfile = firewallManager.LocalPolicy.CurrentProfile
        If Not firewallProfile Is Nothing Then
            If Debug Then
                MsgBox("ChkFW: Got profile.")
            End If

            'Test for R320SVR exempt application
            i = 0
            Try
                For Each SomeApp In firewallProfile.AuthorizedApplications
                    Dim appName As String
                    appName = SomeApp.Name
                    If Debug Then
                        MsgBox("Firewall Exception found for " & appName & ".")
                    End If
                    If UCase(appName) = "R320GUI" Then
                        If SomeApp.Enabled Then
                            i = i Or &H1
                        End If
                    ElseIf UCase(appName) = "R320SVR" Then
                        If SomeApp.Enabled Then
                            i = i Or &H2
                        End If
                    ElseIf UCase(appName) = "DANSRV4" Then
                        If SomeApp.Enabled Then
                            i = i Or &H4
                        End If
                    End If
                Next

            Catch e As Exception
                MsgBox(e.ToString)
            End Try

            'Now check R320SVR
            If i = 7 Then
                ReturnCode = 0
            ElseIf i = 3 And Not File.Exists("C:\DORVONIA\R320SVR\DANSRVNET4.EXE") Then
                ReturnCode = 0
            Else
                If (i And &H1) = 0 And Not EWFOn Then
                    Try
                        If File.Exists("C:\DORVONIA\R320GUI\R320.EXE") Then
                            If Debug Then
                                MsgBox("ChkFW: Add GUI Exception.")
                            End If
                            ' Each new entry allows the program from any address over IPv4 and is
                            ' enabled when created.
                            SomeApp = CreateObject("HNetCfg.FwAuthorizedApplication")
                            SomeApp.ProcessImageFileName = "C:\DORVONIA\R320GUI\R320.EXE"
                            SomeApp.Name = "R320GUI"
                            SomeApp.Scope = 0 'All machines
                            SomeApp.IpVersion = 2 'IPv4
                            SomeApp.Enabled = True
                            firewallProfile.AuthorizedApplications.Add(SomeApp)
                        End If
                    Catch e As Exception
                        MsgBox(e.ToString)
                    End Try
                End If

                If (i And &H2) = 0 And Not EWFOn Then
                    Try
                        If File.Exists("C:\DORVONIA\R320SVR\BF315SVR.EXE") Then
                            If Debug Then
                                MsgBox("ChkFW: Add Svr exception.")
                            End If
                            SomeApp = CreateObject("HNetCfg.FwAuthorizedApplication")
                            SomeApp.ProcessImageFileName = "C:\DORVONIA\R320SVR\BF315SVR.EXE"
                            SomeApp.Name = "R320SVR"
                            SomeApp.Scope = 0 'All machines
                            SomeApp.IpVersion = 2 'IPv4
                            SomeApp.Enabled = True
                            firewallProfile.AuthorizedApplications.Add(SomeApp)
                        End If
                    Catch e As Exception
                        MsgBox(e.ToString)
                    End Try
                End If

                If (i And &H4) = 0 And Not EWFOn Then
                    Try
                        If File.Exists("C:\DORVONIA\R320SVR\DANSRVNET4.EXE") Then
                            If Debug Then
                                MsgBox("Add Dansrv exception.")
                            End If
                            SomeApp = CreateObject("HNetCfg.FwAuthorizedApplication")
                            SomeApp.ProcessImageFileName = "C:\DORVONIA\R320SVR\DANSRVNET4.EXE"
                            SomeApp.Name = "DANSRV4"
                            SomeApp.Scope = 0 'All machines
                            SomeApp.IpVersion = 2 'IPv4
                            SomeApp.Enabled = True
                            firewallProfile.AuthorizedApplications.Add(SomeApp)
                        End If
                    Catch e As Exception
                        MsgBox(e.ToString)
                    End Try
                End If
                ReturnCode = 1
            End If

            Try
                If Debug Then
                    MsgBox("ChkFW: Test ports.")
                End If
                'look for open port
                i = 0
                Dim myGPL As Object
                Dim myPort As Object
                myGPL = firewallProfile.GloballyOpenPorts
                If myGPL.Count > 0 Then
                    For Each myPort In myGPL
                        If myPort.Port = 502 AndAlso myPort.Enabled Then
                            i = i Or &H1
                            Exit For
                        End If
                    Next
                End If

                ' A missing or disabled 502 entry raises ReturnCode even when protected. When
                ' unprotected, a new open port with protocol 6 (TCP) is added.
                If (i And &H1) = 0 Then
                    If Not EWFOn Then
                        If Debug Then
                            MsgBox("ChkFW: Create TCP port execption.")
                        End If
                        Dim openTCP502 As Object
                        openTCP502 = CreateObject("HNetCfg.FWOpenPort")
                        openTCP502.Scope = 0
                        openTCP502.Enabled = True
                        openTCP502.Protocol = 6
                        openTCP502.Name = "TCPModbus Port"
                        openTCP502.Port = 502
                        firewallProfile.GloballyOpenPorts.Add(openTCP502)
                    End If
                    ReturnCode = 1
                End If

                ' The HTTP rule is found through the FwPolicy2 object by its upper-cased display
                ' name, and only the first match is examined. Rules that throw while being read
                ' are skipped by the empty Catch.
                Dim rules As Object = CreateObject("HNetCfg.FwPolicy2")

                For Each rule In rules.Rules
                    Dim ruleName As String
                    Dim ruleEnabled As Boolean
                    Try
                        ruleName = rule.Name
                        ruleEnabled = rule.Enabled
                        If UCase(ruleName) = "WORLD WIDE WEB SERVICES (HTTP TRAFFIC-IN)" Then
                            If Not ruleEnabled Then
                                ReturnCode = 1
                                If Not EWFOn Then
                                    rule.Enabled = True
                                End If
                            End If
                            Exit For
                        End If
                    Catch e As Exception
                    End Try
                Next
                If Debug Then
                    MsgBox("ChkFW: Check HTTP done")
                End If

            Catch e As Exception
                MsgBox(e.ToString)
            End Try
        End If

        'now check for Web Service Variable
        i = 0
        Try
            ' ServerManager changes are staged on the objects and written only by CommitChanges
            ' below. That happens only when currentConfiguration records that something was
            ' changed.
            Dim SvrManager = New ServerManager
            Dim currentConfiguration As Boolean = False
            Dim siteLog As SiteLogFile
            Dim Trace As SiteTraceFailedRequestsLogging
            Dim app As Microsoft.Web.Administration.Application

            'Get Default Website
            Dim DefSite As Site = SvrManager.Sites("Default Web Site")
            If Not DefSite Is Nothing Then
                If Debug Then
                    MsgBox("ChkFW: Check DefSite Autostart.")
                End If
                ' Each site setting follows the same rule: a wrong value raises ReturnCode, and
                ' only an unprotected run changes it and sets currentConfiguration. Auto-start
                ' must be on, while site logging and failed-request tracing must be off.
                If Not DefSite.ServerAutoStart Then
                    If Not EWFOn Then
                        DefSite.ServerAutoStart = True
                        currentConfiguration = True
                    End If
                    ReturnCode = 1
                End If

                'Check logging
                siteLog = DefSite.LogFile
                If siteLog.Enabled Then
                    If Not EWFOn Then
                        siteLog.Enabled = False
                        currentConfiguration = True
                    End If
                    ReturnCode = 1
                End If

                Trace = DefSite.TraceFailedRequestsLogging
                If Trace.Enabled Then
                    If Not EWFOn Then
                        Trace.Enabled = False
                        currentConfiguration = True
                    End If
                    ReturnCode = 1
                End If

                For Each app In DefSite.Applications
                    If app.Path = "/R320XMLSvr" Then
                        i = 1
                        Exit For
                    End If
                Next
            End If

            'If DEfault Website variable does not exist and R320 varible not defined - add the configuration for it
            If i = 0 Then
                If Debug Then
                    MsgBox("Chk FW: enable R320XMLSvr")
                End If
                If Not EWFOn Then
                    If Debug Then
                        MsgBox("SvrMgr commit changes.")
                    End If
                    If Not IO.Directory.Exists(ServerFolder) Then
                        IO.Directory.CreateDirectory(ServerFolder)
                    End If
                    ' The application maps /R320XMLSvr onto ServerFolder, which is created first
                    ' so the physical path exists.
                    app = DefSite.Applications.Add("/R320XMLSvr", ServerFolder)
                    app.ApplicationPoolName = "DefaultAppPool"
                    app.EnabledProtocols = "http"
                    currentConfiguration = True
                End If
                ReturnCode = 1
            End If

            If Not EWFOn And currentConfiguration Then
                SvrManager.CommitChanges()
                ' A ten-second pause follows the configuration write.
                System.Threading.Thread.Sleep(10000)
            End If

        Catch e As Exception
            MsgBox(e.ToString)
        End Try

        Return ReturnCode

    End Function

    ''' <summary>
    ''' Runs RdEPName.bat, then reads EPConfig.txt from D:\ACTIVE for the device name and a count of
    ''' lines showing the expected mapping, Port 01 on COM24 through Port 08 on COM31. Returns True
    ''' when a device is named and the mapping is short, and when unprotected also runs the remap
    ''' script for the port count. A missing file or an exception gives False with a message.
    ''' </summary>
    Function CheckEdgePortConfig(ByVal EWFOn As Boolean) As Boolean
        Dim DeviceLine As String
        Dim DevicePos As Integer
        Dim DeviceName As String = ""
        Dim Port5Used As Boolean = False
        Dim NumReqPorts As Integer = 0

        Dim EPPort1 As String = "Port 01: COM24"
        Dim EPPort2 As String = "Port 02: COM25"
        Dim EPPort3 As String = "Port 03: COM26"
        Dim EPPort4 As String = "Port 04: COM27"
        Dim EPPort5 As String = "Port 05: COM28"
        Dim EPPort6 As String = "Port 06: COM29"
        Dim EPPort7 As String = "Port 07: COM30"
        Dim EPPort8 As String = "Port 08: COM31"
        Try
            'read device description
            Shell("RdEPName.bat", AppWinStyle.Hide, True)
            Dim sr As System.IO.StreamReader = If(File.Exists("D:\" & ACTIVEDIR & "EPConfig.txt"), New System.IO.StreamReader("D:\" & ACTIVEDIR & "EPConfig.txt"), Nothing)
            If Not sr Is Nothing Then
                While sr.EndOfStream = False
                    DeviceLine = sr.ReadLine
                    DevicePos = InStr(DeviceLine, "Device Name:")
                    If DevicePos > 0 Then
                        ' "Device Name:" is 12 characters, so dropping DevicePos + 11 characters
                        ' keeps what follows the colon. Example: "Device Name: EP8" has length 16
                        ' and DevicePos 1, so Right keeps " EP8", trimmed to "EP8". DeviceLine now
                        ' holds only this tail for the port tests below.
                        DeviceLine = Microsoft.VisualBasic.Right$(DeviceLine, Microsoft.VisualBasic.Len(DeviceLine) - (DevicePos + 11))
                        DeviceName = LTrim(DeviceLine)
                    End If
                    ' Any line mentioning Port 05, whatever its COM number, marks the device as
                    ' having more than four ports.
                    If InStr(DeviceLine, "Port 05:") > 0 Then
                        Port5Used = True
                    End If
                    ' Each expected "Port 0N: COMxx" text found on a line adds one.
                    If InStr(DeviceLine, EPPort1) > 0 Then
                        NumReqPorts = NumReqPorts + 1
                    End If
                    If InStr(DeviceLine, EPPort2) > 0 Then
                        NumReqPorts = NumReqPorts + 1
                    End If
                    If InStr(DeviceLine, EPPort3) > 0 Then
                        NumReqPorts = NumReqPorts + 1
                    End If
                    If InStr(DeviceLine, EPPort4) > 0 Then
                        NumReqPorts = NumReqPorts + 1
                    End If
                    If InStr(DeviceLine, EPPort5) > 0 Then
                        NumReqPorts = NumReqPorts + 1
                    End If
                    If InStr(DeviceLine, EPPort6) > 0 Then
                        NumReqPorts = NumReqPorts + 1
                    End If
                    If InStr(DeviceLine, EPPort7) > 0 Then
                        NumReqPorts = NumReqPorts + 1
                    End If
                    If InStr(DeviceLine, EPPort8) > 0 Then
                        NumReqPorts = NumReqPorts + 1
                    End If
                End While
                sr.Close()
                ' A four-port device with COM24 to COM27 mapped counts 4 with no Port 05, so
                ' nothing happens. An eight-port device with only those four mapped counts 4 with
                ' Port5Used, so ReMapEP.bat runs. All eight mapped counts 8, so nothing happens.
                If DeviceName <> "" And (NumReqPorts < 4 Or (NumReqPorts < 8 And Port5Used)) Then
                    If Not EWFOn Then
                        'need to run reconfig file.
                        If Port5Used Then
                            ' Both scripts run hidden and Shell waits for them. The result is True
                            ' even when protected and nothing was run.
                            Shell("ReMapEP.bat " + DeviceName, AppWinStyle.Hide, True)
                        Else
                            Shell("ReMapEP4.bat " + DeviceName, AppWinStyle.Hide, True)
                        End If
                    End If
                    Return True
                End If
            Else
                MsgBox("No edgeport EPConfig.txt file")
            End If

            Return False
        Catch e As Exception
            MsgBox(e.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' SetIPAddr.bat in D:\ACTIVE is a one-shot request. When unprotected it is run (Shell waits)
    ''' and then deleted so later boots do not repeat it; when protected it is left in place. The
    ''' result is True whenever the file was present, so its presence alone drives the reboot cycle.
    ''' </summary>
    Function CheckIPAddr(ByVal EWFOn As Boolean) As Boolean
        CheckIPAddr = False
        If System.IO.File.Exists("D:\" & ACTIVEDIR & "SetIPAddr.bat") Then
            If Not EWFOn Then
                If Debug Then
                    MsgBox("Run netsh batch file.")
                End If
                Shell("D:\" & ACTIVEDIR & "SetIPAddr.bat", AppWinStyle.Hide, True)
                File.Delete("D:\" & ACTIVEDIR & "SetIPAddr.bat")
            End If
            CheckIPAddr = True
        End If
    End Function

End Module
