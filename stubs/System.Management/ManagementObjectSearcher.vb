' Stand-in for WMI (System.Management), which Mono can't query: only what R320Loader's monitor check calls.
' The unit's monitor is the display that DISPLAY names; with none set the unit has no monitor.
Namespace System.Management

    Public Class ManagementObjectSearcher
        Public Sub New(scope As String, query As String)
            If Not String.Equals(scope, "\root\wmi", StringComparison.OrdinalIgnoreCase) OrElse
                Not query.EndsWith(" from WmiMonitorBasicDisplayParams", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("The WMI stand-in answers only WmiMonitorBasicDisplayParams in \root\wmi.")
            End If
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim monitors As New ManagementObjectCollection
            If Environment.GetEnvironmentVariable("DISPLAY") <> "" Then
                Dim monitor As New ManagementObject
                monitor.Properties("Active") = True
                monitors.Add(monitor)
            End If
            Return monitors
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Properties(propertyName)
            End Get
        End Property
    End Class

End Namespace
