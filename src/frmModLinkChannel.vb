' Shows a modal dialog that lets the user pick one Modbus connector from Gateway.connectors and
' stores the pick in Gateway.Connector. SelectChannel binds the list, selects the first entry and
' then waits in ShowDialog until OK or Escape closes the form.
Imports System.IO.Ports


Public Class frmModLinkChannel

    Friend Sub SelectChannel()

        Me.lblMBusDrivers.Text = "You have more that one Modbus Driver in the current PG5 project."

        Me.cmbChannel.Items.Clear()

        Me.cmbChannel.DataSource = Gateway.connectors
        Me.cmbChannel.ValueMember = "Number"
        Me.cmbChannel.DisplayMember = "Name"

        ' Setting index 0 only when entries exist avoids an out-of-range index on an empty list.
        If Me.cmbChannel.Items.Count > 0 Then Me.cmbChannel.SelectedIndex = 0

        Me.ShowDialog()

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try

            Me.DialogResult = System.Windows.Forms.DialogResult.OK

            Dim sName As String = Me.cmbChannel.SelectedItem.Name
            Gateway.Connector = CType(Me.cmbChannel.SelectedItem, ModLink_Connector)

            ' A negative Number is reported as aborted, yet the connector is still stored and the
            ' result stays OK.
            If Gateway.Connector.Number < 0 Then
                System.Windows.Forms.MessageBox.Show("Channel selection aborted !", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        Catch ex As Exception
            ' Errors are logged, for example when nothing is selected, and Finally still closes
            ' the form.
            newLogEvent(LogTypes.EROR, "Channel selection error " + ex.Message, "")
        Finally
            Me.Close()
        End Try

    End Sub

    Private Sub frmModLinkChannel_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If (e.KeyCode = Keys.Escape) Then

            ' Escape keeps any current selection but leaves DialogResult unset.
            If Me.cmbChannel.SelectedIndex >= 0 Then
                Gateway.Connector = CType(Me.cmbChannel.SelectedItem, ModLink_Connector)
            End If

            Me.Close()

        End If

    End Sub

    Private Sub frmModLinkChannel_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
