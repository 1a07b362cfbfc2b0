''' <summary>
''' One Modbus station as a request row names it: its address, and the IP address for TCP and UDP.
''' </summary>
Public Class ClassModbusStation
    Public ReadOnly Property Active As Boolean
    Public ReadOnly Property IPAddress As String
    Public ReadOnly Property Protocol As ModProtocol
    Public ReadOnly Property DeviceID As Integer

    Public Sub New(bActive As Boolean, sIPAddress As String, iProtocol As ModProtocol, iDeviceID As Integer)
        Active = bActive
        IPAddress = sIPAddress
        Protocol = iProtocol
        DeviceID = iDeviceID
    End Sub
End Class
