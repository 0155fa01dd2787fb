''' <summary>
''' Sets the rebate rate of each client (b_Client.Rebate): the factor that 进行打折 multiplies a
''' bill total by, between 0 and 1 (0.9 takes 10% off). It opens its own connection from Erp.config.
''' </summary>
Public Class Rebate
    Inherits System.Windows.Forms.Form

    Private myLogin As Meclass.Share.Login
    Private mycls As Meclass.MeClass
    ''' <summary>
    ''' The form's own connection, made in New, opened on load or save when closed, and closed when
    ''' the form closes.
    ''' </summary>
    Private objcnn As SqlConnection
    ''' <summary>
    ''' The adapter and the table are shared by load and save, so the save sees the rows the grid
    ''' was bound to.
    ''' </summary>
    Private objadp As New SqlDataAdapter
    Private objdt As New DataTable

    Friend WithEvents dtgView As System.Windows.Forms.DataGridView
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button

    Public Sub New(ByVal LoginInformation As Meclass.Share.Login)
        InitializeComponent()
        myLogin = LoginInformation
        objcnn = New SqlConnection
        ' mycls is built on this connection and supplies the connection string used to open it.
        mycls = New Meclass.MeClass(objcnn)
    End Sub

    Private Sub InitializeComponent()
        Me.dtgView = New System.Windows.Forms.DataGridView
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.dtgView.Location = New System.Drawing.Point(12, 12)
        Me.dtgView.Size = New System.Drawing.Size(460, 330)
        Me.dtgView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.dtgView.AllowUserToAddRows = False
        Me.dtgView.AllowUserToDeleteRows = False
        Me.btnSave.Location = New System.Drawing.Point(316, 352)
        Me.btnSave.Size = New System.Drawing.Size(75, 25)
        Me.btnSave.Text = "保存(&S)"
        Me.btnSave.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnClose.Location = New System.Drawing.Point(397, 352)
        Me.btnClose.Size = New System.Drawing.Size(75, 25)
        Me.btnClose.Text = "关闭(&X)"
        Me.btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnClose.DialogResult = DialogResult.Cancel
        Me.CancelButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(484, 387)
        Me.Controls.AddRange(New Control() {Me.dtgView, Me.btnSave, Me.btnClose})
        Me.Name = "Rebate"
        Me.Text = "客户折扣率设置"
        Me.ResumeLayout(False)
    End Sub

    Private Sub Rebate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            objadp.SelectCommand = New SqlCommand("select ClientNo as 客户编号,ClientName as 客户名称,Rebate as 折扣率 from b_Client order by ClientNo", objcnn)
            ' Cleared before filling, so a reload does not append duplicate rows.
            objdt.Clear()
            objadp.Fill(objdt)
            For Each dr As DataRow In objdt.Rows
                ' A client without a rate is shown as 1, meaning no discount.
                If IsDBNull(dr("折扣率")) Then dr("折扣率") = 1
            Next
            ' Accepting here keeps the filled-in 1s from counting as edits, so they are saved only
            ' if the user changes them.
            objdt.AcceptChanges()
            Me.dtgView.DataSource = objdt
            Me.dtgView.Columns("客户编号").ReadOnly = True
            ' Number and name are read-only; only the rate can be edited, and the number keys the
            ' update.
            Me.dtgView.Columns("客户名称").ReadOnly = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub dtgView_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dtgView.DataError
        ' Raised when typed text can't be converted to the rate column's type; Esc drops the
        ' entry.
        MsgBox("折扣率要输入数字，如 0.9。" & ControlChars.Cr & ControlChars.Cr & "按Esc取消。", MsgBoxStyle.Exclamation, "提示窗口")
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Save()
    End Sub

    ''' <summary>Writes the changed rates back; a rate outside (0, 1] stops the save.</summary>
    Private Sub Save()
        Try
            ' Commits the cell being edited and the current row's edit before the changes are
            ' collected.
            Me.dtgView.EndEdit()
            Me.BindingContext(objdt).EndCurrentEdit()
            ' Only modified rows are taken; with no changes the save ends without a message.
            Dim changed As DataTable = objdt.GetChanges(DataRowState.Modified)
            If changed Is Nothing Then Exit Sub
            For Each dr As DataRow In changed.Rows
                ' Every changed rate must be in (0, 1] before any is written: 0.9 and 1 pass,
                ' while 0, 1.2 or a blank stop the save.
                If IsDBNull(dr("折扣率")) OrElse CDbl(dr("折扣率")) <= 0 OrElse CDbl(dr("折扣率")) > 1 Then
                    MsgBox("客户［" & dr("客户编号").ToString.Trim & "］的折扣率应大于0，不大于1。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Sub
                End If
            Next
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            For Each dr As DataRow In changed.Rows
                ' Each row gets its own update and its own log entry holding the new rate.
                objadp.UpdateCommand = New SqlCommand("update b_Client set Rebate=@Rebate where ClientNo=@ClientNo", objcnn)
                objadp.UpdateCommand.Parameters.AddWithValue("@Rebate", CDbl(dr("折扣率")))
                objadp.UpdateCommand.Parameters.AddWithValue("@ClientNo", dr("客户编号").ToString.Trim)
                objadp.UpdateCommand.ExecuteNonQuery()
                mycls.WriteSqlLog(myLogin.UserName, Date.Now, "修改客户［" & dr("客户编号").ToString.Trim & "］的折扣率为" & CDbl(dr("折扣率")).ToString)
            Next
            ' Accepting the changes after the writes means the next save sends only newer edits.
            objdt.AcceptChanges()
            MsgBox("折扣率已保存。", MsgBoxStyle.Information, "提示窗口")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub Rebate_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closes the connection the form opened for itself.
        objcnn.Close()
    End Sub
End Class
