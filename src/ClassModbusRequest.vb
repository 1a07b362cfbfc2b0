''' <summary>
''' One Modbus request of the settings file: what to read or write, where, and the outcome of its
''' last execution. EditValues holds one value to write per index below MediaRange; Values holds
''' the read results by index.
''' </summary>
Public Class ClassModbusRequest
    Private _MediaRange As Integer

    Public Property ID As Integer
    Public Property Active As Boolean
    Public Property SingleShot As Boolean
    Public Property IPAddress As String = ""
    Public Property DeviceID As Integer
    Public Property ModFunction As ModbusFunctions
    Public Property MediaAddress As Integer
    Public Property MediaOffset As Integer
    Public Property Comment As String = ""
    Public Property ErrorCode As Integer
    Public Property ErrorArgument As Integer
    Public ReadOnly Property EditValues As New Dictionary(Of Integer, Integer)
    Public ReadOnly Property Values As New Dictionary(Of Integer, ModbusValue)

    ''' <summary>
    ''' Setting the range keeps one edit value per index below it: new indexes start at 0 and
    ''' indexes beyond the range are dropped.
    ''' </summary>
    Public Property MediaRange As Integer
        Get
            Return _MediaRange
        End Get
        Set(value As Integer)
            _MediaRange = value
            For i As Integer = 0 To value - 1
                If Not EditValues.ContainsKey(i) Then EditValues.Add(i, 0)
            Next
            For Each iKey As Integer In EditValues.Keys.Where(Function(k) k >= value).ToList()
                EditValues.Remove(iKey)
            Next
        End Set
    End Property

    ''' <summary>
    ''' The IP address as one number, first byte highest: "127.0.0.1" gives &amp;H7F000001. Text
    ''' that is no IPv4 address gives 0.
    ''' </summary>
    Public ReadOnly Property iIPAddress As Integer
        Get
            Dim ip As Net.IPAddress = Nothing
            If Net.IPAddress.TryParse(IPAddress, ip) AndAlso ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                Dim b() As Byte = ip.GetAddressBytes()
                Return (CInt(b(0)) << 24) Or (CInt(b(1)) << 16) Or (CInt(b(2)) << 8) Or b(3)
            End If
            Return 0
        End Get
    End Property

    Public Sub New(iID As Integer)
        ID = iID
    End Sub

    Public Sub SetError(iCode As Integer, iArgument As Integer)
        ErrorCode = iCode
        ErrorArgument = iArgument
    End Sub

    Public Function isReadFunction() As Boolean
        Return ModFunction = ModbusFunctions.RdCoil Or ModFunction = ModbusFunctions.RdDiscInput Or
               ModFunction = ModbusFunctions.RdHoldingR Or ModFunction = ModbusFunctions.RdInputR
    End Function

    Public Function isWriteFunction() As Boolean
        Return ModFunction = ModbusFunctions.WrSingleCoil Or ModFunction = ModbusFunctions.WrMultiCoil Or
               ModFunction = ModbusFunctions.WrSingleHR Or ModFunction = ModbusFunctions.WrMultiHR
    End Function

    ''' <summary>
    ''' A copy for one execution, with the edit values but no results. The IP address is copied
    ''' only when bWithIP is set.
    ''' </summary>
    Public Function getCopy(bWithIP As Boolean) As ClassModbusRequest
        Dim req As New ClassModbusRequest(ID)
        req.Active = Active
        req.SingleShot = SingleShot
        If bWithIP Then req.IPAddress = IPAddress
        req.DeviceID = DeviceID
        req.ModFunction = ModFunction
        req.MediaAddress = MediaAddress
        req.MediaOffset = MediaOffset
        req.MediaRange = MediaRange
        req.Comment = Comment
        For Each kvp In EditValues
            req.EditValues(kvp.Key) = kvp.Value
        Next
        Return req
    End Function

    ''' <summary>
    ''' Gives each value the following word as NextValue, so the 32-bit formats can pair them.
    ''' </summary>
    Public Sub Complete32Bit()
        For Each val As ModbusValue In Values.Values
            If Values.ContainsKey(val.Index + 1) Then val.NextValue = Values(val.Index + 1).Value
        Next
    End Sub
End Class
