' Runs Modbus requests through a ModLink channel of a PCD by wrapping a SAIA_PG5 connector, and
' reports each step through the NewCommEvent and NewLogMessage events. A caller first uses OpenPG5
' to connect and test the DB handshake. It then passes a request to SetModbusRequest and calls
' ReadModbusResponse, which decodes the returned bytes into that same stored request and raises
' ResponseReceived. SetKeepAlive is meant to be called once per tick, and ClosePG5 sends the end
' handshake and disconnects. Connection state is read from the shared PCD.Connected, and most
' calls set Busy while they run and clear it in Finally.
Imports System.Threading

Public Class PG5Gateway
    Private _msg As String = String.Empty
    Private _Telegram As String = String.Empty
    Private _TimeStamp As DateTime
    Private _Channel As String
    Private _ErrorText As String
    Private _type As MessageType
    Private MessageColor() As Color = New Color() {Color.Blue, Color.Green, Color.Black, Color.Orange, Color.Red}
    Private _driverTimeout As Integer
    Private _repetitions As Integer
    ''' <summary>
    ''' Held in units of 100, so GatewayTimeout multiplies on read and divides on write.
    ''' </summary>
    Private _gatewayTimeout As Integer

    Private _RxBufferStr As String
    Private _Busy As Boolean
    Private _KeepCount As Integer
    ''' <summary>
    ''' Starts as offline, so the first successful status read that returns any other state is
    ''' reported as a new status.
    ''' </summary>
    Private _LastPCDStatus As PCD_Status = PCD_Status.PCD_OFFLINE
    Private COMSemaphore As Semaphore
    Private PG5Connector As SAIA_PG5

    Friend Event ResponseReceived(req As ClassModbusRequest)
    Friend Event NewCommEvent(commType As CommTypes, sMessage As String, iProg As Integer)
    Friend Event NewLogMessage(logType As LogTypes, sMessage As String, bShowInTSS As Boolean)
    Friend Event ModLinkPortSettingsChanged()

    Private _ModLinkPortSettingsPending As Boolean
    Private _displayStatus As ToolStrip = Nothing
    Private _displayGrid As DataGridView

    Public Property Channel() As String
        Get
            Return _Channel
        End Get
        Set(ByVal Value As String)
            _Channel = Value
        End Set
    End Property

    Public ReadOnly Property ErrorText() As String
        Get
            Return _ErrorText
        End Get
    End Property

    ''' <summary>
    ''' CInt of a Boolean in VB gives -1 for True and 0 for False, so callers get -1 while
    ''' connected.
    ''' </summary>
    Public ReadOnly Property IsConnected As Integer
        Get
            Return CInt(PCD.Connected)
        End Get
    End Property

    Public Property DisplayWindow As ToolStrip
        Get
            Return _displayStatus
        End Get
        Set(value As ToolStrip)
            _displayStatus = value
        End Set
    End Property

    Public Property DisplayTelegrams As DataGridView
        Get
            Return _displayGrid
        End Get
        Set(value As DataGridView)
            _displayGrid = value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _msg
        End Get
        Set(ByVal Value As String)
            _msg = Value
        End Set
    End Property

    Public Property DriverTimeout() As Integer
        Get
            Return _driverTimeout
        End Get
        Set(ByVal Value As Integer)
            _driverTimeout = Value
        End Set
    End Property
    Public Property Repetitions() As Integer
        Get
            Return _repetitions
        End Get
        Set(ByVal Value As Integer)
            _repetitions = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter uses integer division, so the value is rounded down to a multiple of 100. Setting
    ''' 1250 reads back as 1200, and anything below 100 reads back as 0.
    ''' </summary>
    Public Property GatewayTimeout() As Integer
        Get
            Return _gatewayTimeout * 100
        End Get
        Set(ByVal Value As Integer)
            _gatewayTimeout = Value \ 100
        End Set
    End Property

    Public ReadOnly Property RxBufferStr() As String
        Get
            Return _RxBufferStr
        End Get
    End Property

    Public ReadOnly Property Busy() As Boolean
        Get
            Return _Busy
        End Get
    End Property

    Public Property KeepCount() As Integer
        Get
            Return _KeepCount
        End Get
        Set(ByVal Value As Integer)
            _KeepCount = Value
        End Set
    End Property

    ''' <summary>
    ''' The handler is attached before InitSComm52 runs, so any PG5 event raised during
    ''' initialisation already reaches OnNewPG5Event.
    ''' </summary>
    Friend Sub New()
        _displayStatus = Nothing
        _Busy = False
        PG5Connector = New SAIA_PG5()
        AddHandler PG5Connector.NewPG5Event, AddressOf OnNewPG5Event
        PG5Connector.InitSComm52(SettingsFile)
        COMSemaphore = New Semaphore(1, 1)
    End Sub

    Friend Sub showPG5Setup()
        Try
            Throw New NotImplementedException
        Catch ex As Exception
            _ErrorText = "showPG5Setup Error : " & ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Counts calls in _KeepCount and acts only once the count reaches seconds. With seconds = 5
    ''' and a count of 0, calls one to five raise it to 5 and return False, and the sixth call
    ''' resets it and sends. The result is True only when the KeepAlive handshake was written.
    ''' </summary>
    Friend Function SetKeepAlive(seconds As Integer) As Boolean
        Try
            If _KeepCount >= seconds Then
                _Busy = True
                _KeepCount = 0
                ' If the driver handshake reads Free or FatalError, the link is dropped instead of
                ' refreshed, and so is a failed KeepAlive write. In these cases PCD.Connected is
                ' not cleared here.
                Select Case PG5Connector.ModLink_GetHandshake()
                    Case PCD_HSDriver.Free
                        PG5Connector.PCD_DISCONNECT_SCOM()
                    Case PCD_HSDriver.FatalError
                        PG5Connector.PCD_DISCONNECT_SCOM()
                    Case Else
                        If PG5Connector.ModLink_SetHandshake(PCD_HSClient.KeepAlive) Then
                            RaiseEvent NewCommEvent(CommTypes.TX, "Send KeepAlive", 1)
                            Return True
                        Else
                            PG5Connector.PCD_DISCONNECT_SCOM()
                        End If
                End Select
            Else
                _KeepCount += 1
            End If
            Return False
        Catch ex As Exception
            _ErrorText = "KeepAlive Error : " & ex.Message
            Return False
        Finally
            _Busy = False
        End Try
    End Function

    ''' <summary>
    ''' Formats each byte as two upper-case hex digits followed by a space. For example, {10, 255}
    ''' becomes "0A FF ", with a trailing space after the last byte.
    ''' </summary>
    Private Function ByteToHex(ByVal comByte() As Byte) As String
        ' Create a new StringBuilder object.
        Dim builder As New Text.StringBuilder(comByte.Length * 3)

        ' Loop through each byte in the array.
        For Each data As Byte In comByte
            builder.Append(Convert.ToString(data, 16).PadLeft(2, "0"c).PadRight(3, " "c))
            ' The result is a base 16 (hexadecimal) string.

        Next

        Return builder.ToString().ToUpper()
    End Function

    ''' <summary>
    ''' Connects only when PCD.Connected is False. It always ends by calling ModLink_SetReady, so
    ''' calling it while already connected just signals ready again. It returns False without
    ''' connecting when Gateway.connectors is empty.
    ''' </summary>
    Friend Function OpenPG5() As Boolean
        Try
            If PCD.Connected = False Then
                ' A fresh connection drops any pending port-settings flag left from the previous
                ' session.
                _ModLinkPortSettingsPending = False
                If Gateway.connectors.Count <= 0 Then
                    PCD.ErrMsg = "No Gateway DB information : " & PCD.ErrMsg
                    Return False
                End If
                If PG5Connector.PCD_CONNECT_SCOM(-1, "") Then
                    RaiseEvent NewCommEvent(CommTypes.TX, "Test ModLink DB Handshake", 1)
                    If PG5Connector.ModLink_TestDB() = False Then
                        RaiseEvent NewCommEvent(CommTypes.Error, "ModLink DB Handshake Error!", 100)
                        ' PCD.ErrMsg is saved before ClosePG5 and restored after it, so the caller
                        ' still reads the message from the failed handshake test.
                        Dim errMsg = PCD.ErrMsg
                        ClosePG5()
                        PCD.ErrMsg = errMsg
                        Return False
                    End If
                    RaiseEvent NewCommEvent(CommTypes.RX, "Test ModLink Handshake OK", 1)

                    RaiseEvent NewLogMessage(LogTypes.COMM, "PG5 opened at " & CStr(Date.Now), True)
                    _KeepCount = 0
                    ' The driver timeout is passed to the connector only here, so a later change
                    ' to DriverTimeout takes effect after the next fresh connection.
                    PG5Connector.ModLink_SetTimeout(_driverTimeout)
                Else
                    RaiseEvent NewCommEvent(CommTypes.Error, "S-Bus Connection error!", 1)
                    ' Same save-and-restore as above, which keeps the S-Bus connect error for the
                    ' caller.
                    Dim errMsg = PCD.ErrMsg
                    ClosePG5()
                    PCD.ErrMsg = errMsg
                    Return False
                End If
            End If

            If PG5Connector.ModLink_SetReady() = False Then
                RaiseEvent NewCommEvent(CommTypes.Error, PCD.ErrMsg, 1)
                Return False
            End If

            Return True

        Catch ex As Exception
            RaiseEvent NewLogMessage(LogTypes.EROR, "OpenPG5 error: " & ex.Message, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Does nothing when not connected. PCD.Connected is cleared and the S-Bus link is dropped
    ''' whether or not the Ended handshake was accepted; only the logged text differs.
    ''' </summary>
    Friend Sub ClosePG5()
        Try
            _Busy = True
            If PCD.Connected Then
                If PG5Connector.ModLink_SetHandshake(PCD_HSClient.Ended) Then
                    RaiseEvent NewCommEvent(CommTypes.RX, "PG5 closed at " & CStr(Date.Now), 100)
                Else
                    RaiseEvent NewCommEvent(CommTypes.Error, "PG5 closed (DB handshake Error) at " & CStr(Date.Now), 100)
                End If

                RaiseEvent NewLogMessage(LogTypes.COMM, "PG5 closed", True)
                PCD.Connected = False

                PG5Connector.PCD_DISCONNECT_SCOM()
            End If
        Catch ex As Exception

        Finally
            _Busy = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns the PCD status as a number, -98 when not connected, or -99 when an exception occurs.
    ''' bIsNewStatus is only assigned on the connected path.
    ''' </summary>
    Public Function ReadPCDStatus(ByRef bIsNewStatus As Boolean) As Long
        Try
            _Busy = True
            Dim cStatus As PCD_Status
            If PCD.Connected Then
                ' A failed status read counts as PCD_OFFLINE, so losing the link shows up as a
                ' status change to offline.
                If Not PG5Connector.PCD_READSTATUS_SCOM(cStatus, False) Then
                    cStatus = PCD_Status.PCD_OFFLINE
                End If

                If _LastPCDStatus <> cStatus Then
                    bIsNewStatus = True
                    ' Only a change to PCD_RUN is reported plainly; every other new state is
                    ' prefixed with "Warn:".
                    If cStatus = PCD_Status.PCD_RUN Then
                        RaiseEvent NewCommEvent(CommTypes.RX, "PCD status changed to " & cStatus.ToString, 1)
                    Else
                        RaiseEvent NewCommEvent(CommTypes.RX, "Warn: PCD status changed to " & cStatus.ToString, 1)
                    End If
                Else
                    bIsNewStatus = False
                End If
                _LastPCDStatus = cStatus

                Return cStatus

            Else
                Return -98
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ReadPCDStatus error: " & ex.Message, "")
            Return -99
        Finally
            _Busy = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True with the driver's current handshake code, or False with Undefined when not
    ''' connected or when the read throws.
    ''' </summary>
    Friend Function ReadHandshake(ByRef HSCode As PCD_HSDriver) As Boolean
        Try
            _Busy = True
            If PCD.Connected Then
                Dim RxHS As PCD_HSDriver = CInt(PG5Connector.ModLink_GetHandshake())
                RaiseEvent NewCommEvent(CommTypes.RX, "Handshake: '" & RxHS.ToString & "'", 1)
                HSCode = RxHS
                Return True
            Else
                HSCode = PCD_HSDriver.Undefined
                Return False
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ReadHandshake error: " & ex.Message, "")
            HSCode = PCD_HSDriver.Undefined
            Return False
        Finally
            _Busy = False
        End Try
    End Function

    ''' <summary>
    ''' Holds the request between SetModbusRequest and ReadModbusResponse; the response is decoded
    ''' into this object.
    ''' </summary>
    Private _currentRequest As ClassModbusRequest
    Friend Function SetModbusRequest(ByRef sendRequest As ClassModbusRequest) As Boolean
        Try
            _Busy = True
            If PCD.Connected Then
                ' The reference is stored before the connector accepts it, so a rejected request
                ' still becomes the current one.
                _currentRequest = sendRequest
                If PG5Connector.SetModbusRequest(_currentRequest) Then
                    RaiseEvent NewCommEvent(CommTypes.TX, "Req ID " & _currentRequest.ID & " Dev " & _currentRequest.DeviceID & " " & _currentRequest.ModFunction.ToString & " " & _currentRequest.MediaAddress & " [" & _currentRequest.MediaRange & "] (offset " & _currentRequest.MediaOffset & ")", 1)
                    Return True
                Else
                    RaiseEvent NewLogMessage(LogTypes.EROR, "Set Modbus Request failed", True)
                End If
            End If

            Return False

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "SetModbusRequest error: " & ex.Message, "")
            Return False
        Finally
            _Busy = False
        End Try
    End Function

    ''' <summary>
    ''' Decodes into the request stored by the last SetModbusRequest, so it must follow that call.
    ''' It returns True once data was fetched, whatever the function type.
    ''' </summary>
    Friend Function ReadModbusResponse(ByRef req As ClassModbusRequest) As Boolean

        Try
            _Busy = True
            If PCD.Connected Then

                ' The array holds 129 bytes (indices 0 to 128). After ModLink_GetData, iOffsetIn
                ' is used as the count of valid bytes.
                Dim baRxBuffer(128) As Byte
                Dim iOffsetIn As Integer

                Dim res As ModbusValue

                iOffsetIn = 0
                If PG5Connector.ModLink_GetData(iOffsetIn, baRxBuffer) Then
                    Dim iCount As Integer
                    Dim tempVal As Integer
                    Dim bufVal As Integer = 0

                    ' Values from an earlier response on the same request object are dropped
                    ' before new ones are added.
                    If Not IsNothing(_currentRequest.Values) Then _currentRequest.Values.Clear()
                    ' Word reads pair the bytes high byte first. The bytes 0x12 and 0x34 give
                    ' offset 0 the value 0x1234 (4660). A trailing odd byte is loaded but never
                    ' stored.
                    If _currentRequest.ModFunction = ModbusFunctions.RdHoldingR Or _currentRequest.ModFunction = ModbusFunctions.RdInputR Or _currentRequest.ModFunction = ModbusFunctions.RdWrMultiHR Then ' Read Word
                        For iCount = 0 To iOffsetIn - 1
                            Dim offset As Integer = iCount \ 2
                            If iCount Mod 2 = 0 Then
                                bufVal = baRxBuffer(iCount)
                            Else
                                tempVal = baRxBuffer(iCount)
                                bufVal = bufVal << 8
                                tempVal = tempVal Or bufVal
                                res = New ModbusValue(_currentRequest.ID, _currentRequest.DeviceID, offset)
                                res.setFunction(_currentRequest.ModFunction)
                                res.IPAddress = _currentRequest.IPAddress
                                res.Value = tempVal
                                _currentRequest.Values.Add(offset, res)
                            End If
                        Next
                        _currentRequest.ErrorCode = 0
                    ElseIf _currentRequest.ModFunction = ModbusFunctions.RdCoil Or _currentRequest.ModFunction = ModbusFunctions.RdDiscInput Then
                        ' Bytes 0 through MediaRange \ 8 are read; with MediaRange 10 that is two
                        ' bytes, covering offsets 0 to 15, of which 0 to 9 are kept.
                        Dim maxBytes As Integer = _currentRequest.MediaRange \ 8
                        Dim longByteIdx As Integer
                        For iCount = 0 To maxBytes
                            ' Bytes are taken in reverse order within each block of four. iCount
                            ' 0, 1, 2, 3 read bytes 3, 2, 1, 0, and iCount 4 reads byte 7.
                            longByteIdx = ((iCount \ 4) * 4) + (3 - (iCount Mod 4))
                            Dim bArray As New BitArray(New Byte() {baRxBuffer(longByteIdx)})
                            ' BitArray index 0 is the lowest bit of the byte, so a byte of 0x05
                            ' sets offsets 0 and 2 of its group.
                            For byteIdx As Integer = 0 To 7
                                ' Each byte covers eight consecutive offsets; iCount 1 with bit 2
                                ' gives offset 10.
                                Dim offset = (8 * iCount) + byteIdx
                                If offset <= _currentRequest.MediaRange Then
                                    If bArray(byteIdx) Then bufVal = 1 Else bufVal = 0
                                    If _currentRequest.MediaRange > offset Then
                                        res = New ModbusValue(_currentRequest.ID, _currentRequest.DeviceID, offset)
                                        res.setFunction(_currentRequest.ModFunction)
                                        res.IPAddress = _currentRequest.IPAddress
                                        res.Value = bufVal
                                        _currentRequest.Values.Add(offset, res)
                                    End If
                                Else
                                    _currentRequest.ErrorCode = -1234
                                End If
                            Next
                        Next
                        _currentRequest.ErrorCode = 0
                    ElseIf _currentRequest.isWriteFunction() Then
                        _currentRequest.ErrorCode = 0
                        ' Value is an offset (write single HR, COIL)
                        ' nothing else is returned
                    Else
                        _currentRequest.ErrorCode = -1122
                    End If

                    RaiseEvent NewCommEvent(CommTypes.RX, "Req ID " & _currentRequest.ID & " Dev " & _currentRequest.DeviceID & " " & _currentRequest.ModFunction.ToString & " " & _currentRequest.MediaAddress & " [" & _currentRequest.MediaRange & "] (offset " & _currentRequest.MediaOffset & ")", 1)
                    ' Raised after ErrorCode and Values are set, so handlers see the finished
                    ' request.
                    RaiseEvent ResponseReceived(_currentRequest)
                    Return True
                Else
                    RaiseEvent NewLogMessage(LogTypes.EROR, "Read Modbus Response failed", True)
                End If
            End If


            Return False
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ReadModbusResponse error: " & ex.Message, "")
            Return False
        Finally
            _Busy = False
        End Try
    End Function

    ''' <summary>
    ''' On success it sets the pending flag. OpenPG5, GetChangedModLinkPortSettings or the next
    ''' GetModbusError clears that flag, and the flag only changes the wording of the error message
    ''' in GetModbusError.
    ''' </summary>
    Friend Function WriteNewModLinkSettings(ByRef newSettings As ModLink_DriverSettings) As Boolean
        Try
            _Busy = True
            If PCD.Connected Then
                If PG5Connector.SetModLinkChannelSettings(newSettings) Then
                    ' save a flag that ModLink channel settings have been modified
                    _ModLinkPortSettingsPending = True
                    RaiseEvent NewCommEvent(CommTypes.TX, "New ModLink Settings written...", 1)
                    ' now all look good...
                    Return True
                Else
                    RaiseEvent NewLogMessage(LogTypes.EROR, "Set new ModLink Settings failed", True)
                End If
            End If

            Return False
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "WriteNewModLinkSettings error: " & ex.Message, "")
            Return False
        Finally
            _Busy = False
        End Try
    End Function

    Friend Function GetChangedModLinkPortSettings(ByRef modifSettings As ModLink_DriverSettings) As Boolean
        Try
            _Busy = True
            If PCD.Connected Then

                ' The flag is cleared before the read, so a failed read also ends the pending
                ' state.
                _ModLinkPortSettingsPending = False
                If PG5Connector.ModLink_GetPortSettings(modifSettings) Then
                    ' ModLinkPortSettingsChanged is raised only after the settings were read, so
                    ' listeners can use the values in modifSettings.
                    RaiseEvent NewCommEvent(CommTypes.RX, "Received Port Settings Change feedback (" & CInt(modifSettings.Baud) & ", " & modifSettings.BitSettings.ToString & ", " & modifSettings.TimeoutMS & "ms, " & modifSettings.Retries & " retries", 1)
                    RaiseEvent ModLinkPortSettingsChanged()
                    ' now all look good...
                    Return True
                Else
                    RaiseEvent NewLogMessage(LogTypes.EROR, "Read changed ModLink Port Settings failed", True)
                End If
            End If

            Return False

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ReadModbusResponse error: " & ex.Message, "")
            Return False
        Finally
            _Busy = False
        End Try
    End Function

    ''' <summary>
    ''' iCode and iArgument start at -1, so they stay -1 when not connected. A True result means the
    ''' connector returned a driver code, which is shown by its Driver_ErrorCodes name.
    ''' </summary>
    Friend Function GetModbusError(ByRef iCode As Integer, ByRef iArgument As Integer) As Boolean
        Try
            Dim errCode As Driver_ErrorCodes
            _Busy = True
            iCode = -1
            iArgument = -1
            If PCD.Connected Then

                If PG5Connector.GetModbusError(iCode, iArgument) Then
                    errCode = CType(iCode, Driver_ErrorCodes)
                    ' The first error read after a settings write is labelled as the answer to
                    ' that write, and doing so uses up the pending flag.
                    If _ModLinkPortSettingsPending = True Then
                        _ModLinkPortSettingsPending = False
                        RaiseEvent NewCommEvent(CommTypes.RX, "Got driver error code (for change port settings): " & errCode.ToString & " (" & iCode & ", argument " & iArgument & ")", 1)
                    Else
                        RaiseEvent NewCommEvent(CommTypes.RX, "Got driver error code: " & errCode.ToString & " (" & iCode & ", argument " & iArgument & ")", 1)
                    End If
                    Return True
                Else
                    RaiseEvent NewLogMessage(LogTypes.EROR, "Get Modbus Error code failed", True)
                End If
            End If

            Return False
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "GetModbusError error: " & ex.Message, "")
            Return False
        Finally
            _Busy = False
        End Try
    End Function

    ''' <summary>
    ''' Forwards connector messages as log entries prefixed with "PG5: " and with bShowInTSS False,
    ''' keeping the connector's own log type.
    ''' </summary>
    Private Sub OnNewPG5Event(logType As LogTypes, sMsg As String)
        Try
            RaiseEvent NewLogMessage(logType, "PG5: " & sMsg, False)
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewPG5Event error: " & ex.Message, "")
        End Try
    End Sub

    Private Enum MessageType
        Incoming
        Outgoing
        Normal
        Warning
        [Error]
        NotAddressed
    End Enum

End Class
