Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The Modbus master of direct mode: Modbus RTU over a serial port, Modbus TCP or Modbus UDP, as
''' the protocol of the connection settings says. Each request handed in by SetModbusRequest runs
''' on the class's own worker thread, which also raises every event of a request; the handlers
''' therefore have to marshal to the UI thread themselves. Connect and Disconnect raise their
''' events on the calling thread.
''' </summary>
Public Class ClassModDirect
    Private _protocol As ModProtocol
    Private _con As New ClassCON
    Private _connected As Boolean
    Private _busy As Boolean
    Private _pending As ClassModbusRequest
    Private _transID As Integer
    Private ReadOnly _signal As New AutoResetEvent(False)
    ''' <summary>
    ''' Guards the transports below. It is never held while an event is raised, so Disconnect on the
    ''' UI thread cannot deadlock with a handler that waits for the UI thread.
    ''' </summary>
    Private ReadOnly _lock As New Object
    Private _serial As SerialPort
    Private _udp As Socket
    Private ReadOnly _tcp As New Dictionary(Of String, TcpClient)

    Public Event ResponseReceived(req As ClassModbusRequest)
    Public Event NewCommEvent(commType As CommTypes, sMessage As String, iProg As Integer)
    Public Event NewConnectionState(newState As ConnectionState, sErrMsg As String)
    Public Event NewLogMessage(logType As LogTypes, sMsg As String, bShowStatus As Boolean)

    Public Sub New(protocol As ModProtocol)
        _protocol = protocol
        Dim worker As New Thread(AddressOf WorkerLoop)
        worker.IsBackground = True
        worker.Name = "ModDirect"
        worker.Start()
    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return _connected
        End Get
    End Property

    ''' <summary>
    ''' True from SetModbusRequest until the ResponseReceived handlers of that request have returned.
    ''' </summary>
    Public ReadOnly Property Busy As Boolean
        Get
            Return _busy
        End Get
    End Property

    ''' <summary>
    ''' Keeps the connection settings, read again by every request; the protocol takes effect at the
    ''' next Connect. The station list is not needed, as each request names its own IP address and
    ''' unit id.
    ''' </summary>
    Public Sub SetParameters(con As ClassCON, stations As List(Of ClassModbusStation))
        If con IsNot Nothing Then
            _con = con
            _protocol = con.Protocol
        End If
    End Sub

    ''' <summary>
    ''' For RTU this opens the serial port and stays disconnected when that fails; TCP and UDP only
    ''' become ready here, as TCP connections are opened by the first request to each address.
    ''' </summary>
    Public Sub Connect()
        Try
            CloseTransports()
            SyncLock _lock
                If _protocol = ModProtocol.RTU Then
                    Dim port As New SerialPort(_con.COMPort, CInt(_con.Baudrate), Parity.Even, 8, StopBits.One)
                    Select Case _con.UARTSettings
                        Case ModUART.u8N1, ModUART.u8N2
                            port.Parity = Parity.None
                        Case ModUART.u8O1, ModUART.u8O2
                            port.Parity = Parity.Odd
                    End Select
                    If _con.UARTSettings = ModUART.u8N2 Or _con.UARTSettings = ModUART.u8O2 Or _con.UARTSettings = ModUART.u8E2 Then
                        port.StopBits = StopBits.Two
                    End If
                    port.Open()
                    _serial = port
                ElseIf _protocol = ModProtocol.UDP Then
                    _udp = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                End If
            End SyncLock
            _connected = True
            RaiseEvent NewConnectionState(ConnectionState.Open, "")
        Catch ex As Exception
            _connected = False
            CloseTransports()
            RaiseEvent NewConnectionState(ConnectionState.Broken, ex.Message)
            RaiseEvent NewLogMessage(LogTypes.EROR, "Connect error (" & _protocol.ToString & " " & _con.COMPort & "): " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Does not wait for a request in progress: its transport is closed under it and it ends as a
    ''' timeout.
    ''' </summary>
    Public Sub Disconnect()
        _connected = False
        CloseTransports()
        RaiseEvent NewConnectionState(ConnectionState.Closed, "")
    End Sub

    ''' <summary>
    ''' Hands the request to the worker thread and returns at once. A request handed in while Busy
    ''' is ignored.
    ''' </summary>
    Public Sub SetModbusRequest(req As ClassModbusRequest)
        If _busy OrElse req Is Nothing Then Exit Sub
        _busy = True
        _pending = req
        _signal.Set()
    End Sub

    Private Sub CloseTransports()
        Dim sErr As String = ""
        SyncLock _lock
            Try
                If _serial IsNot Nothing Then _serial.Close()
                If _udp IsNot Nothing Then _udp.Close()
                For Each client As TcpClient In _tcp.Values
                    client.Close()
                Next
            Catch ex As Exception
                sErr = ex.Message
            End Try
            _serial = Nothing
            _udp = Nothing
            _tcp.Clear()
        End SyncLock
        If sErr.Length > 0 Then RaiseEvent NewLogMessage(LogTypes.WARN, "Close error: " & sErr, False)
    End Sub

    Private Sub WorkerLoop()
        Do
            _signal.WaitOne()
            Dim req As ClassModbusRequest = _pending
            _pending = Nothing
            If req Is Nothing Then Continue Do
            Try
                Execute(req)
            Catch ex As Exception
                req.SetError(Driver_ErrorCodes.Internal_0, 0)
                RaiseEvent NewLogMessage(LogTypes.EROR, "Request " & req.ID & " error: " & ex.Message, False)
            End Try
            Try
                RaiseEvent ResponseReceived(req)
            Catch ex As Exception
                RaiseEvent NewLogMessage(LogTypes.EROR, "ResponseReceived error: " & ex.Message, False)
            End Try
            _busy = False
        Loop
    End Sub

    ''' <summary>
    ''' Sends the request up to Retries + 1 times until a valid reply comes, and stores the outcome
    ''' in req: the values of a read, ErrorCode Timeout when no valid reply came, or Message_Slave
    ''' with the exception code as argument. A TCP connection that cannot be opened ends the tries.
    ''' </summary>
    Private Sub Execute(req As ClassModbusRequest)
        req.Values.Clear()
        req.SetError(Driver_ErrorCodes.OK, 0)
        Dim pdu() As Byte = BuildPdu(req)
        Dim ep As IPEndPoint = Nothing
        Dim resp() As Byte = Nothing
        Dim bGiveUp As Boolean = False
        If _protocol <> ModProtocol.RTU Then
            Try
                ep = New IPEndPoint(IPAddress.Parse(req.IPAddress.Trim), _con.IPPort)
            Catch ex As Exception
                RaiseEvent NewLogMessage(LogTypes.EROR, "Request " & req.ID & ": invalid IP address '" & req.IPAddress & "'", False)
                bGiveUp = True
            End Try
        End If
        For iTry As Integer = 0 To Math.Max(0, _con.Retries)
            If bGiveUp OrElse Not _connected Then Exit For
            resp = Transfer(req, pdu, ep, bGiveUp)
            If resp IsNot Nothing Then Exit For
        Next
        If resp Is Nothing Then
            req.SetError(Driver_ErrorCodes.Timeout, 0)
        ElseIf (resp(0) And &H80) <> 0 Then
            req.SetError(Driver_ErrorCodes.Message_Slave, resp(1))
        ElseIf req.isReadFunction Then
            For i As Integer = 0 To req.MediaRange - 1
                Dim val As New ModbusValue(req.ID, req.DeviceID, i)
                val.setFunction(req.ModFunction)
                val.IPAddress = req.IPAddress
                If pdu(0) <= 2 Then
                    val.Value = (resp(2 + i \ 8) >> (i Mod 8)) And 1
                Else
                    val.Value = CInt(resp(2 + 2 * i)) * 256 + resp(3 + 2 * i)
                End If
                req.Values(i) = val
            Next
        End If
    End Sub

    ''' <summary>
    ''' One try: sends the frame and returns the PDU of a valid reply (function code first), or
    ''' Nothing when the reply is missing, malformed or fails its CRC.
    ''' </summary>
    Private Function Transfer(req As ClassModbusRequest, pdu() As Byte, ep As IPEndPoint, ByRef bGiveUp As Boolean) As Byte()
        Dim resp() As Byte = Nothing
        Try
            Select Case _protocol
                Case ModProtocol.RTU
                    resp = TransferRTU(req.DeviceID, pdu)
                Case ModProtocol.TCP
                    Dim client As TcpClient
                    Try
                        client = GetTcpClient(ep)
                    Catch ex As Exception
                        Dim sMsg As String = ep.ToString & ": " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
                        bGiveUp = True
                        RaiseEvent NewConnectionState(ConnectionState.Broken, sMsg)
                        RaiseEvent NewLogMessage(LogTypes.EROR, "TCP connection failed: " & sMsg, False)
                        RaiseEvent NewCommEvent(CommTypes.Error, "No connection to " & ep.ToString, 1)
                        Return Nothing
                    End Try
                    resp = TransferTCP(client.Client, req.DeviceID, pdu)
                    If resp Is Nothing Then DropTcpClient(ep)
                Case ModProtocol.UDP
                    resp = TransferUDP(ep, req.DeviceID, pdu)
            End Select
        Catch ex As Exception
            If _protocol = ModProtocol.TCP Then DropTcpClient(ep)
            If _connected Then
                RaiseEvent NewCommEvent(CommTypes.Error, ex.Message, 1)
                RaiseEvent NewLogMessage(LogTypes.EROR, "Request " & req.ID & " transfer error: " & ex.Message, False)
            End If
            Return Nothing
        End Try
        If resp Is Nothing Then RaiseEvent NewCommEvent(CommTypes.Error, "No valid reply to request " & req.ID, 1)
        Return resp
    End Function

    Private Function TransferRTU(iUnit As Integer, pdu() As Byte) As Byte()
        Dim port As SerialPort
        SyncLock _lock
            port = _serial
        End SyncLock
        If port Is Nothing Then Return Nothing
        Dim frame(pdu.Length + 2) As Byte
        frame(0) = CByte(iUnit And &HFF)
        Array.Copy(pdu, 0, frame, 1, pdu.Length)
        Dim iCrc As Integer = Crc16(frame, pdu.Length + 1)
        frame(pdu.Length + 1) = CByte(iCrc And &HFF)
        frame(pdu.Length + 2) = CByte(iCrc >> 8)
        RaiseEvent NewCommEvent(CommTypes.TX, ToHex(frame, frame.Length), 1)
        port.DiscardInBuffer()
        port.Write(frame, 0, frame.Length)

        Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(_con.TimeoutMS)
        Dim iExpected As Integer = ExpectedPduLength(pdu) + 3
        Dim buf(iExpected - 1) As Byte
        Dim iGot As Integer = 0
        Do While iGot < iExpected
            Dim iWait As Integer = CInt((deadline - DateTime.UtcNow).TotalMilliseconds)
            If iWait <= 0 Then Exit Do
            port.ReadTimeout = iWait
            Try
                iGot += port.Read(buf, iGot, iExpected - iGot)
            Catch ex As TimeoutException
                Exit Do
            End Try
            If iGot >= 2 AndAlso (buf(1) And &H80) <> 0 Then iExpected = 5
        Loop
        If iGot = 0 Then Return Nothing
        RaiseEvent NewCommEvent(CommTypes.RX, ToHex(buf, iGot), 1)
        If iGot < iExpected OrElse buf(0) <> frame(0) OrElse Crc16(buf, iGot - 2) <> (CInt(buf(iGot - 1)) << 8 Or buf(iGot - 2)) Then Return Nothing
        Dim resp(iGot - 4) As Byte
        Array.Copy(buf, 1, resp, 0, resp.Length)
        Return If(IsValidReply(pdu, resp), resp, Nothing)
    End Function

    Private Function TransferTCP(sock As Socket, iUnit As Integer, pdu() As Byte) As Byte()
        Dim frame() As Byte = MbapFrame(iUnit, pdu)
        RaiseEvent NewCommEvent(CommTypes.TX, ToHex(frame, frame.Length), 1)
        sock.Send(frame)
        Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(_con.TimeoutMS)
        Dim head() As Byte = ReceiveBytes(sock, 7, deadline)
        If head Is Nothing Then Return Nothing
        Dim iLen As Integer = CInt(head(4)) << 8 Or head(5)
        If iLen < 3 OrElse iLen > 254 Then
            RaiseEvent NewCommEvent(CommTypes.RX, ToHex(head, 7), 1)
            Return Nothing
        End If
        Dim body() As Byte = ReceiveBytes(sock, iLen - 1, deadline)
        If body Is Nothing Then Return Nothing
        Dim reply(6 + body.Length) As Byte
        head.CopyTo(reply, 0)
        body.CopyTo(reply, 7)
        RaiseEvent NewCommEvent(CommTypes.RX, ToHex(reply, reply.Length), 1)
        Return CheckMbap(frame, reply, reply.Length, pdu)
    End Function

    ''' <summary>
    ''' Datagrams from another sender or with another transaction id, such as late replies to an
    ''' earlier try, are skipped.
    ''' </summary>
    Private Function TransferUDP(ep As IPEndPoint, iUnit As Integer, pdu() As Byte) As Byte()
        Dim sock As Socket
        SyncLock _lock
            sock = _udp
        End SyncLock
        If sock Is Nothing Then Return Nothing
        Dim frame() As Byte = MbapFrame(iUnit, pdu)
        RaiseEvent NewCommEvent(CommTypes.TX, ToHex(frame, frame.Length), 1)
        sock.SendTo(frame, ep)
        Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(_con.TimeoutMS)
        Dim buf(299) As Byte
        Do
            Dim iWait As Integer = CInt((deadline - DateTime.UtcNow).TotalMilliseconds)
            If iWait <= 0 OrElse Not sock.Poll(iWait * 1000, SelectMode.SelectRead) Then Return Nothing
            Dim remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim iGot As Integer = sock.ReceiveFrom(buf, remote)
            RaiseEvent NewCommEvent(CommTypes.RX, ToHex(buf, iGot), 1)
            If remote.Equals(ep) AndAlso iGot >= 2 AndAlso buf(0) = frame(0) AndAlso buf(1) = frame(1) Then
                Return CheckMbap(frame, buf, iGot, pdu)
            End If
        Loop
    End Function

    ''' <summary>
    ''' A connection kept from an earlier request is reused unless the peer has closed it. A new
    ''' connection that is refused or not made within TimeoutMS throws.
    ''' </summary>
    Private Function GetTcpClient(ep As IPEndPoint) As TcpClient
        Dim client As TcpClient = Nothing
        SyncLock _lock
            If _tcp.TryGetValue(ep.ToString, client) Then
                If client.Connected AndAlso Not (client.Client.Poll(0, SelectMode.SelectRead) AndAlso client.Client.Available = 0) Then Return client
                _tcp.Remove(ep.ToString)
                client.Close()
            End If
        End SyncLock
        client = New TcpClient(AddressFamily.InterNetwork)
        client.NoDelay = True
        Try
            If Not client.ConnectAsync(ep.Address, ep.Port).Wait(Math.Max(1, _con.TimeoutMS)) Then
                Throw New TimeoutException("no connection within " & _con.TimeoutMS & " ms")
            End If
        Catch
            client.Close()
            Throw
        End Try
        SyncLock _lock
            If Not _connected Then
                client.Close()
                Throw New InvalidOperationException("disconnected")
            End If
            _tcp(ep.ToString) = client
        End SyncLock
        Return client
    End Function

    Private Sub DropTcpClient(ep As IPEndPoint)
        SyncLock _lock
            Dim client As TcpClient = Nothing
            If ep IsNot Nothing AndAlso _tcp.TryGetValue(ep.ToString, client) Then
                _tcp.Remove(ep.ToString)
                client.Close()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing when the deadline passes or the peer closes the connection first.
    ''' </summary>
    Private Shared Function ReceiveBytes(sock As Socket, iCount As Integer, deadline As DateTime) As Byte()
        Dim buf(iCount - 1) As Byte
        Dim iGot As Integer = 0
        Do While iGot < iCount
            Dim iWait As Integer = CInt((deadline - DateTime.UtcNow).TotalMilliseconds)
            If iWait <= 0 OrElse Not sock.Poll(iWait * 1000, SelectMode.SelectRead) Then Return Nothing
            Dim n As Integer = sock.Receive(buf, iGot, iCount - iGot, SocketFlags.None)
            If n = 0 Then Return Nothing
            iGot += n
        Loop
        Return buf
    End Function

    ''' <summary>
    ''' The MBAP header (transaction id, protocol 0, length, unit id) followed by the PDU. Every
    ''' call takes the next transaction id.
    ''' </summary>
    Private Function MbapFrame(iUnit As Integer, pdu() As Byte) As Byte()
        _transID = (_transID + 1) And &HFFFF
        Dim frame(6 + pdu.Length) As Byte
        frame(0) = CByte(_transID >> 8)
        frame(1) = CByte(_transID And &HFF)
        frame(4) = CByte((pdu.Length + 1) >> 8)
        frame(5) = CByte((pdu.Length + 1) And &HFF)
        frame(6) = CByte(iUnit And &HFF)
        pdu.CopyTo(frame, 7)
        Return frame
    End Function

    ''' <summary>
    ''' The reply PDU when the header matches the request (transaction id, protocol, unit id) and
    ''' the length field matches the received bytes; otherwise Nothing.
    ''' </summary>
    Private Shared Function CheckMbap(frame() As Byte, reply() As Byte, iCount As Integer, pdu() As Byte) As Byte()
        If iCount < 9 OrElse reply(0) <> frame(0) OrElse reply(1) <> frame(1) OrElse reply(2) <> 0 OrElse reply(3) <> 0 Then Return Nothing
        If (CInt(reply(4)) << 8 Or reply(5)) <> iCount - 6 OrElse reply(6) <> frame(6) Then Return Nothing
        Dim resp(iCount - 8) As Byte
        Array.Copy(reply, 7, resp, 0, resp.Length)
        Return If(IsValidReply(pdu, resp), resp, Nothing)
    End Function

    ''' <summary>
    ''' Request PDU: function code, start address MediaAddress + MediaOffset, then the quantity or
    ''' the values to write taken from EditValues.
    ''' </summary>
    Private Shared Function BuildPdu(req As ClassModbusRequest) As Byte()
        Dim iAddr As Integer = (req.MediaAddress + req.MediaOffset) And &HFFFF
        Dim iCount As Integer = req.MediaRange
        Dim pdu As New List(Of Byte) From {CByte(req.ModFunction), CByte(iAddr >> 8), CByte(iAddr And &HFF)}
        Select Case req.ModFunction
            Case ModbusFunctions.RdCoil, ModbusFunctions.RdDiscInput, ModbusFunctions.RdHoldingR, ModbusFunctions.RdInputR
                AddWord(pdu, iCount)
            Case ModbusFunctions.WrSingleCoil
                AddWord(pdu, If(EditValue(req, 0) <> 0, &HFF00, 0))
            Case ModbusFunctions.WrSingleHR
                AddWord(pdu, EditValue(req, 0))
            Case ModbusFunctions.WrMultiCoil
                AddWord(pdu, iCount)
                Dim bits((iCount + 7) \ 8 - 1) As Byte
                For i As Integer = 0 To iCount - 1
                    If EditValue(req, i) <> 0 Then bits(i \ 8) = bits(i \ 8) Or CByte(1 << (i Mod 8))
                Next
                pdu.Add(CByte(bits.Length And &HFF))
                pdu.AddRange(bits)
            Case ModbusFunctions.WrMultiHR
                AddWord(pdu, iCount)
                pdu.Add(CByte((iCount * 2) And &HFF))
                For i As Integer = 0 To iCount - 1
                    AddWord(pdu, EditValue(req, i))
                Next
            Case Else
                Throw New NotSupportedException("function " & CInt(req.ModFunction) & " is not supported in direct mode")
        End Select
        Return pdu.ToArray
    End Function

    Private Shared Sub AddWord(pdu As List(Of Byte), iWord As Integer)
        pdu.Add(CByte((iWord >> 8) And &HFF))
        pdu.Add(CByte(iWord And &HFF))
    End Sub

    ''' <summary>
    ''' The low 16 bits of the edit value at iIndex, or 0 when there is none.
    ''' </summary>
    Private Shared Function EditValue(req As ClassModbusRequest, iIndex As Integer) As Integer
        If req.EditValues.ContainsKey(iIndex) Then Return req.EditValues(iIndex) And &HFFFF
        Return 0
    End Function

    ''' <summary>
    ''' Length of the normal reply PDU: the byte count and data of a read, or the 4-byte echo of a
    ''' write.
    ''' </summary>
    Private Shared Function ExpectedPduLength(pdu() As Byte) As Integer
        Dim iQuantity As Integer = CInt(pdu(3)) << 8 Or pdu(4)
        Select Case pdu(0)
            Case 1, 2
                Return 2 + (iQuantity + 7) \ 8
            Case 3, 4
                Return 2 + 2 * iQuantity
            Case Else
                Return 5
        End Select
    End Function

    ''' <summary>
    ''' True for a 2-byte exception reply to the function, or a normal reply of the expected length
    ''' whose byte count (reads) or echoed address and quantity/value (writes) match the request.
    ''' </summary>
    Private Shared Function IsValidReply(pdu() As Byte, resp() As Byte) As Boolean
        If resp.Length < 2 Then Return False
        If resp(0) = (pdu(0) Or &H80) Then Return resp.Length = 2
        If resp(0) <> pdu(0) OrElse resp.Length <> ExpectedPduLength(pdu) Then Return False
        If pdu(0) <= 4 Then Return resp(1) = resp.Length - 2
        For i As Integer = 1 To 4
            If resp(i) <> pdu(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Modbus CRC-16 (polynomial A001h, start FFFFh) of the first iCount bytes; it is sent low byte
    ''' first.
    ''' </summary>
    Private Shared Function Crc16(data() As Byte, iCount As Integer) As Integer
        Dim iCrc As Integer = &HFFFF
        For i As Integer = 0 To iCount - 1
            iCrc = iCrc Xor data(i)
            For iBit As Integer = 1 To 8
                If (iCrc And 1) <> 0 Then iCrc = (iCrc >> 1) Xor &HA001 Else iCrc = iCrc >> 1
            Next
        Next
        Return iCrc
    End Function

    Private Shared Function ToHex(data() As Byte, iCount As Integer) As String
        Return BitConverter.ToString(data, 0, iCount).Replace("-", " ")
    End Function
End Class
