''' <summary>
''' Shows the original driver settings beside override controls and writes the edits into a second
''' settings object. Load fills both columns from the two objects. Override copies the controls into
''' that object, and Restore copies the original values back into it and into the controls. Either
''' one, on success, raises TriggerSettingsChange and shows lblUpdating, which UpdateModifParameters
''' hides again. Baud and UART choices are mapped by hand in both directions, so the combo item
''' order must stay in step with those Select Case blocks.
''' </summary>
Public Class frmModLinkSettings
    Private _orig As ModLink_DriverSettings
    Private _modif As ModLink_DriverSettings
    Friend ReadOnly Property ModifiedSettings As ModLink_DriverSettings
        Get
            Return _modif
        End Get
    End Property
    Friend Event TriggerSettingsChange()

    ''' <summary>
    ''' The form keeps both objects and assigns fields only on modifSettings; origSettings is only
    ''' read here.
    ''' </summary>
    Public Sub New(ByRef origSettings As ModLink_DriverSettings, ByRef modifSettings As ModLink_DriverSettings)
        InitializeComponent()
        _orig = origSettings
        _modif = modifSettings
        Me.Text = "Change communication parameters"
    End Sub
    Private Sub frmModLinkSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            txbOrigTimeout.Text = _orig.TimeoutMS
            txbOrigRetries.Text = _orig.Retries
            ' Drops the first character of the enum member name, so a member named u8N1 displays
            ' as "8N1".
            txbOrigUART.Text = _orig.BitSettings.ToString.Substring(1)
            txbOrigBaud.Text = CInt(_orig.Baud)

            ' Index order 0–4 matches applySettings and restoreSettings; any baud not listed shows
            ' as 9600 (index 1).
            Select Case _modif.Baud
                Case DriverBaudrates.Baud1200
                    cmbOverrideBaud.SelectedIndex = 0
                Case DriverBaudrates.Baud9600
                    cmbOverrideBaud.SelectedIndex = 1
                Case DriverBaudrates.Baud19200
                    cmbOverrideBaud.SelectedIndex = 2
                Case DriverBaudrates.Baud38400
                    cmbOverrideBaud.SelectedIndex = 3
                Case DriverBaudrates.Baud115200
                    cmbOverrideBaud.SelectedIndex = 4
                Case Else
                    cmbOverrideBaud.SelectedIndex = 1
            End Select

            ' The enum's underlying value is used directly as the list index, so the combo's item
            ' order must line up with those values.
            cmbOverrideUART.SelectedIndex = _modif.BitSettings

            txbOverrideRetries.Text = _modif.Retries
            txbOverrideTimeoutMS.Text = _modif.TimeoutMS

        Catch ex As Exception
            ' An exception stops filling at that point, leaving later controls at their designer
            ' defaults, and is only logged.
            newLogEvent(LogTypes.EROR, "frmModLinkSettings_Load error: " & ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Lets whoever handles TriggerSettingsChange clear the indicator once it has taken the new
    ''' settings.
    ''' </summary>
    Friend Sub UpdateModifParameters()
        lblUpdating.Visible = False
    End Sub

    Private Sub btnOverride_Click(sender As Object, e As EventArgs) Handles btnOverride.Click
        Try
            ' The event fires and the indicator shows only if every field was written without an
            ' exception.
            If applySettings() Then
                RaiseEvent TriggerSettingsChange()
                lblUpdating.Visible = True
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnRestore_Click(sender As Object, e As EventArgs) Handles btnRestore.Click
        Try
            If restoreSettings() Then
                RaiseEvent TriggerSettingsChange()
                lblUpdating.Visible = True
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmModLinkSettings_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Escape closes the form like the Close button, with DialogResult set to Cancel.
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Function applySettings() As Boolean
        Try
            With _modif
                ' Val reads the leading number and ignores the rest, so "250ms" gives 250 and text
                ' with no leading digits gives 0; the result is stored without range checks.
                .TimeoutMS = Val(txbOverrideTimeoutMS.Text)
                .Retries = Val(txbOverrideRetries.Text)

                ' Nothing selected (-1) or an unknown index falls back to 9600, matching the Load
                ' mapping.
                Select Case cmbOverrideBaud.SelectedIndex
                    Case 0
                        .Baud = DriverBaudrates.Baud1200
                    Case 1
                        .Baud = DriverBaudrates.Baud9600
                    Case 2
                        .Baud = DriverBaudrates.Baud19200
                    Case 3
                        .Baud = DriverBaudrates.Baud38400
                    Case 4
                        .Baud = DriverBaudrates.Baud115200
                    Case Else
                        .Baud = DriverBaudrates.Baud9600
                End Select

                ' Matched on the item text, so renaming a combo entry sends it to the Case Else
                ' default, the same code as "8-N-1".
                Select Case cmbOverrideUART.SelectedItem
                    Case "8-N-1"
                        .setBitSettings(801)
                    Case "8-O-1"
                        .setBitSettings(811)
                    Case "8-E-1"
                        .setBitSettings(821)
                    Case "8-N-2"
                        .setBitSettings(802)
                    Case "8-O-2"
                        .setBitSettings(812)
                    Case "8-E-2"
                        .setBitSettings(822)
                    Case Else
                        .setBitSettings(801)
                End Select
            End With
            applySettings = True
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "frmModLinkSettings.applySettings error: " & ex.Message, "")
            applySettings = False
        End Try
    End Function
    ''' <summary>
    ''' Copies each original field into _modif and then moves the matching control to it, so the
    ''' display and the object agree when the event fires.
    ''' </summary>
    Private Function restoreSettings() As Boolean
        Try
            With _modif
                .TimeoutMS = _orig.TimeoutMS
                txbOverrideTimeoutMS.Text = .TimeoutMS

                .Retries = _orig.Retries
                txbOverrideRetries.Text = .Retries

                .Baud = _orig.Baud
                Select Case .Baud
                    Case DriverBaudrates.Baud1200
                        cmbOverrideBaud.SelectedIndex = 0
                    Case DriverBaudrates.Baud9600
                        cmbOverrideBaud.SelectedIndex = 1
                    Case DriverBaudrates.Baud19200
                        cmbOverrideBaud.SelectedIndex = 2
                    Case DriverBaudrates.Baud38400
                        cmbOverrideBaud.SelectedIndex = 3
                    Case DriverBaudrates.Baud115200
                        cmbOverrideBaud.SelectedIndex = 4
                    Case Else
                        cmbOverrideBaud.SelectedIndex = 1
                End Select

                .BitSettings = _orig.BitSettings
                ' Selects by item text here, unlike Load, which selects by index; both must point
                ' at the same entry for each value.
                Select Case .BitSettings
                    Case ModUART.u8N1
                        cmbOverrideUART.SelectedItem = "8-N-1"
                    Case ModUART.u8O1
                        cmbOverrideUART.SelectedItem = "8-O-1"
                    Case ModUART.u8E1
                        cmbOverrideUART.SelectedItem = "8-E-1"
                    Case ModUART.u8N2
                        cmbOverrideUART.SelectedItem = "8-N-2"
                    Case ModUART.u8O2
                        cmbOverrideUART.SelectedItem = "8-O-2"
                    Case ModUART.u8E2
                        cmbOverrideUART.SelectedItem = "8-E-2"
                    Case Else
                        cmbOverrideUART.SelectedItem = "8-N-1"
                End Select
            End With
            restoreSettings = True
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "frmModLinkSettings.applySettings error: " & ex.Message, "")
            restoreSettings = False
        End Try
    End Function

End Class
