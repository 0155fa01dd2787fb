' Saves an inbound bill as a header row plus one item row per grid row, and builds a reversal bill
' whose item quantities are negated. It also validates the form, loads a stored bill into the
' controls, and switches the toolbar and menus between the audited and editable states. All
' database work goes through the shared objcnn, which is opened on demand from cnnTxt. The
' statements run through objadp, whose InsertCommand or SelectCommand is replaced for each
' statement, and a loaded header lands in the objds table "danMan". After a save or a load,
' CurrentDisplayBillNo names the bill on screen and SetAuditingBtn is called, so that enablement
' follows the pic visibility set by DisplayAuditing.
Imports System.Data.SqlClient

Partial Public Class InBill
    Inherits System.Windows.Forms.Form

#Region "保存"
    ''' <summary>
    ''' Inserts the header and then every grid line under one SqlTransaction, so a failed line also
    ''' undoes the header. On success the form switches to edit mode for the new bill number.
    ''' </summary>
    Private Sub SaveInsert()
        Dim tran As SqlClient.SqlTransaction = Nothing
        Try
            ' The connection string is assigned only while the connection is closed, because it
            ' can't be changed on an open connection.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If

            ' RowGuid is not a parameter; the server fills it with NEWID() for each inserted row.
            Dim str As String = "INSERT INTO c_InBill (No, BmNo, EmployeeNo,UserNo ,Date, Note, InSortNo, ProvideNo, PayableNo,MoneySortNo,ExchangeRate, RowGuid) " & _
                "VALUES (@No, @BmNo, @EmployeeNo, @UserNo, @Date, @Note, @InSortNo, @ProvideNo, @PayableNo, @MoneySortNo, @ExchangeRate, NEWID())"
            ' The transaction is started before any command is built. Every command below gets
            ' tran passed in, because SqlClient refuses to run a command on a connection with a
            ' pending local transaction unless it is enlisted in it.
            tran = objcnn.BeginTransaction()
            objadp.InsertCommand = New SqlClient.SqlCommand(str, objcnn, tran)
            With objadp.InsertCommand.Parameters
                .AddWithValue("@No", mskNO.Text.ToString.Trim)
                .AddWithValue("@BmNo", cmbBmNo.SelectedValue.ToString.Trim)
                .AddWithValue("@EmployeeNo", cmbEmployeeNo.SelectedValue.ToString.Trim)
                .AddWithValue("@UserNo", myLogin.UserNo.Trim)
                .AddWithValue("@Date", dtpDate.Value)
                .AddWithValue("@Note", txtNote.Text.ToString.Trim)
                .AddWithValue("@InSortNo", cmbInSortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@ProvideNo", mskProvideNo.Text.ToString.Trim)
                .AddWithValue("@PayableNo", cmbPayableNo.SelectedValue.ToString.Trim)
                .AddWithValue("@MoneySortNo", cmbMoneySortNo.SelectedValue.ToString.Trim)
                ' CDbl throws on rate text that isn't numeric. That exception reaches the outer
                ' handler, which rolls back and shows its message.
                .AddWithValue("@ExchangeRate", CDbl(txtRate.Text.ToString.Trim))
            End With
            objadp.InsertCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(myLogin.UserName, DateTime.Now, "新增入库单［" & mskNO.Text.ToString.Trim & "］。")

            ' Failures past this point show the raw message. The header saved above is rolled back.
            Try

                Dim r As DataGridViewRow
                Dim NumberStr As String
                Dim PriceStr As String
                ' Each grid row becomes one c_InItems row keyed by the header's bill number taken
                ' from mskNO, so the header and its lines share the same No.
                For Each r In dtgView.Rows


                    NumberStr = r.Cells("数量").Value.ToString.Trim
                    ' A Nothing or DBNull quantity is stored as "0". Quantity and price are passed
                    ' as strings, and the server converts them to the column types.
                    If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value Is System.DBNull.Value Then
                        NumberStr = "0"
                    End If

                    PriceStr = r.Cells("单价").Value.ToString.Trim
                    If r.Cells("单价").Value Is Nothing OrElse r.Cells("单价").Value Is System.DBNull.Value Then
                        PriceStr = "0"
                    End If


                    str = "INSERT INTO c_InItems (InBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES " & _
                        "(@InBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"
                    ' A fresh command is built for each row, with its own parameter set, so
                    ' parameters from the previous row never carry over. Each one is enlisted in
                    ' the same tran.
                    objadp.InsertCommand = New SqlClient.SqlCommand(str, objcnn, tran)
                    With objadp.InsertCommand.Parameters
                        .AddWithValue("@InBillNo", mskNO.Text.ToString.Trim)
                        .AddWithValue("@ProductNo", r.Cells("产品编号").Value.ToString.Trim)
                        .AddWithValue("@Number", NumberStr)
                        .AddWithValue("@UnitPrice", PriceStr)
                        .AddWithValue("@Note", r.Cells("备注").Value.ToString.Trim)
                    End With
                    objadp.InsertCommand.ExecuteNonQuery()

                   
                Next

                ' The commit happens only after every line has been inserted, so the header and
                ' its lines appear together or not at all.
                tran.Commit()
                MsgBox("保存完成。", MsgBoxStyle.Information, "提示窗口")

                ' Setting the edit state and CurrentDisplayBillNo here lets refresh, audit and
                ' void act on the bill that was just saved.
                IsEditView = True          '新建数据后，把窗体状态改为编辑状态。
                CurrentDisplayBillNo = mskNO.Text.ToString.Trim
                mycls.WriteSqlLog(myLogin.UserName, DateTime.Now, "新增入库单［" & mskNO.Text.ToString.Trim & "］的条目。")
                SetAuditingBtn() '设置工具条的状态

            Catch ex As Exception
                ' SqlTransaction.Connection becomes Nothing after a commit or rollback. This guard
                ' therefore skips the rollback when the failure comes after Commit, for example in
                ' the message box or the log call.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        Catch ex As Exception
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            ' Any failure while opening the connection or inserting the header is reported with
            ' the duplicate-number text, followed by the raw exception message.
            MsgBox("入库单号有重复。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region


#Region "自动生成红字冲帐"

    ''' <summary>
    ''' 自动生成红字冲帐
    ''' </summary>
    Private Sub RedInsert()
        ' Creates a reversal of the bill shown on screen. The new bill gets a new number, the
        ' current date, a note naming the original, and one line per grid row with the quantity
        ' sign flipped. Statements here run without a transaction, each taking effect on its own.
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If

            '权限验证
            If myLogin.Impower("NewInBill") = False Then
                MsgBox("当前用户［" & myLogin.UserName.Trim & "］无权新建入库单红字冲帐。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            ' A reversal is built only for an audited bill. For such a bill, SetAuditingBtn has
            ' made the product, quantity and price columns read-only, which keeps cell edits out
            ' of the grid values copied below.
            If Share.IsAuditingInBill(CurrentDisplayBillNo.Trim, mycls, objcnn) = False Then
                MsgBox("当前的单据没有被审核，不能自动生成红字冲帐。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            Dim No As String
            ' GetNO receives the query for the highest existing No within the selected department,
            ' plus the value GetLongSet returns for "InNo", and yields the number for the reversal
            ' bill.
            No = mycls.GetNO("select max(No) as no from c_InBill where bmno='" & cmbBmNo.SelectedValue.ToString & "'", mycls.GetLongSet("InNo"))
            ' This replaces the first two characters with the selected department's number, e.g.
            ' "XX0012" with BmNo "A1" becomes "A10012". No must have at least two characters, or
            ' Substring throws.
            If NoIsError(No) Then
                No = cmbBmNo.SelectedValue.ToString.Trim & No.Trim.Substring(2, No.Length - 2)
            End If

            Dim str As String = "INSERT INTO c_InBill (No, BmNo, EmployeeNo,UserNo ,Date, Note, InSortNo, ProvideNo, PayableNo,MoneySortNo,ExchangeRate, RowGuid) " & _
                "VALUES (@No, @BmNo, @EmployeeNo, @UserNo, @Date, @Note, @InSortNo, @ProvideNo, @PayableNo, @MoneySortNo, @ExchangeRate, NEWID())"
            objadp.InsertCommand = New SqlClient.SqlCommand(str, objcnn)
            With objadp.InsertCommand.Parameters
                .AddWithValue("@No", No.ToString.Trim)
                .AddWithValue("@BmNo", cmbBmNo.SelectedValue.ToString.Trim)
                .AddWithValue("@EmployeeNo", cmbEmployeeNo.SelectedValue.ToString.Trim)
                .AddWithValue("@UserNo", myLogin.UserNo.Trim)
                ' The reversal is dated now rather than with the original bill's date. Its note
                ' records CurrentDisplayBillNo, so the two bills can be matched later.
                .AddWithValue("@Date", DateTime.Now)
                .AddWithValue("@Note", "红字冲帐，相关的入库单号为：" & CurrentDisplayBillNo.Trim)
                .AddWithValue("@InSortNo", cmbInSortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@ProvideNo", mskProvideNo.Text.ToString.Trim)
                .AddWithValue("@PayableNo", cmbPayableNo.SelectedValue.ToString.Trim)
                .AddWithValue("@MoneySortNo", cmbMoneySortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@ExchangeRate", CDbl(txtRate.Text.ToString.Trim))
            End With
            objadp.InsertCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(myLogin.UserName, DateTime.Now, "新增红字冲帐入库单［" & No.ToString.Trim & "］。")

            Try

                Dim r As DataGridViewRow
                Dim NumberStr As String
                Dim PriceStr As String
                For Each r In dtgView.Rows


                    ' The quantity is negated, so "5" is written as "-5" and "-5" as "5". The
                    ' price keeps its sign, so each reversal line's amount is the negative of the
                    ' original line's amount.
                    NumberStr = (-Val(r.Cells("数量").Value.ToString.Trim)).ToString
                    If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value Is System.DBNull.Value Then
                        NumberStr = "0"
                    End If

                    ' A Nothing or DBNull price becomes "0"; any other price is copied unchanged,
                    ' as the existing note on the quantity explains.
                    PriceStr = r.Cells("单价").Value.ToString.Trim
                    If r.Cells("单价").Value Is Nothing OrElse r.Cells("单价").Value Is System.DBNull.Value Then
                        PriceStr = "0"
                    End If


                    str = "INSERT INTO c_InItems (InBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES " & _
                        "(@InBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"
                    objadp.InsertCommand = New SqlClient.SqlCommand(str, objcnn)
                    With objadp.InsertCommand.Parameters
                        ' The lines are keyed by the newly generated No, not by mskNO, which still
                        ' shows the original bill.
                        .AddWithValue("@InBillNo", No.ToString.Trim)
                        .AddWithValue("@ProductNo", r.Cells("产品编号").Value.ToString.Trim)
                        .AddWithValue("@Number", NumberStr)
                        .AddWithValue("@UnitPrice", PriceStr)
                        .AddWithValue("@Note", r.Cells("备注").Value.ToString.Trim)
                    End With
                    objadp.InsertCommand.ExecuteNonQuery()


                Next

                MsgBox("自动生成红字冲帐保存完成，请核对并审核。", MsgBoxStyle.Information, "提示窗口")

                mycls.WriteSqlLog(myLogin.UserName, DateTime.Now, "新增红字冲帐入库单［" & No.ToString.Trim & "］的条目。")

                ' A second InBill form is built with the new number and the shared objcnn, then
                ' shown, while this form stays on the original bill.
                Dim fm As New InBill(myLogin, No.Trim, mycls, objcnn)
                fm.Show()

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        Catch ex As Exception
            ' Failures before the lines are written, such as the rights check, opening the
            ' connection or the header insert, are all reported with the duplicate-number text
            ' plus the raw message.
            MsgBox("入库单号有重复。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "数量为负数的设置为红字"

    ''' <summary>
    ''' 数量为负数的设置为红字
    ''' </summary>
    Private Sub RedSet()
        ' Gives each grid row a red font when its quantity is below zero and black otherwise. Rows
        ' whose quantity is DBNull keep whatever colour they had.
        Try
            If dtgView.Rows.Count > 0 Then
                Dim r As DataGridViewRow
                For Each r In dtgView.Rows
                    If r.Cells("数量").Value IsNot System.DBNull.Value Then   '不为DBNull的，才进行比较。
                        ' The cell value is compared through late binding. A value that can't be
                        ' compared with a number throws, the loop stops, and later rows keep their
                        ' old colour.
                        If r.Cells("数量").Value < 0 Then
                            r.DefaultCellStyle.ForeColor = Color.Red
                        Else
                            r.DefaultCellStyle.ForeColor = Color.Black
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "是否全部出错，以及表中是否有其它值"

    ''' <summary>
    ''' 是否全部出错，以及表中是否有其它值
    ''' </summary>
    Private Function IsAllRowErrorAndOtherError()
        ' True means the bill must not be saved. Each check runs even after an earlier one fails,
        ' so every control's error mark is set or cleared in one pass. The function has no return
        ' type, so callers receive the Boolean as an Object.
        Dim result As Boolean = False            '默认值False正常。

        Try

            Dim r As DataGridViewRow
            For Each r In dtgView.Rows
                ' Every row is passed to IsRowError, not only the rows up to the first failure;
                ' any flagged row makes the result True.
                If (IsRowError(r) = True) Then            '只要有一行出错，即不做任何操作。
                    result = True
                End If
            Next

            '验证供应商编号
            Dim Pset As New Provide.Share.ProvideSet(mskProvideNo.Text.ToString.Trim, mycls, objcnn)
            ' The supplier number counts as valid only when ProvideSet reports isOk for the
            ' trimmed text in mskProvideNo.
            If Not Pset.isOk Then
                ErrPro.SetError(mskProvideNo, "无效的供应商编号。")                    '显示出错的原因。
                result = True
            Else
                ErrPro.SetError(mskProvideNo, "")                    '清除出错的原因。
            End If

            ' The entry category and the currency are checked through SelectedValue, while the
            ' payment method, department, receiver and operator further down are checked through
            ' their displayed Text.
            If cmbInSortNo.SelectedValue Is Nothing Then
                ErrPro.SetError(cmbInSortNo, "请选择入库类别。")                    '显示出错的原因。
                result = True
            Else
                ErrPro.SetError(cmbInSortNo, "")                    '清除出错的原因。
            End If

            If mskNO.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(mskNO, "请输入入库单号。")                    '显示出错的原因。
                result = True
            Else
                ErrPro.SetError(mskNO, "")                    '清除出错的原因。
            End If

            ' Applies the department-prefix rule through NoIsError, the same rule RedInsert
            ' repairs on generated numbers. Its SetError call replaces whatever the empty check
            ' above left on mskNO.
            If NoIsError(mskNO.Text.ToString.Trim) Then
                ErrPro.SetError(mskNO, "单号的前两位必需为：" & cmbBmNo.SelectedValue.ToString.Trim)
                result = True
            Else
                ErrPro.SetError(mskNO, "")
            End If

            If cmbPayableNo.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(cmbPayableNo, "请选择付款方式。")                    '显示出错的原因。
                result = True
            Else
                ErrPro.SetError(cmbPayableNo, "")                    '清除出错的原因。
            End If

            If cmbMoneySortNo.SelectedValue Is Nothing Then
                ErrPro.SetError(cmbMoneySortNo, "请选择币别。")                    '显示出错的原因。
                result = True
            Else
                ErrPro.SetError(cmbMoneySortNo, "")                    '清除出错的原因。
            End If

            If cmbBmNo.Text.ToString.Trim = String.Empty Then      '入库部门
                ErrPro.SetError(cmbBmNo, "请选择入库部门。")                    '显示出错的原因。
                result = True
            Else
                ErrPro.SetError(cmbBmNo, "")                    '清除出错的原因。
            End If

            If cmbEmployeeNo.Text.ToString.Trim = String.Empty Then      '收货人
                ErrPro.SetError(cmbEmployeeNo, "请选择收货人。")                    '显示出错的原因。
                result = True
            Else
                ErrPro.SetError(cmbEmployeeNo, "")                    '清除出错的原因。
            End If

            If cmbUserNo.Text.ToString.Trim = String.Empty Then      '操作人
                ErrPro.SetError(cmbUserNo, "请选择操作人。")                    '显示出错的原因。
                result = True
                ' Exit Try here only jumps straight to the Return, because this is the last check.
                Exit Try
            Else
                ErrPro.SetError(cmbUserNo, "")                    '清除出错的原因。
            End If

        Catch ex As Exception
            ' An exception during validation counts as invalid, so the caller is told not to
            ' proceed.
            result = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return result

    End Function
#End Region

#Region "删除错误行和空行"

    Private Sub DelErrOrRows()
        Try
            mskNO.Focus()                  '把焦点放到其它文体控件上，以激活dtgView中刚写入的内容。这一步不可省略。
            dtgView.EndEdit()              '失去焦点。

            Dim i As Integer = 0
            i = dtgView.Rows.Count - 1
            ' The loop runs from the last row to the first, so removing a row never shifts the
            ' indexes that are still to be visited.
            For i = dtgView.Rows.Count - 1 To 0 Step -1                       '把错误的，真空的删除。
                Dim r As DataGridViewRow = dtgView.Rows(i)
                ' A row is removed only when both the product number and the product name are
                ' blank.
                If r.Cells("产品编号").Value.ToString.Trim = String.Empty AndAlso r.Cells("产品名称").Value.ToString.Trim = String.Empty Then      '真空行
                    ' OrElse short-circuits, so the comparison with 0 runs only on a value that is
                    ' neither Nothing nor blank text. A row with no product but a non-zero
                    ' quantity is kept.
                    If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value.ToString.Trim = String.Empty OrElse r.Cells("数量").Value = 0 Then     '如果数量有误，也删除。
                        Meclass.Share.Data.DeleteLines(dtgView, Meclass.Share.Data.BoundLines({r}))
                    End If
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' This handler only clears the note's error mark once text is present; it never sets one.
    ''' </summary>
    Private Sub txtNote_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNote.TextChanged
        If txtNote.Text.ToString.Trim <> String.Empty Then
            ErrPro.SetError(txtNote, "")           '只用于在Errpro中清除出错原因。
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a bill number in the FindDan dialog and then loads that bill.
    ''' </summary>
    Private Sub ToolGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolGoto.Click
        Try

            ' The TextBox serves as an in/out value for FindDan: it is prefilled with the current
            ' number and read back after the dialog closes. Empty text means nothing is loaded.
            Dim testBox As New TextBox        '公用的文本控件
            testBox.Text = CurrentDisplayBillNo                   '公用的值

            Dim fm As New Meclass.FindDan(testBox)
            fm.ShowDialog()

            If testBox Is Nothing OrElse testBox.Text = String.Empty Then
                Exit Try
            End If

            DisplayInBill(testBox.Text.ToString.Trim)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a bill in two steps. A rights-filtered query on InList first confirms the user may see
    ''' the number; only then are the c_inBill header, the lines (through FilldtgView) and the audit
    ''' and button state loaded.
    ''' </summary>
    Private Sub DisplayInBill(ByVal InNo As String)
        Try

            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If

            '先权限验证。
            Dim str As String
            ' With a single parameter, IN acts as an equality test. Share.SqlAddListImpowerWhere
            ' then extends this statement with the user's visibility conditions.
            str = "select 入库单号 from InList WHERE 入库单号 IN (@InNo) "
            str = Share.SqlAddListImpowerWhere(myLogin, str)

            Dim dt As New DataTable
            objadp.SelectCommand = New SqlClient.SqlCommand(str, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            objadp.Fill(dt)
            If dt.Rows.Count = 0 Then
                MsgBox("无权查看此入库单［" & InNo.Trim & "］。或没有此入库单号。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If

            str = " select No,bmNo,EmployeeNo,UserNo,Date,Note,InSortNo,Auditing,auditingDate,AuditingUserNo,Complete,ProvideNo,PayableNo,MoneySortNo,ExchangeRate from c_inBill " & _
                   "where No=@InNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(str, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            ' The old "danMan" rows are cleared first, because Fill adds to an existing table and
            ' Rows(0) below must be the bill being loaded.
            If objds.Tables("danMan") IsNot Nothing Then            '以保证只有一个
                objds.Tables("danMan").Clear()
            End If
            objadp.Fill(objds, "danMan")

            If objds.Tables("danMan").Rows.Count > 0 Then
                cmbBmNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("bmNo").ToString.Trim
                cmbEmployeeNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("EmployeeNo").ToString.Trim

                txtNote.Text = objds.Tables("danMan").Rows(0).Item("Note").ToString.Trim
                mskNO.Text = objds.Tables("danMan").Rows(0).Item("No").ToString.Trim
                dtpDate.Value = objds.Tables("danMan").Rows(0).Item("Date")

                ' An empty AuditingUserNo means the bill is not audited, and the "No" sentinel
                ' makes DisplayAuditing hide the audit marks.
                If objds.Tables("danMan").Rows(0).Item("AuditingUserNo").ToString.Trim = String.Empty Then
                    DisplayAuditing(DateTime.Now, "No")
                Else
                    Dim aa As DateTime = objds.Tables("danMan").Rows(0).Item("auditingDate")
                    Dim bb As String = objds.Tables("danMan").Rows(0).Item("AuditingUserNo").ToString.Trim
                    DisplayAuditing(aa, bb)
                End If
                cmbInSortNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("InSortNo")
                txtComp.Text = objds.Tables("danMan").Rows(0).Item("Complete").ToString.Trim

                cmbPayableNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("PayableNo").ToString.Trim
                cmbMoneySortNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("MoneySortNo").ToString.Trim
                txtRate.Text = objds.Tables("danMan").Rows(0).Item("ExchangeRate").ToString.Trim
                cmbUserNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("UserNO").ToString.Trim

                Dim ProvideNoText As String
                ProvideNoText = objds.Tables("danMan").Rows(0).Item("ProvideNo").ToString.Trim
                Dim ProvideSet As New Provide.Share.ProvideSet(ProvideNoText, mycls, objcnn)
                mskProvideNo.Text = ProvideNoText.Trim
                ' The supplier name and contact are written only when ProvideSet finds the
                ' supplier number.
                If ProvideSet.isOk Then
                    txtProvideName.Text = ProvideSet.ProvideName.Trim
                    txtLinkMan.Text = ProvideSet.LinkMan.Trim
                End If

                FilldtgView(InNo)
                CurrentDisplayBillNo = InNo.Trim
                IsEditView = True
                ' SetAuditingBtn runs after DisplayAuditing, because it reads pic.Visible to
                ' decide whether the bill is locked.
                SetAuditingBtn()
                ' Exit Sub skips the not-found message below, which is reached when the rights
                ' query matched but c_inBill returned no header row.
                Exit Sub
            End If

            MsgBox("没有找到要显示的入库单［" & InNo.Trim & "］，或者对该单没有查看权限。", MsgBoxStyle.Exclamation, "提示窗口")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the current bill from the database. After a void, CurrentDisplayBillNo is an empty
    ''' string rather than Nothing, so this call ends in the not-found message.
    ''' </summary>
    Private Sub ToolRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolRefresh.Click
        If CurrentDisplayBillNo IsNot Nothing Then
            DisplayInBill(CurrentDisplayBillNo)
        End If
    End Sub

#Region "删除单据"

    ''' <summary>
    ''' Voids the bill on screen after a Yes answer; No is the default button. The form is reset
    ''' only when Share.DeleteInBill returns True.
    ''' </summary>
    Private Sub 废除当前单据ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 废除当前单据ToolStripMenuItem.Click

        If CurrentDisplayBillNo Is Nothing OrElse CurrentDisplayBillNo.ToString.Trim = String.Empty Then
            Exit Sub
        End If

        '根据CurrentDisplayBillNo，删除此单据。此为废除单据，不真删，并放在废除单据列表中。
        '如果要真删，要判断是否有权限。
        If MessageBox.Show("确定要删除入库单［" & CurrentDisplayBillNo & "］吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
            If Share.DeleteInBill(myLogin, CurrentDisplayBillNo, True, True, objcnn) Then
                ' The reset runs only when the "Items" table exists. SumJe recalculates totals
                ' after the lines are cleared, and emptying CurrentDisplayBillNo makes the check
                ' at the top stop a second void.
                If objds.Tables("Items") IsNot Nothing Then
                    dtgView.CurrentCell = Nothing      '先结束表格中的编辑，再清空条目。
                    objds.Tables("Items").Clear()
                    SumJe()
                    mskNO.Text = String.Empty
                    CurrentDisplayBillNo = String.Empty
                    IsEditView = False
                    mskProvideNo.Text = String.Empty
                    txtProvideName.Text = String.Empty
                    txtLinkMan.Text = String.Empty
                    txtNote.Text = String.Empty
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' On a successful audit, the audit marks show the current time and user; on failure they are
    ''' hidden. SetAuditingBtn then locks or unlocks editing to match.
    ''' </summary>
    Private Sub 审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 审核ToolStripMenuItem.Click
        If CurrentDisplayBillNo Is Nothing Then
            Exit Sub
        End If

        If Share.AuditingInBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) Then
            DisplayAuditing(DateTime.Now, myLogin.UserNo)
            MsgBox("审核成功。此单据不能再修改。", MsgBoxStyle.Information, "提示窗口")
        Else
            DisplayAuditing(DateTime.Now, "No")
        End If

        SetAuditingBtn()       '设置审核按钮
    End Sub

    ''' <summary>
    ''' "NO" in any letter case is the sentinel that hides the picture, time and auditor. Any other
    ''' value is shown as the auditor and set as the SelectedValue of cmbAuditingUserNo. pic.Visible
    ''' is the only audited flag that SetAuditingBtn reads.
    ''' </summary>
    Private Sub DisplayAuditing(ByVal AuditingDate As DateTime, ByVal AuditingUserNo As String)
        If AuditingUserNo.Trim.ToUpper = "NO" Then
            pic.Visible = False
            AuditingTime.Visible = False
            cmbAuditingUserNo.Visible = False
        Else
            pic.Visible = True
            AuditingTime.Visible = True
            cmbAuditingUserNo.Visible = True

            AuditingTime.Text = AuditingDate.ToString
            cmbAuditingUserNo.SelectedValue = AuditingUserNo
        End If

    End Sub

    ''' <summary>
    ''' When pic is visible, audit is disabled, unaudit is enabled, saving and row tools are
    ''' disabled, mskNO is disabled, and the product, quantity and price columns become read-only.
    ''' Otherwise every one of these is reversed. It must be called after DisplayAuditing.
    ''' </summary>
    Private Sub SetAuditingBtn()
        If pic.Visible = True Then   '已审核。
            审核ToolStripMenuItem.Enabled = False
            反审核ToolStripMenuItem.Enabled = True

            ToolDelete.Enabled = False
            ToolSelect.Enabled = False
            ToolAddRow.Enabled = False
            ToolSave.Enabled = False
            mskNO.Enabled = False
            dtgView.Columns.Item("产品编号").ReadOnly = True
            dtgView.Columns.Item("数量").ReadOnly = True
            dtgView.Columns.Item("单价").ReadOnly = True
            新增行ToolStripMenuItem.Enabled = False
            删除行ToolStripMenuItem1.Enabled = False
            选择ToolStripMenuItem.Enabled = False
            保存ToolStripMenuItem.Enabled = False

        Else                           '未被审核
            审核ToolStripMenuItem.Enabled = True
            反审核ToolStripMenuItem.Enabled = False

            ToolDelete.Enabled = True
            ToolSelect.Enabled = True
            ToolAddRow.Enabled = True
            ToolSave.Enabled = True
            mskNO.Enabled = True
            dtgView.Columns.Item("产品编号").ReadOnly = False
            dtgView.Columns.Item("数量").ReadOnly = False
            dtgView.Columns.Item("单价").ReadOnly = False
            新增行ToolStripMenuItem.Enabled = True
            删除行ToolStripMenuItem1.Enabled = True
            选择ToolStripMenuItem.Enabled = True
            保存ToolStripMenuItem.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The audit marks are hidden only when Share.CancelAuditingInBill succeeds. On failure they
    ''' stay as they were, and SetAuditingBtn just reapplies the current state.
    ''' </summary>
    Private Sub 反审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反审核ToolStripMenuItem.Click
        If CurrentDisplayBillNo Is Nothing Then
            Exit Sub
        End If

        If Share.CancelAuditingInBill(myLogin, CurrentDisplayBillNo, True, mycls, objcnn) Then
            DisplayAuditing(DateTime.Now, "No")
            MsgBox("反审核成功。", MsgBoxStyle.Information, "提示窗口")
        End If
        SetAuditingBtn()       '设置审核按钮
    End Sub

    ''' <summary>
    ''' The context-menu handlers below forward to the toolbar handlers with the same sender and
    ''' arguments, so both entry points share one code path.
    ''' </summary>
    Private Sub 新增行ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 新增行ToolStripMenuItem.Click
        ToolAddRow_Click(sender, e)
    End Sub

    Private Sub 删除行ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 删除行ToolStripMenuItem1.Click
        删除行ToolStripMenuItem_Click(sender, e)
    End Sub

    Private Sub 选择ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 选择ToolStripMenuItem.Click
        ToolSelect_Click(sender, e)
    End Sub

    Private Sub 保存ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 保存ToolStripMenuItem.Click
        ToolSave_Click(sender, e)
    End Sub

    Private Sub 指定到入库单ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 指定到入库单ToolStripMenuItem.Click
        ToolGoto_Click(sender, e)
    End Sub

    Private Sub 刷新ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 刷新ToolStripMenuItem.Click
        ToolRefresh_Click(sender, e)
    End Sub

    Private Sub 全选ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 全选ToolStripMenuItem.Click
        dtgView.SelectAll()
    End Sub

    ''' <summary>
    ''' On success, txtComp shows the processed marker with the current user's name. When
    ''' Share.DisposalBill returns False, the field is left unchanged.
    ''' </summary>
    Private Sub 设置已处理ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 设置已处理ToolStripMenuItem1.Click
        If CurrentDisplayBillNo Is Nothing Then
            Exit Sub
        End If

        If Share.DisposalBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) Then
            txtComp.Text = "已处理［" & myLogin.UserName.Trim & "］"
        End If

    End Sub

End Class
