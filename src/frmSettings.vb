' Edits a ClassSettings instance's connection, Modbus address offset and value-view settings. Load
' copies the stored values into the controls, mapping enum values to combo indices and integer
' flags to checkboxes. The radio buttons and the protocol combo then drive showConnectionSettings,
' which shows only the fields the chosen connection uses and calls AdaptPositions to resize the
' form. OK runs checkValues and then applySettings, which writes the controls back into the same
' settings object and calls frmMain's write methods; the form closes only when both succeed.
' Cancel and Escape close without running applySettings.
Imports System.IO.Ports

Public Class frmSettings
    ''' <summary>
    ''' The settings this form reads on Load and writes in applySettings; every read and write in
    ''' the form goes through this one reference.
    ''' </summary>
    Private EditSettings As ClassSettings

    ''' <summary>
    ''' Only stores the reference; the controls are filled later, in frmSettings_Load.
    ''' </summary>
    Public Sub New(ByRef Settings As ClassSettings)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        EditSettings = Settings
    End Sub


    ''' <summary>
    ''' Assigning Checked and SelectedIndex here raises the CheckedChanged and SelectedIndexChanged
    ''' handlers, and those handlers call showConnectionSettings. The empty Catch means that a
    ''' failing assignment leaves every later control at its designer value, with no message.
    ''' </summary>
    Private Sub frmSettings_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            Me.Text = DisplayName & " settings"

            With EditSettings.Connection
                ' The COM port list is only filled when direct connections are allowed; otherwise
                ' cmbConnCOMPort stays empty and applySettings stores an empty COMPort.
                If EditSettings.Connection.AllowDirect Then
                    If .Type = ConnTypes.PCDGateway Then
                        rbtConnGateway.Checked = True
                    Else
                        rbtConnDirect.Checked = True
                    End If
                    searchCOMPort()

                Else
                    ' This writes into the settings object during Load, so the gateway type stays
                    ' set even if the dialog is then cancelled.
                    .Type = ConnTypes.PCDGateway
                End If

                ' The Protocol and Hardware values are used directly as list positions.
                ' showConnectionSettings reads protocol index 0 as RTU, 1 as Modbus TCP and 2 as
                ' Modbus UDP. An index outside the list throws and ends Load through the silent
                ' Catch.
                cmbConnProtocol.SelectedIndex = .Protocol
                cmbConnHardware.SelectedIndex = .Hardware

                ' Combo positions 0 to 4 hold 1200, 9600, 19200, 38400 and 115200 baud. Any other
                ' rate shows as 9600. applySettings maps the positions back the same way, so both
                ' Select Case blocks must follow the combo's item order.
                Select Case .Baudrate
                    Case ModBaud.Baud1200
                        cmbConnBaud.SelectedIndex = 0
                    Case ModBaud.Baud9600
                        cmbConnBaud.SelectedIndex = 1
                    Case ModBaud.Baud19200
                        cmbConnBaud.SelectedIndex = 2
                    Case ModBaud.Baud38400
                        cmbConnBaud.SelectedIndex = 3
                    Case ModBaud.Baud115200
                        cmbConnBaud.SelectedIndex = 4
                    Case Else
                        cmbConnBaud.SelectedIndex = 1
                End Select

                cmbConnUART.SelectedIndex = .UARTSettings
                txbConnPort.Text = .IPPort
                txbDirectTimeoutMS.Text = .TimeoutMS
                txbPollIntervalMS.Text = .PollIntervalMS
                ' Any nonzero flag reads as checked; a stored 2, for example, shows checked and is
                ' saved back as 1.
                ckbFBoxDisconnectInfoOnConnect.Checked = Convert.ToBoolean(.ShowFBoxDisconnectInfo)
            End With

            ' Every offset except None checks the box, and applySettings saves a checked box as
            ' Minus1, so any other offset becomes Minus1 after OK.
            If EditSettings.Defaults.AddressOffset = ModAddressOffsets.None Then
                ckbModbusOffset.Checked = False
            Else
                ckbModbusOffset.Checked = True
            End If

            With EditSettings.ValView
                ckbViewIndex.Checked = Convert.ToBoolean(.Index)
                ckbViewMediaAddress.Checked = Convert.ToBoolean(.MediaAddress)
                ckbViewRaw.Checked = Convert.ToBoolean(.RawValue)
                ckbViewInt16S.Checked = Convert.ToBoolean(.Int16S)
                ckbViewInt16US.Checked = Convert.ToBoolean(.Int16US)
                ckbViewHexa.Checked = Convert.ToBoolean(.Hexa)
                ckbViewBinary.Checked = Convert.ToBoolean(.Binary)
                ckbViewASCII.Checked = Convert.ToBoolean(.ASCII)
                ckbViewVal2Byte.Checked = Convert.ToBoolean(.Val2Byte)
                ckbViewInt32S_BE.Checked = Convert.ToBoolean(.Int32S_BE)
                ckbViewInt32US_BE.Checked = Convert.ToBoolean(.Int32US_BE)
                ckbViewIEEE_BE.Checked = Convert.ToBoolean(.IEEE_BE)
                ckbViewFFP_BE.Checked = Convert.ToBoolean(.FFP_BE)
                ckbViewInt32S_LE.Checked = Convert.ToBoolean(.Int32S_LE)
                ckbViewInt32US_LE.Checked = Convert.ToBoolean(.Int32US_LE)
                ckbViewIEEE_LE.Checked = Convert.ToBoolean(.IEEE_LE)
                ckbViewFFP_LE.Checked = Convert.ToBoolean(.FFP_LE)
            End With

        Catch exc As Exception
        End Try
    End Sub




    Private Sub searchCOMPort()
        Try
            Dim PortsAvailable() As String
            Dim PortItem As String
            Dim I As Integer

            cmbConnCOMPort.Items.Clear()

            PortsAvailable = SerialPort.GetPortNames
            If PortsAvailable.Length > 0 Then
                I = 0
                For Each PortItem In PortsAvailable
                    cmbConnCOMPort.Items.Add(PortItem)
                    If String.Compare(EditSettings.Connection.COMPort, PortItem, True) = 0 Then
                        I = cmbConnCOMPort.Items.Count - 1
                    End If
                Next
                cmbConnCOMPort.SelectedIndex = I
            End If

        Catch exc As Exception
            MessageBox.Show("SearchCOMPort error: " & vbCr & exc.Message, DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Val reads the leading number of the text, so "250ms" gives 250, while "abc" or an empty box
    ''' gives 0 and fails the range check. A number too large for Integer throws; the error is
    ''' logged and False is returned without a message box. Both fields are checked whatever
    ''' connection type is shown.
    ''' </summary>
    Private Function checkValues() As Boolean
        Try
            Dim X As Integer

            X = Val(txbDirectTimeoutMS.Text.Trim)
            ' The range 10 to 10000 is inclusive, so 10 and 10000 both pass.
            If X < 10 Or X > 10000 Then
                MessageBox.Show("Invalid value for timeout!" & vbCrLf & vbCr & "The value needs to b in range 10ms .. 10s", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            X = Val(txbPollIntervalMS.Text.Trim)
            If X < MIN_POLLING_INTERVAL_MS Or X > MAX_POLLING_INTERVAL_MS Then
                MessageBox.Show("Invalid value for polling interval!" & vbCrLf & vbCr & "The value needs to b in range " & MIN_POLLING_INTERVAL_MS & "ms .. " & MAX_POLLING_INTERVAL_MS & "s", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Return True
        Catch exc As Exception
            newLogEvent(LogTypes.EROR, "checkValues error: " & exc.Message, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the controls back in the same order Load read them. An exception part way through
    ''' leaves the earlier fields already changed in the settings object; it is logged, False is
    ''' returned and the form stays open.
    ''' </summary>
    Private Function applySettings() As Boolean
        Try
            Dim X As Integer

            With EditSettings.Connection
                ' Without direct connections the radio buttons are hidden, so the type is forced
                ' to the gateway whatever their state is.
                If EditSettings.Connection.AllowDirect Then
                    If rbtConnGateway.Checked Then
                        .Type = ConnTypes.PCDGateway
                    Else
                        .Type = ConnTypes.DirectModbus
                    End If
                Else
                    .Type = ConnTypes.PCDGateway
                End If
                .Protocol = cmbConnProtocol.SelectedIndex
                .IPPort = Val(txbConnPort.Text.Trim)

                .Hardware = cmbConnHardware.SelectedIndex
                If cmbConnCOMPort.SelectedIndex >= 0 Then
                    ' SelectedItem holds one of the strings added by searchCOMPort.
                    .COMPort = cmbConnCOMPort.SelectedItem
                Else
                    .COMPort = ""
                End If
                X = cmbConnBaud.SelectedIndex
                Select Case X
                    Case 0
                        .Baudrate = ModBaud.Baud1200
                    Case 1
                        .Baudrate = ModBaud.Baud9600
                    Case 2
                        .Baudrate = ModBaud.Baud19200
                    Case 3
                        .Baudrate = ModBaud.Baud38400
                    Case 4
                        .Baudrate = ModBaud.Baud115200
                    Case Else
                        .Baudrate = ModBaud.Baud9600
                End Select
                If cmbConnUART.SelectedIndex >= 0 Then
                    .UARTSettings = cmbConnUART.SelectedIndex
                Else
                    ' With no UART selection the value falls back to u8E1 rather than -1.
                    .UARTSettings = ModUART.u8E1
                End If

                X = Val(txbDirectTimeoutMS.Text.Trim)
                ' After checkValues has passed this fallback of 250 never applies; it only covers
                ' calls made without that check. The same holds for the polling clamp below.
                If X < 10 Or X > 10000 Then
                    .TimeoutMS = 250
                Else
                    .TimeoutMS = X
                End If
                ' Retries is not shown in the form and is set to 2 on every save.
                .Retries = 2

                X = Val(txbPollIntervalMS.Text.Trim)
                If X > MAX_POLLING_INTERVAL_MS Then
                    .PollIntervalMS = MAX_POLLING_INTERVAL_MS
                ElseIf X < MIN_POLLING_INTERVAL_MS Then
                    .PollIntervalMS = MIN_POLLING_INTERVAL_MS
                Else
                    .PollIntervalMS = X
                End If

                ' A checked box becomes 1 and an unchecked one 0, the integer form that Load reads
                ' back.
                .ShowFBoxDisconnectInfo = Convert.ToInt32(ckbFBoxDisconnectInfoOnConnect.Checked)
            End With

            If ckbModbusOffset.Checked Then
                EditSettings.Defaults.AddressOffset = ModAddressOffsets.Minus1
            Else
                EditSettings.Defaults.AddressOffset = ModAddressOffsets.None
            End If

            With EditSettings.ValView
                .Index = Convert.ToInt32(ckbViewIndex.Checked)
                .MediaAddress = Convert.ToInt32(ckbViewMediaAddress.Checked)
                .RawValue = Convert.ToInt32(ckbViewRaw.Checked)
                .Int16S = Convert.ToInt32(ckbViewInt16S.Checked)
                .Int16US = Convert.ToInt32(ckbViewInt16US.Checked)
                .Hexa = Convert.ToInt32(ckbViewHexa.Checked)
                .Binary = Convert.ToInt32(ckbViewBinary.Checked)
                .ASCII = Convert.ToInt32(ckbViewASCII.Checked)
                .Val2Byte = Convert.ToInt32(ckbViewVal2Byte.Checked)
                .Int32S_BE = Convert.ToInt32(ckbViewInt32S_BE.Checked)
                .Int32US_BE = Convert.ToInt32(ckbViewInt32US_BE.Checked)
                .IEEE_BE = Convert.ToInt32(ckbViewIEEE_BE.Checked)
                .FFP_BE = Convert.ToInt32(ckbViewFFP_BE.Checked)
                .Int32S_LE = Convert.ToInt32(ckbViewInt32S_LE.Checked)
                .Int32US_LE = Convert.ToInt32(ckbViewInt32US_LE.Checked)
                .IEEE_LE = Convert.ToInt32(ckbViewIEEE_LE.Checked)
                .FFP_LE = Convert.ToInt32(ckbViewFFP_LE.Checked)
            End With

            ' The three write calls run only after all fields are set, so each one sees the
            ' finished values.
            frmMain.writeCommSettings()
            frmMain.writeDefaults()
            frmMain.writeValueViewSettings()

            Return True
        Catch exc As Exception
            newLogEvent(LogTypes.EROR, "applyValues error: " & exc.Message, "")
            Return False
        End Try
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' checkValues must run first: applySettings would silently replace invalid values with
        ' fallbacks, while checkValues stops with a message. The form closes with OK only when
        ' both succeed.
        If checkValues() Then
            If applySettings() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Try
            ' Cancel leaves the settings object as Load left it, since applySettings is not run.
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        Catch exc As Exception

        End Try
    End Sub


    Private Sub frmSettings_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Escape does the same as the Cancel button.
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
    End Sub


    Private Sub cmbConnProtocol_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnProtocol.SelectedIndexChanged
        Try
            showConnectionSettings()
        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The form has three layouts. Without direct connections every connection field is hidden.
    ''' With the gateway chosen, only the radio buttons and the timeout show. With direct chosen,
    ''' the protocol combo shows, plus the serial fields for RTU or the port box for TCP and UDP. A
    ''' protocol index outside 0 to 2 leaves those fields as they were.
    ''' </summary>
    Private Sub showConnectionSettings()
        Try
            If EditSettings.Connection.AllowDirect Then
                rbtConnDirect.Visible = True
                rbtConnDirect.Enabled = True
                rbtConnGateway.Visible = True
                rbtConnGateway.Enabled = True
                lblDirectTimeout.Visible = True
                txbDirectTimeoutMS.Visible = True
                lblDirectTimeoutUnit.Visible = True

                If rbtConnGateway.Checked Then
                    lblConnProtocol.Visible = False
                    cmbConnProtocol.Visible = False
                    cmbConnHardware.Visible = False
                    lblConnHardware.Visible = False
                    cmbConnCOMPort.Visible = False
                    lblConnCOMPort.Visible = False
                    cmbConnBaud.Visible = False
                    lblConnBaud.Visible = False
                    cmbConnUART.Visible = False
                    lblConnUART.Visible = False
                    lblConnPort.Visible = False
                    txbConnPort.Visible = False
                Else
                    lblConnProtocol.Visible = True
                    cmbConnProtocol.Visible = True

                    Select Case cmbConnProtocol.SelectedIndex
                        Case 0 'RTU
                            cmbConnHardware.Visible = True
                            lblConnHardware.Visible = True
                            cmbConnCOMPort.Visible = True
                            lblConnCOMPort.Visible = True
                            cmbConnBaud.Visible = True
                            lblConnBaud.Visible = True
                            cmbConnUART.Visible = True
                            lblConnUART.Visible = True
                            lblConnPort.Visible = False
                            txbConnPort.Visible = False

                        Case 1 'Modbus TCP
                            cmbConnHardware.Visible = False
                            lblConnHardware.Visible = False
                            cmbConnCOMPort.Visible = False
                            lblConnCOMPort.Visible = False
                            cmbConnBaud.Visible = False
                            lblConnBaud.Visible = False
                            cmbConnUART.Visible = False
                            lblConnUART.Visible = False
                            lblConnPort.Visible = True
                            txbConnPort.Visible = True

                        Case 2 'Modbus UDP
                            cmbConnHardware.Visible = False
                            lblConnHardware.Visible = False
                            cmbConnCOMPort.Visible = False
                            lblConnCOMPort.Visible = False
                            cmbConnBaud.Visible = False
                            lblConnBaud.Visible = False
                            cmbConnUART.Visible = False
                            lblConnUART.Visible = False
                            lblConnPort.Visible = True
                            txbConnPort.Visible = True

                    End Select
                End If

            Else
                rbtConnDirect.Visible = False
                rbtConnDirect.Enabled = False
                rbtConnGateway.Visible = False
                rbtConnGateway.Enabled = False
                lblDirectTimeout.Visible = False
                txbDirectTimeoutMS.Visible = False
                lblDirectTimeoutUnit.Visible = False

                lblConnProtocol.Visible = False
                cmbConnProtocol.Visible = False
                cmbConnHardware.Visible = False
                lblConnHardware.Visible = False
                cmbConnCOMPort.Visible = False
                lblConnCOMPort.Visible = False
                cmbConnBaud.Visible = False
                lblConnBaud.Visible = False
                cmbConnUART.Visible = False
                lblConnUART.Visible = False
                lblConnPort.Visible = False
                txbConnPort.Visible = False
            End If

            ' Runs after every visibility change, because the group height and button positions
            ' depend on AllowDirect.
            AdaptPositions()

        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The buttons sit 6 px below the connection group, which starts at y 291. With direct allowed,
    ''' 291 + 187 = 478 puts the buttons at 484. Otherwise, 291 + 70 = 361 puts them at 367. These
    ''' are pixels of the designed font size (6 x 13), scaled to the font size the form was laid out
    ''' in, and the form's client area is made to fit the groups and the buttons.
    ''' </summary>
    Private Sub AdaptPositions()
        Try
            ' The scale factors compare the current font cell with the designed 6 x 13. With a 7 x
            ' 15 cell, sx is about 1.167, so the group width 412 becomes CInt(480.67), which is
            ' 481.
            Dim sx As Single = CurrentAutoScaleDimensions.Width / 6
            Dim sy As Single = CurrentAutoScaleDimensions.Height / 13
            If EditSettings.Connection.AllowDirect Then
                gpbConnection.Size = New Size(CInt(412 * sx), CInt(187 * sy))
                btnCancel.Location = New Point(CInt(272 * sx), CInt(484 * sy))
                btnOK.Location = New Point(CInt(352 * sx), CInt(484 * sy))
            Else
                gpbConnection.Size = New Size(CInt(412 * sx), CInt(70 * sy))
                btnCancel.Location = New Point(CInt(268 * sx), CInt(367 * sy))
                btnOK.Location = New Point(CInt(349 * sx), CInt(367 * sy))
            End If
            ' The form keeps a fixed size, as the designer's equal MinimumSize and MaximumSize give it,
            ' but one that fits.
            Me.MaximumSize = New Size
            ' The width gives a right margin equal to gpbView's left margin. The height gives a
            ' bottom margin under btnOK equal to the gap above gpbModbus.
            Me.ClientSize = New Size(gpbView.Right + gpbView.Left, btnOK.Bottom + gpbModbus.Top)
            ' Both limits take the outer Size, border and title bar included, that results from
            ' the new ClientSize.
            Me.MinimumSize = Me.Size
            Me.MaximumSize = Me.Size
        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This one handler serves both radio buttons. Switching between them raises CheckedChanged on
    ''' each, so showConnectionSettings runs twice and the second call sees the final state.
    ''' </summary>
    Private Sub rbtConnGateway_CheckedChanged(sender As Object, e As EventArgs) Handles rbtConnDirect.CheckedChanged, rbtConnGateway.CheckedChanged
        Try
            showConnectionSettings()
        Catch exc As Exception

        End Try
    End Sub

End Class
