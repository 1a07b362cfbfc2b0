' Connection handling and request polling for the main form. It reads the value-view column flags
' from the settings ini file, and it switches between a gateway connection (pg5Gate, Gateway, PCD)
' and a direct Modbus connection (DirectComm), keeping the link text boxes, connect button and
' IPAddress columns matched to whichever is in use. Request rows are bound through bsRequests, and
' every add, duplicate or remove ends by calling UpdatedgvValues. CommTimer drives polling, and
' the fields _CommTimerBusy, _waitForPCD and _currentRequest carry its state from one tick to the
' next. DirectComm events are passed to the UI thread with Invoke whenever InvokeRequired is true.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '--- CLASS-VALUES
    Private _msg As String = String.Empty
    ''' <summary>
    ''' Indexed by AppMessageType: Normal is 0 (blue), Warning is 1 (orange) and Error is 2 (red).
    ''' The order must follow the enum.
    ''' </summary>
    Private MessageColor() As Color = New Color() {Color.Blue, Color.Orange, Color.Red}

    ''' <summary>
    ''' InitializeComponent must run first so the designer controls exist before any other member
    ''' touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns True only when the file exists and every read succeeds. If an exception is raised
    ''' partway through, the columns already assigned keep their new values and the rest keep their
    ''' old ones.
    ''' </summary>
    Friend Function readValueViewSettings() As Boolean
        Try
            If (System.IO.File.Exists(SettingsFile)) Then
                ' Val reads leading digits and gives 0 for text that does not start with a number,
                ' so a malformed entry sets the flag to 0 instead of raising.
                Settings.ValView.Index = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Index", "0"))
                Settings.ValView.MediaAddress = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "MediaAddress", "1"))
                Settings.ValView.RawValue = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "RawValue", "1"))
                Settings.ValView.Int16S = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Int16S", "1"))
                Settings.ValView.Int16US = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Int16US", "1"))
                Settings.ValView.Hexa = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Hexa", "1"))
                Settings.ValView.Binary = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Binary", "1"))
                Settings.ValView.ASCII = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "ASCII", "1"))

                ' These are the 32-bit views in both byte orders, plus Val2Byte. Apart from
                ' Int32S_BE, Int32US_BE and IEEE_BE, each of these calls passes "0" as its last
                ' argument.
                Settings.ValView.Val2Byte = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Val2Byte", "0"))
                Settings.ValView.Int32S_BE = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Int32S_BE", "1"))
                Settings.ValView.Int32US_BE = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Int32US_BE", "1"))
                Settings.ValView.IEEE_BE = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "IEEE_BE", "1"))
                Settings.ValView.FFP_BE = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "FFP_BE", "0"))
                Settings.ValView.Int32S_LE = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Int32S_LE", "0"))
                Settings.ValView.Int32US_LE = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "Int32US_LE", "0"))
                Settings.ValView.IEEE_LE = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "IEEE_LE", "0"))
                Settings.ValView.FFP_LE = Val(ReadIniFile(SettingsFile, "ValueViewColumns", "FFP_LE", "0"))
                Return True
            End If
            ' This is reached only when the settings file is missing, so Settings.ValView keeps
            ' whatever it held before.
            newLogEvent(LogTypes.EROR, "readValueViewSettings error: File does not exist: '" & SettingsFile & "'", "")
            Return False
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "readValueViewSettings error: '" & ex.Message & "'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fixed gateway values are set here, with GatewayTimeout at twice DriverTimeout. Any exception
    ''' is swallowed, so the caller carries on with whatever the gateway already had.
    ''' </summary>
    Private Sub setTimeoutAndRepeat()
        Try
            pg5Gate.Repetitions = 3 ' we cannot have this value dynamic
            pg5Gate.DriverTimeout = 1500
            pg5Gate.GatewayTimeout = 3000
        Catch ex As Exception
        End Try
    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'Update Info and status

    Private Sub setGatewayStatus()
        ' Static, so its value survives between calls. It flips on each call while the channel is
        ' ready and returns to False when the channel is not ready.
        Static blinkToggle As Boolean
        Try
            ' While a channel is opening or closing, only the background turns white, and
            ' RefreshTimer is neither started nor stopped.
            If (ChannelOpeningOrClosing) Then
                gpbModLink.BackColor = Color.White
            ElseIf (Gateway.ChannelReady) Then
                ' Starting RefreshTimer keeps this method scheduled, because RefreshTimer_Tick
                ' calls back here. The keep-alive is therefore re-sent on every tick for as long
                ' as the channel stays ready.
                gpbModLink.BackColor = lblLinkMode.BackColor
                RefreshTimer.Start()
                blinkToggle = Not blinkToggle
                pg5Gate.SetKeepAlive(45)
            Else
                ' Stopping RefreshTimer ends the self-scheduling loop until something calls
                ' setGatewayStatus again, for example ConnectDirect.
                blinkToggle = False
                RefreshTimer.Stop()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills the link text boxes from one of three states: direct mode (connected or not), gateway
    ''' connected, or neither. The change-parameters button is enabled only in the gateway-connected
    ''' branch.
    ''' </summary>
    Private Sub UpdateModLinkInfo()
        Try
            If (Settings.Connection.Type = ConnTypes.DirectModbus) Then
                If (DirectComm.Connected) Then
                    txbLinkStatus.Text = "Connected"
                    txbLinkMode.Text = "Direct"
                    ' The parameter text follows the protocol. For example, TCP with IPPort 502
                    ' shows "TCP (Port 502)", and RTU on COMPort 3 shows "RTU (3)".
                    Select Case Settings.Connection.Protocol
                        Case ModProtocol.RTU
                            txbLinkParameters.Text = "RTU (" & Settings.Connection.COMPort & ")"
                        Case ModProtocol.TCP
                            txbLinkParameters.Text = "TCP (Port " & Settings.Connection.IPPort & ")"
                        Case ModProtocol.UDP
                            txbLinkParameters.Text = "UDP (Port " & Settings.Connection.IPPort & ")"
                        Case Else
                            txbLinkParameters.Text = ""
                    End Select
                    txbLinkVersion.Text = ""
                Else
                    txbLinkStatus.Text = "Disconnected"
                    txbLinkMode.Text = ""
                    txbLinkParameters.Text = ""
                    txbLinkVersion.Text = ""
                End If
                ' In direct mode the change-parameters button stays disabled whether or not
                ' DirectComm is connected.
                btnChangeModLinkParameters.Enabled = False
            ElseIf (PCD.Connected) Then
                ' Channel Status
                txbLinkStatus.Text = "Connected"
                ' ModLink Version
                If (Gateway.Connector.ChannelType = ModLink_ChannelTypes.IP) Then
                    ' The IP mode names come from the driver mode, and any mode other than the
                    ' three listed shows the generic "Modbus IP".
                    Select Case Gateway.Driver.Settings.Mode
                        Case DriverModes.TCPIP
                            txbLinkMode.Text = "Modbus TCP/IP"
                        Case DriverModes.UDPIP
                            txbLinkMode.Text = "Modbus UDP/IP"
                        Case DriverModes.TCP_RS
                            txbLinkMode.Text = "Modbus TCP-RS"
                        Case Else
                            txbLinkMode.Text = "Modbus IP"
                    End Select
                    txbLinkParameters.Text = "Channel " & Gateway.Driver.Settings.Channel
                    ' The button is hidden for IP channels and shown for other channel types. In
                    ' both cases it is enabled further down.
                    btnChangeModLinkParameters.Visible = False
                Else
                    If (Gateway.Driver.Settings.Mode = DriverModes.Unknown) Then
                        txbLinkMode.Text = Gateway.Driver.Settings.Type.ToString
                    Else
                        txbLinkMode.Text = Gateway.Driver.Settings.Mode.ToString & " (" & Gateway.Driver.Settings.Type.ToString & ")"
                    End If
                    ' CInt prints the baud as an integer, and Substring(1) drops the first
                    ' character of the BitSettings name. For example, baud 9600 with a name "X8N1"
                    ' would show "9600 (X8N1)" minus its first letter, giving "9600 (8N1)".
                    txbLinkParameters.Text = CInt(Gateway.Driver.Settings.Baud) & " (" & Gateway.Driver.Settings.BitSettings.ToString.Substring(1) & ")"
                    btnChangeModLinkParameters.Visible = True
                End If
                txbLinkVersion.Text = Gateway.Driver.Version
                btnChangeModLinkParameters.Enabled = True
            Else
                ' Only the status text changes here. The mode, parameters and version boxes keep
                ' what was last written.
                txbLinkStatus.Text = "Disconnected"
                btnChangeModLinkParameters.Enabled = False
                btnChangeModLinkParameters.Visible = True
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "UpdateModLinkInfo error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Hides the IPAddress column only for a connected direct RTU link or a connected gateway on a
    ''' non-IP channel. Every other state, including disconnected, shows it.
    ''' </summary>
    Private Sub UpdateIPColVisibility()
        Try
            Dim bVisible As Boolean
            If (Settings.Connection.Type = ConnTypes.DirectModbus) Then
                If (DirectComm.Connected) Then
                    Select Case Settings.Connection.Protocol
                        Case ModProtocol.RTU
                            bVisible = False
                            ' This also rewrites txbLinkParameters with the same text
                            ' UpdateModLinkInfo produces for RTU.
                            txbLinkParameters.Text = "RTU (" & Settings.Connection.COMPort & ")"
                        Case ModProtocol.TCP, ModProtocol.UDP
                            bVisible = True
                        Case Else
                            bVisible = True
                    End Select
                Else
                    bVisible = True
                End If
            ElseIf (PCD.Connected) Then
                If (Gateway.Connector.ChannelType = ModLink_ChannelTypes.IP) Then
                    bVisible = True
                Else
                    bVisible = False
                End If
            Else
                bVisible = True
            End If
            ' Both grids must contain a column named "IPAddress"; otherwise the lookup raises and
            ' the error is logged.
            dgvRequests.Columns("IPAddress").Visible = bVisible
            dgvValues.Columns("IPAddress").Visible = bVisible

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "UpdateIPColVisibility error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Image index 1 with the tooltip "Disconnect" means connected, and index 0 with "Connect"
    ''' means not connected, so ImgLstConnect needs at least two images. When the type is not
    ''' PCDGateway and AllowDirect is False, the button is left unchanged.
    ''' </summary>
    Private Sub UpdateConnectInfo()
        Try
            If (Settings.Connection.Type = ConnTypes.PCDGateway) Then
                If (PCD.Connected) Then
                    btnConnect.Image = ImgLstConnect.Images(1)
                    btnConnect.ToolTipText = "Disconnect"
                Else
                    btnConnect.Image = ImgLstConnect.Images(0)
                    btnConnect.ToolTipText = "Connect"
                End If
            ElseIf (Settings.Connection.AllowDirect) Then
                ' This branch is chosen by AllowDirect, not by Type being DirectModbus.
                If (DirectComm.Connected) Then
                    btnConnect.Image = ImgLstConnect.Images(1)
                    btnConnect.ToolTipText = "Disconnect"
                Else
                    btnConnect.Image = ImgLstConnect.Images(0)
                    btnConnect.ToolTipText = "Connect"
                End If
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "UpdateConnectInfo error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same selection as UpdateConnectInfo, and returns False when neither branch applies
    ''' or an exception is raised.
    ''' </summary>
    Private Function ConnectionActive() As Boolean
        Try
            If (Settings.Connection.Type = ConnTypes.PCDGateway) Then
                Return PCD.Connected
            ElseIf (Settings.Connection.AllowDirect) Then
                Return DirectComm.Connected
            End If
            Return False
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ConnectionActive error: " & ex.Message, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exceptions are ignored here so that logging or saving the window position can never stop the
    ''' form from closing.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            newLogEvent(LogTypes.SYST, "Application shut down", "")
            WriteWindowPosition()
        Catch ex As Exception
        End Try
    End Sub

    '+++++++++++++++++++++++++++++++++++++++++
    'Bouton Addition de requetes Modbus à GW
    Private Sub AddToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddToolStripMenuItem.Click
        Try
            addRequest()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "AddToolStripMenuItem_Click error: " & ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Copies the first selected row's cell values into a new request with the next free ID.
    ''' EditValues are copied only for write functions, and they are taken from the Requests entry
    ''' whose ID matches the source row.
    ''' </summary>
    Private Sub DuplicateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DuplicateToolStripMenuItem.Click
        Try
            If (dgvRequests.SelectedRows.Count > 0) Then
                Dim NewID As Integer = dgvRequestsgetNextID()
                Dim SelRow As DataGridViewRow = dgvRequests.SelectedRows(0)
                ' Val gives 0 for an empty or non-numeric ID, and a row with that value then
                ' matches a request whose ID is 0.
                Dim SourceID As Integer = Val(SelRow.Cells("ID").Value)
                Dim NewReq As New ClassModbusRequest(NewID)
                NewReq.Active = CBool(SelRow.Cells("Active").Value)
                NewReq.IPAddress = CStr(SelRow.Cells("IPAddress").Value)
                NewReq.DeviceID = CInt(SelRow.Cells("DeviceID").Value)
                NewReq.ModFunction = CType(SelRow.Cells("Function").Value, ModbusFunctions)
                NewReq.MediaAddress = CInt(SelRow.Cells("MediaAddress").Value)
                NewReq.MediaOffset = CInt(SelRow.Cells("MediaOffset").Value)
                NewReq.MediaRange = CInt(SelRow.Cells("MediaCount").Value)
                Dim SourceComment As String = CStr(SelRow.Cells("Comment").Value)
                If (isWriteFunction(NewReq.ModFunction)) Then
                    ' Only the first request with a matching ID is used, because Exit For ends the
                    ' search.
                    For Each req As ClassModbusRequest In Requests
                        If (req.ID = SourceID) Then
                            For Each ed As KeyValuePair(Of Integer, Integer) In req.EditValues
                                ' An existing key is overwritten and a missing key is added. For
                                ' example, source entries {3:100, 4:7} become the same two entries
                                ' in the new request.
                                If (NewReq.EditValues.ContainsKey(ed.Key)) Then
                                    NewReq.EditValues(ed.Key) = ed.Value
                                Else
                                    NewReq.EditValues.Add(ed.Key, ed.Value)
                                End If
                            Next
                            Exit For
                        End If
                    Next
                End If
                ' The "(duplicated)" suffix is added only to a non-empty comment, so a source row
                ' with no comment gives a copy with no comment.
                If (SourceComment.Length > 0) Then
                    NewReq.Comment = SourceComment & " (duplicated)"
                End If
                ' Adding through bsRequests updates the bound grid, and UpdatedgvValues then
                ' rebuilds the values view from the changed request list.
                bsRequests.Add(NewReq)
                UpdatedgvValues()
            Else
                MessageBox.Show("Please select a row to duplicate", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "DuplicateToolStripMenuItem_Click error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike removeRequest, this shows no message when nothing is selected. UpdatedgvValues runs
    ''' in either case.
    ''' </summary>
    Private Sub RemoveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveToolStripMenuItem.Click
        Try
            If (dgvRequests.SelectedRows.Count > 0) Then
                bsRequests.Remove(dgvRequests.SelectedRows(0).DataBoundItem)
            End If
            UpdatedgvValues()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "RemoveToolStripMenuItem_Click error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub btnAddRequest_Click(sender As Object, e As EventArgs) Handles btnAddRequest.Click
        Try
            addRequest()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "btnAddRequest_Click error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub btnRemoveRequest_Click(sender As Object, e As EventArgs) Handles btnRemoveRequest.Click
        Try
            removeRequest()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "btnRemoveRequest_Click error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' The new request reads holding registers from device 1 with a range of 2. Its offset is 0, or
    ''' -1 when the default AddressOffset setting is Minus1.
    ''' </summary>
    Private Sub addRequest()
        Try
            Dim NewID As Integer = dgvRequestsgetNextID()
            Dim newRow As New ClassModbusRequest(NewID)
            newRow.ModFunction = ModbusFunctions.RdHoldingR
            newRow.MediaOffset = 0
            newRow.DeviceID = 1
            newRow.IPAddress = "192.168.1.1"
            newRow.Active = True
            newRow.MediaRange = 2
            If (Settings.Defaults.AddressOffset = ModAddressOffsets.Minus1) Then
                newRow.MediaOffset = -1
            End If
            bsRequests.Add(newRow)
            UpdatedgvValues()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "addRequest error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub removeRequest()
        Try
            If (dgvRequests.SelectedRows.Count > 0) Then
                bsRequests.Remove(dgvRequests.SelectedRows(0).DataBoundItem)
            Else
                MessageBox.Show("Please select a request to remove.", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            UpdatedgvValues()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "removeRequest error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns one more than the largest ID in the grid, and 0 for an empty grid. For example, IDs
    ''' 0, 4 and 2 give 5. Rows whose ID cell is Nothing are skipped.
    ''' </summary>
    Private Function dgvRequestsgetNextID() As Integer
        Try
            Dim nextID As Integer = 0
            Dim RowID As Integer
            Dim myRow As DataGridViewRow
            For Each myRow In dgvRequests.Rows
                If (Not IsNothing(myRow.Cells("ID").Value)) Then
                    RowID = Val(myRow.Cells("ID").Value)
                    If (RowID >= nextID) Then
                        nextID = RowID + 1
                    End If
                End If
            Next
            Return nextID
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "dgvRequestsgetNextID error: " & ex.Message, "")
            ' After logging, a failure returns the fixed value 9999 instead of raising.
            Return 9999
        End Try
    End Function

    ''' <summary>
    ''' The message and type are stored in form fields and then applied on the status strip's
    ''' thread. Invoke is synchronous, so DoAppStatus reads those fields before this method returns.
    ''' </summary>
    Private Sub DisplayAppStatus(type As AppMessageType, msg As String)
        _msg = msg
        _type = type
        StatusStrip1.Invoke(New EventHandler(AddressOf DoAppStatus))
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke, and uses the stored _type as the index into
    ''' MessageColor.
    ''' </summary>
    Private Sub DoAppStatus(sender As Object, e As EventArgs)
        StatusStrip1.Items("tssLblAppStatus").ForeColor = MessageColor(_type)
        StatusStrip1.Items("tssLblAppStatus").Text = _msg
    End Sub

    ''' <summary>
    ''' Toggles the direct connection, and does nothing while a gateway channel is opening or
    ''' closing. On disconnect, CommTimer is stopped before DisconnectDirect so that no tick runs
    ''' against a closing link.
    ''' </summary>
    Private Sub ConnectDirect()
        Try
            If (ChannelOpeningOrClosing) Then Exit Sub
            If (DirectComm.Connected) Then
                CommTimer.Stop()
                DirectComm.Disconnect()
            Else
                ' The station list is built from the grid and handed to DirectComm before Connect,
                ' so stations added after connecting are not included until the next connect.
                Dim listOfStation As List(Of ClassModbusStation) = getRequestStations()
                DirectComm.SetParameters(Settings.Connection, listOfStation)
                DirectComm.Connect()
                ' CommTimer starts whether or not Connect succeeded. If the link is down, the next
                ' tick logs the failure and disables the timer.
                CommTimer.Interval = Settings.Connection.PollIntervalMS
                CommTimer.Start()
            End If
            UpdateConnectInfo()
            setGatewayStatus()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ConnectDirect error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds one station per grid row, inactive and repeated devices included, with the row's
    ''' IPAddress cell text. An exception on any row returns an empty list instead of a partial one.
    ''' </summary>
    Private Function getRequestStations() As List(Of ClassModbusStation)
        Try
            Dim ret As New List(Of ClassModbusStation)
            Dim station As ClassModbusStation
            Dim RowDevID As Integer
            Dim RowIPAddress As String
            Dim RowActive As Boolean
            For Each myRow As DataGridViewRow In dgvRequests.Rows
                ' The Active cell is cast to DataGridViewCheckBoxCell, so that column must be a
                ' checkbox column. Every station gets the connection-wide protocol rather than a
                ' value from its row.
                RowActive = CBool(CType(myRow.Cells("Active"), DataGridViewCheckBoxCell).Value)
                RowDevID = Val(myRow.Cells("DeviceID").Value.ToString)
                RowIPAddress = myRow.Cells("IPAddress").Value.ToString
                station = New ClassModbusStation(RowActive, RowIPAddress, Settings.Connection.Protocol, RowDevID)
                ret.Add(station)
            Next
            Return ret
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "getRequestStations error: " & ex.Message, "")
            Return New List(Of ClassModbusStation)
        End Try
    End Function

    '-----------------------------------------
    Private Sub RefreshTimer_Restart()
    End Sub
    ''' <summary>
    ''' Each tick re-runs setGatewayStatus, which decides whether RefreshTimer keeps running.
    ''' </summary>
    Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick
        setGatewayStatus()
    End Sub

    ''' <summary>
    ''' _CommTimerBusy makes a tick that arrives while the previous one is still running skip all
    ''' work. The Finally block clears the flag on every exit, including the early Return.
    ''' </summary>
    Private Sub CommTimer_Tick(sender As Object, e As EventArgs) Handles CommTimer.Tick
        Dim pcdState As PCD_Status
        Dim statusFlag As Boolean
        If (Not _CommTimerBusy) Then
            Try
                _CommTimerBusy = True
                If (Settings.Connection.Type = ConnTypes.PCDGateway) Then
                    If (Gateway.ChannelReady) Then
                        ' The status is checked before anything else. Any state other than RUN or
                        ' CRUN calls ConnectModLink and ends the tick.
                        pcdState = CType(pg5Gate.ReadPCDStatus(statusFlag), PCD_Status)
                        If Not (pcdState = PCD_Status.PCD_RUN Or pcdState = PCD_Status.PCD_CRUN) Then
                            newLogEvent(LogTypes.SYST, "Disconnecting due to PCD status other than RUN or CRUN...", "")
                            ConnectModLink()
                            Return
                        End If
                        Dim hsDriver As PCD_HSDriver = PCD_HSDriver.Undefined
                        ' The handshake acts as a state machine. Busy means a command is in
                        ' progress, while Free and Ready mean the driver can take one. On
                        ' ModFncExecuted the response is read only if this form sent the request.
                        If (pg5Gate.ReadHandshake(hsDriver)) Then
                            Select Case hsDriver
                                Case PCD_HSDriver.Busy
                                    _waitForPCD = True
                                Case PCD_HSDriver.Free, PCD_HSDriver.Ready
                                    _waitForPCD = False
                                Case PCD_HSDriver.ModFncExecuted
                                    If (_waitForPCD) Then
                                        pg5Gate.ReadModbusResponse(_currentRequest)
                                    End If
                                    _waitForPCD = False
                                Case PCD_HSDriver.TransmitEndedWithCRC
                                    _waitForPCD = False
                                Case PCD_HSDriver.EndChangePortSettings
                                    pg5Gate.GetChangedModLinkPortSettings(modifSettings)
                                    _waitForPCD = False
                                Case PCD_HSDriver.EndWithError, PCD_HSDriver.FatalError
                                    Dim errCode As Integer = -1
                                    Dim errDetail As Integer = -1
                                    ' And, not AndAlso, is used here, so GetModbusError is called
                                    ' even when no request is awaited. The error is stored on the
                                    ' request only when both that call succeeds and a request was
                                    ' awaited.
                                    If (pg5Gate.GetModbusError(errCode, errDetail) And _waitForPCD) Then
                                        _currentRequest.SetError(errCode, errDetail)
                                        setRequestError(_currentRequest)
                                    End If
                                    _waitForPCD = False
                            End Select
                            ' At most one command is sent per tick, and pending ModLink settings
                            ' take priority over the next request. Either one sets _waitForPCD so
                            ' that later ticks wait for the handshake.
                            If (Not _waitForPCD) Then
                                If (_NewModLinkSettingsPending) Then
                                    _NewModLinkSettingsPending = False
                                    pg5Gate.WriteNewModLinkSettings(modifSettings)
                                    _waitForPCD = True
                                Else
                                    _currentRequest = getNextRequestToExecute()
                                    ' A negative ID means there is no request to run. Nothing is
                                    ' sent, _waitForPCD stays False, and the next tick asks again.
                                    If (_currentRequest.ID >= 0) Then
                                        pg5Gate.SetModbusRequest(_currentRequest)
                                        _waitForPCD = True
                                    End If
                                End If
                            End If
                        ElseIf (pcdState <> PCD_Status.PCD_RUN) Then
                            newLogEvent(LogTypes.EROR, "CommTimer_Tick: Ignoring failed ReadDBHeader (PCD not in RUN)", "")
                        Else
                            newLogEvent(LogTypes.EROR, "CommTimer_Tick error: " & pg5Gate.ErrorText, "")
                        End If
                    End If
                ElseIf (Settings.Connection.Type = ConnTypes.DirectModbus) Then
                    If (DirectComm.Connected) Then
                        ' Only one direct request is in flight at a time. The next one is sent
                        ' when DirectComm is no longer Busy, and its result comes back through
                        ' OnNewResponseReceived.
                        If (Not DirectComm.Busy) Then
                            _currentRequest = getNextRequestToExecute()
                            If (_currentRequest.ID >= 0) Then
                                updateRequestStatus(_currentRequest, "Reading...")
                                DirectComm.SetModbusRequest(_currentRequest)
                            End If
                        End If
                    Else
                        ' A lost direct link disables CommTimer, so polling stops until the next
                        ' connect restarts it.
                        newLogEvent(LogTypes.EROR, "CommTimer_Tick error: Direct Connection failed", "")
                        CommTimer.Enabled = False
                        UpdateModLinkInfo()
                        UpdateConnectInfo()
                    End If
                Else
                    newLogEvent(LogTypes.EROR, "CommTimer_Tick error: Connection type not defined", "")
                End If
            Catch ex As Exception
                newLogEvent(LogTypes.EROR, "CommTimer_Tick error: " & ex.Message, "")
            Finally
                _CommTimerBusy = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' ResponseReceived may be raised off the UI thread. In that case Invoke runs NewDirectValues
    ''' on the form's thread and blocks until it finishes.
    ''' </summary>
    Private Sub OnNewResponseReceived(req As ClassModbusRequest) Handles DirectComm.ResponseReceived
        Try
            If (Me.InvokeRequired) Then
                Me.Invoke(New _NewDirectValues(AddressOf NewDirectValues), New Object() {req})
            Else
                NewDirectValues(req)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewDirectValues error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Comm events are passed to the UI thread in the same way as responses, with the three
    ''' arguments packed into an Object array for Invoke.
    ''' </summary>
    Private Sub OnNewDirectCommEvent(commType As CommTypes, sMessage As String, iProg As Integer) Handles DirectComm.NewCommEvent
        Try
            If (Me.InvokeRequired) Then
                Me.Invoke(New _NewDirectCommEvent(AddressOf NewDirectCommEvent), New Object() {commType, sMessage, iProg})
            Else
                NewDirectCommEvent(commType, sMessage, iProg)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewDirectCommEvent error: " & ex.Message, "")
        End Try
    End Sub

End Class
