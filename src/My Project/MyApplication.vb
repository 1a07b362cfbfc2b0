Namespace My
    ''' <summary>
    ''' The application framework's start: frmMain is the main form, and the program ends when it closes.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.NGModLink.frmMain
        End Sub
    End Class
End Namespace
