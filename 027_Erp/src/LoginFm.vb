''' <summary>Asks for the user number and password and makes the Login.</summary>
Public Class LoginFm
    Inherits Form

    Friend WithEvents txtUserNo As New TextBox
    Friend WithEvents txtPassword As New TextBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button
    Private mycls As Meclass.MeClass
    Private objcnn As SqlConnection
    ''' <summary>
    ''' Stays Nothing until a login succeeds. The caller reads it after ShowDialog returns OK.
    ''' </summary>
    Public UserLogin As Meclass.Share.Login

    Public Sub New(ByRef mc As Meclass.MeClass, ByRef c As SqlConnection)
        mycls = mc
        objcnn = c
        Text = "登录"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(260, 120)
        Controls.Add(New Label With {.Text = "用户编号", .Location = New Point(12, 15), .AutoSize = True})
        Controls.Add(New Label With {.Text = "密码", .Location = New Point(12, 45), .AutoSize = True})
        txtUserNo.SetBounds(80, 12, 160, 21)
        txtPassword.SetBounds(80, 42, 160, 21)
        ' The password is masked with the system password character.
        txtPassword.UseSystemPasswordChar = True
        btnOK.Text = "确定"
        btnOK.SetBounds(80, 80, 75, 25)
        btnCancel.Text = "取消"
        btnCancel.SetBounds(165, 80, 75, 25)
        btnCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {txtUserNo, txtPassword, btnOK, btnCancel})
        ' Enter triggers OK and Escape cancels.
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            ' An exception from CheckLogin is only logged. UserLogin then stays Nothing, so the
            ' user gets the same wrong-number-or-password message as for bad input.
            UserLogin = Meclass.Share.Login.CheckLogin(txtUserNo.Text, txtPassword.Text, mycls, objcnn)
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        If UserLogin Is Nothing Then
            MessageBox.Show("用户编号或密码不对。", "提示窗口", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Only the password is cleared, so the user number remains for the next try. The form
            ' stays open because DialogResult is not set.
            txtPassword.Clear()
            txtPassword.Focus()
        Else
            DialogResult = DialogResult.OK
        End If
    End Sub
End Class
