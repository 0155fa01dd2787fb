''' <summary>
''' Asks for the number of the bill to go to. The caller's TextBox brings the current number in and
''' takes the chosen one back; it is left empty when the user cancels.
''' </summary>
Public Class FindDan
    Inherits Form

    Friend WithEvents txtNo As New TextBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button
    Private BillNoBox As TextBox

    Public Sub New(ByVal BillNoTextBox As TextBox)
        Me.New(BillNoTextBox, "指定单据", "单据号：")
    End Sub

    Public Sub New(ByVal BillNoTextBox As TextBox, ByVal Title As String, ByVal LabelText As String)
        BillNoBox = BillNoTextBox
        Text = Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(280, 85)
        Controls.Add(New Label With {.Text = LabelText, .Location = New Point(12, 15), .AutoSize = True})
        txtNo.SetBounds(90, 12, 175, 21)
        txtNo.Text = BillNoBox.Text.Trim
        btnOK.Text = "确定"
        btnOK.SetBounds(110, 48, 75, 25)
        btnCancel.Text = "取消"
        btnCancel.SetBounds(190, 48, 75, 25)
        btnCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {txtNo, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        BillNoBox.Text = txtNo.Text.Trim
        DialogResult = DialogResult.OK
    End Sub

    Private Sub FindDan_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If DialogResult <> DialogResult.OK Then BillNoBox.Text = String.Empty
    End Sub
End Class
