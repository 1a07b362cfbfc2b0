' Loads and wires up the main window. The load handler resets the state flags, reads the base
' settings and the main settings, creates the communication objects, and then builds the requests
' grid and the values grid. Requests are shown through bsRequests in a grid whose columns are
' built by hand, so each column is tied to a request property by name. Values live in
' backingValList, which blValues wraps, so sorting the list and then resetting the bindings
' reorders what is shown. The collections are created before ReadSettings, and the grids are bound
' before each request's values are prefilled.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Partial Public Class frmMain

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Created new in frmMain_Load before ReadSettings runs. Its Connection.Protocol is later
    ''' passed to DirectComm.
    ''' </summary>
    Private Settings As ClassSettings
    Private modifSettings As ModLink_DriverSettings
    Private commPrograssBitmap As Bitmap
    Private WithEvents pg5Gate As PG5Gateway
    Private WithEvents DirectComm As ClassModDirect
    Private WithEvents fEditWind As frmEditValues
    Private WithEvents fModLinkPars As frmModLinkSettings

    Friend LastConnector As ModLink_Connector
    Private ChannelOpeningOrClosing As Boolean

    Dim _CommTimerBusy As Boolean
    Dim _ReadIndicator As Integer
    Dim _NewModLinkSettingsPending As Boolean
    Friend OffsetList As List(Of ModOffsets)
    Friend FunctionList As List(Of ModFunctions)
    Dim Requests As List(Of ClassModbusRequest)
    Dim WithEvents bsRequests As BindingSource
    Dim WithEvents bsValues As BindingSource
    ''' <summary>
    ''' Storage behind blValues. Sorting this list reorders the binding list's items without raising
    ''' change events, which is why sortblValues calls ResetBindings afterwards.
    ''' </summary>
    Dim backingValList As List(Of ModbusValue)
    Dim WithEvents blValues As BindingList(Of ModbusValue)

    Dim _SelectedReqID As Integer
    Dim _LastRequestID As Integer
    Dim _currentRequest As ClassModbusRequest
    Dim _waitForPCD As Boolean
    Dim _firstread As Boolean
    ''' <summary>
    ''' True only while frmMain_Load runs. It is cleared in the Finally block, so it is reset even
    ''' when loading fails.
    ''' </summary>
    Dim _formLoading As Boolean
    Dim _SelectedColumn As Integer
    Dim _SelectedValueColumn As String
    ''' <summary>
    ''' Column indexes in dgvRequests. They hold only because bindRequestsToDatagird adds ID first
    ''' (index 0) and Active second (index 1).
    ''' </summary>
    Const POS_REQ_ID As Integer = 0
    Const POS_ReqRowActive As Integer = 1

    Private _type As AppMessageType

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents SettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents pbxBelrarex As PictureBox
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents gpbModLink As GroupBox
    Friend WithEvents gpbRequests As GroupBox
    Friend WithEvents gpbTelegrams As GroupBox
    Friend WithEvents CommunicationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RefreshToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents tssLbAppStatusLabel As ToolStripStatusLabel
    Friend WithEvents tssLblAppStatus As ToolStripStatusLabel
    Friend WithEvents tssLblCommunication As ToolStripStatusLabel
    Friend WithEvents tssPrgCommunication As ToolStripProgressBar
    Friend WithEvents btnConnect As ToolStripButton
    Friend WithEvents btnRefresh As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btnSettings As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents btnHelp As ToolStripButton
    Friend WithEvents txbLinkVersion As TextBox
    Friend WithEvents lblLinkVersion As Label
    Friend WithEvents txbLinkParameters As TextBox
    Friend WithEvents lblLinkParameter As Label
    Friend WithEvents txbLinkMode As TextBox
    Friend WithEvents lblLinkMode As Label
    Friend WithEvents txbLinkStatus As TextBox
    Friend WithEvents lblLinkStatus As Label
    Friend WithEvents tssCommStatus As ToolStripStatusLabel
    Friend WithEvents FileSystemWatcher1 As IO.FileSystemWatcher
    Friend WithEvents SaveAsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContextMenuRequests As ContextMenuStrip
    Friend WithEvents AddToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RefreshTimer As Timer
    Friend WithEvents ImgLstConnect As ImageList
    Friend WithEvents CommTimer As Timer
    Friend WithEvents DuplicateToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents dgvRequests As DataGridView
    Friend WithEvents btnChangeModLinkParameters As Button
    Friend WithEvents dgvValues As DataGridView
    Friend WithEvents btnRemoveRequest As Button
    Friend WithEvents btnAddRequest As Button
    Friend WithEvents ContextMenuValues As ContextMenuStrip
    Friend WithEvents InfoToolStripMenuItem As ToolStripMenuItem

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            _formLoading = True
            _CommTimerBusy = False
            _ReadIndicator = 0
            _waitForPCD = False
            _firstread = True
            ' -1 marks "no request yet" and "no request selected" until a real ID is assigned.
            _LastRequestID = -1
            _SelectedReqID = -1
            _SelectedValueColumn = ""

            Settings = New ClassSettings

            ' Starts with an Unknown channel type, so LastConnector is never Nothing before a real
            ' connection is made.
            LastConnector = New ModLink_Connector(ModLink_ChannelTypes.Unknown)
            setFiles()

            Me.Text = DisplayName & " " & DisplayVersion

            ' The window position is applied only when the base settings file could be read.
            ' Otherwise the default position stays.
            If ReadBaseSettings() Then
                ' Only proceed if we can read the baseSettings file
                newLogEvent(LogTypes.INFO, "Base settings successfully read", "")
                If ApplyWindowPosition() Then newLogEvent(LogTypes.INFO, "Applied window position", "")
            End If
            If (CheckForDirectModbus()) Then
                newLogEvent(LogTypes.INFO, "Modbus driver libraries found; allow direct modbus", "")
            End If
            PCD = New PcdStat
            Gateway = New ClassModLink
            Requests = New List(Of ClassModbusRequest)
            ' BindingList wraps this existing list rather than copying it, so sortblValues can
            ' sort the list directly.
            backingValList = New List(Of ModbusValue) ' to sort it
            blValues = New BindingList(Of ModbusValue)(backingValList)

            ' A failed read is logged and shown in the status bar, but loading continues. The
            ' steps below then run with whatever Settings holds.
            If ReadSettings() Then
                newLogEvent(LogTypes.INFO, "Read settings OK", "")
                DisplayAppStatus(AppMessageType.Normal, "Settings read OK")
            Else
                newLogEvent(LogTypes.EROR, "Could not find or crate settings file '" & SettingsFile & "'", "")
                DisplayAppStatus(AppMessageType.Error, "Failed to read Settings")
            End If

            ' Created after ReadSettings so the protocol comes from the settings just read. It
            ' also comes after the status message, so a read failure is already reported.
            DirectComm = New ClassModDirect(Settings.Connection.Protocol)

            UpdateConnectInfo()
            ' The requests are bound before the loop below, so the grid rows exist when values are
            ' added. If any step throws, the remaining steps are skipped and the error box is
            ' shown.
            bindRequestsToDatagird()
            bindValuesToDatagird()
            hideValuesIndgvValues()

            ' prefill fixed values
            For Each req In Requests
                ' Fills the value list with the fixed entries for this request. It runs once for
                ' each request present after ReadSettings.
                AddOrUpdateRequestValues(req)
            Next

        Catch ex As Exception
            ' The exception is shown to the user instead of propagating, so the form still opens,
            ' possibly partly initialized.
            MessageBox.Show("Failed to properly initialize: " & ex.Message, DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _formLoading = False
        End Try
    End Sub


    Private Sub sortblValues()
        Try
            ' Sorts ascending by ValueKey using its CompareTo. For example, keys "B" and "A" end
            ' up in the order A, B.
            backingValList.Sort(Function(X, Y) X.ValueKey.CompareTo(Y.ValueKey))
            ' Raises a reset notification so grids bound to blValues redraw in the new order.
            blValues.ResetBindings()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub bindRequestsToDatagird()
        ' Add DataGrid columns according to the request structure. Must set
        '  Column.DataPropertyName to member variable name.
        Dim colModFunct As BindingSource
        Dim colModOffset As BindingSource
        ' Any failure while building the columns is only logged, which leaves the grid partly
        ' configured.
        Try
            bsRequests = New BindingSource
            bsRequests.DataSource = Requests
            ' Set before assigning DataSource, so the grid does not create its own column for
            ' every public property of the request class.
            dgvRequests.AutoGenerateColumns = False
            dgvRequests.DataSource = bsRequests

            ' Add ID columns.
            Dim colReqID As New DataGridViewTextBoxColumn
            colReqID.DataPropertyName = "ID"
            colReqID.Name = "ID"
            colReqID.HeaderText = "ReqID"
            colReqID.Width = 50

            Dim colActive As New DataGridViewCheckBoxColumn
            colActive.DataPropertyName = "Active"
            colActive.Name = "Active"
            colActive.HeaderText = "Cyclic comm"
            colActive.Width = 80

            ' Unbound button column. Its text, Read or Write, is written per row by
            ' updateButtonTexts.
            Dim colExeBtn As New DataGridViewButtonColumn
            colExeBtn.Name = "Execute"
            colExeBtn.HeaderText = "Execute"
            colExeBtn.Width = 60

            Dim colSingleShot As New DataGridViewCheckBoxColumn
            colSingleShot.DataPropertyName = "SingleShot"
            colSingleShot.Name = "SingleShot"
            colSingleShot.HeaderText = "SingleShot"
            colSingleShot.Width = 30
            ' Bound so the value travels with the row, but hidden from the user.
            colSingleShot.Visible = False

            Dim colIPAdr As New DataGridViewTextBoxColumn
            colIPAdr.DataPropertyName = "IPAddress"
            colIPAdr.Name = "IPAddress"
            colIPAdr.HeaderText = "IP address"
            colIPAdr.Width = 100

            Dim colUnitID As New DataGridViewTextBoxColumn
            colUnitID.DataPropertyName = "DeviceID"
            colUnitID.Name = "DeviceID"
            colUnitID.HeaderText = "Station"
            colUnitID.Width = 50

            colModFunct = New BindingSource
            colModFunct.DataSource = FunctionList

            ' The cell stores the request's ModFunction. The grid finds the FunctionList item
            ' whose ModFunction matches that value and shows that item's Name. A value with no
            ' match in the list is not displayed.
            Dim colFunct As New DataGridViewComboBoxColumn
            colFunct.DataPropertyName = "ModFunction"
            colFunct.Name = "Function"
            colFunct.HeaderText = "Function"
            colFunct.DataSource = colModFunct
            colFunct.ValueMember = "ModFunction"
            colFunct.DisplayMember = "Name"
            colFunct.Width = 100

            Dim colMAddr As New DataGridViewTextBoxColumn
            colMAddr.DataPropertyName = "MediaAddress"
            colMAddr.Name = "MediaAddress"
            colMAddr.HeaderText = "Address"
            colMAddr.Width = 50

            colModOffset = New BindingSource
            colModOffset.DataSource = OffsetList

            ' Works the same way as the function column: the request's MediaOffset is matched to
            ' an OffsetList item's Offset, and that item's Name is shown.
            Dim colOffset As New DataGridViewComboBoxColumn
            colOffset.DataPropertyName = "MediaOffset"
            colOffset.Name = "MediaOffset"
            colOffset.HeaderText = "Offset"
            colOffset.DataSource = colModOffset
            colOffset.ValueMember = "Offset"
            colOffset.DisplayMember = "Name"
            colOffset.Width = 80

            Dim colMRange As New DataGridViewTextBoxColumn
            colMRange.DataPropertyName = "MediaRange"
            ' Named MediaCount but bound to MediaRange. Code that looks up cells by name must use
            ' "MediaCount".
            colMRange.Name = "MediaCount"
            colMRange.HeaderText = "Count"
            colMRange.Width = 50

            ' Unbound. Its text is set by code, starting with initStatusTexts below.
            Dim colStatus As New DataGridViewTextBoxColumn
            colStatus.Name = "Status"
            colStatus.HeaderText = "Status"
            colStatus.Width = 100

            Dim colEdit As New DataGridViewButtonColumn
            colEdit.Name = "Edit"
            colEdit.HeaderText = "Edit"
            colEdit.Width = 40

            Dim colComment As New DataGridViewTextBoxColumn
            colComment.DataPropertyName = "Comment"
            colComment.Name = "Comment"
            colComment.HeaderText = "Comment"
            colComment.Width = 215
            ' Fill mode lets this column take any width left after the fixed-width columns.
            colComment.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            ' The add order fixes the column indexes that POS_REQ_ID and POS_ReqRowActive rely on.
            dgvRequests.Columns.Add(colReqID)
            dgvRequests.Columns.Add(colActive)
            dgvRequests.Columns.Add(colExeBtn)
            dgvRequests.Columns.Add(colSingleShot)
            dgvRequests.Columns.Add(colIPAdr)
            dgvRequests.Columns.Add(colUnitID)
            dgvRequests.Columns.Add(colFunct)
            dgvRequests.Columns.Add(colMAddr)
            dgvRequests.Columns.Add(colOffset)
            dgvRequests.Columns.Add(colMRange)
            dgvRequests.Columns.Add(colEdit)
            dgvRequests.Columns.Add(colStatus)
            dgvRequests.Columns.Add(colComment)
            ' Has to run after the columns are added because it reaches the cells by the column
            ' names Execute and Edit.
            updateButtonTexts()
            initStatusTexts("Not connected")
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "bindRequestsToDatagird error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub updateButtonTexts()
        Try
            ' Runs once for each grid row. When Requests is empty, no row is changed.
            For Each row As DataGridViewRow In dgvRequests.Rows
                ' For a read function, the Execute button shows "Read" and Edit is locked with
                ' "n/a", since there is nothing to edit. For a write function, the button shows
                ' "Write" and the Edit cell is unlocked.
                If CType(row.DataBoundItem, ClassModbusRequest).isReadFunction() Then
                    row.Cells("Execute").Value = "Read"
                    row.Cells("Edit").Value = "n/a"
                    row.Cells("Edit").ReadOnly = True
                Else
                    row.Cells("Execute").Value = "Write"
                    row.Cells("Edit").Value = "Edit"
                    row.Cells("Edit").ReadOnly = False
                End If
            Next
        Catch ex As Exception
            ' A failure is only logged, so rows processed before it keep their new texts.
            newLogEvent(LogTypes.EROR, "updateButtonTexts error: " & ex.Message, "")
        End Try
    End Sub

End Class
