Imports System.Drawing

''' <summary>
''' The program's own jobs, each through frmMain as the program starts it.
''' </summary>
Public Class ProgramJobsTests
    ''' <summary>
    ''' Element 0 is the requests header for two requests. Request 0 reads three holding registers
    ''' with stored values, where 0100h is 256. Request 1 writes two registers with edit values 5
    ''' and 6 and an offset of -1.
    ''' </summary>
    Private Shared ReadOnly ReadAndWrite() As String = {
        Requests(2),
        Req(0, "Active=1", "DeviceAddress=1", "Function=3", "MediaAddress=10", "MediaOffset=0", "MediaCount=3", "Comment=read three", "Values=0100h;2;3"),
        Req(1, "Active=0", "IPAddress=127.0.0.1", "DeviceAddress=2", "Function=16", "MediaAddress=20", "MediaOffset=-1", "MediaCount=2", "Comment=write two", "EditValues=5;6")}

    Private Shared Function RequestList(f As frmMain) As List(Of ClassModbusRequest)
        ' The program's own request objects, taken from frmMain's Requests field, so a test can
        ' change them directly.
        Return Field(Of List(Of ClassModbusRequest))(f, "Requests")
    End Function

    Private Shared Function Ini(sSection As String, sKey As String) As String
        ' Reads back through the program's own ini reader from SettingsFile.
        Return modLogFile.ReadIniFile(SettingsFile, sSection, sKey)
    End Function

    <Fact>
    Public Sub Start_CreatesItsFiles_AndReopensWhereItWasClosed()
        ' Removing these files forces the program to create each of them on start.
        For Each sFile In {"Settings.nglb", "NG-Modlink_DefaultFile.ngls", "Log/NGModLink.log"}
            File.Delete(Path.Combine(DataDir, sFile))
        Next
        RunProgram(AddressOf MoveWindow)
        Assert.StartsWith(";;NG-ModLink settings file", File.ReadAllText(Path.Combine(DataDir, "NG-Modlink_DefaultFile.ngls")))
        Assert.Equal("* Belrarex NG-ModLink version 1.0.000 Log File", File.ReadAllLines(Path.Combine(DataDir, "Log", "NGModLink.log"))(1))
        ' Closing the first run must have stored where the window was.
        Assert.Contains("WindowLocation=50,60", File.ReadAllText(Path.Combine(DataDir, "Settings.nglb")))
        ' The second run starts without moving anything, so the location and size must come from
        ' the saved settings.
        RunProgram(AddressOf IsWhereItWasClosed)
    End Sub

    Private Shared Sub MoveWindow(f As frmMain)
        Assert.Equal("NG-ModLink 1.0.000", f.Text)
        f.Location = New Point(50, 60)
        f.Size = New Size(600, 400)
    End Sub

    Private Shared Sub IsWhereItWasClosed(f As frmMain)
        Assert.Equal(New Point(50, 60), f.Location)
        Assert.Equal(New Size(600, 400), f.Size)
    End Sub

    <Fact>
    Public Sub SettingsFile_LoadsIntoTheGrids_AndIsSavedBack()
        ' The first request block also gets an IPAddress entry, next to Active.
        Dim sFile As String = WriteSettings("load", ReadAndWrite(0), ReadAndWrite(1).Replace("Active=1", "Active=1 | IPAddress=127.0.0.1"), ReadAndWrite(2))
        RunProgram(AddressOf LoadAndSave, sFile)
        Dim sText As String = File.ReadAllText(sFile)
        Assert.Contains("EditValues=5;6", sText)
        Assert.Contains("Comment=changed on closing", sText)
    End Sub

    Private Shared Sub LoadAndSave(f As frmMain)
        ' Only the read request adds rows to the values grid: its three values, each with
        ' RequestID 0.
        Assert.Equal(2, f.dgvRequests.Rows.Count)
        Dim rows = f.dgvValues.Rows.Cast(Of DataGridViewRow)().ToList()
        Assert.Equal({"0", "0", "0"}, rows.Select(Function(r) CStr(r.Cells("RequestID").Value)))
        Assert.Equal({"256", "2", "3"}, rows.Select(Function(r) CStr(r.Cells("Val_Int16_US").Value)))
        Assert.Equal("HR 10", rows(0).Cells("MediaAddressFullNO").Value)

        ' The file is cut down to its header, so every value asserted below must have been written
        ' by Save.
        File.WriteAllText(SettingsFile, ";;NG-ModLink settings file" & vbLf)
        f.SaveToolStripMenuItem.PerformClick()
        Assert.Equal("2", Ini("Requests", "RequestCount"))
        Assert.Equal("5;6", Ini("Req001", "EditValues"))
        ' The negative offset is saved as it was loaded.
        Assert.Equal("-1", Ini("Req001", "MediaOffset"))

        ' A change made after saving makes closing ask whether to save. Answering Yes writes the
        ' comment checked after the run.
        RequestList(f)(0).Comment = "changed on closing"
        Dim sAsked As String = WithDialog(Sub() f.Close(), Sub(dlg) Press(dlg, "Yes"))
        Assert.Contains("Do you want to save the the configuration?", sAsked)
    End Sub

    <Fact>
    Public Sub Requests_AreAdded_Duplicated_AndRemoved()
        ' Starts with no requests, and the default address offset is -1.
        RunProgram(AddressOf AddDuplicateRemove, WriteSettings("add", "[Defaults]", "AddressOffset=-1", Requests(0)))
    End Sub

    Private Shared Sub AddDuplicateRemove(f As frmMain)
        ' The button and the menu item each add a request. New requests get IDs 0 and 1, function
        ' 3, the default offset -1 and a count of 2, so the grid has 2 × 2 = 4 value rows.
        f.btnAddRequest.PerformClick()
        f.AddToolStripMenuItem.PerformClick()
        Dim reqs = RequestList(f)
        Assert.Equal({0, 1}, reqs.Select(Function(r) r.ID))
        Assert.All(reqs, Sub(r)
                             Assert.Equal(ModbusFunctions.RdHoldingR, r.ModFunction)
                             Assert.Equal(-1, r.MediaOffset)
                             Assert.Equal(2, r.MediaRange)
                         End Sub)
        Assert.Equal(4, f.dgvValues.Rows.Count)

        reqs(1).Comment = "second"
        f.dgvRequests.Rows(1).Selected = True
        ' The duplicate of the selected request is appended with the next ID, 2, and a suffixed
        ' comment. It adds two more value rows, for six.
        f.DuplicateToolStripMenuItem.PerformClick()
        Assert.Equal("second (duplicated)", reqs(2).Comment)
        Assert.Equal(2, reqs(2).ID)
        Assert.Equal(6, f.dgvValues.Rows.Count)

        f.dgvRequests.Rows(0).Selected = True
        ' Removing request 0 leaves IDs 1 and 2: the remaining requests are not renumbered, and
        ' their value rows stay.
        f.btnRemoveRequest.PerformClick()
        Assert.Equal({1, 2}, reqs.Select(Function(r) r.ID))
        Assert.DoesNotContain(f.dgvValues.Rows.Cast(Of DataGridViewRow)(), Function(r) CInt(r.Cells("RequestID").Value) = 0)

        f.dgvRequests.ClearSelection()
        ' With no selection there is only a message, and nothing is removed.
        Dim sSaid As String = WithDialog(Sub() f.btnRemoveRequest.PerformClick(), Sub(dlg) Press(dlg, "OK"))
        Assert.Contains("Please select a request to remove.", sSaid)
        Assert.Equal(2, reqs.Count)
    End Sub

    <Fact>
    Public Sub RequestCells_AreCheckedWhenLeft()
        RunProgram(AddressOf CheckCells, WriteSettings("cells", Requests(1), Req(0, "Active=1", "DeviceAddress=1", "Function=6", "MediaAddress=0", "MediaOffset=-1", "MediaCount=1")))
    End Sub

    Private Shared Sub CheckCells(f As frmMain)
        Dim grid As DataGridView = f.dgvRequests
        ' A device ID of 300 is refused with a message and clamped to 255.
        Dim sSaid As String = WithDialog(Sub() TypeIntoCell(grid, 0, "DeviceID", "300"), Sub(dlg) Press(dlg, "OK"))
        Assert.Contains("Maximum Device ID is 255!", sSaid)
        Assert.Equal(255, RequestList(f)(0).DeviceID)

        ' Function 6 writes a single register, so a count of 5 is clamped to 1.
        sSaid = WithDialog(Sub() TypeIntoCell(grid, 0, "MediaCount", "5"), Sub(dlg) Press(dlg, "OK"))
        Assert.Contains("Maximum count is 1!", sSaid)
        Assert.Equal(1, RequestList(f)(0).MediaRange)

        ' With this request's offset of -1, address 0 is marked in LightPink. Address 7 clears the
        ' color.
        TypeIntoCell(grid, 0, "MediaAddress", "0")
        Assert.Equal(Color.LightPink, grid.Rows(0).Cells("MediaAddress").Style.BackColor)
        TypeIntoCell(grid, 0, "MediaAddress", "7")
        Assert.Equal(Color.Empty, grid.Rows(0).Cells("MediaAddress").Style.BackColor)
    End Sub

    <Fact>
    Public Sub ReadWriteButton_WhileNotConnected_SaysNotConnected()
        RunProgram(AddressOf ExecuteUnconnected, WriteSettings("exec", ReadAndWrite))
    End Sub

    Private Shared Sub ExecuteUnconnected(f As frmMain)
        Dim grid As DataGridView = f.dgvRequests
        Assert.Equal("Read", grid.Rows(0).Cells("Execute").Value)
        Assert.Equal("Write", grid.Rows(1).Cells("Execute").Value)
        ' Clicking Write while disconnected only sets the status, and no single-shot write is
        ' queued.
        ClickCell(grid, 1, "Execute")
        Assert.Equal("Not connected", grid.Rows(1).Cells("Status").Value)
        Assert.False(RequestList(f)(1).SingleShot)
    End Sub

    <Fact>
    Public Sub ValuesGrid_ShowsTheChosenColumns_HighlightsTheSelectedRequest_AndGivesInfo()
        ' Function 4 turns request 1 into a read, so its two values also get rows. Hexa is hidden
        ' and FFP_LE is shown.
        RunProgram(AddressOf ValuesGrid, WriteSettings("values", ReadAndWrite(0), ReadAndWrite(1), ReadAndWrite(2).Replace("Function=16", "Function=4"), "[ValueViewColumns]", "Hexa=0", "FFP_LE=1"))
    End Sub

    Private Shared Sub ValuesGrid(f As frmMain)
        Dim values As DataGridView = f.dgvValues
        ' Three rows come from request 0 and two from request 1.
        Assert.Equal(5, values.Rows.Count)
        Assert.False(values.Columns("Val_Hex").Visible)
        Assert.True(values.Columns("Val_FFP_LE").Visible)
        Assert.True(values.Columns("Val_Int16_S").Visible)

        f.dgvRequests.Rows(1).Selected = True
        ' The pump lets the selection event run before the colors are read.
        Pump(100)
        ' Selecting request 1 colors its rows, the fourth and fifth, in Aqua.
        Assert.Equal({Color.White, Color.White, Color.White, Color.Aqua, Color.Aqua}, values.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("Val_Raw").Style.BackColor))

        RightClickCell(values, 3, "MediaAddressFullNO")
        Assert.Equal("Request info...", f.InfoToolStripMenuItem.Text)
        Dim sSaid As String = WithDialog(Sub() f.InfoToolStripMenuItem.PerformClick(), Sub(dlg) Press(dlg, "OK"))
        Assert.Contains("Modbus station:", sSaid)
        Assert.Contains("Base address: " & vbTab & vbTab & "20", sSaid)
        RightClickCell(values, 4, "Val_Int16_S")
        Assert.Equal("Value info...", f.InfoToolStripMenuItem.Text)
        sSaid = WithDialog(Sub() f.InfoToolStripMenuItem.PerformClick(), Sub(dlg) Press(dlg, "OK"))
        Assert.Contains("Value representation: " & vbTab & "Integer 16bit signed", sSaid)
        Assert.Contains("Index in array: " & vbTab & vbTab & "0", sSaid)
    End Sub

    <Fact>
    Public Sub SettingsDialog_RefusesBadValues_AndSavesEveryField()
        ' The direct option is offered only for the first run. The second run checks the dialog
        ' layout without it.
        OfferDirectModbus(True)
        Try
            Dim sFile As String = WriteSettings("settings", Requests(0))
            RunProgram(AddressOf EditSettings, sFile)
            Dim sText As String = File.ReadAllText(sFile)
            ' Each saved entry matches a choice made in EditSettings: protocol index 2 is saved as
            ' 2, baud index 2 as 19200 and UART index 0 as 0. The timeout is the 400 that replaced
            ' the refused 5.
            For Each sLine In {"Type=1", "Protocol=2", "IPPort=1502", "TimeoutMS=400", "PollIntervalMS=500", "Hexa=0", "FFP_BE=1", "AddressOffset=-1", "ShowFBoxDisconnectInfo=0", "UARTSettings=0", "Baudrate=19200"}
                Assert.Contains(sLine, sText)
            Next
        Finally
            OfferDirectModbus(False)
        End Try
        RunProgram(AddressOf SettingsWithoutDirect)
    End Sub

    ''' <summary>
    ''' Every control shown lies whole inside its parent, and OK and Cancel below the connection group.
    ''' </summary>
    Private Shared Sub AssertLaidOut(dlg As Form)
        ' Only visible controls are checked, since hidden ones may lie anywhere.
        For Each c In AllControls(dlg).Where(Function(x) x.Visible)
            Assert.True(c.Parent.ClientRectangle.Contains(c.Bounds), c.Name & " " & c.Bounds.ToString() & " outside " & c.Parent.ClientRectangle.ToString())
        Next
        Dim iConnectionBottom As Integer = AllControls(dlg).First(Function(x) x.Name = "gpbConnection").Bottom
        ' Every button must sit below the connection group.
        Assert.All(AllControls(dlg).OfType(Of Button)(), Sub(b) Assert.True(b.Top > iConnectionBottom, b.Text))
    End Sub

    Private Shared Sub SettingsWithoutDirect(f As frmMain)
        WithDialog(Sub() f.SettingsToolStripMenuItem.PerformClick(),
                   Sub(dlg)
                       AssertLaidOut(dlg)
                       ' Escape must close the dialog as Cancel would.
                       PressKey(dlg, Keys.Escape)
                       Assert.True(WaitFor(Function() Not dlg.Visible))
                   End Sub)
    End Sub

    Private Shared Sub EditSettings(f As frmMain)
        Dim sRefused As New List(Of String)
        WithDialog(Sub() f.SettingsToolStripMenuItem.PerformClick(),
                   Sub(dlg)
                       Dim c = Function(sName As String) AllControls(dlg).First(Function(x) x.Name = sName)
                       CType(c("rbtConnDirect"), RadioButton).Checked = True
                       AssertLaidOut(dlg)
                       CType(c("cmbConnProtocol"), ComboBox).SelectedIndex = 2
                       CType(c("cmbConnUART"), ComboBox).SelectedIndex = 0
                       CType(c("cmbConnBaud"), ComboBox).SelectedIndex = 2
                       c("txbConnPort").Text = "1502"
                       ' A timeout of 5 is refused, so the first OK must only show a message and
                       ' leave the dialog open.
                       c("txbDirectTimeoutMS").Text = "5"
                       c("txbPollIntervalMS").Text = "500"
                       CType(c("ckbViewHexa"), CheckBox).Checked = False
                       CType(c("ckbViewFFP_BE"), CheckBox).Checked = True
                       CType(c("ckbModbusOffset"), CheckBox).Checked = True
                       CType(c("ckbFBoxDisconnectInfoOnConnect"), CheckBox).Checked = False
                       sRefused.Add(WithDialog(Sub() Press(dlg, "OK"), Sub(msg) Press(msg, "OK")))
                       Assert.True(dlg.Visible)
                       c("txbDirectTimeoutMS").Text = "400"
                       ' A polling interval of 99999 is refused the same way.
                       c("txbPollIntervalMS").Text = "99999"
                       sRefused.Add(WithDialog(Sub() Press(dlg, "OK"), Sub(msg) Press(msg, "OK")))
                       c("txbPollIntervalMS").Text = "500"
                       ' With both values valid, OK closes the dialog and saves.
                       Press(dlg, "OK")
                   End Sub)
        Assert.Contains("Invalid value for timeout!", sRefused(0))
        Assert.Contains("Invalid value for polling interval!", sRefused(1))
        Assert.False(f.dgvValues.Columns("Val_Hex").Visible)
        Assert.True(f.dgvValues.Columns("Val_FFP_BE").Visible)
    End Sub

    <Fact>
    Public Sub EditValues_ShowsEveryFormat_FollowsAnEdit_AndApplies()
        Dim sFile As String = WriteSettings("edit", ReadAndWrite)
        RunProgram(AddressOf EditValues, sFile)
        Assert.Contains("EditValues=1;-7", File.ReadAllText(sFile))
    End Sub

    Private Shared Sub EditValues(f As frmMain)
        Dim sBad As String = Nothing
        WithDialog(Sub() ClickCell(f.dgvRequests, 1, "Edit"),
                   Sub(dlg)
                       Dim grid As DataGridView = AllControls(dlg).OfType(Of DataGridView)().First()
                       ' The first seven cells of row 0: its index and then that value in each
                       ' format.
                       Dim row0 = Function() grid.Rows(0).Cells.Cast(Of DataGridViewCell)().Take(7).Select(Function(c) CStr(c.Value)).ToArray()
                       ' Registers 5 and 6 combine to 5 × 65536 + 6 = 327686 as big-endian Int32
                       ' and 6 × 65536 + 5 = 393221 as little-endian.
                       Assert.Equal({"0", "5", ChrW(0) & ChrW(5), "327686", "393221", "4.591859E-40", "5.5102E-40"}, row0())
                       TypeIntoCell(grid, 0, "edit_IEEE32_BE", "1")
                       ' 1.0 as a big-endian IEEE float is 3F800000h, so row 0 becomes 3F80h =
                       ' 16256 and row 1 becomes 0. As an Int32 this is 1065353216.
                       Assert.Equal({"0", "16256", "?" & Chr(128), "1065353216", "16256", "1", "2.277951E-41"}, row0())
                       Assert.Equal("0", grid.Rows(1).Cells("edit_Int16").Value)
                       TypeIntoCell(grid, 0, "edit_IEEE32_BE", "-1")
                       ' -1.0 is BF800000h, and BF80h read as a signed 16-bit value is -16512.
                       Assert.Equal("-16512", grid.Rows(0).Cells("edit_Int16").Value)
                       WithDialogs(Sub() TypeIntoCell(grid, 0, "edit_Int16", "-16512"))
                       Assert.Equal("-1", grid.Rows(0).Cells("edit_IEEE32_BE").Value)
                       TypeIntoCell(grid, 0, "edit_Int16", "1")
                       ' Rows 1 and 0 combine to 1 × 65536 + 0 = 65536.
                       Assert.Equal("65536", grid.Rows(0).Cells("edit_Int32_BE").Value)
                       TypeIntoCell(grid, 1, "edit_Int16", "-7")
                       ' -7 is FFF9h = 65529, so the pair gives 65536 + 65529 = 131065.
                       Assert.Equal("131065", grid.Rows(0).Cells("edit_Int32_BE").Value)
                       sBad = WithDialog(Sub() TypeIntoCell(grid, 1, "edit_Int16", "abc"), Sub(msg) Press(msg, "OK"))
                       ' The edit is cancelled after the refusal, so the rows keep 1 and -7 when
                       ' they are applied.
                       grid.CancelEdit()
                       Press(dlg, "Apply")
                       Press(dlg, "Close")
                   End Sub)
        Assert.Contains("Edit Value needs to be numeric", sBad)
        Assert.Equal({1, -7}, RequestList(f)(1).EditValues.Values)
        ' Saving writes the applied values, checked after the run as "1;-7".
        f.SaveToolStripMenuItem.PerformClick()
    End Sub

    <Fact>
    Public Sub HelpAndAbout_Open_OrLogTheMissingHelpFile()
        RunProgram(AddressOf HelpAndAbout)
    End Sub

    Private Shared Sub HelpAndAbout(f As frmMain)
        Dim sAbout As String = WithDialog(Sub() f.AboutToolStripMenuItem.PerformClick(), Sub(dlg) Press(dlg, "OK"))
        Assert.Contains("NG-ModLink version 1.0.000", sAbout)
        f.HelpToolStripMenuItem1.PerformClick()
        ' No help file lies beside the exe, so opening help only logs a warning.
        Assert.Contains("WARN Could not show application help, file '" & Path.Combine(BinDir, "NGModLink.chm") & "' does not exist", Log())
    End Sub

    <Fact>
    Public Sub Log_PastItsSize_MovesToTheBackup_AndStartsAgainWithItsHeader()
        Dim sLog As String = Path.Combine(DataDir, "Log", "NGModLink.log")
        Directory.CreateDirectory(Path.GetDirectoryName(sLog))
        ' A log of over five million characters forces the size check on start.
        File.WriteAllText(sLog, "old" & New String("x"c, 5000000))
        RunProgram(AddressOf NothingMore)
        ' The oversized log is moved whole to the backup, and a new log starts with its header.
        Assert.StartsWith("old", File.ReadAllText(Path.Combine(DataDir, "Log", "NGModLink.bac")))
        Dim lines() As String = File.ReadAllLines(sLog)
        Assert.Equal("* Belrarex NG-ModLink version 1.0.000 Log File", lines(1))
        Assert.Matches("^\d\d\.\d\d\.\d\d \d\d:\d\d:\d\d\.\d{3} SYST Starting NG-ModLink version 1.0.000$", lines(4))
    End Sub

    ''' <summary>
    ''' Empty on purpose: the run only starts the program and closes it.
    ''' </summary>
    Private Shared Sub NothingMore(f As frmMain)
    End Sub
End Class
