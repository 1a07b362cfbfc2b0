''' <summary>
''' Direct Modbus (TCP, UDP, RTU) through frmMain as the program joins it, against a real slave on
''' this machine. The slave starts with holding registers 1000+i and coils 1,0,1,0...
''' </summary>
Public Class DirectModbusTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so the direct option is offered for exactly one
    ''' test and withdrawn in Dispose.
    ''' </summary>
    Public Sub New()
        OfferDirectModbus(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        OfferDirectModbus(False)
    End Sub

    Private Shared Function Direct(sProtocol As String, sPortKey As String, ParamArray sRequests() As String) As String
        ' The settings file is named after the protocol. The tests pass "1" for TCP, "2" for UDP
        ' and "0" for RTU. The short timeout, one retry and 50 ms poll let errors and reads appear
        ' quickly. The count entry is taken from the number of request blocks given.
        Return WriteSettings("direct-" & sProtocol, {"[Connection]", "Type=1", "Protocol=" & sProtocol, sPortKey, "TimeoutMS=300", "Retries=1", "PollIntervalMS=50", "ShowFBoxDisconnectInfo=0", Requests(sRequests.Length)}.Concat(sRequests).ToArray())
    End Function

    Private Shared Function ReadHR(iIndex As Integer, iAddress As Integer, Optional bActive As Boolean = True) As String
        ' Reads four holding registers starting at the address. ReadHR(0, 10) covers registers 10
        ' to 13, which the slave fills with 1010 to 1013.
        Return Req(iIndex, "Active=" & If(bActive, 1, 0), "IPAddress=127.0.0.1", "DeviceAddress=1", "Function=3", "MediaAddress=" & iAddress, "MediaOffset=0", "MediaCount=4")
    End Function

    Private Shared Sub Connect(f As frmMain)
        f.btnConnect.PerformClick()
        ' Row 0 turning OK marks the first completed cyclic read, so the link works end to end.
        Assert.True(WaitFor(Function() Status(f, 0) = "OK"), "first read: " & Status(f, 0))
    End Sub

    <Fact>
    Public Sub Tcp_ReadsCyclically_AndWritesReachTheSlave()
        Using New ModbusSlave("tcp", 15020)
            RunProgram(AddressOf TcpReadAndWrite, Direct("1", "IPPort=15020",
                ReadHR(0, 10),
                Req(1, "Active=1", "IPAddress=127.0.0.1", "DeviceAddress=1", "Function=1", "MediaAddress=10", "MediaOffset=0", "MediaCount=4"),
                Req(2, "Active=0", "IPAddress=127.0.0.1", "DeviceAddress=1", "Function=6", "MediaAddress=10", "MediaOffset=0", "MediaCount=1"),
                Req(3, "Active=0", "IPAddress=127.0.0.1", "DeviceAddress=1", "Function=16", "MediaAddress=12", "MediaOffset=0", "MediaCount=2"),
                Req(4, "Active=0", "IPAddress=127.0.0.1", "DeviceAddress=1", "Function=5", "MediaAddress=11", "MediaOffset=0", "MediaCount=1"),
                Req(5, "Active=0", "IPAddress=127.0.0.1", "DeviceAddress=1", "Function=15", "MediaAddress=12", "MediaOffset=0", "MediaCount=2")))
        End Using
    End Sub

    Private Shared Sub TcpReadAndWrite(f As frmMain)
        Connect(f)
        Assert.Equal("Connected", f.txbLinkStatus.Text)
        Assert.Equal("TCP (Port 15020)", f.txbLinkParameters.Text)
        Assert.Equal({"1010", "1011", "1012", "1013"}, Shown(f, 0))
        Assert.True(WaitFor(Function() Status(f, 1) = "OK"))
        ' Coils 10 to 13 follow the slave's alternating pattern starting at an even address: 1, 0,
        ' 1, 0.
        Assert.Equal({"1", "0", "1", "0"}, Shown(f, 1, "Val_Bin"))

        ' Row 2 (function 6) puts 7 in register 10 and row 3 (function 16) puts 8 and 9 in
        ' registers 12 and 13. Row 4 (function 5) sets coil 11, and row 5 (function 15) writes 0
        ' and 1 to coils 12 and 13.
        For Each w In {New With {.Row = 2, .Values = {"7"}}, New With {.Row = 3, .Values = {"8", "9"}}, New With {.Row = 4, .Values = {"1"}}, New With {.Row = 5, .Values = {"0", "1"}}}
            Dim iRow As Integer = w.Row
            SendEditedValues(f, iRow, w.Values)
            Assert.True(WaitFor(Function() Status(f, iRow) = "OK"), "write " & iRow & ": " & Status(f, iRow))
        Next
        ' The cyclic reads of rows 0 and 1 must show the writes: registers 7, 1011, 8, 9 and coils
        ' 1, 1, 0, 1. Non-short-circuit And evaluates both sides, so both appear in the failure
        ' text.
        Assert.True(WaitFor(Function() Shown(f, 0).SequenceEqual({"7", "1011", "8", "9"}) And Shown(f, 1, "Val_Bin").SequenceEqual({"1", "1", "0", "1"})),
                    String.Join(",", Shown(f, 0)) & " / " & String.Join(",", Shown(f, 1, "Val_Bin")))

        ' A second click disconnects, and the poll timer must stop with it.
        f.btnConnect.PerformClick()
        Assert.Equal("Disconnected", f.txbLinkStatus.Text)
        Assert.False(f.CommTimer.Enabled)
    End Sub

    <Fact>
    Public Sub Udp_ReadsCyclically()
        Using New ModbusSlave("udp", 15021)
            RunProgram(AddressOf ReadsHoldingRegisters, Direct("2", "IPPort=15021", ReadHR(0, 20)))
        End Using
    End Sub

    <Fact>
    Public Sub Rtu_OverASerialLine_ReadsCyclically()
        Using slave As New ModbusSlave("rtu", 0)
            RunProgram(AddressOf ReadsHoldingRegisters, Direct("0", "COMPort=" & slave.ProgramPort, "Baudrate=9600", "UARTSettings=0", ReadHR(0, 20)))
        End Using
    End Sub

    Private Shared Sub ReadsHoldingRegisters(f As frmMain)
        Connect(f)
        ' Address 20 gives registers 20 to 23, which hold 1020 to 1023.
        Assert.Equal({"1020", "1021", "1022", "1023"}, Shown(f, 0))
    End Sub

    <Fact>
    Public Sub Errors_ShowExceptionResponse_AndTimeout()
        Using New ModbusSlave("tcp", 15022)
            RunProgram(AddressOf ExceptionAndTimeout, Direct("1", "IPPort=15022", ReadHR(0, 10), ReadHR(1, 200), Req(2, "Active=1", "IPAddress=127.0.0.2", "DeviceAddress=1", "Function=3", "MediaAddress=0", "MediaOffset=0", "MediaCount=1")))
        End Using
    End Sub

    Private Shared Sub ExceptionAndTimeout(f As frmMain)
        Connect(f)
        Assert.True(WaitFor(Function() Status(f, 1) = "Exception Response"), Status(f, 1))
        Assert.True(WaitFor(Function() Status(f, 2) = "Timeout"), Status(f, 2))
        ' The unreachable host is also logged as a broken connection on the same port.
        Assert.Contains("New connection state: Broken 127.0.0.2:15022", Log())
    End Sub
End Class
