Imports System.Reflection
Imports System.Threading

''' <summary>
''' What a user does, done on the program's UI thread: wait while the program works, answer the
''' dialog that opens, click, type into a grid cell.
''' </summary>
Public Module Ui
    ''' <summary>
    ''' Lets the program run (timers, events) until cond holds or the time is up.
    ''' </summary>
    Public Function WaitFor(cond As Func(Of Boolean), Optional iMaxMS As Integer = 5000) As Boolean
        Dim limit As Date = Now.AddMilliseconds(iMaxMS)
        Do
            Application.DoEvents()
            If cond() Then Return True
            Thread.Sleep(10)
        Loop While Now < limit
        Return cond()
    End Function

    Public Sub Pump(iMS As Integer)
        WaitFor(Function() False, iMS)
    End Sub

    ''' <summary>
    ''' Does action, which opens a modal dialog, and hands that dialog to answer once it shows.
    ''' Returns the text of the dialog, its message and its controls.
    ''' </summary>
    Public Function WithDialog(action As Action, answer As Action(Of Form)) As String
        Return WithDialogs(action, answer)(0)
    End Function

    ''' <summary>
    ''' Does action, during which modal dialogs open one after the other, and hands each to the
    ''' next answer. Returns the text of each dialog, its message and its controls.
    ''' </summary>
    Public Function WithDialogs(action As Action, ParamArray answers() As Action(Of Form)) As List(Of String)
        Dim handled As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        Dim seen As New List(Of String)
        Dim failure As Exception = Nothing
        Dim poll As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  Dim dlg As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not handled.Contains(f))
                                  If dlg Is Nothing Then Exit Sub
                                  handled.Add(dlg)
                                  Dim message As FieldInfo = dlg.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                  seen.Add(dlg.Text & vbLf & If(message Is Nothing, "", message.GetValue(dlg) & vbLf) & String.Join(vbLf, AllControls(dlg).Select(Function(c) c.Text)))
                                  poll.Stop()
                                  Try
                                      If seen.Count > answers.Length Then Throw New Exception("Unexpected dialog: " & seen.Last())
                                      answers(seen.Count - 1)(dlg)
                                  Catch ex As Exception
                                      failure = If(failure, ex)
                                      dlg.Close()
                                  End Try
                                  poll.Start()
                              End Sub
        poll.Start()
        action()
        poll.Stop()
        If failure IsNot Nothing Then Throw New Exception("In a dialog: " & failure.Message, failure)
        Assert.Equal(answers.Length, seen.Count)
        Return seen
    End Function

    ''' <summary>
    ''' Presses the button of a dialog (a message box or a form) whose text is sText.
    ''' </summary>
    Public Sub Press(dlg As Form, sText As String)
        Dim btn = AllControls(dlg).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = sText)
        btn.PerformClick()
    End Sub

    ''' <summary>
    ''' Presses a key in the focused control of a form, as the keyboard does.
    ''' </summary>
    Public Sub PressKey(dlg As Form, key As Keys)
        Dim m As Message = Message.Create(dlg.ActiveControl.Handle, &H100, New IntPtr(key), IntPtr.Zero)
        GetType(Control).GetMethod("ProcessKeyMessage", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dlg.ActiveControl, New Object() {m})
    End Sub

    Public Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Function Field(Of T)(obj As Object, sName As String) As T
        Return CType(obj.GetType().GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(obj), T)
    End Function

    ''' <summary>
    ''' Types sText into a grid cell as a user would, and ends the edit as Enter does.
    ''' </summary>
    Public Sub TypeIntoCell(dgv As DataGridView, iRow As Integer, sColumn As String, sText As String)
        dgv.CurrentCell = dgv.Rows(iRow).Cells(sColumn)
        dgv.BeginEdit(True)
        dgv.EditingControl.Text = sText
        dgv.NotifyCurrentCellDirty(True)
        dgv.EndEdit()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Closes the main form as the user does, answering No to the question to save.
    ''' </summary>
    Public Sub CloseProgram(main As frmMain)
        If main.IsDisposed Then Exit Sub
        WithDialog(Sub() main.Close(), Sub(dlg) Press(dlg, "No"))
    End Sub
End Module

Public Module GridClicks
    Public Function Status(f As frmMain, iRow As Integer) As String
        Return CStr(f.dgvRequests.Rows(iRow).Cells("Status").Value)
    End Function

    ''' <summary>
    ''' What the values grid shows of one request, in one column.
    ''' </summary>
    Public Function Shown(f As frmMain, iRequest As Integer, Optional sColumn As String = "Val_Int16_US") As String()
        Return f.dgvValues.Rows.Cast(Of DataGridViewRow)().Where(Function(r) CInt(r.Cells("RequestID").Value) = iRequest).Select(Function(r) CStr(r.Cells(sColumn).Value)).ToArray()
    End Function

    ''' <summary>
    ''' Edits the values of a write request as Int16 in its Edit dialog and sends them.
    ''' </summary>
    Public Sub SendEditedValues(f As frmMain, iRow As Integer, ParamArray sValues() As String)
        WithDialog(Sub() ClickCell(f.dgvRequests, iRow, "Edit"),
                   Sub(dlg)
                       Dim grid As DataGridView = AllControls(dlg).OfType(Of DataGridView)().First()
                       For i As Integer = 0 To sValues.Length - 1
                           TypeIntoCell(grid, i, "edit_Int16", sValues(i))
                       Next
                       Press(dlg, "Send")
                       Press(dlg, "Close")
                   End Sub)
    End Sub

    ''' <summary>
    ''' Clicks the content of a cell (a button cell's button) as the mouse does.
    ''' </summary>
    Public Sub ClickCell(dgv As DataGridView, iRow As Integer, sColumn As String)
        Dim e As New DataGridViewCellEventArgs(dgv.Columns(sColumn).Index, iRow)
        dgv.GetType().GetMethod("OnCellContentClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(dgv, New Object() {e})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Presses the right mouse button on a cell, as before opening the context menu.
    ''' </summary>
    Public Sub RightClickCell(dgv As DataGridView, iRow As Integer, sColumn As String)
        Dim e As New DataGridViewCellMouseEventArgs(dgv.Columns(sColumn).Index, iRow, 1, 1, New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0))
        dgv.GetType().GetMethod("OnCellMouseDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(dgv, New Object() {e})
        Application.DoEvents()
    End Sub
End Module
