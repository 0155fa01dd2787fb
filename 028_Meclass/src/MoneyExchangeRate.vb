''' <summary>
''' Sets the currencies of b_MoneySort: their names, signs, exchange rates and which one is the
''' base currency.
''' </summary>
Public Class MoneyExchangeRate
    Inherits Form

    Friend WithEvents dtgView As New DataGridView
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button
    Private MyLogin As Share.Login
    Private mycls As MeClass
    Private objcnn As SqlConnection
    ''' <summary>
    ''' Holds the grid's rows; the Boolean 本位币 column is added before Fill, so IsCurrent is loaded
    ''' into it.
    ''' </summary>
    Private dt As New DataTable

    Public Sub New(ByRef LoginInformation As Share.Login, ByRef mc As MeClass, ByRef c As SqlConnection)
        MyLogin = LoginInformation
        mycls = mc
        objcnn = c
        Text = "币别汇率设置"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(480, 280)
        dtgView.SetBounds(12, 12, 456, 220)
        dtgView.AllowUserToAddRows = False
        dtgView.AllowUserToDeleteRows = False
        dtgView.RowHeadersVisible = False
        btnOK.Text = "确定"
        btnOK.SetBounds(312, 243, 75, 25)
        btnCancel.Text = "取消"
        btnCancel.SetBounds(393, 243, 75, 25)
        btnCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {dtgView, btnOK, btnCancel})
        CancelButton = btnCancel
    End Sub

    Private Sub MoneyExchangeRate_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            ' IsCurrent holds 1 for the base currency; it shows as a check box.
            dt.Columns.Add("本位币", GetType(Boolean))
            ' Reads through its own connection made from mycls.SqlCnnTxt; Fill opens and closes
            ' it.
            Using cn As New SqlConnection(mycls.SqlCnnTxt)
                Dim adp As New SqlDataAdapter("select No as 编号,MoneySortName as 币别名称,Sign as 标示,ExchangeRate as 汇率,IsCurrent as 本位币 from b_MoneySort order by No", cn)
                adp.Fill(dt)
            End Using
            dtgView.DataSource = dt
            ' 编号 stays read-only because each row is written back by its number in the update's
            ' where clause.
            dtgView.Columns("编号").ReadOnly = True
        Catch ex As Exception
            ' A failed load is shown and written to the error file, and the dialog stays open.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            ' Commits the cell being edited and the current row's edit, so dt holds what was typed
            ' before it is checked.
            dtgView.EndEdit()
            BindingContext(dt).EndCurrentEdit()
            Dim CurrentCount As Integer = 0
            ' Every row is checked before anything is written, so one bad row stops the whole
            ' save.
            For Each dr As DataRow In dt.Rows
                If dr("币别名称").ToString.Trim = String.Empty Then
                    MsgBox("请输入币别［" & dr("编号").ToString.Trim & "］的名称。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Sub
                End If
                ' A rate that is blank, not a number, zero or negative stops the save.
                If Not IsNumeric(dr("汇率")) OrElse CDbl(dr("汇率")) <= 0 Then
                    MsgBox("币别［" & dr("编号").ToString.Trim & "］的汇率要大于零。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Sub
                End If
                ' Only a checked box counts; False or DBNull leaves the count as it is.
                If dr("本位币").Equals(True) Then CurrentCount += 1
            Next
            ' Exactly one base currency is needed: none checked or two checked gives the message
            ' and writes nothing.
            If CurrentCount <> 1 Then
                MsgBox("请指定一种而且只能指定一种本位币。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            Using cn As New SqlConnection(mycls.SqlCnnTxt)
                cn.Open()
                ' Every row is written back, changed or not, each with its own command on the one
                ' opened connection.
                For Each dr As DataRow In dt.Rows
                    Dim cmd As New SqlCommand("update b_MoneySort set MoneySortName=@MoneySortName,Sign=@Sign,ExchangeRate=@ExchangeRate,IsCurrent=@IsCurrent where No=@No", cn)
                    With cmd.Parameters
                        .AddWithValue("@MoneySortName", dr("币别名称").ToString.Trim)
                        .AddWithValue("@Sign", dr("标示").ToString.Trim)
                        .AddWithValue("@ExchangeRate", CDbl(dr("汇率")))
                        ' The check box goes to IsCurrent as 1 or 0.
                        .AddWithValue("@IsCurrent", If(dr("本位币").Equals(True), 1, 0))
                        .AddWithValue("@No", dr("编号").ToString.Trim)
                    End With
                    cmd.ExecuteNonQuery()
                Next
            End Using
            ' The log entry is written only after all rows are updated.
            mycls.WriteSqlLog(MyLogin.UserName, Date.Now, "设置币别汇率。")
            ' Setting DialogResult closes the modal dialog with OK; cancel and errors leave it
            ' otherwise.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
End Class
