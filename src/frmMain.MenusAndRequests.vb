' Handles the main window's menus and buttons, saves the request list to the INI settings file,
' and restores or saves the window position from a separate base settings file. It also links the
' request grid to the Requests list and picks the next Modbus request to run. Grid rows and
' Requests entries are matched by the numeric value in the row's "ID" cell. ReadBaseSettings fills
' Settings.MainWin, which ApplyWindowPosition then uses; WriteWindowPosition only writes to a file
' that already exists. getNextRequestToExecute keeps its place between calls in _LastRequestID, so
' each call moves one step through the active requests.
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Net.Sockets
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes only when SettingsFile already exists; otherwise nothing happens and nothing is
    ''' logged. It writes a header first, then the request count, then one section per request in
    ''' list order. Any exception is logged, and no error reaches the caller.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            If File.Exists(SettingsFile) Then
                'write header
                WriteIniFile(SettingsFile, "NG-ModLink", "AppVersion", DisplayVersion)
                WriteIniFile(SettingsFile, "NG-ModLink", "FileVersion", SettingsFileVersion)

                ' RequestCount records how many "ReqNNN" sections follow, numbered from 0.
                Dim iReqCount As Integer = Requests.Count
                WriteIniFile(SettingsFile, "Requests", "RequestCount", iReqCount)
                Dim inx As Integer = 0

                For Each _Req In Requests
                    ' The section name comes from the position in the list, not from the request
                    ' ID. For example, position 7 gives "Req007". D3 is a minimum width, so
                    ' position 1000 gives "Req1000".
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "ID", _Req.ID)
                    ' Active is stored as 1 or 0 instead of True/False.
                    If _Req.Active Then
                        WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "Active", 1)
                    Else : WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "Active", 0)
                    End If
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "IPAddress", _Req.IPAddress)
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "DeviceAddress", _Req.DeviceID)
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "Function", _Req.ModFunction)
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "MediaAddress", _Req.MediaAddress)
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "MediaOffset", _Req.MediaOffset)
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "MediaCount", _Req.MediaRange)
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "Comment", _Req.Comment)

                    ' EditValues is saved as one semicolon-separated string with a slot for every
                    ' offset in the media range, so the position of each value gives its offset.
                    Dim sValEdits As String = ""
                    ' Offsets with no edited value are written as "0". Example: MediaRange 3 with
                    ' EditValues {1: 5} builds "0;5;0;", and the Trim gives "0;5;0". A MediaRange
                    ' of 0 skips the loop and saves an empty string.
                    For iOffset As Integer = 0 To _Req.MediaRange - 1
                        If _Req.EditValues.ContainsKey(iOffset) Then
                            sValEdits &= _Req.EditValues.Item(iOffset) & ";"
                        Else : sValEdits &= "0;"
                        End If
                    Next
                    sValEdits = sValEdits.Trim(";")
                    WriteIniFile(SettingsFile, "Req" & inx.ToString("D3"), "EditValues", sValEdits)
                    inx = inx + 1
                Next
            End If

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "SaveSettings error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' With the PCDGateway connection type the connection goes through ModLink; any other type
    ''' connects directly. Exceptions here are swallowed without logging.
    ''' </summary>
    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Try
            If Settings.Connection.Type = ConnTypes.PCDGateway Then
                ConnectModLink()
            Else
                ConnectDirect()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
    End Sub
    Private Sub btnSettings_Click(sender As Object, e As EventArgs) Handles btnSettings.Click

        Try
            openSettings()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "btnSettings_Click error: " & ex.Message)
        End Try
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click

        showHelp()
    End Sub

    Private Sub btnChangeModLinkParameters_Click(sender As Object, e As EventArgs) Handles btnChangeModLinkParameters.Click
        Try
            openModLinkSettings()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click

        Try
            SaveSettings()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Save As does the same as Save: it writes to the current SettingsFile.
    ''' </summary>
    Private Sub SaveAsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsToolStripMenuItem.Click
        Try
            SaveSettings()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Try
            Close()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub RefreshToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RefreshToolStripMenuItem.Click
    End Sub

    ''' <summary>
    ''' ShowDialog blocks, so hideValuesIndgvValues runs only after the settings dialog has closed.
    ''' </summary>
    Private Sub SettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SettingsToolStripMenuItem.Click

        Try
            openSettings()
            hideValuesIndgvValues()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "SettingsToolStripMenuItem_Click error: " & ex.Message)
        End Try
    End Sub
    Private Sub HelpToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles HelpToolStripMenuItem1.Click
        Try
            showHelp()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Try
            Dim fAbout As New frmAbout()
            fAbout.ShowDialog()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "AboutToolStripMenuItem_Click error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The dialog opens only once modifSettings has been set, for example by
    ''' copyOrigToToModifSettings. It receives both the driver's live settings and the editable
    ''' copy.
    ''' </summary>
    Private Sub openModLinkSettings()
        Try
            If Not IsNothing(modifSettings) Then
                fModLinkPars = New frmModLinkSettings(Gateway.Driver.Settings, modifSettings)
                fModLinkPars.ShowDialog()
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "openSettings error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a new settings object from the driver's Type and Channel, then copies the four serial
    ''' parameters. The ModLink dialog then edits this object instead of the driver's own Settings
    ''' instance.
    ''' </summary>
    Private Sub copyOrigToToModifSettings()
        Try
            modifSettings = New ModLink_DriverSettings(
                Gateway.Driver.Settings.Type,
                Gateway.Driver.Settings.Channel)
            With Gateway.Driver.Settings
                modifSettings.Baud = .Baud
                modifSettings.Retries = .Retries
                modifSettings.BitSettings = .BitSettings
                modifSettings.TimeoutMS = .TimeoutMS
            End With

        Catch ex As Exception
        End Try
    End Sub
    Private Sub openSettings()
        Try
            Dim fSettings As New frmSettings(Settings)
            fSettings.ShowDialog()

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "openSettings error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The help file is looked for next to the running assembly, not in the current directory. A
    ''' missing file is logged as a warning instead of raising an error.
    ''' </summary>
    Private Sub showHelp()
        Try
            Dim sDir As String = Environment.CurrentDirectory
            Dim sHelpFile As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "NGModLink.chm")
            If File.Exists(sHelpFile) Then
                Help.ShowHelp(Me, sHelpFile)
            Else
                newLogEvent(LogTypes.WARN, "Could not show application help, file '" & sHelpFile & "' does not exist")
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "showHelp error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Takes a step code, not a percentage. 0 resets the bar, 1 moves it forward one step, 100
    ''' fills it, and -1 or any other value leaves it unchanged.
    ''' </summary>
    Private Sub updateCommProgressbar(iProgress As Integer)
        Try
            Select Case iProgress
                Case 0
                    tssPrgCommunication.Value = 0
                Case 1
                    ' Code 1 wraps around at the maximum. With Maximum 10 and Value 10, the next
                    ' step sets it back to 0, so the bar keeps moving while traffic continues.
                    If tssPrgCommunication.Value < tssPrgCommunication.Maximum Then
                        tssPrgCommunication.Value += 1
                    Else
                        tssPrgCommunication.Value = 0
                    End If
                Case 100
                    tssPrgCommunication.Value = tssPrgCommunication.Maximum
                Case -1
                    'do not update
            End Select
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "updateCommProgressbar error: " & ex.Message)
        End Try
    End Sub
#Region "baseSettings"
    ''' <summary>
    ''' Returns False only when an exception occurs. A missing file is not an error: it is created
    ''' from the current values and the function returns True.
    ''' </summary>
    Private Function ReadBaseSettings() As Boolean
        Try
            If File.Exists(BaseSettingsFile) Then
                Dim sTemp As String = ReadIniFile(BaseSettingsFile, "NG-ModLink", "WindowLocation", "100,100")
                ' Values of 3 characters or fewer, such as "0,0", are ignored, and the existing
                ' LocationX/Y stay as they are. Val reads only the leading number, so text that is
                ' not a number becomes 0.
                If sTemp.Length > 3 Then
                    Dim iTemp() As String = sTemp.Split(",")
                    If iTemp.Length = 2 Then
                        Settings.MainWin.LocationX = Val(iTemp(0))
                        Settings.MainWin.LocationY = Val(iTemp(1))
                    End If
                End If
                ' Size has an empty default, so a missing WindowSize key falls through to the
                ' current form size below.
                sTemp = ReadIniFile(BaseSettingsFile, "NG-ModLink", "WindowSize", "")
                If sTemp.Length > 3 Then
                    Dim iTemp() As String = sTemp.Split(",")
                    If iTemp.Length = 2 Then
                        Settings.MainWin.SizeX = Val(iTemp(0))
                        Settings.MainWin.SizeY = Val(iTemp(1))
                    End If
                Else
                    'Sizes are not cheked since depending on logger settings and ModLink driver variants, fixed sizes could be to small
                    Me.Settings.MainWin.SizeX = Me.Size.Width
                    Me.Settings.MainWin.SizeY = Me.Size.Height
                End If
                Return True
            Else
                newLogEvent(LogTypes.INFO, "No BaseSettings file present, init to default")
                Me.Settings.MainWin.SizeX = Me.Size.Width
                Me.Settings.MainWin.SizeY = Me.Size.Height
                ' Overwrites the file (append is False) with the current Settings values, which
                ' ApplyWindowPosition reads right after.
                Dim objWriter As New System.IO.StreamWriter(BaseSettingsFile, False, System.Text.Encoding.Default)
                objWriter.WriteLine(";;NG-ModLink basic settings file")
                objWriter.WriteLine("[NG-ModLink]")
                objWriter.WriteLine("WindowLocation=" & Me.Settings.MainWin.LocationX & "," & Me.Settings.MainWin.LocationY & "")
                objWriter.WriteLine("WindowSize=" & Me.Settings.MainWin.SizeX & "," & Me.Settings.MainWin.SizeY)
                objWriter.WriteLine("")
                objWriter.Close()
                Return True
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ReadBaseSettings error: " & ex.Message)
            Return False
        End Try
    End Function
    Private Function ApplyWindowPosition() As Boolean
        Try
            ' A position counts as saved only when both coordinates are positive, so 0 on either
            ' axis centers the window.
            Dim bPositionSaved As Boolean = Settings.MainWin.LocationX > 0 And Settings.MainWin.LocationY > 0
            ' The window's right and bottom edges must lie strictly inside the primary screen's
            ' working area. Example: X 100 + width 800 = 900 < Right 1920 fits. A window saved on
            ' another monitor will usually fail this test and be centered.
            Dim bPositionFits As Boolean = (Settings.MainWin.LocationX + Settings.MainWin.SizeX) < Screen.PrimaryScreen.WorkingArea.Right And (Settings.MainWin.LocationY + Settings.MainWin.SizeY) < Screen.PrimaryScreen.WorkingArea.Bottom
            If bPositionSaved And bPositionFits Then
                Me.Location = New System.Drawing.Point(Settings.MainWin.LocationX, Settings.MainWin.LocationY)
                Me.Size = New System.Drawing.Size(Settings.MainWin.SizeX, Settings.MainWin.SizeY)
            Else
                Me.CenterToScreen()
            End If
            Return True
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "SetWindowPosition error: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Does nothing if the base settings file is missing, so it depends on ReadBaseSettings having
    ''' created the file earlier.
    ''' </summary>
    Private Sub WriteWindowPosition()
        Try
            If File.Exists(BaseSettingsFile) Then
                WriteIniFile(BaseSettingsFile, "NG-ModLink", "WindowLocation", (Me.Location.X & "," & Me.Location.Y))
                WriteIniFile(BaseSettingsFile, "NG-ModLink", "WindowSize", (Me.Size.Width & "," & Me.Size.Height))
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "WriteWindowPosition error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A marker file in the application base directory turns on direct Modbus. If the file is
    ''' absent, AllowDirect is not reset to False.
    ''' </summary>
    Private Function CheckForDirectModbus() As Boolean
        Try
            Dim bDirect As Boolean = File.Exists(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "UseDirectModbus_X"))
            If bDirect Then
                Me.Settings.Connection.AllowDirect = True
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "ReadBaseSettings error: " & ex.Message)
            Return False
        End Try
    End Function
#End Region
#Region "requestValues"
    ''' <summary>
    ''' Sets the Status cell on every row whose ID matches, not just the first. Val turns a
    ''' non-numeric ID cell into 0.
    ''' </summary>
    Private Sub updateRequestStatus(ByRef req As ClassModbusRequest, ByVal sStatus As String)
        Try
            For Each rowRequest As DataGridViewRow In dgvRequests.Rows
                Dim iReqID As Integer = Val(rowRequest.Cells("ID").Value)
                If iReqID = req.ID Then
                    rowRequest.Cells("Status").Value = sStatus
                End If
            Next
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "dgvRequests_SelectionChanged error: " & ex.Message)
        End Try
    End Sub
    Private Sub dgvRequests_SelectionChanged(sender As Object, e As EventArgs) Handles dgvRequests.SelectionChanged
        Try
            dgvValues_HighlightValues(True)
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "dgvRequests_SelectionChanged error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Clicks on the header row (RowIndex -1) are ignored. Edit opens the value editor only for
    ''' write functions. Execute queues the request as a single shot, which getNextRequestToExecute
    ''' runs before the normal cycle.
    ''' </summary>
    Private Sub dgvRequests_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvRequests.CellContentClick
        Try
            If e.RowIndex >= 0 Then
                Dim rowRequest As DataGridViewRow = dgvRequests.Rows.Item(e.RowIndex)
                Dim iReqID As Integer = Val(rowRequest.Cells("ID").Value)
                Select Case dgvRequests.Columns(e.ColumnIndex).Name
                    Case "Edit"
                        Dim iFnc As ModbusFunctions = CType(rowRequest.Cells("Function").Value, ModbusFunctions)
                        If isWriteFunction(iFnc) Then
                            editWriteRequestData(iReqID)
                        End If
                    Case "Execute"
                        newTriggerSingleShot(iReqID)
                End Select
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "dgvRequests_CellContentClick error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The combined read/write holding-register function also counts as a write, so its values can
    ''' be edited.
    ''' </summary>
    Private Function isWriteFunction(ByRef Fnc As ModbusFunctions) As Boolean
        Try
            If (Fnc = ModbusFunctions.WrSingleCoil Or
                Fnc = ModbusFunctions.WrMultiCoil Or
                Fnc = ModbusFunctions.WrSingleHR Or
                Fnc = ModbusFunctions.WrMultiHR Or
                Fnc = ModbusFunctions.RdWrMultiHR) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "isWriteFunction error: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a modal editor for the first request with a matching ID, kept in the fEditWind field.
    ''' If no request matches, nothing happens.
    ''' </summary>
    Private Sub editWriteRequestData(ByVal iReqID As Integer)
        Try
            For Each _req As ClassModbusRequest In Requests
                If _req.ID = iReqID Then
                    fEditWind = New frmEditValues(_req)
                    fEditWind.ShowDialog()
                    Return
                End If
            Next
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "editWriteRequestData error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' _formLoading prevents updates while the grid is being filled. Status changes are skipped
    ''' because updateRequestStatus and setRequestError write that cell, and each write raises this
    ''' event again.
    ''' </summary>
    Private Sub dgvRequests_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvRequests.CellValueChanged 'data changed, do update in told list
        Try
            If Not _formLoading Then
                If e.RowIndex >= 0 Then
                    Dim sColumn As String = dgvRequests.Columns(e.ColumnIndex).Name
                    Dim rowRequest As DataGridViewRow = dgvRequests.Rows.Item(e.RowIndex)
                    Dim iReqID As Integer = Val(rowRequest.Cells("ID").Value)
                    Dim iFnc As Integer = CType(rowRequest.Cells("Function").Value, Integer)
                    If sColumn = "Status" Then
                        Exit Sub  'only a gateway property
                    End If
                    ' Each request with the edited row's ID has its value rows added or refreshed
                    ' in blValues.
                    updateButtonTexts()
                    For Each _req As ClassModbusRequest In Requests
                        If _req.ID = iReqID Then
                            AddOrUpdateRequestValues(_req)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "dgvRequests_CellValueChanged error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A right-click on a data row selects that row and enables Remove and Duplicate.
    ''' dgvRequests_MouseDown disables them again when the click is not on a row.
    ''' </summary>
    Private Sub dgvRequests_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvRequests.CellMouseDown
        If e.Button = MouseButtons.Right Then
            If e.RowIndex >= 0 Then
                dgvRequests.Rows(e.RowIndex).Selected = True
                RemoveToolStripMenuItem.Enabled = True
                DuplicateToolStripMenuItem.Enabled = True
            End If
        End If
    End Sub
    Private Sub dgvRequests_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles dgvRequests.MouseDown
        If CType(sender, DataGridView).HitTest(e.X, e.Y).RowIndex < 0 Then
            RemoveToolStripMenuItem.Enabled = False
            DuplicateToolStripMenuItem.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Always returns a copy made by getCopy, never the list entry itself. An object with ID -1
    ''' means there is nothing to run: the list is empty, no request is active, or an error
    ''' occurred.
    ''' </summary>
    Private Function getNextRequestToExecute() As ClassModbusRequest
        Try
            Dim reqFirstToExec As ClassModbusRequest = Nothing
            Dim iFirstRequest As Integer = -1
            Dim bFoundNewRequest As Boolean = False
            If Requests.Count <= 0 Then
                Return New ClassModbusRequest(-1)
            End If
            ' Pending single shots go first. The flag is cleared on the original entry, and
            ' _LastRequestID is moved to it, so the normal cycle continues after that request.
            For Each req As ClassModbusRequest In Requests
                If req.SingleShot Then
                    bFoundNewRequest = True
                    reqFirstToExec = req.getCopy(RequestsNeedIP)
                    req.SingleShot = False
                    _LastRequestID = req.ID
                    Exit For
                End If
            Next

            If Not bFoundNewRequest Then
                ' Finds the first active request, in list order, whose ID is greater than the last
                ' one run. iFirstRequest remembers the first active ID met, for wrapping around.
                ' Example, with IDs in ascending order: active 1, 2, 5 and last 2 picks 5.
                For Each req As ClassModbusRequest In Requests
                    If req.Active Then
                        If iFirstRequest < 0 Then iFirstRequest = req.ID
                        If req.ID > _LastRequestID Then
                            bFoundNewRequest = True
                            reqFirstToExec = req.getCopy(RequestsNeedIP)
                            _LastRequestID = req.ID
                            Exit For
                        End If
                    End If
                Next
            End If


            ' No higher ID was found, so the cycle wraps to the first active request. Example:
            ' active 1, 2, 5 and last 5 picks 1. This loop has no Exit For, so with duplicate IDs
            ' the last match wins.
            If Not bFoundNewRequest And iFirstRequest >= 0 Then
                For Each req As ClassModbusRequest In Requests
                    If req.ID = iFirstRequest Then
                        bFoundNewRequest = True
                        reqFirstToExec = req.getCopy(RequestsNeedIP)
                        _LastRequestID = req.ID
                    End If
                Next
            End If

            If bFoundNewRequest Then
                Return reqFirstToExec
            Else
                Return New ClassModbusRequest(-1)
            End If

        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "getNextRequestToExecute error: " & ex.Message)
            Return New ClassModbusRequest(-1)
        End Try
    End Function
    ''' <summary>
    ''' Status shows the error code name followed by its argument in brackets, for example "Timeout
    ''' (3)". Only the first row with a matching ID is updated.
    ''' </summary>
    Private Sub setRequestError(ByRef req As ClassModbusRequest)
        Try
            Dim iDriverError As Driver_ErrorCodes = req.ErrorCode
            For Each rowRequest As DataGridViewRow In dgvRequests.Rows
                If Val(rowRequest.Cells("ID").Value.ToString) = req.ID Then
                    rowRequest.Cells("Status").Value = iDriverError.ToString & " (" & req.ErrorArgument & ")"
                    Exit For
                End If
            Next
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "setRequestError error: " & ex.Message)
        End Try
    End Sub
#End Region
#Region "modbusValues"
    ''' <summary>
    ''' Removes every value in blValues that belongs to the request. The keys are collected first
    ''' because removing items from blValues while looping over it would break the loop.
    ''' </summary>
    Private Sub RemoveRequestValues(ByRef removeRequestID As Integer)
        Try
            Dim sKeysToRemove As New List(Of String)
            For Each v As ModbusValue In blValues
                If v.RequestID = removeRequestID Then
                    sKeysToRemove.Add(v.ValueKey)
                End If
            Next
            For Each sKey As String In sKeysToRemove
                Dim remobj As ModbusValue = Nothing
                ' For each key, the last value with that key is found and removed, so each key
                ' removes one item.
                For Each v As ModbusValue In blValues
                    If String.Compare(v.ValueKey, sKey) = 0 Then
                        remobj = v
                    End If
                Next
                If Not IsNothing(remobj) Then
                    blValues.Remove(remobj)
                End If
            Next
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "RemoveRequestValues error: " & ex.Message)
        End Try
    End Sub


#End Region
End Class
