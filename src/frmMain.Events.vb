' Connects the main form to events from the direct Modbus link, the PG5 gateway and two child
' forms, and handles request-grid edits, the value-grid context menu and closing. Events from the
' connection objects can arrive on other threads, so each On... handler checks InvokeRequired and
' calls Invoke, which waits, to run a matching worker on the form's thread. Each worker catches
' and logs its own exceptions through newLogEvent. A response travels from a ClassModbusRequest
' through updateRequestStatus, Complete32Bit, UpdateValues for each value, then the dgvValues
' highlight reset and scroll restore. The right-click menu on dgvValues relies on _SelectedColumn
' and _SelectedValueColumn, which dgvValues_CellMouseDown sets before the menu item is clicked.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Private Fields"

    ' Requests specified in configuration: list of ClassModbusRequest
    ' Each request will produce 1 row in the datagrid 'Requests'

#End Region

#Region "Direct Modbus and Gateway Events"
    ' This event is triggered when the Direct Modbus connection has changed state:
    ' It is raised from a different thread, so requires invoke
    Private Sub OnNewDirectConnectionState(newState As ConnectionState, sErrMsg As String) _
    Handles DirectComm.NewConnectionState
        ' Invoke waits, so the connection thread that raised the event is held until
        ' NewDirectConnectionState has finished on the form's thread. Errors in the hand-off
        ' itself, such as Invoke on a disposed form, are logged here, because the worker catches
        ' its own.
        Try
            If Me.InvokeRequired Then
                Dim d As New _NewDirectConnectionState(AddressOf NewDirectConnectionState)
                Me.Invoke(d, New Object() {newState, sErrMsg})
            Else
                NewDirectConnectionState(newState, sErrMsg)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewDirectConnectionState error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub OnNewDirectLogMessage(logType As LogTypes, sMsg As String, bShowStatus As Boolean) _
    Handles DirectComm.NewLogMessage
        ' Follows the same hand-off as OnNewDirectConnectionState. The object array must list the
        ' arguments in the order NewDirectLogMessage declares them.
        Try
            ' Change to this thread, if from other thread
            If Me.InvokeRequired Then
                Dim d As New _NewDirectLogMessage(AddressOf NewDirectLogMessage)
                Me.Invoke(d, New Object() {logType, sMsg, bShowStatus})
            Else
                NewDirectLogMessage(logType, sMsg, bShowStatus)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewDirectLogMessage error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub NewDirectValues(req As ClassModbusRequest)
        Try
            ' ErrorCode 0 is the only success case; any other value skips the value update and
            ' only changes the request's status text.
            If req.ErrorCode = 0 Then
                ' Success: update values
                updateRequestStatus(req, "OK")
                ' Complete Requests with FloatingPoint Values
                req.Complete32Bit()
                ' -1 means there is no visible row to return to. The first displayed row is
                ' captured before any value is written, so the view can be put back after
                ' UpdateValues changes the grid.
                Dim iTopRow As Integer = -1
                If dgvValues.RowCount > 0 And Not IsNothing(dgvValues.FirstDisplayedCell) Then iTopRow = dgvValues.FirstDisplayedCell.RowIndex
                For Each val As ModbusValue In req.Values.Values
                    UpdateValues(val)
                Next
                ' Runs once after all values of the request are written, not once per value.
                dgvValues_HighlightValues(False)
                ' Restore scroll position
                If iTopRow >= 0 And iTopRow < dgvValues.Rows.Count Then
                    ' The check against Rows.Count keeps this assignment in range if the update
                    ' left the grid with fewer rows than before.
                    dgvValues.FirstDisplayedScrollingRowIndex = iTopRow
                End If

            Else
                ' Error occured
                If req.ErrorCode = Driver_ErrorCodes.Timeout Then
                    ' On error:
                    updateRequestStatus(req, "Timeout")
                ElseIf req.ErrorCode = Driver_ErrorCodes.Message_Slave Then
                    updateRequestStatus(req, "Exception Response")
                Else
                    ' Codes other than Timeout and Message_Slave are shown as a number, so a code
                    ' of 5 gives the status "Error: 5".
                    updateRequestStatus(req, "Error: " & req.ErrorCode)
                End If
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "NewDirectValues error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub NewDirectCommEvent(commType As CommTypes, sMessage As String, iProg As Integer)
        Try
            ' Each comm event updates the progress bar, the status strip and the log. The status
            ' strip shows only the message, while the log line puts the comm type in front of it.
            updateCommProgressbar(iProg)

            tssCommStatus.Text = sMessage
            ' Log all comm activity:
            newLogEvent(LogTypes.COMM, commType.ToString & " - " & sMessage, "")
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "NewDirectCommState error: " & ex.Message, "")
        End Try
    End Sub

    ' New Connection Status Event from Direct Modbus
    Private Sub NewDirectConnectionState(newState As ConnectionState, sErrMsg As String)
        Try
            ' The state and any error text go to the log. UpdateModLinkInfo then refreshes the
            ' form's link display.
            newLogEvent(LogTypes.COMM, "New connection state: " & newState.ToString & " " & sErrMsg, "")
            UpdateModLinkInfo()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "NewDirectConnectionState error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub NewDirectLogMessage(logType As LogTypes, sMsg As String, bShowStatus As Boolean)
        Try
            ' Messages are prefixed with "Direct modbus: " so their log entries can be told apart
            ' from the gateway's "PG5 Gateway: " ones.
            newLogEvent(logType, "Direct modbus: " & sMsg, "")
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "NewDirectLogMessage error: " & ex.Message, "")
        End Try
    End Sub

    ' New Value Event in Gateway mode
    ' Runs in the same thread as the modbus connection (CommTimer Thread?)
    Private Sub OnNewGatewayResponseReceived(req As ClassModbusRequest) _
    Handles pg5Gate.ResponseReceived
        Try
            ' Gateway responses are moved to the form's thread before NewGatewayValues touches the
            ' grids.
            If Me.InvokeRequired Then
                Dim d As New _NewGatewayValues(AddressOf NewGatewayValues)
                Me.Invoke(d, New Object() {req})
            Else
                NewGatewayValues(req)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewGatewayResponseReceived error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub OnNewGatewayCommEvent(commType As CommTypes, sMessage As String, iProg As Integer) _
       Handles pg5Gate.NewCommEvent
        Try
            ' Change to this thread, if from other thread
            If Me.InvokeRequired Then
                ' Same hand-off as the other handlers. The three arguments are passed in the order
                ' NewGatewayCommEvent declares them.
                Dim d As New _NewGatewayCommEvent(AddressOf NewGatewayCommEvent)
                Me.Invoke(d, New Object() {commType, sMessage, iProg})
            Else
                NewGatewayCommEvent(commType, sMessage, iProg)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewGatewayLogMessage error: " & ex.Message, "")
        End Try

    End Sub

    Private Sub OnNewGatewayLogMessage(logType As LogTypes, sMsg As String, bShowStatus As Boolean) _
    Handles pg5Gate.NewLogMessage
        Try
            ' Change to this thread, if from other thread
            If Me.InvokeRequired Then
                Dim d As New _NewGatewayLogMessage(AddressOf NewGatewayLogMessage)
                Me.Invoke(d, New Object() {logType, sMsg, bShowStatus})
            Else
                NewGatewayLogMessage(logType, sMsg, bShowStatus)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewGatewayLogMessage error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub OnNewGatewayModLinkPortSettigns() Handles pg5Gate.ModLinkPortSettingsChanged
        Try
            ' Change to this thread, if from other thread
            If Me.InvokeRequired Then
                Dim d As New _NewGatewayModLinkPortSettings(AddressOf NewGatewayModLinkPortSettings)
                ' The array is empty because NewGatewayModLinkPortSettings has no parameters.
                Me.Invoke(d, New Object() {})
            Else
                NewGatewayModLinkPortSettings()
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewGatewayModLinkPortSettigns error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub NewGatewayValues(req As ClassModbusRequest)
        Try
            ' Same success path as NewDirectValues, but with no separate Timeout branch, so a
            ' timeout code falls through to "Error: " followed by the number.
            If req.ErrorCode = 0 Then
                ' Success: update values
                updateRequestStatus(req, "OK")
                ' Complete Requests with FloatingPoint Values
                req.Complete32Bit()
                Dim iTopRow As Integer = -1
                If dgvValues.RowCount > 0 And Not IsNothing(dgvValues.FirstDisplayedCell) Then iTopRow = dgvValues.FirstDisplayedCell.RowIndex
                For Each val As ModbusValue In req.Values.Values
                    UpdateValues(val)
                Next
                dgvValues_HighlightValues(False)
                ' Restore scroll position
                If iTopRow >= 0 And iTopRow < dgvValues.Rows.Count Then
                    dgvValues.FirstDisplayedScrollingRowIndex = iTopRow
                End If
            Else
                ' Error occured
                If req.ErrorCode = Driver_ErrorCodes.Message_Slave Then
                    updateRequestStatus(req, "Exception Response")
                Else
                    updateRequestStatus(req, "Error: " & req.ErrorCode)
                End If
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "NewGatewayValues error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub NewGatewayCommEvent(commType As CommTypes, sMessage As String, iProg As Integer)
        Try
            updateCommProgressbar(iProg)
            ' Unlike the direct link, the status strip shows the comm type in front of the
            ' message.
            tssCommStatus.Text = commType.ToString & " " & sMessage
            ' Log all comm activity:
            newLogEvent(LogTypes.COMM, commType.ToString & " - " & sMessage, "")
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "NewDirectGatewayEvent error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub NewGatewayLogMessage(logType As LogTypes, sMsg As String, bShowStatus As Boolean)
        Try
            ' Uses a fixed prefix so gateway messages are recognisable in the shared log.
            newLogEvent(logType, "PG5 Gateway: " & sMsg, "")
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "NewDirectLogMessage error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub NewGatewayModLinkPortSettings()
        Try
            ' Inform frmModLinkSettings
            If Not IsNothing(fModLinkPars) Then
                fModLinkPars.UpdateModifParameters()
                ' Update Form elements
                If Gateway.Connector.ChannelType = ModLink_ChannelTypes.IP Then
                    txbLinkMode.Text = "Modbus IP"
                    txbLinkParameters.Text = "Channel " & fModLinkPars.ModifiedSettings.Channel
                Else
                    txbLinkMode.Text = Gateway.Driver.Settings.Type.ToString
                    ' Substring(1) drops the first character of the BitSettings name before it is
                    ' shown in brackets after the baud rate.
                    txbLinkParameters.Text = fModLinkPars.ModifiedSettings.Baud & " (" & fModLinkPars.ModifiedSettings.BitSettings.ToString.Substring(1) & ")"
                End If
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "NewGatewayModLinkPortSettings error: " & ex.Message, "")
        End Try
    End Sub


    Private Sub OnNewTriggerSingleShot(iReqID As Integer) Handles fEditWind.TriggerSingleShot
        Try
            ' Call newTriggerSingleShot() from this thread, if not called as event
            If Me.InvokeRequired Then
                Dim d As New _TriggerSingleShot(AddressOf newTriggerSingleShot)
                Me.Invoke(d, New Object() {iReqID})
            Else
                newTriggerSingleShot(iReqID)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewTriggerSingleShot error: " & ex.Message, "")
        End Try
    End Sub

    ' Make sure that newTriggerSingleShot() runs in same Thread as the Modbus comm thread
    ' Handle trigger req_x
    Private Sub newTriggerSingleShot(iReqID As Integer)
        Try
            newLogEvent(LogTypes.INFO, "newTriggerSingleShot received for ReqID " & iReqID, "")
            ' Change SingleShot property for entry in Requests
            For Each row As DataGridViewRow In dgvRequests.Rows
                If Val(row.Cells("ID").Value) = iReqID Then
                    ' Connection state is checked for each matching row. When the link is down,
                    ' SingleShot stays as it was and the row's status reads "Not connected".
                    If ConnectionActive() Then
                        row.Cells("SingleShot").Value = True
                    Else
                        newLogEvent(LogTypes.INFO, "Connection not active, ignore Trigger for ReqID " & iReqID, "")
                        row.Cells("Status").Value = "Not connected"
                    End If
                End If
            Next
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "newTriggerSingleShot error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub OnNewModLinkSettings() Handles fModLinkPars.TriggerSettingsChange
        Try
            ' Call newModLinkSettings() from this thread, if not called as event
            If Me.InvokeRequired Then
                ' The settings-change event is moved to the form's thread before the pending flag
                ' is set.
                Dim d As New _TriggerSettingsChange(AddressOf newModLinkSettings)
                Me.Invoke(d, New Object() {New Object})
            Else
                newModLinkSettings()
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "OnNewModLinkSettings error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub newModLinkSettings()
        Try
            newLogEvent(LogTypes.INFO, "newModLinkSettings triggered", "")
            ' Only raises the pending flag; no new settings are applied by this method.
            _NewModLinkSettingsPending = True
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "newModLinkSettings error: " & ex.Message, "")
        End Try

    End Sub

#End Region

#Region "ValueGrid"
    Private Sub dgvValues_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) _
    Handles dgvValues.CellValueChanged
    End Sub

#End Region

    Private Sub frmMain_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' Make sure Gate is closed, not active
            If Settings.Connection.Type = ConnTypes.PCDGateway Then
                If PCD.Connected Then
                    newLogEvent(LogTypes.WARN, "Application is closing while Gateway is active; Call ClosePG5", "")
                    ' The timer is stopped before ClosePG5 so that no timer tick uses pg5Gate
                    ' while it closes and is set to Nothing.
                    CommTimer.Stop()
                    pg5Gate.ClosePG5()
                    pg5Gate = Nothing
                End If
            End If
            ' The save question appears on every close, whether or not anything changed. Any
            ' exception here is logged and closing goes on.
            If (MessageBox.Show("Do you want to save the the configuration?", DisplayName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes) Then
                SaveSettings()
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "frmMain_Closing error: " & ex.Message, "")
        End Try
    End Sub


#Region "DataGridView Requests"

    ' Make sure that after editing checkbox in dgvRequests, event is triggered
    Private Sub dgvRequests_CurrentCellDirtyStateChanged(sender As Object, e As System.EventArgs) _
    Handles dgvRequests.CurrentCellDirtyStateChanged
        Try
            ' For the Active, Function and MediaOffset columns, the edit is committed as soon as
            ' the cell turns dirty, so value-changed and validating handling follows at once
            ' instead of waiting until the cell is left. Exceptions here are ignored.
            If dgvRequests.IsCurrentCellDirty Then
                If String.Compare(dgvRequests.CurrentCell.OwningColumn.Name, "Active") = 0 Then
                    dgvRequests.CommitEdit(DataGridViewDataErrorContexts.Commit)
                ElseIf String.Compare(dgvRequests.CurrentCell.OwningColumn.Name, "Function") = 0 Then
                    dgvRequests.CommitEdit(DataGridViewDataErrorContexts.Commit)
                ElseIf String.Compare(dgvRequests.CurrentCell.OwningColumn.Name, "MediaOffset") = 0 Then
                    dgvRequests.CommitEdit(DataGridViewDataErrorContexts.Commit)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub dgvRequests_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) _
    Handles dgvRequests.CellValidating
        Dim iReqID As Integer
        Dim iMediaOffset As Integer
        Dim iMediaAddress As Integer
        Dim iDeviceID As Integer
        Dim iMediaCount As Integer
        Dim iFunction As Integer
        Dim iMaxCount As Integer

        Try
            ' Any old row error text is cleared first. The new-row placeholder is skipped because
            ' its cells have no request behind them yet.
            dgvRequests.Rows(e.RowIndex).ErrorText = ""
            ' Get ID_X
            If dgvRequests.Rows(e.RowIndex).IsNewRow Then Return
            iReqID = Val(dgvRequests.Rows(e.RowIndex).Cells("ID").Value)

            ' Offset and address add up to a single register number, so an edit to either column
            ' rechecks the sum. EditedFormattedValue gives the text still being typed, not the
            ' last committed value.
            If String.Compare(dgvRequests.Columns(e.ColumnIndex).Name, "MediaOffset") = 0 _
            Or String.Compare(dgvRequests.Columns(e.ColumnIndex).Name, "MediaAddress") = 0 Then
                iMediaOffset = Val(dgvRequests.Rows(e.RowIndex).Cells("MediaOffset").EditedFormattedValue.ToString)
                iMediaAddress = Val(dgvRequests.Rows(e.RowIndex).Cells("MediaAddress").EditedFormattedValue.ToString)

                ' Check overflow
                If (iMediaAddress + iMediaOffset) < 0 _
                Or (iMediaAddress + iMediaOffset) > 65535 Then
                    ' The address cell is marked pink when the sum leaves the range 0 to 65535.
                    ' For example, address 65530 plus offset 10 gives 65540, so the cell turns
                    ' pink. The edit itself is not rejected.
                    dgvRequests.Rows(e.RowIndex).Cells("MediaAddress").Style.BackColor = Color.LightPink
                    dgvRequests.Rows(e.RowIndex).Cells("MediaAddress").Style.SelectionBackColor = Color.LightPink
                Else
                    dgvRequests.Rows(e.RowIndex).Cells("MediaAddress").Style.BackColor = Color.Empty
                    dgvRequests.Rows(e.RowIndex).Cells("MediaAddress").Style.SelectionBackColor = Color.Empty
                End If

            ElseIf String.Compare(dgvRequests.Columns(e.ColumnIndex).Name, "DeviceID") = 0 Then
                ' Device IDs are kept within 0 to 255. Out-of-range input shows a warning and is
                ' replaced with the nearest limit, so 300 becomes 255.
                iDeviceID = Val(dgvRequests.Rows(e.RowIndex).Cells("DeviceID").EditedFormattedValue.ToString)
                If iDeviceID < 0 Then
                    MessageBox.Show("Minimum Device ID is 0!", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    setClampedCellValue(e.RowIndex, "DeviceID", 0)
                ElseIf iDeviceID > 255 Then
                    MessageBox.Show("Maximum Device ID is 255!", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    setClampedCellValue(e.RowIndex, "DeviceID", 255)
                End If

            ElseIf String.Compare(dgvRequests.Columns(e.ColumnIndex).Name, "MediaCount") = 0 _
            Or String.Compare(dgvRequests.Columns(e.ColumnIndex).Name, "Function") = 0 Then
                iMediaCount = Val(dgvRequests.Rows(e.RowIndex).Cells("MediaCount").EditedFormattedValue.ToString)
                iFunction = Val(dgvRequests.Rows(e.RowIndex).Cells("Function").Value)
                ' The count limit depends on the function code. Codes 1, 2 and 15 allow 2040,
                ' codes 5 and 6 allow 1, and codes 3, 4 and 16 or any other code allow 127. For
                ' example, function 3 with count 200 gives a warning and a stored count of 127.
                Select Case iFunction
                    Case 1, 2, 15
                        iMaxCount = 2040
                    Case 3, 4, 16
                        iMaxCount = 127
                    Case 5, 6
                        iMaxCount = 1
                    Case Else
                        iMaxCount = 127
                End Select
                ' Val turns empty or non-numeric text into 0, so such input is treated as too
                ' small and set to 1.
                If iMediaCount <= 0 Then
                    MessageBox.Show("Minimum count is 1!", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    setClampedCellValue(e.RowIndex, "MediaCount", 1)
                ElseIf iMediaCount > iMaxCount Then
                    MessageBox.Show("Maximum count is " & iMaxCount & "!", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    setClampedCellValue(e.RowIndex, "MediaCount", iMaxCount)
                End If
                ' Also update Requests, check for Val(ModifiedCellValue)
                For Each req As ClassModbusRequest In Requests
                    If req.ID = iReqID Then
                        req.MediaRange = Val(dgvRequests.Rows(e.RowIndex).Cells("MediaCount").Value)
                    End If
                Next
            End If

        Catch ex As Exception
            newLogEvent(LogTypes.SYST, "dgvRequests_CellValidating error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets a request cell to its clamped value, now and again once the grid has committed the
    ''' edited text, which would otherwise replace it after the validation.
    ''' </summary>
    Private Sub setClampedCellValue(iRow As Integer, sColumn As String, iValue As Integer)
        dgvRequests.Rows(iRow).Cells(sColumn).Value = iValue
        ' BeginInvoke only queues the lambda, so it runs after this validation and the grid's
        ' commit have returned. The lambda keeps its own copies of iRow, sColumn and iValue.
        Me.BeginInvoke(New MethodInvoker(Sub() dgvRequests.Rows(iRow).Cells(sColumn).Value = iValue))
    End Sub

#End Region

#Region "DataGridView Values"


    Private Sub InfoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InfoToolStripMenuItem.Click
        Try
            ' Nothing happens without a selected row. dgvValues_CellMouseDown selects the
            ' right-clicked row, so normally there is one.
            If dgvValues.SelectedRows.Count > 0 Then
                Dim iReqID As Integer = Val(dgvValues.SelectedRows(0).Cells("RequestID").Value)
                ' In case of an Array
                Dim iIndex As Integer = Val(dgvValues.SelectedRows(0).Cells("Index").Value)
                Dim iMediaCount As Integer = 0
                Dim iBaseAddress As Integer = getBaseAddress(iReqID, iMediaCount)
                ' Columns 0 to 5 of dgvValues give request information and the rest give value
                ' information. This matches the menu text set in dgvValues_CellMouseDown.
                If _SelectedColumn < 6 Then
                    showValRequestInfo(iBaseAddress, iMediaCount)
                Else
                    showValueInfo(iBaseAddress, iMediaCount)
                End If
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.SYST, "InfoToolStripMenuItem_Click error: " & ex.Message, "")
        End Try
    End Sub

    ' Get BaseAddress iV and fill iMediaCount
    Private Function getBaseAddress(iReqID As Integer, ByRef iMediaCount As Integer) As Integer
        ' Gets the request's base address as the return value and its range through ByRef
        ' iMediaCount.
        Dim iBaseAddress As Integer
        Dim req As ClassModbusRequest

        Try
            iBaseAddress = 0
            ' Rows are searched through their bound ClassModbusRequest, and the first ID match
            ' wins. If no row matches, the method returns 0 and leaves iMediaCount as the caller
            ' passed it. A row with no bound item throws on req.ID, which is logged and also
            ' returns 0.
            For Each row As DataGridViewRow In dgvRequests.Rows
                req = DirectCast(row.DataBoundItem, ClassModbusRequest)
                If req.ID = iReqID Then
                    iBaseAddress = req.MediaAddress
                    iMediaCount = req.MediaRange
                    Exit For
                End If
            Next
            Return iBaseAddress
        Catch ex As Exception
            newLogEvent(LogTypes.SYST, "getBaseAddress error: " & ex.Message, "")
            Return 0
        End Try
    End Function

    Private Sub dgvValues_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) _
    Handles dgvValues.CellMouseDown
        Dim dRec As DataGridViewRow

        ' The clicked column is recorded on every mouse button, so InfoToolStripMenuItem_Click
        ' sees the column of the most recent press.
        _SelectedColumn = e.ColumnIndex
        ' Check if right-click occured onto a row
        If e.Button = MouseButtons.Right _
        AndAlso e.RowIndex >= 0 Then
            ' At least one row is selected when clicked on.
            For Each dRec In dgvValues.Rows
                ' A right-click on a data row makes it the only selected row, so SelectedRows(0)
                ' in the menu handler is the row that was clicked.
                If dRec.Index = e.RowIndex Then
                    dRec.Selected = True
                Else
                    dRec.Selected = False
                End If
            Next
            InfoToolStripMenuItem.Enabled = True
            _SelectedValueColumn = dgvValues.Columns(e.ColumnIndex).Name

            ' Column 6 is the boundary, the same one InfoToolStripMenuItem_Click uses to choose
            ' which info to show.
            If e.ColumnIndex >= 6 Then
                InfoToolStripMenuItem.Text = "Value info..."
            Else
                InfoToolStripMenuItem.Text = "Request info..."
            End If
        ElseIf e.RowIndex < 0 Then
            ' No row selected, menu off
            InfoToolStripMenuItem.Enabled = False
            _SelectedValueColumn = ""
        End If
    End Sub

    Private Sub dgvValues_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) _
Handles dgvValues.CellContentClick
        Try
            Dim row As DataGridViewRow
            If e.RowIndex >= 0 Then
                row = dgvValues.Rows(e.RowIndex)
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "dgvRequests_CellContentClick error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub showValRequestInfo(iBaseAddress As Integer, iMediaCount As Integer)
        Dim sInfoEntries() As String
        Dim sType As String = "Type"
        Dim sAddress As String = 0

        Dim oDeviceAddress
        Try
            ' MediaFull is split on spaces. The first part is shown as the type and the second is
            ' read with Val as the address. With fewer than two parts, the defaults "Type" and 0
            ' are shown.
            sInfoEntries = CStr(dgvValues.SelectedRows(0).Cells("MediaFull").Value).Split(" "c)
            oDeviceAddress = dgvValues.SelectedRows(0).Cells("DeviceAddress").Value
            If sInfoEntries.Length > 1 Then
                sType = sInfoEntries(0)
                sAddress = Val(sInfoEntries(1))
            End If

            ' The index in the array is the address minus the base address, so an address of 105
            ' in a request with base 100 shows index 5.
            MessageBox.Show("Modbus station: " & vbTab & vbTab & oDeviceAddress & vbNewLine _
                            & "Modbus type: " & vbTab & vbTab & sType & vbNewLine _
                            & "Base address: " & vbTab & vbTab & iBaseAddress & vbNewLine _
                            & "Array size:" & vbTab & vbTab & iMediaCount & vbNewLine _
                            & "Index in array:" & vbTab & vbTab & sAddress - iBaseAddress _
                            , DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "showValRequestInfo error: " & ex.Message, "")
        End Try
    End Sub

#End Region

End Class
