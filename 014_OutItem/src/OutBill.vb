' Edits outbound stock bills, each a header row in c_OutBill plus item rows in c_OutItems that
' share its bill number. Bill numbers are generated per department from the highest existing
' number, and NoIsError requires them to start with the department code. Saving runs
' ToolSave_Click, then DelErrOrRows, then IsAllRowErrorAndOtherError, then SaveUpdate or
' SaveInsert according to IsEditView. The save methods write the header and items in one
' transaction on the shared objcnn, then store the saved number in CurrentDisplayBillNo, which
' later updates, reversals and the red-cost steps key on. RedInsert copies the shown bill into a
' new reversal bill with negated amounts and opens it in another form.
Imports System.Data.SqlClient
Imports OutItem.Share
Imports ColumnsManager

Partial Public Class OutBill
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared connection, opened with cnnTxt only when found closed. It is also passed to the forms
    ''' and helpers this form creates.
    ''' </summary>
    Private objcnn As SqlClient.SqlConnection
    ''' <summary>
    ''' Holds no lasting state: each save replaces its Update, Delete and Insert commands with fresh
    ''' ones before executing them directly.
    ''' </summary>
    Private objadp As SqlClient.SqlDataAdapter
    Private mycls As Meclass.MeClass
    Private cnnTxt As String
    Private myLogin As Meclass.Share.Login
    ''' <summary>
    ''' Number of the bill as last loaded or saved. The update and delete statements match on it, so
    ''' it must keep the old number until the new one is committed.
    ''' </summary>
    Private CurrentDisplayBillNo As String
    Friend WithEvents mskClientNo As System.Windows.Forms.MaskedTextBox
    ''' <summary>
    ''' Validation marks are set with a message and cleared by setting an empty string on the same
    ''' control.
    ''' </summary>
    Friend WithEvents ErrPro As System.Windows.Forms.ErrorProvider
    Friend WithEvents cmbMoneySortNo As System.Windows.Forms.ComboBox
    Friend WithEvents mskNO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cmbUserNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOutSortNo As System.Windows.Forms.ComboBox
    Friend WithEvents txtNote As System.Windows.Forms.TextBox
    Friend WithEvents dtgView As System.Windows.Forms.DataGridView
    Friend WithEvents cmbEmployeeNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbBmNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbReceivableNo As System.Windows.Forms.ComboBox
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents txtRealSumPrice As System.Windows.Forms.TextBox
    Friend WithEvents txtRate As System.Windows.Forms.TextBox


    ''' <summary>
    ''' Double-clicking the number box fills it with a generated number for the selected department.
    ''' Nothing is generated without a department.
    ''' </summary>
    Private Sub MaskedTextBox2_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.DoubleClick
        Try
            If Me.cmbBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            ' The department value is concatenated into the SQL, so single quotes are doubled to
            ' keep it inside the literal.
            Dim strSQL As String = "select max(No) as no from c_OutBill where bmno='" & Me.cmbBmNo.SelectedValue.ToString().Replace("'", "''") & "'"
            ' GetNO receives the max-number query and the "OutNo" setting, and its result becomes
            ' the candidate number.
            Dim No As String = mycls.GetNO(strSQL, mycls.GetLongSet("OutNo"))
            ' A candidate that already starts with the department code is kept as is; only a
            ' mismatched prefix is rewritten.
            If NoIsError(No) Then
                ' The first two characters are replaced with the selected department's code,
                ' e.g. "XX0015" becomes BmNo & "0015". A number shorter than two characters makes
                ' Substring throw, and the Catch reports it.
                No = Me.cmbBmNo.SelectedValue.ToString.Trim & No.Trim.Substring(2, No.Length - 2)
            End If
            Me.mskNO.Text = No
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, " 提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Shows or clears the prefix error mark on the number box without changing the text.
    ''' </summary>
    Private Sub mskNO_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Me.cmbBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。")
            End If
            ' An empty number leaves any existing error mark in place instead of clearing it.
            If Me.mskNO.Text.ToString.Trim = String.Empty Then Exit Sub
            If NoIsError(Me.mskNO.Text.ToString.Trim) = True Then
                Me.ErrPro.SetError(Me.mskNO, "单号的前两位必需为：" & Me.cmbBmNo.SelectedValue.ToString.Trim)
            Else
                Me.ErrPro.SetError(Me.mskNO, "")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the first two characters of the trimmed number differ from the trimmed
    ''' department code. With department "A1", "A10015" gives False and "B20015" gives True. A code
    ''' longer than two characters never matches.
    ''' </summary>
    Private Function NoIsError(ByVal No As String) As Boolean
        Dim mbool As Boolean = True

        ' With no department selected, it shows its own message and reports an error, so callers
        ' treat the number as invalid.
        If Me.cmbBmNo.SelectedValue Is Nothing Then
            MsgBox("当前没有选择部门，不能生成编号。", MsgBoxStyle.Exclamation, "提示窗口")
            Return True
        End If

        If Strings.Left(No.Trim, 2) <> Me.cmbBmNo.SelectedValue.ToString.Trim Then
            mbool = True
        Else
            mbool = False
        End If

        Return mbool
    End Function

    ''' <summary>
    ''' Save flow: remove blank rows, validate everything, then update or insert, and finally handle
    ''' red-bill cost records.
    ''' </summary>
    Private Sub ToolSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolSave.Click
        Try
            ' Blank rows are removed first, so they neither fail validation nor get inserted as
            ' items.
            Call DelErrOrRows()

            ' Validation returns True when any check fails, and then nothing is written.
            If Not Me.IsAllRowErrorAndOtherError Then
                If Me.dtgView.Rows.Count > 0 Then
                    ' IsEditView selects an update of the bill keyed by CurrentDisplayBillNo, or
                    ' an insert of a new bill.
                    If Me.IsEditView Then
                        If Not SaveUpdate() Then Exit Sub '更新
                        ' By now SaveUpdate has set CurrentDisplayBillNo to the saved number. A
                        ' red bill opens the cost form for it; any other bill has its red-cost
                        ' items deleted.
                        If Me.IsRedBill() Then   '弹出红冲成本钩管界面
                            Dim rdSet As New RedBillCostSet(True, CurrentDisplayBillNo.Trim, Me.dtgView.DataSource, Me.myLogin, Me.mycls, Me.objcnn)
                            rdSet.Show()
                        Else
                            Dim uCost As New RedOutBillCost(Me.myLogin, Me.mycls, Me.objcnn)
                            uCost.DeleteRedCostItem(Me.CurrentDisplayBillNo.Trim)
                        End If
                    Else
                        ' A False result means the save failed or was refused and its message was
                        ' already shown, so no cost step runs.
                        If Not SaveInsert() Then Exit Sub '新增
                        If Me.IsRedBill() Then   '弹出红冲成本钩管界面
                            Dim rdSet As New RedBillCostSet(True, CurrentDisplayBillNo.Trim, Me.dtgView.DataSource, Me.myLogin, Me.mycls, Me.objcnn)
                            rdSet.Show()
                        End If
                    End If
                Else
                    MsgBox("没有要保存的行项目。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Returns False on every early exit or failure, because the function result is only set after
    ''' the commit. Permission and audit checks run before the transaction starts.
    ''' </summary>
    Private Function SaveUpdate() As Boolean
        Dim tran As SqlClient.SqlTransaction = Nothing
        Try
            If Me.objcnn.State = ConnectionState.Closed Then
                Me.objcnn.ConnectionString = Me.cnnTxt
                Me.objcnn.Open()
            End If

            ' The exception object is only a carrier here: its Message is what the dialog shows
            ' when the update check fails.
            Dim e As New Exception
            If Not Share.IsCanUpdateOutBill(Me.myLogin, Me.CurrentDisplayBillNo.Trim, e, Me.mycls, Me.objcnn) Then
                MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            End If
            ' An audited bill is refused before any statement runs, so no transaction has to be
            ' undone.
            If Share.IsAuditingOutBill(Me.CurrentDisplayBillNo, Me.mycls, Me.objcnn) = True Then
                MsgBox("此单据已审核，不能修改已审核的单据。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            End If
            ' @No sets the number from the box, while @CurrentNo matches the number the bill was
            ' loaded under, so editing the box renames the bill.
            Dim SQL As String = "UPDATE c_OutBill set No =@No, BmNo =@BmNo, EmployeeNo = @EmployeeNo, Date =@Date, Note = @Note, OutsortNo =@OutSortNo, ClientNo = @ClientNo, ReceivableNo =@ReceivableNo,MoneySortNo=@MoneySortNo,UserNo=@UserNo,RealSumPrice=@RealSumPrice,ExchangeRate=@ExchangeRate where No=@CurrentNo"
            ' Everything from the header update to the last item insert is bound to this
            ' transaction through the command constructor.
            tran = Me.objcnn.BeginTransaction()
            Me.objadp.UpdateCommand = New SqlCommand(SQL, Me.objcnn, tran)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@No", Me.mskNO.Text.ToString.Trim)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@BmNo", Me.cmbBmNo.SelectedValue.ToString.Trim)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@EmployeeNo", Me.cmbEmployeeNo.SelectedValue.ToString.Trim)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@Date", Me.dtpDate.Value)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@Note", Me.txtNote.Text.ToString.Trim)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@OutSortNo", Me.cmbOutSortNo.SelectedValue.ToString.Trim)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@ClientNo", Me.mskClientNo.Text.ToString.Trim)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@ReceivableNo", Me.cmbReceivableNo.SelectedValue.ToString.Trim)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@MoneySortNo", Me.cmbMoneySortNo.SelectedValue.ToString.Trim)
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@UserNo", Me.myLogin.UserNo.Trim)
            ' CDbl throws on non-numeric text. The outer Catch rolls back and shows the
            ' duplicate-number text for that failure as well.
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@RealSumPrice", CDbl(Me.txtRealSumPrice.Text))
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@ExchangeRate", CDbl(Me.txtRate.Text.ToString.Trim))
            Me.objadp.UpdateCommand.Parameters.AddWithValue("@CurrentNo", Me.CurrentDisplayBillNo.Trim)
            Me.objadp.UpdateCommand.ExecuteNonQuery()

            ' The first log entry is written between the header update and the item rewrite,
            ' before anything is committed.
            mycls.WriteSqlLog(Me.myLogin.UserName, Date.Now, "修改出库单［" & Me.mskNO.Text.ToString.Trim & "］。")

            Try
                ' Items are deleted under the old number and re-inserted under the new mskNO
                ' value, so renaming a bill carries its items over. All commands run in one
                ' transaction: a failure inside the loop rolls back the header and the items, and
                ' the inner Catch reports it.
                SQL = "delete from c_OutItems where OutBillNo=@OutBillNo"
                Me.objadp.DeleteCommand = New SqlCommand(SQL, Me.objcnn, tran)
                Me.objadp.DeleteCommand.Parameters.AddWithValue("@OutBillNo", Me.CurrentDisplayBillNo.Trim)
                Me.objadp.DeleteCommand.ExecuteNonQuery()
                ' Every grid row becomes one item, so the order and count of stored items follow
                ' the grid.
                For Each dtgRow As DataGridViewRow In dtgView.Rows
                    Dim Num As String = dtgRow.Cells("数量").Value.ToString.Trim
                    ' A DBNull quantity becomes "0", so a blank cell is stored as zero instead of
                    ' making CDec fail.
                    If dtgRow.Cells("数量").Value Is Nothing OrElse dtgRow.Cells("数量").Value Is System.DBNull.Value Then Num = "0"
                    Dim UnitPrice As String = dtgRow.Cells("单价").Value.ToString.Trim
                    ' Same rule for the price: a DBNull cell is stored as a unit price of 0.
                    If dtgRow.Cells("单价").Value Is Nothing OrElse dtgRow.Cells("单价").Value Is System.DBNull.Value Then UnitPrice = "0"

                    SQL = "INSERT INTO c_OutItems (OutBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (@OutBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"
                    Me.objadp.InsertCommand = New SqlCommand(SQL, Me.objcnn, tran)
                    ' Items go under the new number from the box, which matches the header after
                    ' the rename above.
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@OutBillNo", Me.mskNO.Text.ToString.Trim)
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@ProductNo", dtgRow.Cells("产品编号").Value.ToString.Trim())
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@Number", CDec(Num))
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@UnitPrice", CDec(UnitPrice))
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@Note", dtgRow.Cells("备注").Value.ToString.Trim())
                    Me.objadp.InsertCommand.ExecuteNonQuery()
                Next
                ' The commit comes after the last item, so the header and its items are stored
                ' together or not at all.
                tran.Commit()
                MsgBox("修改完成。", MsgBoxStyle.Information, "提示窗口")
                ' After a successful save the form is in edit mode, so the next save updates this
                ' bill instead of inserting a duplicate.
                Me.IsEditView = True
                SaveUpdate = True
                ' Set only after the commit. The next update and the red-cost step in
                ' ToolSave_Click must key on the number now in the database.
                Me.CurrentDisplayBillNo = Me.mskNO.Text.ToString.Trim

                mycls.WriteSqlLog(Me.myLogin.UserName, Date.Now, "修改出库单［" & Me.mskNO.Text.ToString.Trim & "］的条目。")


            Catch ex As Exception
                ' After a commit or rollback the transaction has no connection. This test skips a
                ' second rollback, for example when the log call after the commit fails.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

            End Try
        Catch ex As Exception
            ' Covers failures before the item block, including a header update that breaks a
            ' unique bill number.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            MsgBox("出库单号有重复。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Inserts the header and then each grid row as an item, in one transaction. Like SaveUpdate,
    ''' it returns True only after the commit.
    ''' </summary>
    Private Function SaveInsert() As Boolean
        Dim tran As SqlClient.SqlTransaction = Nothing
        Try

            If Me.objcnn.State = ConnectionState.Closed Then
                Me.objcnn.ConnectionString = Me.cnnTxt
                Me.objcnn.Open()
            End If

            ' RowGuid comes from NEWID() on the server, so the client supplies every column except
            ' that one.
            Dim SQL As String = "INSERT INTO c_OutBill (No, BmNo, EmployeeNo,UserNo ,Date, Note, OutSortNo, ClientNO, ReceivableNo,MoneySortNo,RealSumPrice,ExchangeRate, RowGuid) VALUES (@No, @BmNo, @EmployeeNo, @UserNo, @Date, @Note, @OutSortNo, @ClientNo, @ReceivableNo, @MoneySortNo, @RealSumPrice, @ExchangeRate, NEWID())"
            tran = Me.objcnn.BeginTransaction()
            Me.objadp.InsertCommand = New SqlCommand(SQL, Me.objcnn, tran)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@No", Me.mskNO.Text.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@BmNo", Me.cmbBmNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@EmployeeNo", Me.cmbEmployeeNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@UserNo", Me.myLogin.UserNo.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@Date", Me.dtpDate.Value)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@Note", Me.txtNote.Text.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@OutSortNo", Me.cmbOutSortNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@ClientNo", Me.mskClientNo.Text.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@ReceivableNo", Me.cmbReceivableNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@MoneySortNo", Me.cmbMoneySortNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@RealSumPrice", CDbl(Me.txtRealSumPrice.Text.ToString.Trim))
            Me.objadp.InsertCommand.Parameters.AddWithValue("@ExchangeRate", CDbl(Me.txtRate.Text.ToString.Trim))
            Me.objadp.InsertCommand.ExecuteNonQuery()

            '添加出库单的日志记录
            mycls.WriteSqlLog(Me.myLogin.UserName, Date.Now, "新增出库单［" & Me.mskNO.Text.ToString.Trim & "］。")

            '添加出库单的行项目
            Try
                ' The null handling matches SaveUpdate: a DBNull quantity or price is stored as 0.
                For Each dtgRow As DataGridViewRow In dtgView.Rows
                    Dim Num As String = dtgRow.Cells("数量").Value.ToString.Trim
                    If dtgRow.Cells("数量").Value Is Nothing OrElse dtgRow.Cells("数量").Value Is System.DBNull.Value Then Num = "0"
                    Dim UnitPrice As String = dtgRow.Cells("单价").Value.ToString.Trim
                    If dtgRow.Cells("单价").Value Is Nothing OrElse dtgRow.Cells("单价").Value Is System.DBNull.Value Then UnitPrice = "0"


                    SQL = "INSERT INTO c_OutItems (OutBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (@OutBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"
                    Me.objadp.InsertCommand = New SqlCommand(SQL, Me.objcnn, tran)
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@OutBillNo", Me.mskNO.Text.ToString.Trim)
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@ProductNo", dtgRow.Cells("产品编号").Value.ToString.Trim())
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@Number", CDec(Num))
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@UnitPrice", CDec(UnitPrice))
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@Note", dtgRow.Cells("备注").Value.ToString.Trim())
                    Me.objadp.InsertCommand.ExecuteNonQuery()
                Next
                ' The commit follows all item inserts. A failure in the loop reaches the inner
                ' Catch, which rolls back the header too.
                tran.Commit()
                MsgBox("保存完成。", MsgBoxStyle.Information, "提示窗口")
                Me.IsEditView = True
                SaveInsert = True
                ' Records the new number so a following update, and the red-cost form in
                ' ToolSave_Click, can find the bill.
                Me.CurrentDisplayBillNo = Me.mskNO.Text.ToString.Trim

                '添加出库单的行项目的日志记录
                mycls.WriteSqlLog(Me.myLogin.UserName, Date.Now, "新增出库单［" & Me.mskNO.Text.ToString.Trim & "］的条目。")
                '设置审核按钮是可用的
                Call SetAuditingBtn()
            Catch ex As Exception
                ' The Connection test keeps a post-commit failure, such as in logging or
                ' SetAuditingBtn, from trying to roll back committed work.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

            End Try
        Catch ex As Exception
            ' The header insert is the most likely failure point here, which is where the
            ' duplicate-number wording applies.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            MsgBox("出库单号有重复。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Creates a reversal bill for the bill shown: a fresh number, the current time, a note naming
    ''' the original bill, the amount negated and every item quantity negated. It runs without a
    ''' transaction, so each statement stands on its own.
    ''' </summary>
    Private Sub RedInsert()
        Try
            If Me.objcnn.State = ConnectionState.Closed Then
                Me.objcnn.ConnectionString = Me.cnnTxt
                Me.objcnn.Open()
            End If
            ' The permission check comes after the connection is opened and before any number is
            ' generated or row written.
            If Not Me.myLogin.Impower("NewOutBill") Then
                MsgBox("当前用户［" & Me.myLogin.UserName.Trim & "］无权新建出库单。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            Dim strSQL As String = "select max(No) as no from c_OutBill where bmno='" & Me.cmbBmNo.SelectedValue.ToString().Replace("'", "''") & "'"
            ' Same numbering as the double-click handler, but the result goes to a new bill and
            ' the number box is left alone.
            Dim NewNO As String = mycls.GetNO(strSQL, mycls.GetLongSet("OutNo"))
            If NoIsError(NewNO) Then
                NewNO = Me.cmbBmNo.SelectedValue.ToString.Trim & NewNO.Trim.Substring(2, NewNO.Length - 2)
            End If

            Dim SQL As String = "INSERT INTO c_OutBill (No, BmNo, EmployeeNo,UserNo ,Date, Note, OutSortNo, ClientNO, ReceivableNo,MoneySortNo,RealSumPrice,ExchangeRate, RowGuid) VALUES (@No, @BmNo, @EmployeeNo, @UserNo, @Date, @Note, @OutSortNo, @ClientNo, @ReceivableNo, @MoneySortNo, @RealSumPrice, @ExchangeRate, NEWID())"
            Me.objadp.InsertCommand = New SqlCommand(SQL, Me.objcnn)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@No", NewNO.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@BmNo", Me.cmbBmNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@EmployeeNo", Me.cmbEmployeeNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@UserNo", Me.myLogin.UserNo.Trim)
            ' The reversal is dated at creation time, not at the date shown in the picker.
            Me.objadp.InsertCommand.Parameters.AddWithValue("@Date", Date.Now)
            ' The note links the reversal to the bill it reverses through CurrentDisplayBillNo.
            Me.objadp.InsertCommand.Parameters.AddWithValue("@Note", "红字冲帐。对应出库单为：" & Me.CurrentDisplayBillNo.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@OutSortNo", Me.cmbOutSortNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@ClientNo", Me.mskClientNo.Text.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@ReceivableNo", Me.cmbReceivableNo.SelectedValue.ToString.Trim)
            Me.objadp.InsertCommand.Parameters.AddWithValue("@MoneySortNo", Me.cmbMoneySortNo.SelectedValue.ToString.Trim)
            ' The total is negated, for example 60.00 becomes -60.00, so it offsets the original
            ' bill.
            Me.objadp.InsertCommand.Parameters.AddWithValue("@RealSumPrice", -CDbl(Me.txtRealSumPrice.Text.ToString.Trim))
            Me.objadp.InsertCommand.Parameters.AddWithValue("@ExchangeRate", CDbl(Me.txtRate.Text.ToString.Trim))
            Me.objadp.InsertCommand.ExecuteNonQuery()

            '添加出库单的日志记录
            mycls.WriteSqlLog(Me.myLogin.UserName, Date.Now, "新增红字冲帐出库单［" & NewNO.Trim & "］。")

            '添加出库单的行项目
            Try
                For Each dtgRow As DataGridViewRow In dtgView.Rows
                    ' Reversal negates each quantity, while the unit price stays as it
                    ' is. For example, 5 at 12.00 becomes -5 at 12.00, a line amount of -60.00.
                    Dim Num As String = dtgRow.Cells("数量").Value.ToString.Trim
                    If dtgRow.Cells("数量").Value Is Nothing OrElse dtgRow.Cells("数量").Value Is System.DBNull.Value Then Num = "0"
                    Dim UnitPrice As String = dtgRow.Cells("单价").Value.ToString.Trim
                    If dtgRow.Cells("单价").Value Is Nothing OrElse dtgRow.Cells("单价").Value Is System.DBNull.Value Then UnitPrice = "0"
                    SQL = "INSERT INTO c_OutItems (OutBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (@OutBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"
                    ' This command has no transaction. If a later row fails, the header and the
                    ' earlier items remain stored.
                    Me.objadp.InsertCommand = New SqlCommand(SQL, Me.objcnn)
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@OutBillNo", NewNO.Trim)
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@ProductNo", dtgRow.Cells("产品编号").Value.ToString.Trim())
                    ' The negated quantity is the only value that differs from the original row.
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@Number", -CDec(Num))
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@UnitPrice", CDec(UnitPrice))
                    Me.objadp.InsertCommand.Parameters.AddWithValue("@Note", dtgRow.Cells("备注").Value.ToString.Trim())
                    Me.objadp.InsertCommand.ExecuteNonQuery()
                Next
                MsgBox("自动生成完成，请核对并审核。", MsgBoxStyle.Information, "提示窗口")
                '添加出库单的行项目的日志记录
                mycls.WriteSqlLog(Me.myLogin.UserName, Date.Now, "新增红字冲帐出库单［" & NewNO.Trim & "］的条目。")

                ' The new reversal bill opens in its own form, which shares the login, helper and
                ' connection with this one.
                Dim redBill As New OutBill(Me.myLogin, NewNO.Trim, Me.mycls, Me.objcnn)
                redBill.Show()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

            End Try
        Catch ex As Exception
            ' No rollback here, because nothing in this method runs inside a transaction.
            MsgBox("出库单号有重复。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs every check even after one fails, so all error marks are refreshed in one pass. Returns
    ''' True when any check fails or anything throws.
    ''' </summary>
    Private Function IsAllRowErrorAndOtherError()
        Dim mbool As Boolean = False
        Try
            ' Every row is checked, and one failing row marks the whole save as invalid.
            For Each gridRow As DataGridViewRow In Me.dtgView.Rows '判断未修改过的行中有没有不正确的行数据
                If IsRowError(gridRow) Then
                    mbool = True
                End If
            Next

            ' The client number is validated by looking it up through ClientSet and reading isOK.
            Dim myClt As New Client.Share.ClientSet(Me.mskClientNo.Text.ToString.Trim, Me.mycls, Me.objcnn)
            If Not myClt.isOK Then
                Me.ErrPro.SetError(Me.mskClientNo, "无效的客户编号。")
                mbool = True
            Else
                Me.ErrPro.SetError(Me.mskClientNo, "")
            End If

            If Me.cmbOutSortNo.SelectedValue Is Nothing Then
                Me.ErrPro.SetError(Me.cmbOutSortNo, "请选择出库类别。")
                mbool = True
            Else
                Me.ErrPro.SetError(Me.cmbOutSortNo, "")
            End If

            ' An empty number also fails the prefix check below, which then replaces this mark
            ' with the prefix message.
            If Me.mskNO.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.mskNO, "请输入出库单号。")
                mbool = True
            Else
                Me.ErrPro.SetError(Me.mskNO, "")
            End If

            ' Even when the earlier check cleared the mark, a wrong prefix sets it again here. The
            ' last result wins.
            If NoIsError(Me.mskNO.Text.ToString.Trim) = True Then
                Me.ErrPro.SetError(Me.mskNO, "单号的前两位必需为：" & Me.cmbBmNo.SelectedValue.ToString.Trim)
                mbool = True
            Else
                Me.ErrPro.SetError(Me.mskNO, "")
            End If

            ' These lookups are tested by their displayed text, while others are tested by
            ' SelectedValue being Nothing.
            If Me.cmbReceivableNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbReceivableNo, "请选择收款方式。")
                mbool = True
            Else
                Me.ErrPro.SetError(Me.cmbReceivableNo, "")
            End If

            If Me.cmbMoneySortNo.SelectedValue Is Nothing Then
                Me.ErrPro.SetError(Me.cmbMoneySortNo, "请选择币别。")
                mbool = True
            Else
                Me.ErrPro.SetError(Me.cmbMoneySortNo, "")
            End If

            If Me.cmbBmNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbBmNo, "请选择出库部门。")
                mbool = True
            Else
                Me.ErrPro.SetError(Me.cmbBmNo, "")
            End If

            If Me.cmbEmployeeNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbEmployeeNo, "请选择出货人。")
                mbool = True
            Else
                Me.ErrPro.SetError(Me.cmbEmployeeNo, "")
            End If

            ' This is checked even though the save writes the logged-in user's number rather than
            ' this combo's value.
            If Me.cmbUserNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbUserNo, "请选择操作人。")
                mbool = True
            Else
                Me.ErrPro.SetError(Me.cmbUserNo, "")
            End If

            ' The exchange rate is checked only by trying CDbl. The total is not checked here, so
            ' bad total text fails later during the save.
            Try
                Dim m As Double = CDbl(Me.txtRate.Text.ToString.Trim)
            Catch ex As Exception
                MsgBox("汇率无效。", MsgBoxStyle.Exclamation, "提示窗口")
                mbool = True
            End Try


        Catch ex As Exception
            ' Any exception counts as invalid input, which blocks the save.
            mbool = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return mbool
    End Function

    ''' <summary>
    ''' Deletes grid rows whose product number and name are both empty, but only when the quantity
    ''' is also missing, empty or zero. A blank row with a quantity stays and is left to validation.
    ''' </summary>
    Private Sub DelErrOrRows()
        Try
            ' Moving focus off the grid and calling EndEdit commits any cell still being edited,
            ' so the checks read current values.
            Me.mskNO.Focus()
            Me.dtgView.EndEdit()
            Dim i As Integer = 0
            ' The loop runs backwards so that deleting a row does not shift the rows not yet
            ' visited.
            For i = Me.dtgView.Rows.Count - 1 To 0 Step -1
                Dim dtgRow As DataGridViewRow = Me.dtgView.Rows(i)
                If dtgRow.Cells("产品编号").Value.ToString.Trim = String.Empty AndAlso dtgRow.Cells("产品名称").Value.ToString.Trim = String.Empty Then    '即行为不完整行
                    If dtgRow.Cells("数量").Value Is Nothing OrElse _
                     dtgRow.Cells("数量").Value.ToString.Trim = String.Empty OrElse _
                     dtgRow.Cells("数量").Value = 0 Then  '当为不完整行时，如果同时"未填写数量"，则删除此行；否则不能删此行。
                        ' Deletion goes through the shared data helper, which receives the grid
                        ' and the row to remove.
                        Meclass.Share.Data.DeleteLines(Me.dtgView, Meclass.Share.Data.BoundLines({dtgRow}))
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Clears the note's error mark as soon as the note has text; clearing the text does not set it
    ''' again.
    ''' </summary>
    Private Sub txtNote_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNote.TextChanged
        If Me.txtNote.Text.ToString.Trim <> String.Empty Then Me.ErrPro.SetError(Me.txtNote, "")
    End Sub

    ''' <summary>
    ''' A temporary TextBox, seeded with the current number, passes the number into the search
    ''' dialog and the chosen number back out.
    ''' </summary>
    Private Sub ToolGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolGoto.Click
        Try
            Dim mText As New TextBox
            mText.Text = Me.CurrentDisplayBillNo
            Dim ff As New Meclass.FindDan(mText)
            ff.ShowDialog()

            ' An empty result, for example when the dialog is closed with the box cleared, leaves
            ' the shown bill unchanged.
            If mText IsNot Nothing AndAlso mText.Text <> String.Empty Then
                Call DisplayOutBill(mText.Text.ToString.Trim)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
