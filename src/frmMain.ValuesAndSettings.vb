' Keeps the value grid's list blValues in step with the request list, colours the value rows,
' opens or closes the PG5 gateway link, and reads and writes connection, default and view settings
' in the INI file named by SettingsFile. UpdatedgvValues drives the sync: it calls
' AddOrUpdateRequestValues for each request, then RemoveRequestValues for request IDs that no
' longer have a request. DataBindingComplete reapplies the row colours after each rebind.
' ConnectModLink toggles the link: it closes the gateway when PCD is connected, otherwise it opens
' it through setPG5Port and starts CommTimer. ChannelOpeningOrClosing is the shared flag that
' blocks a second toggle while setPG5Port runs, and every settings writer or reader first requires
' SettingsFile to exist.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' For a read-function request, makes sure there is one ModbusValue for each index below
    ''' MediaRange and copies the request's addressing onto existing entries; for any other request
    ''' all of its values are removed. Keys have the form "D-&lt;ID as 3 digits&gt;-&lt;index as 3
    ''' digits&gt;", so request 7, index 12 gives "D-007-012". editReq is passed ByRef but is only
    ''' read here.
    ''' </summary>
    Private Sub AddOrUpdateRequestValues(ByRef editReq As ClassModbusRequest)

        Try

            Dim ValueKey As String
            Dim rVal As ModbusValue
            Dim delVals As New List(Of String)

            '*** Get list of the values from request ***
            Dim ReqValueKeys As New List(Of String)
            ' The snapshot is taken before any additions, so the Contains checks below test only
            ' the keys that existed when the call began.
            For Each val As ModbusValue In blValues
                If val.RequestID = editReq.ID Then
                    ReqValueKeys.Add(val.ValueKey)
                End If
            Next


            Dim bModified As Boolean


            Dim i As Integer
            If editReq.isReadFunction = True Then
                '**** Add Values if not existing ****
                For i = 0 To 128
                    ValueKey = "D-" & editReq.ID.ToString("D3") & "-" & i.ToString("D3")
                    If editReq.MediaRange > i Then
                        If ReqValueKeys.Contains(ValueKey) = True Then
                            ' bModified is reset for each existing value, and a difference in any
                            ' one addressing field sets it.
                            bModified = False
                            For Each val As ModbusValue In blValues
                                If String.Compare(val.ValueKey, ValueKey) = 0 Then
                                    If val.IPAddress <> editReq.IPAddress Then
                                        val.IPAddress = editReq.IPAddress
                                        bModified = True
                                    End If
                                    If val.DeviceAddress <> editReq.DeviceID Then
                                        val.DeviceAddress = editReq.DeviceID
                                        bModified = True
                                    End If
                                    If val.MediaBaseAddress <> editReq.MediaAddress Then
                                        val.MediaBaseAddress = editReq.MediaAddress
                                        bModified = True
                                    End If
                                    If val.MediaAddressOffset <> editReq.MediaOffset Then
                                        val.MediaAddressOffset = editReq.MediaOffset
                                        bModified = True
                                    End If
                                    If val.ModbusFnc <> editReq.ModFunction Then
                                        ' The function code is changed through setFunction, not by
                                        ' direct assignment, which matches how new values are set
                                        ' up below.
                                        val.setFunction(editReq.ModFunction)
                                        bModified = True
                                    End If

                                    '*** Delete current value in the gATE *** 
                                    ' will be updated with value of modbus device
                                    If bModified Then
                                        ' Values whose addressing did not change keep their
                                        ' current readings.
                                        val.setValueRaw(0)
                                        val.setNextValueRaw(0)
                                    End If

                                    ' The search stops at the first value with a matching key, so
                                    ' only one entry per key is updated.
                                    Exit For
                                End If
                            Next
                        Else
                            'add value
                            rVal = New ModbusValue(editReq.ID, editReq.DeviceID, i)
                            ' A new value takes the request's IP, base address, offset and
                            ' function, the same fields the update branch keeps in sync.
                            rVal.IPAddress = editReq.IPAddress
                            rVal.MediaBaseAddress = editReq.MediaAddress
                            rVal.MediaAddressOffset = editReq.MediaOffset
                            rVal.setFunction(editReq.ModFunction)
                            blValues.Add(rVal)

                            ' The list is re-sorted after every single addition, so adding N
                            ' values sorts N times.
                            sortblValues()
                        End If
                    Else
                        ' Deletions are only collected here and are applied after every index has
                        ' been processed.
                        If ReqValueKeys.Contains(ValueKey) = True Then
                            'delete value
                            delVals.Add(ValueKey)
                        End If
                    End If
                Next
            Else
                ' Requests that are not read functions keep no values in the grid.
                RemoveRequestValues(editReq.ID)
            End If


            For Each delKey As String In delVals
                Dim delVal As ModbusValue = Nothing
                ' The scan keeps the last matching entry. The removal happens after the For Each
                ' over blValues has finished, so the collection is not changed while it is being
                ' enumerated.
                For Each val As ModbusValue In blValues
                    If String.Compare(val.ValueKey, delKey) = 0 Then
                        delVal = val
                    End If
                Next
                If IsNothing(delVal) = False Then
                    blValues.Remove(delVal)
                End If
            Next

            ' Repaints the grid so added, changed and removed rows show at once.
            dgvValues.Refresh()

        Catch ex As Exception
            ' Errors are logged and not rethrown, so changes made before the failure stay in
            ' blValues.
            newLogEvent(LogTypes.EROR, "AddOrUpdateRequestValues error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the values for every request. It first gathers the distinct request IDs found in
    ''' blValues, removes each ID that still has a request, and treats the IDs that remain as
    ''' deleted requests.
    ''' </summary>
    Private Sub UpdatedgvValues()
        Try
            '*** Add or update values for each request
            Dim lReqChanged As New List(Of Integer)
            ' The Contains check keeps each request ID in the list only once.
            For Each ReqValue As ModbusValue In blValues
                If lReqChanged.Contains(ReqValue.RequestID) = False Then
                    lReqChanged.Add(ReqValue.RequestID)
                End If
            Next

            For Each req As ClassModbusRequest In Requests
                AddOrUpdateRequestValues(req)
                ' Removing the ID here leaves only the IDs of requests that no longer exist.
                If lReqChanged.Contains(req.ID) Then
                    lReqChanged.Remove(req.ID)
                End If
            Next

            For Each reqID As Integer In lReqChanged
                RemoveRequestValues(reqID) 'delete values of request where request has been deleted.
            Next

            ' Button captions are refreshed after the value list has changed.
            updateButtonTexts()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "UpdatedgvValues error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies IP, Value and NextValue onto every entry with the same RequestID and Index. It does
    ''' not stop at the first match, and if nothing matches it changes nothing.
    ''' </summary>
    Private Sub UpdateValues(ByRef NewValue As ModbusValue)
        Try
            For Each val As ModbusValue In blValues
                If val.RequestID = NewValue.RequestID Then
                    If val.Index = NewValue.Index Then
                        val.IPAddress = NewValue.IPAddress
                        val.Value = NewValue.Value
                        val.NextValue = NewValue.NextValue
                    End If
                End If
            Next
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "UpdateValues error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Colours every value row: Aqua background for rows of the request selected in dgvRequests and
    ''' White for others; black text if that request's Status cell reads "OK" (case-insensitive) and
    ''' gray otherwise. When bGoToReques is True, the grid scrolls to the first Aqua row.
    ''' </summary>
    Private Sub dgvValues_HighlightValues(ByVal bGoToReques As Boolean)
        Try

            Dim FirstValueRowIndex As Integer = -1
            Dim ReqID As Integer
            Dim nextReqID As Integer
            Dim NewColor As Color
            Dim newFColor As Color

            Dim lStartedMod As New List(Of Integer)

            ' _SelectedReqID becomes -1 when no request row is selected.
            If dgvRequests.SelectedRows.Count > 0 Then
                nextReqID = CInt(dgvRequests.SelectedRows(0).Cells("ID").Value)
                _SelectedReqID = nextReqID
            Else
                _SelectedReqID = -1
            End If

            'get started mod stations and backward devices
            For Each row As DataGridViewRow In dgvRequests.Rows
                ' Rows with one cell or fewer are skipped. Val turns the ID text into a number,
                ' and text that does not start with a number gives 0.
                If row.Cells.Count > 1 Then
                    If IsNothing(row.Cells("Status").Value) = False Then
                        If String.Compare(row.Cells("Status").Value.ToString, "OK", True) = 0 Then
                            lStartedMod.Add(Val(row.Cells("ID").Value.ToString))
                        End If
                    End If
                End If
            Next

            For Each row As DataGridViewRow In dgvValues.Rows

                '**** Set color to the rows of the selected item ****
                ReqID = CInt(row.Cells("RequestID").Value)
                If ReqID = nextReqID Then
                    NewColor = Color.Aqua
                    ' Only the first matching row index is recorded, so scrolling lands on the top
                    ' row of the selected request.
                    If FirstValueRowIndex < 0 Then
                        FirstValueRowIndex = row.Index
                    End If
                Else
                    NewColor = Color.White
                End If

                '**** Set font color to black if mod station is started ****
                If lStartedMod.Contains(ReqID) Then
                    newFColor = Color.Black
                Else
                    newFColor = Color.Gray
                End If

                ' Colours are set on each cell's own style rather than on the row.
                For Each cell As DataGridViewCell In row.Cells
                    cell.Style.BackColor = NewColor
                    cell.Style.ForeColor = newFColor
                Next
            Next

            If bGoToReques = True Then
                If FirstValueRowIndex >= 0 Then
                    ' Makes the first row of the selected request the top visible row.
                    dgvValues.FirstDisplayedScrollingRowIndex = FirstValueRowIndex
                End If
            End If

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "dgvValues_HighlightValues error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after every data binding and reapplies the colours without scrolling, because a rebind
    ''' produces rows that are not yet coloured.
    ''' </summary>
    Private Sub dgvValues_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgvValues.DataBindingComplete

        Try
            dgvValues_HighlightValues(False)

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "dgvValues_DataBindingComplete error: " & ex.Message)
        End Try
    End Sub

    Private Sub ConnectModLink()
        Try
            ' Returns at once while setPG5Port is still opening a channel.
            If ChannelOpeningOrClosing = True Then Exit Sub

            If PCD.Connected = True Then
                ' The poll timer is stopped before ClosePG5. Setting pg5Gate to Nothing makes the
                ' next setPG5Port create a new gateway, which also rewrites the connector details
                ' to the INI file.
                CommTimer.Stop()
                pg5Gate.ClosePG5()
                pg5Gate = Nothing
            Else
                '*** Wait until connector has been opened ***
                showConnectInfo()

                If setPG5Port() = False Then
                    Beep()
                    ' PCD.ErrMsg carries the reason, including an exception message stored by
                    ' setPG5Port.
                    MessageBox.Show("PCD Gateway Aborted !" & vbNewLine & PCD.ErrMsg, DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    initStatusTexts("Waiting")

                    ' Polling starts only after a successful open and uses the configured
                    ' PollIntervalMS.
                    CommTimer.Interval = Settings.Connection.PollIntervalMS
                    CommTimer.Start()
                End If
            End If

            ' These refresh calls run after both connecting and disconnecting.
            UpdateModLinkInfo()
            UpdateConnectInfo()
            setGatewayStatus()

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ConnectModLink error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the FBox notice only when ShowFBoxDisconnectInfo is greater than 0. It returns False
    ''' only if that fails, and ConnectModLink ignores the result.
    ''' </summary>
    Private Function showConnectInfo() As Boolean
        Try
            If Settings.Connection.ShowFBoxDisconnectInfo > 0 Then
                MessageBox.Show("Please note that the Modbus communication between the Mod Station FBoxes and the Modbus devices is stopped while being online with NG-ModLink.", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            Return True
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "showConnectInfo error: '" & ex.Message & "'")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the PG5 gateway and returns True on success. bCreateGate is True only when a new
    ''' gateway object was made, so the connector, PCD, buffer and driver details are written to the
    ''' INI file only then. The Finally block resets the cursor and ChannelOpeningOrClosing on every
    ''' path, including an exception.
    ''' </summary>
    Private Function setPG5Port() As Boolean


        Dim bCreateGate As Boolean = False
        Try
            ChannelOpeningOrClosing = True
            Cursor = Cursors.WaitCursor

            '*** Instanciate PG5 obj on demand ***
            If IsNothing(pg5Gate) Then
                pg5Gate = New PG5Gateway
                bCreateGate = True
            End If

            '*** Set timer interval and repeat interval ***
            setTimeoutAndRepeat()

            ' The gateway is given the form's status strip as its display target.
            pg5Gate.DisplayWindow = Me.StatusStrip1

            If pg5Gate.OpenPG5 = True Then

                UpdateModLinkInfo()

                UpdateIPColVisibility()

                copyOrigToToModifSettings()
                ChannelOpeningOrClosing = False

                If bCreateGate = True Then
                    ' The Connector Type, ChannelNum and DB keys are the ones ReadLastConector
                    ' reads back.
                    WriteIniFile(SettingsFile, "Connector", "Type", Gateway.Connector.ChannelType.ToString)
                    WriteIniFile(SettingsFile, "Connector", "ChannelNum", Gateway.Connector.Number)
                    WriteIniFile(SettingsFile, "Connector", "NameShort", Gateway.Connector.NameShort)
                    WriteIniFile(SettingsFile, "Connector", "DB", Gateway.Connector.DBAddress)

                    WriteIniFile(SettingsFile, "PCD", "Firmware", PCD.Firmware)
                    WriteIniFile(SettingsFile, "PCD", "Hardware", PCD.Hardware)


                    WriteIniFile(SettingsFile, "Buffer", "Version", Gateway.Buffer.Version)

                    WriteIniFile(SettingsFile, "Driver", "Version", Gateway.Driver.Version)
                    WriteIniFile(SettingsFile, "Driver", "Type", Gateway.Driver.Settings.Type.ToString)
                    WriteIniFile(SettingsFile, "Driver", "Mode", Gateway.Driver.Settings.Mode)
                    WriteIniFile(SettingsFile, "Driver", "Channel", Gateway.Driver.Settings.Channel)
                    WriteIniFile(SettingsFile, "Driver", "Baud", Gateway.Driver.Settings.Baud)
                    WriteIniFile(SettingsFile, "Driver", "BitSettings", Gateway.Driver.Settings.BitSettings)
                    WriteIniFile(SettingsFile, "Driver", "Timeout", Gateway.Driver.Settings.TimeoutMS)
                    WriteIniFile(SettingsFile, "Driver", "Retries", Gateway.Driver.Settings.Retries)

                End If

                Return True
            Else
                ' A failed open returns False without writing anything, and ConnectModLink then
                ' shows PCD.ErrMsg.
                ChannelOpeningOrClosing = False
                Return False
            End If

        Catch ex As Exception
            ' The message is stored where ConnectModLink reads it for the error box.
            PCD.ErrMsg = "setPG5Port Error : " & ex.Message
            Return False
        Finally
            Cursor = Cursors.Default
            ChannelOpeningOrClosing = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the connection settings and the default address offset. Nothing is written, and False
    ''' is returned, when SettingsFile does not exist.
    ''' </summary>
    Friend Function writeCommSettings() As Boolean
        Try

            If File.Exists(SettingsFile) Then

                WriteIniFile(SettingsFile, "Connection", "Type", Settings.Connection.Type)
                WriteIniFile(SettingsFile, "Connection", "Protocol", Settings.Connection.Protocol)
                WriteIniFile(SettingsFile, "Connection", "IPPort", Settings.Connection.IPPort)


                WriteIniFile(SettingsFile, "Connection", "Hardware", Settings.Connection.Hardware)
                WriteIniFile(SettingsFile, "Connection", "COMPort", Settings.Connection.COMPort)
                ' The first four characters of Baudrate's text are dropped before writing, and
                ' readCommSettings reads the stored text back with Val.
                WriteIniFile(SettingsFile, "Connection", "Baudrate", Settings.Connection.Baudrate.ToString.Substring(4))
                WriteIniFile(SettingsFile, "Connection", "UARTSettings", Settings.Connection.UARTSettings)
                WriteIniFile(SettingsFile, "Connection", "TimeoutMS", Settings.Connection.TimeoutMS)
                WriteIniFile(SettingsFile, "Connection", "Retries", Settings.Connection.Retries)
                WriteIniFile(SettingsFile, "Connection", "PollIntervalMS", Settings.Connection.PollIntervalMS)
                WriteIniFile(SettingsFile, "Connection", "ShowFBoxDisconnectInfo", Settings.Connection.ShowFBoxDisconnectInfo)

                ' The same key is written by writeDefaults.
                WriteIniFile(SettingsFile, "Defaults", "AddressOffset", Settings.Defaults.AddressOffset)


                Return True
            Else
                newLogEvent(LogTypes.EROR, "writeSettings error: File does not exist: '" & SettingsFile & "'")
                Return False
            End If

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "writeSettings error: '" & ex.Message & "'")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes only the default address offset, under the same file-exists rule as
    ''' writeCommSettings.
    ''' </summary>
    Friend Function writeDefaults() As Boolean
        Try
            If File.Exists(SettingsFile) Then
                WriteIniFile(SettingsFile, "Defaults", "AddressOffset", Settings.Defaults.AddressOffset)

                Return True
            Else
                newLogEvent(LogTypes.EROR, "writeDefaults error: File does not exist: '" & SettingsFile & "'")
                Return False
            End If

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "writeDefaults error: '" & ex.Message & "'")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores each value-view column setting under ValueViewColumns, one key per display format.
    ''' </summary>
    Friend Function writeValueViewSettings() As Boolean
        Try
            If File.Exists(SettingsFile) Then

                WriteIniFile(SettingsFile, "ValueViewColumns", "Index", Settings.ValView.Index)
                WriteIniFile(SettingsFile, "ValueViewColumns", "MediaAddress", Settings.ValView.MediaAddress)
                WriteIniFile(SettingsFile, "ValueViewColumns", "RawValue", Settings.ValView.RawValue)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Int16S", Settings.ValView.Int16S)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Int16US", Settings.ValView.Int16US)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Hexa", Settings.ValView.Hexa)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Binary", Settings.ValView.Binary)
                WriteIniFile(SettingsFile, "ValueViewColumns", "ASCII", Settings.ValView.ASCII)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Val2Byte", Settings.ValView.Val2Byte)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Int32S_BE", Settings.ValView.Int32S_BE)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Int32US_BE", Settings.ValView.Int32US_BE)
                WriteIniFile(SettingsFile, "ValueViewColumns", "IEEE_BE", Settings.ValView.IEEE_BE)
                WriteIniFile(SettingsFile, "ValueViewColumns", "FFP_BE", Settings.ValView.FFP_BE)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Int32S_LE", Settings.ValView.Int32S_LE)
                WriteIniFile(SettingsFile, "ValueViewColumns", "Int32US_LE", Settings.ValView.Int32US_LE)
                WriteIniFile(SettingsFile, "ValueViewColumns", "IEEE_LE", Settings.ValView.IEEE_LE)
                WriteIniFile(SettingsFile, "ValueViewColumns", "FFP_LE", Settings.ValView.FFP_LE)

                Return True
            Else
                newLogEvent(LogTypes.EROR, "writeValueViewSettings error: File does not exist: '" & SettingsFile & "'")
                Return False
            End If

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "writeValueViewSettings error: '" & ex.Message & "'")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the connection settings. When a key is missing, the default passed to ReadIniFile is
    ''' used, and Val turns non-numeric text into 0. The default address offset is not loaded here;
    ''' readDefaults does that.
    ''' </summary>
    Friend Function readCommSettings() As Boolean
        Try
            If File.Exists(SettingsFile) Then

                Settings.Connection.Type = Val(ReadIniFile(SettingsFile, "Connection", "Type", "0"))
                Settings.Connection.Protocol = Val(ReadIniFile(SettingsFile, "Connection", "Protocol", "0"))
                Settings.Connection.IPPort = Val(ReadIniFile(SettingsFile, "Connection", "IPPort", "502"))

                Settings.Connection.Hardware = Val(ReadIniFile(SettingsFile, "Connection", "Hardware", "0"))
                Settings.Connection.COMPort = ReadIniFile(SettingsFile, "Connection", "COMPort", "")
                Settings.Connection.Baudrate = Val(ReadIniFile(SettingsFile, "Connection", "Baudrate", "9600"))
                Settings.Connection.UARTSettings = Val(ReadIniFile(SettingsFile, "Connection", "UARTSettings", "2"))
                Settings.Connection.TimeoutMS = Val(ReadIniFile(SettingsFile, "Connection", "TimeoutMS", "250"))
                Settings.Connection.Retries = Val(ReadIniFile(SettingsFile, "Connection", "Retries", "2"))
                Dim pollInterval As Integer = Val(ReadIniFile(SettingsFile, "Connection", "PollIntervalMS", "1000"))
                ' A poll interval outside MIN_POLLING_INTERVAL_MS to MAX_POLLING_INTERVAL_MS is
                ' replaced by DEFAULT_POLLING_INTERVAL_MS, not by the nearest bound.
                If pollInterval >= MIN_POLLING_INTERVAL_MS And pollInterval <= MAX_POLLING_INTERVAL_MS Then
                    Settings.Connection.PollIntervalMS = pollInterval
                Else
                    Settings.Connection.PollIntervalMS = DEFAULT_POLLING_INTERVAL_MS
                End If
                Settings.Connection.ShowFBoxDisconnectInfo = Val(ReadIniFile(SettingsFile, "Connection", "ShowFBoxDisconnectInfo", "1"))

                ' The last connector is loaded together with the connection settings.
                LastConnector = ReadLastConector()

                Return True
            Else
                newLogEvent(LogTypes.EROR, "readCommSettings error: File does not exist: '" & SettingsFile & "'")
                Return False
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "readCommSettings error: '" & ex.Message & "'")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the last used connector from the INI file. A stored Type starting with "IP" or
    ''' "Serial" picks that channel type, and anything else, including an empty value, gives
    ''' Unknown.
    ''' </summary>
    Private Function ReadLastConector() As ModLink_Connector

        Try
            Dim chanType As ModLink_ChannelTypes = ModLink_ChannelTypes.Unknown
            Dim sLast As String = ReadIniFile(SettingsFile, "Connector", "Type", "")
            If sLast.Length > 0 Then
                If sLast.StartsWith("IP") Then
                    chanType = ModLink_ChannelTypes.IP
                ElseIf sLast.StartsWith("Serial") = True Then
                    chanType = ModLink_ChannelTypes.Serial
                End If

            End If

            Dim rLastConnector As New ModLink_Connector(chanType)
            If rLastConnector.ChannelType <> ModLink_ChannelTypes.Unknown Then
                ' Number and DB are read only for a known channel type. A missing DB gives Val("")
                ' = 0.
                rLastConnector.Number = Val(ReadIniFile(SettingsFile, "Connector", "ChannelNum", "0"))
                rLastConnector.DBAddress = Val(ReadIniFile(SettingsFile, "Connector", "DB", ""))
            End If
            Return rLastConnector
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ReadLastConector error: '" & ex.Message & "'")
            ' On any error an Unknown connector is returned, so callers always get an object.
            Return New ModLink_Connector(ModLink_ChannelTypes.Unknown)
        End Try

    End Function

    ''' <summary>
    ''' Loads the default address offset and returns False when SettingsFile does not exist.
    ''' </summary>
    Friend Function readDefaults() As Boolean


        Try
            If File.Exists(SettingsFile) Then

                Settings.Defaults.AddressOffset = Val(ReadIniFile(SettingsFile, "Defaults", "AddressOffset", "0"))


                Return True
            Else
                newLogEvent(LogTypes.EROR, "readDefaults error: File does not exist: '" & SettingsFile & "'")
                Return False
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "readDefaults error: '" & ex.Message & "'")
            Return False
        End Try
    End Function

End Class
