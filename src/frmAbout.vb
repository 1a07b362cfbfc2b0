''' <summary>
''' Help > About: a plain dialog with the program's name, version and company.
''' </summary>
Public Class frmAbout
    Inherits Form

    ''' <summary>
    ''' Builds the dialog entirely in code, placing each control at fixed pixel positions inside a
    ''' 284 by 105 client area. The OK button's DialogResult closes the form when it is shown with
    ''' ShowDialog, and AcceptButton makes Enter do the same.
    ''' </summary>
    Public Sub New()
        Dim lblName As New Label With {.Name = "lblName", .Text = DisplayName & " version " & DisplayVersion, .AutoSize = True, .Location = New Point(12, 15)}
        Dim lblCompany As New Label With {.Name = "lblCompany", .Text = Application.CompanyName, .AutoSize = True, .Location = New Point(12, 40)}
        Dim btnOK As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(197, 70)}
        Me.Text = "About " & DisplayName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(284, 105)
        Me.AcceptButton = btnOK
        Me.Controls.AddRange(New Control() {lblName, lblCompany, btnOK})
    End Sub
End Class
