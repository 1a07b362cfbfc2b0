Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The rules the jobs rest on: requests and their copies, value formats, the ModLink driver words,
''' the channel symbols of a PG5 project, the poll cycle and the direct master's reply checks.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the work folder and the program's log files in
    ''' it exist before every test.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(WorkDir)
        setLogFile(Path.Combine(WorkDir, "rules.log"), Path.Combine(WorkDir, "rules.bac"))
    End Sub

    <Fact>
    Public Sub Request_KeepsOneEditValuePerIndex_AndCopiesWithTheIPAddressOnlyWhenAsked()
        ' A write-multiple request with MediaRange 3 gets one edit slot for each index from 0 to
        ' 2.
        Dim req As New ClassModbusRequest(4) With {.IPAddress = "127.0.0.1", .ModFunction = ModbusFunctions.WrMultiHR, .MediaRange = 3}
        Assert.Equal({0, 1, 2}, req.EditValues.Keys)
        req.EditValues(0) = 7
        ' Shrinking to 1 and growing to 2 keeps the 7 in slot 0 and adds slot 1 as 0. The values
        ' asserted next are {7, 0}.
        req.MediaRange = 1
        req.MediaRange = 2
        Assert.Equal({7, 0}, req.EditValues.Values)
        Assert.Equal(&H7F000001, req.iIPAddress)

        ' getCopy(False) leaves IPAddress empty, while getCopy(True) carries it over. The copy's
        ' EditValues are its own: writing 9 into the copy leaves the original's 7.
        Dim copy As ClassModbusRequest = req.getCopy(False)
        Assert.Equal("", copy.IPAddress)
        Assert.Equal("127.0.0.1", req.getCopy(True).IPAddress)
        copy.EditValues(0) = 9
        Assert.Equal(7, req.EditValues(0))
        Assert.True(copy.isWriteFunction)
        Assert.False(copy.isReadFunction)
    End Sub

    <Fact>
    Public Sub Response_PairsEachWordWithTheNext_ForThe32BitFormats()
        ' Complete32Bit builds each word's 32-bit formats from that word and the one after it.
        Dim req As New ClassModbusRequest(1) With {.ModFunction = ModbusFunctions.RdHoldingR, .MediaRange = 3}
        For i As Integer = 0 To 2
            Dim val As New ModbusValue(1, 1, i)
            val.setFunction(ModbusFunctions.RdHoldingR)
            ' Word 0 (&H3F80) followed by word 1 (0) gives &H3F800000, which is 1.0 as a
            ' big-endian IEEE single and 1065353216 as an unsigned 32-bit value.
            val.Value = {&H3F80, 0, &HFFFF}(i)
            req.Values.Add(i, val)
        Next
        req.Complete32Bit()
        Assert.Equal("1", req.Values(0).Val_IEEE_BE)
        Assert.Equal("1065353216", req.Values(0).Val_Int32_US_BE)
        Assert.Equal("", req.Values(1).Val_IEEE_BE)
        ' The last word has no following word, so its 32-bit format shows "-". Its own 16-bit
        ' signed reading of &HFFFF is -1.
        Assert.Equal("-", req.Values(2).Val_Int32_S_LE)
        Assert.Equal("-1", req.Values(2).Val_Int16_S)
        ' The ASCII format quotes the word's two bytes, high byte first.
        Assert.Equal("'" & Chr(&H3F) & Chr(&H80) & "'", req.Values(0).Val_ASCII)
    End Sub

    <Fact>
    Public Sub DriverWords_GiveVersion_BitSettings_AndMode()
        ' The driver word 2008100 reads as 2, 008 and 100, giving "2.8.100".
        Assert.Equal("2.8.100", New ModLink_Driver(2008100).Version)
        Dim settings As New ModLink_DriverSettings(DriverTypes.RS485, 1)
        ' 822 maps to u8E2 and is kept as the number. A number with no mapping, such as 999, gives
        ' u8N1.
        settings.setBitSettings(822)
        Assert.Equal(ModUART.u8E2, settings.BitSettings)
        Assert.Equal(822, settings.BitSettingsInt)
        settings.setBitSettings(999)
        Assert.Equal(ModUART.u8N1, settings.BitSettings)
        settings.SetMode(4)
        settings.SetMode(9)
        Assert.Equal(DriverModes.TCPIP, settings.Mode)
    End Sub

    <Fact>
    Public Sub ChannelSymbols_NameTheGatewayConnectors_OrSayWhyNot()
        Dim sDir As String = Path.Combine(WorkDir, "symbols")
        Directory.CreateDirectory(sDir)
        ' The symbol file is written in the settings file's folder. Resetting PCD and Gateway
        ' keeps connectors from earlier tests out of the result.
        SettingsFile = Path.Combine(sDir, "x.ngls")
        PCD = New PcdStat
        Gateway = New ClassModLink
        ' Only the NgbMod lines with SL or IP channels become connectors, in file order. The XX1
        ' and Other lines are dropped, and each line's last number becomes the connector's
        ' DBAddress.
        File.WriteAllText(Path.Combine(sDir, "_System.sy5"), String.Join(vbLf, "s.NgbMod.SL5.gateway 1 2 4000", "s.NgbMod.IP1001.gateway 1 2 4001", "s.NgbMod.IPxx3.gateway 1 2 4002", "s.NgbMod.XX1.gateway 1 2 4003", "s.Other.SL1.gateway 1 2 4004") & vbLf)
        Assert.True(getChannelsSymbol())
        Assert.Equal({"SL5", "IP0", "IP2003"}, Gateway.connectors.Select(Function(c) c.NameShort))
        Assert.Equal({4000, 4001, 4002}, Gateway.connectors.Select(Function(c) c.DBAddress))

        ' A channel number ending in a letter makes the whole read fail with a message naming that
        ' letter. A missing file fails with its own message.
        File.AppendAllText(Path.Combine(sDir, "_System.sy5"), "s.NgbMod.IPxxy.gateway 1 2 4005" & vbLf)
        Assert.False(getChannelsSymbol())
        Assert.StartsWith("Invalid Channel symbol num (y)", PCD.ErrMsg)
        File.Delete(Path.Combine(sDir, "_System.sy5"))
        Assert.False(getChannelsSymbol())
        Assert.StartsWith("Invalid _System.sy5 file", PCD.ErrMsg)
    End Sub

    <Fact>
    Public Sub PollCycle_SendsASingleShotFirst_ThenTheActiveRequestsInTurn()
        ' The marker file beside the program switches on direct Modbus. Finally removes it so
        ' later tests run without it.
        OfferDirectModbus(True)
        Try
            ' Requests 0 and 2 are active reads and request 1 is an inactive write. Both runs use
            ' them, differing only in Protocol.
            Dim sRequests() As String = {Requests(3),
                Req(0, "Active=1", "IPAddress=127.0.0.1", "Function=3", "MediaCount=1"),
                Req(1, "Active=0", "IPAddress=127.0.0.1", "Function=6", "MediaCount=1"),
                Req(2, "Active=1", "IPAddress=127.0.0.1", "Function=3", "MediaCount=1")}
            RunProgram(AddressOf PollOrderWithIP, WriteSettings("poll-tcp", {"[Connection]", "Type=1", "Protocol=1"}.Concat(sRequests).ToArray()))
            RunProgram(AddressOf PollWithoutIP, WriteSettings("poll-rtu", {"[Connection]", "Type=1", "Protocol=0"}.Concat(sRequests).ToArray()))
        Finally
            OfferDirectModbus(False)
        End Try
    End Sub

    Private Shared Function NextRequest(f As frmMain) As ClassModbusRequest
        ' getNextRequestToExecute is private, so it is reached by reflection. Each call moves the
        ' poll cycle on by one.
        Return CType(GetType(frmMain).GetMethod("getNextRequestToExecute", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f, Nothing), ClassModbusRequest)
    End Function

    Private Shared Sub PollOrderWithIP(f As frmMain)
        ' The single shot makes inactive request 1 go first. After it the cycle goes on at 2,
        ' wraps to 0 and skips 1 again.
        Field(Of List(Of ClassModbusRequest))(f, "Requests")(1).SingleShot = True
        Dim order = Enumerable.Range(0, 4).Select(Function(i) NextRequest(f)).ToList()
        Assert.Equal({1, 2, 0, 2}, order.Select(Function(r) r.ID))
        Assert.All(order, Sub(r) Assert.Equal("127.0.0.1", r.IPAddress))
    End Sub

    Private Shared Sub PollWithoutIP(f As frmMain)
        ' With Protocol=0 the request handed out carries no IP address.
        Assert.Equal("", NextRequest(f).IPAddress)
    End Sub

    <Fact>
    Public Sub DirectMaster_TakesAReplyThatDoesNotMatchTheRequest_AsNoReply()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint for the
        ' master.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim slave As New Threading.Thread(Sub()
                                              Using client As TcpClient = listener.AcceptTcpClient()
                                                  Dim stream As NetworkStream = client.GetStream()
                                                  ' 260 bytes holds the largest Modbus TCP frame.
                                                  Dim buf(259) As Byte
                                                  Do
                                                      Dim n As Integer = stream.Read(buf, 0, buf.Length)
                                                      If n = 0 Then Exit Do
                                                      ' Another transaction id, then a reply whose byte count is wrong.
                                                      stream.Write({buf(0), CByte(buf(1) Xor 1), 0, 0, 0, 5, 1, 3, 2, 0, 7}, 0, 11)
                                                      ' Here the transaction id matches, but the byte
                                                      ' count says 4 while the length field (5) leaves
                                                      ' room for only 2 data bytes.
                                                      stream.Write({buf(0), buf(1), 0, 0, 0, 5, 1, 3, 4, 0, 7}, 0, 11)
                                                  Loop
                                              End Using
                                          End Sub) With {.IsBackground = True}
        slave.Start()
        Dim master As New ClassModDirect(ModProtocol.TCP)
        Dim answered As New Threading.ManualResetEvent(False)
        AddHandler master.ResponseReceived, Sub(r) answered.Set()
        ' A 300 ms timeout with one retry keeps the failure well within the 5 s wait below.
        master.SetParameters(New ClassCON With {.Protocol = ModProtocol.TCP, .IPPort = CType(listener.LocalEndpoint, IPEndPoint).Port, .TimeoutMS = 300, .Retries = 1}, New List(Of ClassModbusStation))
        master.Connect()
        Dim req As New ClassModbusRequest(0) With {.IPAddress = "127.0.0.1", .DeviceID = 1, .ModFunction = ModbusFunctions.RdHoldingR, .MediaRange = 1}
        master.SetModbusRequest(req)
        ' The event fires even on failure. Both bad replies count as none, so the request ends
        ' with Timeout and no values.
        Assert.True(answered.WaitOne(5000))
        Assert.Equal(CInt(Driver_ErrorCodes.Timeout), req.ErrorCode)
        Assert.Empty(req.Values)
        ' Closing the connection makes the slave's Read return 0, which ends its loop.
        master.Disconnect()
        listener.Stop()
    End Sub
End Class
