''' <summary>
''' Lets the user view and change the 16-bit edit values of one Modbus request in a grid, one row
''' per word index. Each word is shown as signed 16-bit and as two ASCII characters; even rows also
''' show it paired with the following word as a 32-bit integer and an IEEE float, in both word
''' orders. Load copies the request's values into _EditVals, and LoadValues builds the grid from
''' that copy. Cell edits are checked in CellValidating and turned back into one or two words in
''' CellValueChanged, after which the whole grid is redrawn from _EditVals. The request changes only
''' when Apply or Send writes the copy back; Send also raises TriggerSingleShot with the request ID.
''' </summary>
Public Class frmEditValues
    Private _req As ClassModbusRequest          ' holds modifiable Request and list of edit values
    ''' <summary>
    ''' Working copy of the request's edit values, keyed by word index. The grid reads and writes
    ''' only this copy until Apply or Send copies it back.
    ''' </summary>
    Private _EditVals As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' True while the grid is being filled, at load and during each redraw, so CellValueChanged
    ''' ignores changes that do not come from the user.
    ''' </summary>
    Private _formLoading As Boolean
    ' position of Values within Index row in grid 
    Const POS_EDITVAL_SIZE As Integer = 7
    ''' <summary>
    ''' LoadValues passes its row array to Rows.Add, which fills cells by position, so these indexes
    ''' must follow the grid's column order; the two cell handlers find columns by name instead.
    ''' </summary>
    Const POS_Index As Integer = 0
    Const POS_INT16_S As Integer = 1
    Const POS_ASCII16_S As Integer = 2
    Const POS_INT32_BE As Integer = 3
    Const POS_INT32_LE As Integer = 4
    Const POS_IEEE_BE As Integer = 5
    Const POS_IEEE_LE As Integer = 6

    ''' <summary>
    ''' Only keeps the request here; its values are copied later, in Load.
    ''' </summary>
    Sub New(ByRef Request As ClassModbusRequest)

        ' This call is required by the designer.
        InitializeComponent()
        _req = Request

    End Sub

    Private Sub frmEditValues_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            _formLoading = True
            Me.Text = "Edit values of request ID " & _req.ID
            txbFunction.Text = _req.ModFunction.ToString()
            txbBaseAddress.Text = _req.MediaAddress
            ' get values from Request
            _EditVals = copyValuesFromRequest()
            LoadValues()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "frmEditValues_Load error: " & ex.Message, "")
        Finally
            ' Reset in Finally so that a failed load does not leave CellValueChanged ignoring
            ' every later edit.
            _formLoading = False
        End Try
    End Sub
    Private Function copyValuesFromRequest() As Dictionary(Of Integer, Integer)
        ' get values from Request
        Dim newDict As Dictionary(Of Integer, Integer)
        Try
            ' A separate dictionary, so grid edits leave _req.EditValues untouched until Apply or
            ' Send; if reading the request fails, the partial copy is dropped and an empty one is
            ' returned, giving an empty grid.
            newDict = New Dictionary(Of Integer, Integer)
            For Each kvp In _req.EditValues
                newDict.Add(kvp.Key, kvp.Value)
            Next
            copyValuesFromRequest = newDict
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.getValuesFrom error: " & ex.Message, "")
            copyValuesFromRequest = New Dictionary(Of Integer, Integer)
        End Try
    End Function

    Private Sub LoadValues()
        Dim sRow(POS_EDITVAL_SIZE) As String            ' array representing a row in grid
        Dim iNextValue As Integer
        Try
            dgvEditValues.Rows.Clear()
            ' Keys are read as 0 to Count-1, so the indexes must run from 0 without gaps; a
            ' missing key throws, and the catch leaves the grid filled only up to that row.
            For i = 0 To _EditVals.Count - 1
                sRow(POS_Index) = i
                ' The word shows as signed 16 bits, as the Int 16 column takes it back.
                sRow(POS_INT16_S) = BitConverter.ToInt16(BitConverter.GetBytes(_EditVals(i)), 0)
                sRow(POS_ASCII16_S) = getASCII(_EditVals(i))
                If i Mod 2 = 0 Then ' even index number allows to enter 32 bit values
                    ' The last word of an odd-length list has no partner, so 0 is used as its
                    ' following word.
                    If i + 1 <= _EditVals.Count - 1 Then
                        iNextValue = _EditVals.Item(i + 1)
                    Else
                        iNextValue = 0
                    End If
                    ' BE takes this row as the high word and LE takes the next row as the high
                    ' word; for example, words 1 and 2 show 65538 as BE and 131073 as LE.
                    sRow(POS_INT32_BE) = getInt32(_EditVals.Item(i), iNextValue)
                    sRow(POS_INT32_LE) = getInt32(iNextValue, _EditVals.Item(i))
                    sRow(POS_IEEE_BE) = getIEEE32(_EditVals.Item(i), iNextValue)
                    sRow(POS_IEEE_LE) = getIEEE32(iNextValue, _EditVals.Item(i))
                Else            ' 32 bit values can only be calculated down in even index rows, so this one gets deactivated
                    sRow(POS_INT32_BE) = ""
                    sRow(POS_INT32_LE) = ""
                    sRow(POS_IEEE_BE) = ""
                    sRow(POS_IEEE_LE) = ""
                End If
                dgvEditValues.Rows.Add(sRow)
            Next
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.LoadValues error: " & ex.Message, "")
        End Try

    End Sub
    ''' <summary>
    ''' Joins two 16-bit words into a signed 32-bit text, with the first argument as the high word
    ''' and the low word taken as its 16 bits, so -7 counts as 65529. For example, 1 and 2 give
    ''' 65538, and 65535 and 65535 give 0xFFFFFFFF, shown as -1. Results above 32 unsigned bits
    ''' return "Overflow".
    ''' </summary>
    Private Function getInt32(ByVal iVal1 As Integer, ByVal iVal2 As Integer) As String
        Dim lVal As Long
        Try
            lVal = iVal1
            lVal = lVal << 16
            lVal = lVal Or (iVal2 And 65535)
            If lVal <= 4294967295 And lVal >= 0 Then
                getInt32 = Convert.ToInt32(lVal.ToString("X"), 16).ToString
            ElseIf lVal < 0 Then ' < 0
                Dim sHex As String = lVal.ToString("X")
                ' if values is bigger than 32 bit -- cut it
                If sHex.Length > 8 Then
                    sHex = sHex.Substring(sHex.Length - 8)
                End If
                getInt32 = Convert.ToInt32(sHex, 16).ToString
            Else
                getInt32 = "Overflow"
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.getASCII error: " & ex.Message, "")
            getInt32 = "??"
        End Try
    End Function

    Private Function getASCII(ByVal iValue As Integer) As String
        Dim iHighByte, iLowByte As Integer
        Try
            iLowByte = iValue And 255
            ' The high byte comes first, so 16706 (0x4142) shows as "AB"; a zero byte becomes a
            ' null character in the text.
            iHighByte = (iValue And 65280) >> 8
            getASCII = Chr(iHighByte) & Chr(iLowByte)
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.getASCII error: " & ex.Message, "")
            getASCII = "??"
        End Try
    End Function

    Private Function getIEEE32(ByVal iVal1 As Integer, ByVal iVal2 As Integer) As String
        Dim arrBytes(3) As Byte

        Try
            'reverse
            arrBytes(3) = (iVal1 And 65280) >> 8
            arrBytes(2) = iVal1 And 255
            arrBytes(1) = (iVal2 And 65280) >> 8
            arrBytes(0) = iVal2 And 255
            getIEEE32 = BitConverter.ToSingle(arrBytes, 0).ToString
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.getIEEE32 error: " & ex.Message, "")
            getIEEE32 = "??"
        End Try
    End Function

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        Try
            ' Writes every working value back by key and leaves the form open for further edits.
            For Each kvp In _EditVals
                _req.EditValues(kvp.Key) = kvp.Value
            Next
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.btnApply_Click error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Try
            ' Same write-back as Apply, done before the event so the handler sees the new values.
            For Each kvp In _EditVals
                _req.EditValues(kvp.Key) = kvp.Value
            Next
            RaiseEvent TriggerSingleShot(_req.ID)
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.btnSend_Click error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Try
            ' Close reports OK and Escape reports Cancel, but neither touches the request; values
            ' already written by Apply or Send stay in it either way.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.btnClose_Click error: " & ex.Message, "")
        End Try

    End Sub

    Private Sub frmEditValues_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub dgvEditValues_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles dgvEditValues.CellValidating
        Dim sCol, sMsg As String
        Dim dgRow As DataGridViewRow

        Try
            sCol = ""
            sMsg = ""
            e.Cancel = False

            ' With no rows, sCol stays empty and Case Else accepts the entry; setting Cancel to
            ' True keeps the user in the cell until the text passes.
            If dgvEditValues.Rows.Count > 0 Then
                dgRow = dgvEditValues.Rows(e.RowIndex)                          ' find row
                sCol = dgvEditValues.Columns(e.ColumnIndex).Name                ' find column name
                sMsg = e.FormattedValue
            End If

            Select Case sCol
                Case "edit_Int16"
                    e.Cancel = Not isValidInt16(sMsg)
                Case "edit_ASCII16"
                    e.Cancel = Not isValidASCII16(sMsg)
                Case "edit_Int32_BE", "edit_Int32_LE"
                    e.Cancel = Not isValidInt32(sMsg, e.RowIndex)
                Case "edit_IEEE32_BE", "edit_IEEE32_LE"
                    ' a number can be entered that is possibly bigger than single data type. cast exception for malformed string catched below.
                Case Else
                    e.Cancel = False
            End Select
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.dgvEditValues_CellValidating error: " & ex.Message, "")
        End Try
    End Sub

    Private Sub dgvEditValues_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvEditValues.CellValueChanged
        Dim sCol, sMsg As String
        Dim dgRow As DataGridViewRow
        Dim iLow, iHigh As Integer

        Try
            If IsNothing(_req) Then
                Exit Sub
            End If

            If _formLoading = True Then  ' if form is loading this sub needs to be skipped
                Exit Sub
            End If

            sCol = ""
            sMsg = ""

            If dgvEditValues.Rows.Count > 0 Then
                dgRow = dgvEditValues.Rows(e.RowIndex)                          ' find row
                sCol = dgvEditValues.Columns(e.ColumnIndex).Name                ' find column name
                sMsg = dgRow.Cells.Item(sCol).Value
            End If

            Select Case sCol
                Case "edit_Int16"
                    ' Val returns a Double that is rounded when stored as Integer, so "3.6" stores
                    ' 4. Negatives stay negative: -7 is kept as -7 rather than 65529, which both
                    ' the signed display and the negative branch of getInt32 handle.
                    _EditVals(e.RowIndex) = Val(sMsg)
                Case "edit_ASCII16"
                    _EditVals(e.RowIndex) = getValFromASCII(sMsg)
                Case "edit_Int32_BE"
                    ' On the last row of an odd-length list there is no following word, so nothing
                    ' is stored and the redraw puts the old value back; otherwise 65538 stores 1
                    ' in this row and 2 in the next.
                    If e.RowIndex + 1 <= _EditVals.Count - 1 Then
                        _EditVals(e.RowIndex) = getHighWord(sMsg)
                        _EditVals(e.RowIndex + 1) = getLowWord(sMsg)
                    End If
                Case "edit_Int32_LE"
                    If e.RowIndex + 1 <= _EditVals.Count - 1 Then
                        ' The reverse of BE: 65538 stores 2 here and 1 in the next row, which
                        ' getInt32 shows back as 65538 in the LE column.
                        _EditVals(e.RowIndex) = getLowWord(sMsg)
                        _EditVals(e.RowIndex + 1) = getHighWord(sMsg)
                    End If
                Case "edit_IEEE32_BE"
                    ' AndAlso keeps getValuesFromIEEE from running when there is no next word; a
                    ' False return, for text that is not numeric, also leaves _EditVals unchanged.
                    If e.RowIndex + 1 <= _EditVals.Count - 1 AndAlso getValuesFromIEEE(iLow, iHigh, sMsg) Then
                        ' For example, 1 gives iHigh 16256 and iLow 0, so BE stores 16256 and then
                        ' 0, matching what getIEEE32 shows back.
                        _EditVals(e.RowIndex) = iHigh
                        _EditVals(e.RowIndex + 1) = iLow
                    End If
                Case "edit_IEEE32_LE"
                    If e.RowIndex + 1 <= _EditVals.Count - 1 AndAlso getValuesFromIEEE(iLow, iHigh, sMsg) Then
                        _EditVals(e.RowIndex) = iLow
                        _EditVals(e.RowIndex + 1) = iHigh
                    End If
            End Select
            ' Rebuilds every row so the other formats of the changed words show the new value, once
            ' the grid has ended the edit, with _formLoading set so the refilled cells are not taken
            ' as user edits. Ignored edits are redrawn from _EditVals.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 _formLoading = True
                                                 LoadValues()        ' update whole table with new values
                                                 _formLoading = False
                                             End Sub))
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.dgvEditValues_CellValueChanged error: " & ex.Message, "")
        End Try
    End Sub

    Private Function isValidInt16(ByVal sVal As String) As Boolean
        Dim iVal As Integer

        Try
            If IsNumeric(sVal) Then
                ' A number too large for Integer makes this assignment throw, and the catch
                ' rejects it with a log entry but no message box; fractions pass and are rounded
                ' when stored.
                iVal = Val(sVal)
                If iVal < Short.MinValue Then
                    MessageBox.Show("Edit Value must be bigger than " & Short.MinValue, DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    isValidInt16 = False
                ElseIf iVal > Short.MaxValue Then
                    MessageBox.Show("Edit Value must be smaller than " & Short.MaxValue, DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    isValidInt16 = False
                Else
                    isValidInt16 = True
                End If
            Else
                MessageBox.Show("Edit Value needs to be numeric", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                isValidInt16 = False
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.isValidInt16 error: " & ex.Message, "")
            isValidInt16 = False
        End Try
    End Function
    Private Function isValidASCII16(ByVal sVal As String) As Boolean
        Try
            ' Empty text passes and later stores 0 through getValFromASCII.
            If sVal.Length > 2 Then
                MessageBox.Show("Edit Value must not be longer than 2 characters", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                isValidASCII16 = False
            Else
                isValidASCII16 = True
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.isValidASCII16 error: " & ex.Message, "")
            isValidASCII16 = False
        End Try
    End Function

    Private Function isValidInt32(ByVal sVal As String, iRowIdx As Integer) As Boolean
        Dim lVal As Long

        Try
            ' Odd rows show the 32-bit columns blank, so only an empty entry passes there.
            If iRowIdx Mod 2 <> 0 Then ' only even rows are allowed to be edited for 32 bit values
                If sVal.Length > 0 Then ' need to write something in a not allowed field
                    MessageBox.Show("Only straight indexes can be edited to modify 32 bit values.", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    isValidInt32 = False
                Else            ' empty
                    isValidInt32 = True
                End If
                Exit Function
            End If
            ' An even last row with no following word still passes this check, but
            ' CellValueChanged then stores nothing.
            If IsNumeric(sVal) Then
                lVal = Val(sVal)
                If lVal < Int32.MinValue Then
                    MessageBox.Show("Edit Value must be bigger than " & Int32.MinValue, DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    isValidInt32 = False
                ElseIf lVal > Int32.MaxValue Then
                    MessageBox.Show("Edit Value must be smaller than " & Int32.MaxValue, DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    isValidInt32 = False
                Else
                    isValidInt32 = True
                End If
            Else
                MessageBox.Show("Edit Value needs to be numeric", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                isValidInt32 = False
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.isValidInt32 error: " & ex.Message, "")
            isValidInt32 = False
        End Try
    End Function

    Private Function getHighWord(ByVal sVal As String) As Integer
        Dim lVal As Long
        Try
            lVal = CLng(sVal)
            ' The shift keeps the sign and the mask then takes 16 bits, so -1 gives 65535 and
            ' 65538 gives 1; text that CLng cannot parse gives 0.
            lVal = lVal >> 16
            getHighWord = lVal And &HFFFF&
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.getHighWord error: " & ex.Message, "")
            getHighWord = 0
        End Try
    End Function

    Private Function getLowWord(ByVal sVal As String) As Integer
        Dim lVal As Long
        Try
            lVal = CLng(sVal)
            ' Keeps the lowest 16 bits, so -1 gives 65535 and 65538 gives 2; text that cannot be
            ' parsed gives 0.
            getLowWord = lVal And &HFFFF&
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.getLowWord error: " & ex.Message, "")
            getLowWord = 0
        End Try
    End Function

    Private Function getValFromASCII(ByVal sIn As String) As Integer
        Dim iVal As Integer
        Try
            ' One character fills only the low byte, and two characters put the first in the high
            ' byte, so "AB" gives 16706, matching getASCII; any other length gives 0.
            If sIn.Length = 1 Then
                iVal = Asc(sIn.Substring(0, 1))
            ElseIf sIn.Length = 2 Then
                iVal = Asc(sIn.Substring(0, 1)) * 256 + Asc(sIn.Substring(1, 1))
            Else
                iVal = 0
            End If
            getValFromASCII = iVal
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.getValFromASCII error: " & ex.Message, "")
            getValFromASCII = 0
        End Try
    End Function

    Private Function getValuesFromIEEE(ByRef iLow As Integer, ByRef iHigh As Integer, sVal As String) As Boolean
        Dim arrBytes() As Byte
        Try
            If IsNumeric(sVal.Trim) Then
                ' Both the numeric check and the conversion follow the current culture's number
                ' format. The bytes come in machine order, so on a little-endian machine 1 gives
                ' 00 00 80 3F, which makes iLow 0 and iHigh 16256.
                arrBytes = BitConverter.GetBytes(Convert.ToSingle(sVal.Trim))
                iLow = CInt(arrBytes(1)) << 8 Or CInt(arrBytes(0))
                iHigh = CInt(arrBytes(3)) << 8 Or CInt(arrBytes(2))

                getValuesFromIEEE = True
            Else
                getValuesFromIEEE = False
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "EditValues.getValuesFromIEEE error: " & ex.Message, "")
            getValuesFromIEEE = False
        End Try
    End Function

    ''' <summary>
    ''' Raised only by Send, after the edits are written into the request, and carries the request
    ''' ID.
    ''' </summary>
    Friend Event TriggerSingleShot(ByVal iReqID As Integer)

End Class
