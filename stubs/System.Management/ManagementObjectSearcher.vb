' Stand-in for the WMI part of System.Management, which is a Windows service (Mono's assembly
' throws NotImplementedException). It holds only what axisClass calls and answers a query of the
' form "SELECT * FROM Class WHERE Prop='value' AND ..." from the machine's USB devices under
' /sys/bus/usb/devices: Manufacturer from "manufacturer", Name from "product", DeviceID as
' USB\VID_vvvv&PID_pppp\serial.

Public Class ManagementObject
    Private ReadOnly properties As Dictionary(Of String, Object)

    Friend Sub New(properties As Dictionary(Of String, Object))
        Me.properties = properties
    End Sub

    Default Public ReadOnly Property Item(propertyName As String) As Object
        Get
            ' A name that is not in the dictionary throws KeyNotFoundException here, unlike
            ' System.Management, which throws ManagementException for an unknown property.
            Return properties(propertyName)
        End Get
    End Property
End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
End Class

Public Class ManagementObjectSearcher
    Private Const usbDevicesFolder As String = "/sys/bus/usb/devices"
    Private ReadOnly conditions As New List(Of KeyValuePair(Of String, String))

    Public Sub New(queryString As String)
        Dim whereAt As Integer = queryString.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase)
        If whereAt < 0 Then Return
        ' Only Prop='value' pairs are read, and all of them must match, so OR, LIKE and other WQL
        ' operators are ignored here, unlike real WQL.
        For Each condition As Match In Regex.Matches(queryString.Substring(whereAt + 7), "(\w+)\s*=\s*'([^']*)'")
            conditions.Add(New KeyValuePair(Of String, String)(condition.Groups(1).Value, condition.Groups(2).Value))
        Next
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim results As New ManagementObjectCollection
        If Not Directory.Exists(usbDevicesFolder) Then Return results
        For Each device In Directory.GetDirectories(usbDevicesFolder)
            If Not File.Exists(Path.Combine(device, "idVendor")) Then Continue For
            Dim properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            properties("Manufacturer") = ReadAttribute(device, "manufacturer")
            properties("Name") = ReadAttribute(device, "product")
            properties("DeviceID") = "USB\VID_" & ReadAttribute(device, "idVendor").ToUpperInvariant() &
                "&PID_" & ReadAttribute(device, "idProduct").ToUpperInvariant() & "\" & ReadAttribute(device, "serial")
            Dim matches As Boolean = True
            For Each condition In conditions
                If Not properties.ContainsKey(condition.Key) OrElse
                   Not String.Equals(CStr(properties(condition.Key)), condition.Value, StringComparison.OrdinalIgnoreCase) Then matches = False
            Next
            If matches Then results.Add(New ManagementObject(properties))
        Next
        Return results
    End Function

    Private Shared Function ReadAttribute(device As String, name As String) As String
        Dim attributeFile As String = Path.Combine(device, name)
        If Not File.Exists(attributeFile) Then Return ""
        Try
            Return File.ReadAllText(attributeFile).Trim()
        Catch ex As IOException
            Return ""
        End Try
    End Function
End Class
