''' <summary>
''' The PCD gateway as a PG5 add-on, through frmMain as the program joins it, with the PCD stand-in
''' of stubs/scomm. PG5 starts the program in its AppsDir with PG5=21266 and the project's settings
''' file as a Windows path. The stand-in PCD keeps its tables for the whole test run, so each test
''' writes where no other test reads.
''' </summary>
Public Class GatewayTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh copy of the project under the work directory.
    ''' </summary>
    Private Shared ReadOnly ProjectDir As String = Path.Combine(WorkDir, "Projects", "Plant")
    Private Shared ReadOnly SettingsPath As String = Path.Combine(ProjectDir, "Plant.ngls")
    ''' <summary>
    ''' Captured when the test instance is created, so that Dispose can undo the directory change
    ''' made in the constructor.
    ''' </summary>
    Private ReadOnly _startDir As String = Environment.CurrentDirectory

    Public Sub New()
        Dim sPublic As String = Path.Combine(WorkDir, "Public")
        Directory.CreateDirectory(Path.Combine(sPublic, "SBC", "PG5_21", "LocalDir"))
        File.WriteAllText(Path.Combine(sPublic, "SBC", "PG5_21", "LocalDir", "PG5Global.ini"), "[Global]" & vbLf & "AppsDir=" & BinDir & vbLf)
        Environment.SetEnvironmentVariable("Public", sPublic)
        Environment.CurrentDirectory = BinDir
        ' Deleting first drops whatever an earlier test appended or the program saved into the
        ' project.
        If Directory.Exists(ProjectDir) Then Directory.Delete(ProjectDir, True)
        Directory.CreateDirectory(ProjectDir)
        For Each sFile In Directory.GetFiles(Path.Combine(ModbusSlave.RepoDir, "stubs", "pg5", "Projects", "Plant"))
            File.Copy(sFile, Path.Combine(ProjectDir, Path.GetFileName(sFile)))
        Next
        ' Shortens polling from 1000 to 100 ms so that the cyclic results arrive within the waits
        ' below. If that exact text is absent, nothing changes.
        File.WriteAllText(SettingsPath, File.ReadAllText(SettingsPath).Replace("PollIntervalMS=1000", "PollIntervalMS=100"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _startDir
    End Sub

    ''' <summary>
    ''' Starts the program as PG5 starts it.
    ''' </summary>
    Private Shared Sub RunAsAddOn(body As Action(Of frmMain))
        ' The settings path is passed with backslashes, in the form the program receives it when
        ' started as an add-on.
        RunProgram(body, "PG5=21266", SettingsPath.Replace("/", "\"))
    End Sub

    ''' <summary>
    ''' The channel a former connect saved in the settings file.
    ''' </summary>
    Private Shared Sub SaveConnector(sType As String, iNumber As Integer, iDB As Integer)
        ' The section is appended at the end of the file. With a saved channel the program skips
        ' the channel dialog.
        File.AppendAllText(SettingsPath, vbLf & "[Connector]" & vbLf & "Type=" & sType & vbLf & "ChannelNum=" & iNumber & vbLf & "DB=" & iDB & vbLf)
    End Sub

    Private Shared Sub AddRequest(ParamArray sKeys() As String)
        ' Relies on the fixture holding exactly three requests: the count text becomes 4 and the
        ' new block gets index 3. Any other count leaves the text unchanged while the block is
        ' still added.
        Dim sText As String = File.ReadAllText(SettingsPath).Replace("RequestCount=3", "RequestCount=4")
        File.WriteAllText(SettingsPath, sText & vbLf & Req(3, sKeys) & vbLf)
    End Sub

    ''' <summary>
    ''' Connects with the saved channel: no dialog but the notice on stopped FBoxes.
    ''' </summary>
    Private Shared Sub Connect(f As frmMain)
        ' Only one dialog is expected. A second one, such as the channel choice, would not be
        ' answered here.
        WithDialog(Sub() f.btnConnect.PerformClick(), Sub(dlg) Press(dlg, "OK"))
        Assert.Equal("Connected", f.txbLinkStatus.Text)
    End Sub

    <Fact>
    Public Sub AddOn_AsksForTheChannel_TestsTheDataBlock_AndKeepsTheChannel()
        RunAsAddOn(AddressOf FirstConnect)
        Dim sText As String = File.ReadAllText(SettingsPath)
        ' Each line is searched in the whole file text, not within its section, so the check only
        ' shows that connecting wrote these entries somewhere.
        For Each sLine In {"[Connector]", "Type=Serial", "ChannelNum=1", "NameShort=SL1", "DB=4000", "[PCD]", "Hardware=PCD stand-in", "[Buffer]", "[Driver]", "Version=2.8.100", "Type=RS485"}
            Assert.Contains(sLine, sText)
        Next
        ' The second run goes through the single-dialog Connect, which proves the channel chosen
        ' in the first run was kept.
        RunAsAddOn(AddressOf Connect)
    End Sub

    Private Shared Sub FirstConnect(f As frmMain)
        Dim seen = WithDialogs(Sub() f.btnConnect.PerformClick(),
                               Sub(info) Press(info, "OK"),
                               Sub(channel)
                                   ' The first combo box of the channel dialog must offer two
                                   ' connectors.
                                   Assert.Equal(2, CType(AllControls(channel).OfType(Of ComboBox)().First().DataSource, List(Of ModLink_Connector)).Count)
                                   Press(channel, "OK")
                               End Sub)
        ' The seen texts are in the order the dialogs opened: first the FBox notice, then the
        ' channel choice.
        Assert.Contains("Mod Station FBoxes", seen(0))
        Assert.Contains("Serial port 1", seen(1))
        Assert.Equal("Connected", f.txbLinkStatus.Text)
        Assert.Equal("RTU (RS485)", f.txbLinkMode.Text)
        Assert.Equal("3 (8E1)", f.txbLinkParameters.Text)
        Assert.Equal("2.8.100", f.txbLinkVersion.Text)
        Assert.True(f.btnChangeModLinkParameters.Enabled)
    End Sub

    <Fact>
    Public Sub AddOn_WithoutSystemSymbols_FailsWithItsMessage()
        ' With this symbols file gone, connecting must stop with the program's own message.
        File.Delete(Path.Combine(ProjectDir, "_System.sy5"))
        RunAsAddOn(AddressOf NoSymbols)
    End Sub

    Private Shared Sub NoSymbols(f As frmMain)
        Dim seen = WithDialogs(Sub() f.btnConnect.PerformClick(), Sub(info) Press(info, "OK"), Sub(msg) Press(msg, "OK"))
        ' The second dialog carries the failure, after the FBox notice.
        Assert.Contains("PCD Gateway Aborted !", seen(1))
        Assert.Contains("Invalid _System.sy5 file", seen(1))
        Assert.NotEqual("Connected", f.txbLinkStatus.Text)
    End Sub

    <Fact>
    Public Sub Polling_ReadsRegistersAndCoils_WritesBack_ReportsDriverErrors_AndKeepsTheLinkAlive()
        ' Serial channel 1 with DB 4000 is saved beforehand, so Connect meets only the notice.
        SaveConnector("Serial", 1, 4000)
        ' Adds a fourth request reading two registers at 5000. Row 3 is expected to report a
        ' driver error for that address.
        AddRequest("Active=1", "DeviceAddress=1", "Function=3", "MediaAddress=5000", "MediaOffset=0", "MediaCount=2")
        RunAsAddOn(AddressOf Polling)
    End Sub

    Private Shared Sub Polling(f As frmMain)
        Connect(f)
        Assert.True(WaitFor(Function() Status(f, 0) = "OK" And Status(f, 1) = "OK"), Status(f, 0) & " / " & Status(f, 1))
        ' Row 1 reads eight coils in the alternating 1, 0 pattern.
        Assert.Equal({"1", "0", "1", "0", "1", "0", "1", "0"}, Shown(f, 1, "Val_Bin"))
        Assert.True(WaitFor(Function() Status(f, 3) <> "Waiting"))
        Assert.Equal("Address (5000)", Status(f, 3))

        ' The values written by row 2 must come back through row 0's cyclic read as its first two
        ' values.
        SendEditedValues(f, 2, "311", "322")
        Assert.True(WaitFor(Function() Shown(f, 0).Take(2).SequenceEqual({"311", "322"})), String.Join(",", Shown(f, 0)))

        ' The wait is 15 s, long enough for a keep-alive to be sent. The link must still be up
        ' afterwards.
        Assert.True(WaitFor(Function() Log().Contains("TX - Send KeepAlive"), 15000))
        Assert.Equal("Connected", f.txbLinkStatus.Text)
        Assert.True(PCD.Connected)

        f.btnConnect.PerformClick()
        Assert.Equal("Disconnected", f.txbLinkStatus.Text)
        ' Disconnecting closes the gateway, and the log records it.
        Assert.Contains("PG5 Gateway: PG5 closed", Log())
    End Sub

    <Fact>
    Public Sub ChangePortSettings_OverrideAndRestore_ReachTheDriver()
        SaveConnector("Serial", 1, 4000)
        RunAsAddOn(AddressOf ChangePortSettings)
    End Sub

    Private Shared Sub ChangePortSettings(f As frmMain)
        Connect(f)
        WithDialog(Sub() f.btnChangeModLinkParameters.PerformClick(),
                   Sub(dlg)
                       ' Finds a control by name anywhere in the dialog, including nested
                       ' containers.
                       Dim c = Function(sName As String) AllControls(dlg).First(Function(x) x.Name = sName)
                       Assert.Equal("8E1", c("txbOrigUART").Text)
                       ' Index 0 in both combos gives baud code 1 and 8N1, as the link parameters
                       ' show once the override lands.
                       CType(c("cmbOverrideBaud"), ComboBox).SelectedIndex = 0
                       CType(c("cmbOverrideUART"), ComboBox).SelectedIndex = 0
                       c("txbOverrideTimeoutMS").Text = "700"
                       c("txbOverrideRetries").Text = "4"
                       Press(dlg, "Override")
                       ' lblUpdating is shown at once after Override and hidden only when the
                       ' driver's feedback arrives, so the wait below also proves that feedback
                       ' came back.
                       Assert.True(c("lblUpdating").Visible)
                       Assert.True(WaitFor(Function() Not c("lblUpdating").Visible), "no feedback")
                       Assert.Equal("1 (8N1)", f.txbLinkParameters.Text)
                       ' Restore must bring back the saved 3 (8E1).
                       Press(dlg, "Restore")
                       Assert.True(WaitFor(Function() f.txbLinkParameters.Text = "3 (8E1)"), f.txbLinkParameters.Text)
                       Press(dlg, "Close")
                   End Sub)
        ' The logged feedback carries the override values sent: 8N1, 700 ms and 4 retries.
        Assert.Contains("Received Port Settings Change feedback (1, u8N1, 700ms, 4 retries", Log())
    End Sub

    <Fact>
    Public Sub Closing_WhileConnected_ClosesTheGateway()
        ' This test uses an IP channel with its own DB.
        SaveConnector("IP", 2, 4001)
        RunAsAddOn(AddressOf ConnectIP)
        ' The body returns while still connected, so closing the program must call the gateway's
        ' close itself.
        Assert.Contains("Application is closing while Gateway is active; Call ClosePG5", Log())
        Assert.Contains("PG5 Gateway: PG5 closed", Log())
    End Sub

    Private Shared Sub ConnectIP(f As frmMain)
        Connect(f)
        Assert.Equal("Modbus TCP/IP", f.txbLinkMode.Text)
        Assert.Equal("Channel 2", f.txbLinkParameters.Text)
    End Sub
End Class
