' Stand-in for the Windows Firewall's COM classes (HNetCfg), which Mono can't create: only the members
' R320Loader calls. CreateObject finds each class by its ProgId in this assembly beside R320Loader.exe.
' The firewall is kept on the unit, in <unit>/state/firewall.txt: a tab-separated line an entry.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("HNetCfg.FwMgr")>
Public Class FwMgr
    Public ReadOnly LocalPolicy As New FwPolicy
End Class

Public Class FwPolicy
    Public ReadOnly CurrentProfile As New FwProfile
End Class

Public Class FwProfile
    Public ReadOnly AuthorizedApplications As New FirewallList(Of FwAuthorizedApplication)("app")
    Public ReadOnly GloballyOpenPorts As New FirewallList(Of FWOpenPort)("port")
End Class

<ProgId("HNetCfg.FwPolicy2")>
Public Class FwPolicy2
    Public ReadOnly Rules As New FirewallList(Of FwRule)("rule")
End Class

Public MustInherit Class FirewallEntry
    Friend Saved As Action
End Class

<ProgId("HNetCfg.FwAuthorizedApplication")>
Public Class FwAuthorizedApplication
    Inherits FirewallEntry
    Public Property Name As String
    Public Property ProcessImageFileName As String
    Public Property Scope As Integer
    Public Property IpVersion As Integer
    Public Property Enabled As Boolean
End Class

<ProgId("HNetCfg.FWOpenPort")>
Public Class FWOpenPort
    Inherits FirewallEntry
    Public Property Name As String
    Public Property Port As Integer
    Public Property Protocol As Integer
    Public Property Scope As Integer
    Public Property Enabled As Boolean
End Class

Public Class FwRule
    Inherits FirewallEntry
    Public Property Name As String
    Private _Enabled As Boolean
    Public Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
            Saved?.Invoke()
        End Set
    End Property
End Class

' The entries of one kind, each stored as the kind and its properties' values; a change is saved at once.
Public Class FirewallList(Of T As {FirewallEntry, New})
    Inherits Collection(Of T)
    Private ReadOnly StatePath As String = Environment.GetEnvironmentVariable("R320_UNIT") & "/state/firewall.txt"
    Private Shared ReadOnly Fields As Reflection.PropertyInfo() = GetType(T).GetProperties()
    Private ReadOnly Kind As String

    Friend Sub New(kind As String)
        Me.Kind = kind
        For Each line In File.ReadAllLines(StatePath)
            Dim values = line.Split(ControlChars.Tab)
            If values(0) <> kind Then Continue For
            Dim entry As New T
            For i = 1 To values.Length - 1
                Fields(i - 1).SetValue(entry, Convert.ChangeType(values(i), Fields(i - 1).PropertyType))
            Next
            entry.Saved = AddressOf Save
            Items.Add(entry)
        Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As T)
        MyBase.InsertItem(index, item)
        item.Saved = AddressOf Save
        Save()
    End Sub

    Private Sub Save()
        Dim others = File.ReadAllLines(StatePath).Where(Function(line) Not line.StartsWith(Kind & ControlChars.Tab))
        File.WriteAllLines(StatePath, others.Concat(Me.Select(
            Function(entry) Kind & ControlChars.Tab & String.Join(ControlChars.Tab, Fields.Select(Function(field) field.GetValue(entry))))))
    End Sub
End Class
