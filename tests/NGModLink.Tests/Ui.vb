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
    ''' Returns the text of the dialog and of its labels.
    ''' </summary>
    Public Function WithDialog(action As Action, answer As Action(Of Form)) As String
        Dim before As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        Dim sSeen As String = Nothing
        Dim failure As Exception = Nothing
        Dim poll As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  Dim dlg As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not before.Contains(f))
                                  If dlg Is Nothing Then Exit Sub
                                  poll.Stop()
                                  Dim message As FieldInfo = dlg.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                  sSeen = dlg.Text & vbLf & If(message Is Nothing, "", message.GetValue(dlg) & vbLf) & String.Join(vbLf, AllControls(dlg).Select(Function(c) c.Text))
                                  Try
                                      answer(dlg)
                                  Catch ex As Exception
                                      failure = ex
                                      dlg.Close()
                                  End Try
                              End Sub
        poll.Start()
        action()
        poll.Stop()
        If failure IsNot Nothing Then Throw New Exception("In the dialog: " & failure.Message, failure)
        Return sSeen
    End Function

    ''' <summary>
    ''' Presses the button of a dialog (a message box or a form) whose text is sText.
    ''' </summary>
    Public Sub Press(dlg As Form, sText As String)
        Dim btn = AllControls(dlg).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = sText)
        btn.PerformClick()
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
