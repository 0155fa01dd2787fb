''' <summary>
''' The registration window: shows the application code for the user to send, takes the
''' registration code and hands it to RegManager.SaveRegCode.
''' </summary>
Public Class RegFm
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtApplicationCode As New System.Windows.Forms.TextBox
    Friend WithEvents txtRegCode As New System.Windows.Forms.TextBox
    Friend WithEvents btnReg As New System.Windows.Forms.Button
    Friend WithEvents btnClose As New System.Windows.Forms.Button
    ''' <summary>
    ''' Supplies the application code shown in the form and receives the registration code the user
    ''' types.
    ''' </summary>
    Private myReg As RegManager

    Public Sub New(ByVal reg As RegManager)
        myReg = reg
        Text = "软件注册"
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        ClientSize = New System.Drawing.Size(380, 130)
        Controls.Add(New System.Windows.Forms.Label With {.Text = "申请码", .Location = New System.Drawing.Point(12, 15), .AutoSize = True})
        Controls.Add(New System.Windows.Forms.Label With {.Text = "注册码", .Location = New System.Drawing.Point(12, 48), .AutoSize = True})
        txtApplicationCode.SetBounds(80, 12, 285, 21)
        ' Read-only, so the user can select and copy the code but not alter it.
        txtApplicationCode.ReadOnly = True
        txtApplicationCode.Text = myReg.ApplicationRegCode
        txtRegCode.SetBounds(80, 45, 285, 21)
        btnReg.Text = "注册"
        btnReg.SetBounds(205, 90, 75, 25)
        btnClose.Text = "退出"
        btnClose.SetBounds(290, 90, 75, 25)
        ' Close returns Cancel, and with CancelButton set Escape does the same, so the caller sees
        ' that no registration took place.
        btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Controls.AddRange(New System.Windows.Forms.Control() {txtApplicationCode, txtRegCode, btnReg, btnClose})
        CancelButton = btnClose
    End Sub

    Private Sub btnReg_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReg.Click
        ' The trimmed code is saved first and isReg then decides. Only a code that registers sets
        ' OK and closes the form; otherwise the window stays open for another try.
        myReg.SaveRegCode(txtRegCode.Text.Trim)
        If myReg.isReg() Then Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
End Class
