' Saves, checks, loads, audits and deletes a production order, which is one header row in
' d_ManufactureOrderBill plus its item rows in d_ManufactureOrderItems, all through the shared
' connection objcnn and adapter objadp. CurrentDisplayBillNo holds the number of the order on
' screen: DisplayBill sets it after loading, SaveInsert and SaveUpdate set it after a commit, and
' SaveUpdate uses it as the old key when it rewrites rows. IsAllRowErrorAndOtherError marks bad
' inputs through ErrPro and returns whether any failed, and DelErrOrRows drops blank grid rows.
' Whether pic is visible stands for the audited state: DisplayAuditing sets it and SetAuditingBtn
' reads it to lock or unlock editing, so DisplayAuditing must run before SetAuditingBtn.
Partial Public Class ManufactureOrderBill
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 更新单据
    ''' </summary>
    Private Sub SaveUpdate()
        ' Declared outside the Try so that both catch blocks can reach it. It stays Nothing if the
        ' failure happens before BeginTransaction, and the outer handler checks for that.
        Dim tran As SqlClient.SqlTransaction = Nothing
        Try
            ' Opens the shared connection only when it is closed. An already open connection is
            ' reused as it is.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            '判断单据能不能修改
            Dim Err As New Exception
            ' Both permission and audit checks run before the transaction starts, so a refused or
            ' already audited bill leaves the database untouched.
            If Manufacture.Share.ManufactureOrder.IsCanUpdateBill(myLogin, CurrentDisplayBillNo.Trim, Err, mycls, objcnn) = False Then
                MsgBox(Err.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            '判断单据有没有审核
            If Manufacture.Share.ManufactureOrder.IsAuditingBill(CurrentDisplayBillNo, mycls, objcnn) = True Then
                MsgBox("此单据已审核，不能修改已审核的单据。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            Dim UpdateSql As String

            ' The WHERE clause matches @OldNo, the number that was loaded, while No is set from
            ' the form. This lets the user renumber the order. For example, a bill loaded as AB001
            ' and saved with AB002 in mskNO gets its header row rewritten to AB002.
            UpdateSql = "UPDATE d_ManufactureOrderBill set No =@No,DeliveryAddress=@DeliveryAddress,DeliveryDate=@DeliveryDate,ClientOrderNo=@ClientOrderNo, BmNo =@BmNo, EmployeeNo = @EmployeeNo, Date =@Date, Note = @Note, ManufactureSortNo =@ManufactureSortNo, ClientNo = @ClientNo, ReceivableNo =@ReceivableNo,MoneySortNo=@MoneySortNo,UserNo=@UserNo,ExchangeRate=@ExchangeRate where No=@OldNo"

            ' From here on, the header update and every item statement share this transaction, so
            ' none of them is visible to others until the Commit below.
            tran = objcnn.BeginTransaction()
            objadp.UpdateCommand = New SqlClient.SqlCommand(UpdateSql, objcnn, tran)
            With objadp.UpdateCommand.Parameters
                .AddWithValue("@No", mskNO.Text.ToString.Trim)
                .AddWithValue("@DeliveryAddress", txtDeliveryAddress.Text.ToString.Trim)
                .AddWithValue("@DeliveryDate", dtpDeliveryDate.Value.Date)
                .AddWithValue("@ClientOrderNo", txtClientOrderNo.Text.ToString.Trim)
                .AddWithValue("@BmNo", cmbBmNo.SelectedValue.ToString.Trim)
                .AddWithValue("@EmployeeNo", cmbEmployeeNo.SelectedValue.ToString.Trim)
                .AddWithValue("@Date", dtpDate.Value)
                .AddWithValue("@Note", txtNote.Text.ToString.Trim)
                .AddWithValue("@ManufactureSortNo", cmbManufactureSortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@ClientNo", mskClientNo.Text.ToString.Trim)
                .AddWithValue("@ReceivableNo", cmbReceivableNo.SelectedValue.ToString.Trim)
                .AddWithValue("@MoneySortNo", cmbMoneySortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@UserNo", cmbUserNo.SelectedValue.ToString.Trim)
                ' CDbl throws on text that is not a number. Because this runs before
                ' ExecuteNonQuery, the error goes to the outer handler, which rolls back and shows
                ' its message.
                .AddWithValue("@ExchangeRate", CDbl(txtRate.Text.ToString.Trim()))
                .AddWithValue("@OldNo", CurrentDisplayBillNo.Trim)
            End With
            objadp.UpdateCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(myLogin.UserName, Date.Now, "修改生产定单［" & mskNO.Text.ToString.Trim & "］。")

            ' The header UPDATE, the item DELETE and each INSERT run in one transaction, so a
            ' failure in this block rolls back the header and the item rows together.
            Try

                ' Deletes the old items by the old number, not the number in mskNO. In the AB001
                ' to AB002 example, the AB001 items are removed and every grid row is then
                ' inserted under AB002.
                Dim DelSql As String = "delete from d_ManufactureOrderItems where ManufactureOrderNO=@BillNo"

                objadp.DeleteCommand = New SqlClient.SqlCommand(DelSql, objcnn, tran)
                objadp.DeleteCommand.Parameters.AddWithValue("@BillNo", CurrentDisplayBillNo.Trim)

                objadp.DeleteCommand.ExecuteNonQuery()

                For Each dtgRow As DataGridViewRow In dtgView.Rows

                    ' A cell holding Nothing or DBNull is replaced with "0" so that CDbl gives 0.
                    ' An empty string is not replaced, and CDbl("") throws, which rolls back the
                    ' whole save.
                    Dim m_Count As String = dtgRow.Cells.Item("数量").Value.ToString.Trim

                    If dtgRow.Cells.Item("数量").Value Is Nothing OrElse dtgRow.Cells.Item("数量").Value Is DBNull.Value Then
                        m_Count = "0"
                    End If

                    Dim m_Price As String = dtgRow.Cells.Item("单价").Value.ToString.Trim
                    If dtgRow.Cells.Item("单价").Value Is Nothing OrElse dtgRow.Cells.Item("单价").Value Is DBNull.Value Then
                        m_Price = "0"
                    End If
                    Dim insSql As String
                    insSql = "INSERT INTO d_ManufactureOrderItems (ManufactureOrderNO, ProductNo, Number, UnitPrice, Note, RowGuid)" & _
                    " VALUES (@OrderNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"


                    ' A new command is built for each row because AddWithValue would otherwise add
                    ' a second set of parameters with the same names to a command that is reused.
                    objadp.InsertCommand = New SqlClient.SqlCommand(insSql, objcnn, tran)
                    With objadp.InsertCommand.Parameters
                        .AddWithValue("@OrderNo", mskNO.Text.ToString.Trim)
                        .AddWithValue("@ProductNo", dtgRow.Cells.Item("产品编号").Value.ToString.Trim)
                        .AddWithValue("@Number", CDbl(m_Count))
                        .AddWithValue("@UnitPrice", CDbl(m_Price))
                        .AddWithValue("@Note", dtgRow.Cells.Item("备注").Value.ToString.Trim)
                    End With
                    objadp.InsertCommand.ExecuteNonQuery()

                Next


                ' Commit happens only after every grid row has been inserted. Any exception before
                ' this point skips it and goes to the rollback in the catch.
                tran.Commit()
                MsgBox("修改完成。", MsgBoxStyle.Information, "提示窗口")
                isEditView = True
                ' Moves the tracked number to the saved value, so the next update finds the row
                ' under its new number.
                CurrentDisplayBillNo = mskNO.Text.ToString.Trim()
                mycls.WriteSqlLog(myLogin.UserName, Date.Now, "修改生产定单［" & mskNO.Text.ToString.Trim & "］的条目。")
            Catch ex As Exception
                ' After a transaction has completed or been rolled back, its Connection becomes
                ' Nothing. This check stops Rollback from being called on a transaction that is
                ' already finished.
                If tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        Catch ex As Exception
            ' Catches failures from before the item block, such as a closed connection, a failed
            ' header UPDATE or a bad rate. Every such failure shows the duplicate order number
            ' text followed by the exception message.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            MsgBox("生产定单号有重复。原因请参考：" & vbCr + vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub SaveInsert()
        Dim tran As SqlClient.SqlTransaction = Nothing
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim insSQL1 As String
            ' A failure in this header insert, such as a duplicate No, goes to the outer handler.
            ' An item failure after this point rolls the header row back as well.
            insSQL1 = "INSERT INTO d_ManufactureOrderBill (No,DeliveryAddress,DeliveryDate,ClientOrderNo, BmNo, EmployeeNo,UserNo ,Date, Note, ManufactureSortNo, ClientNO, ReceivableNo,MoneySortNo,ExchangeRate, RowGuid) " & _
                        "VALUES (@No,@DeliveryAddress,@DeliveryDate,@ClientOrderNo, @BmNo, @EmployeeNo,@UserNo,@Date, @Note,@ManufactureSortNo ,@ClientNo, @ReceivableNo,@MoneySortNo,@ExchangeRate, NEWID())"
            ' The header insert and all item inserts share this transaction, so a failed item
            ' removes the new header row too.
            tran = objcnn.BeginTransaction()
            objadp.InsertCommand = New SqlClient.SqlCommand(insSQL1, objcnn, tran)
            With objadp.InsertCommand.Parameters
                .AddWithValue("@No", mskNO.Text.ToString.Trim)
                .AddWithValue("@DeliveryAddress", txtDeliveryAddress.Text.ToString.Trim)
                .AddWithValue("@DeliveryDate", dtpDeliveryDate.Value.Date)
                .AddWithValue("@ClientOrderNo", txtClientOrderNo.Text.ToString.Trim)
                .AddWithValue("@BmNo", cmbBmNo.SelectedValue.ToString.Trim)
                .AddWithValue("@EmployeeNo", cmbEmployeeNo.SelectedValue.ToString.Trim)
                .AddWithValue("@UserNo", cmbUserNo.SelectedValue.ToString.Trim)
                .AddWithValue("@Date", dtpDate.Value)
                .AddWithValue("@Note", txtNote.Text.ToString.Trim)
                .AddWithValue("@ManufactureSortNo", cmbManufactureSortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@ClientNo", mskClientNo.Text.ToString.Trim)
                .AddWithValue("@ReceivableNo", cmbReceivableNo.SelectedValue.ToString.Trim)
                .AddWithValue("@MoneySortNo", cmbMoneySortNo.SelectedValue.ToString.Trim)
                ' The rate text is converted here as well as in IsAllRowErrorAndOtherError. A
                ' value that cannot be converted throws before any row is written.
                .AddWithValue("@ExchangeRate", CDbl(txtRate.Text.ToString.Trim()))
            End With
            objadp.InsertCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(myLogin.UserName, Date.Now, "新增生产定单［" & mskNO.Text.ToString.Trim & "］。")
            Try
                For Each dtgRow As DataGridViewRow In dtgView.Rows
                    ' Applies the same null-to-"0" rule as SaveUpdate: a missing quantity or price
                    ' is stored as 0.
                    Dim m_Count As String = dtgRow.Cells.Item("数量").Value.ToString.Trim

                    If dtgRow.Cells.Item("数量").Value Is Nothing OrElse dtgRow.Cells.Item("数量").Value Is DBNull.Value Then
                        m_Count = "0"
                    End If
                    Dim m_Price As String = dtgRow.Cells.Item("单价").Value.ToString.Trim
                    If dtgRow.Cells.Item("单价").Value Is Nothing OrElse dtgRow.Cells.Item("单价").Value Is DBNull.Value Then
                        m_Price = "0"
                    End If

                    Dim insSql As String
                    insSql = "INSERT INTO d_ManufactureOrderItems (ManufactureOrderNO, ProductNo, Number, UnitPrice, Note, RowGuid)" & _
                    " VALUES (@OrderNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"


                    objadp.InsertCommand = New SqlClient.SqlCommand(insSql, objcnn, tran)
                    With objadp.InsertCommand.Parameters
                        .AddWithValue("@OrderNo", mskNO.Text.ToString.Trim)
                        .AddWithValue("@ProductNo", dtgRow.Cells.Item("产品编号").Value.ToString.Trim)
                        .AddWithValue("@Number", CDbl(m_Count))
                        .AddWithValue("@UnitPrice", CDbl(m_Price))
                        .AddWithValue("@Note", dtgRow.Cells.Item("备注").Value.ToString.Trim)
                    End With
                    objadp.InsertCommand.ExecuteNonQuery()

                Next


                ' Commit happens only after every item row has been inserted.
                tran.Commit()
                MsgBox("保存完成。", MsgBoxStyle.Information, "提示窗口")
                isEditView = True
                ' After this the form is in edit mode for the new number, so a later save goes
                ' through SaveUpdate with this number as the old key.
                CurrentDisplayBillNo = mskNO.Text.ToString.Trim()
                mycls.WriteSqlLog(myLogin.UserName, Date.Now, "新增生产定单［" & mskNO.Text.ToString.Trim & "］的条目。")
                ' Re-applies the lock or unlock state from pic.Visible after saving.
                SetAuditingBtn()
            Catch ex As Exception
                ' Guarded like the update path, so a transaction that has already completed is not
                ' rolled back again.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        Catch ex As Exception
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            MsgBox("生产定单号有重复。原因请参考：" & vbCr + vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when any check fails. Each check either sets or clears its own ErrPro icon and
    ''' nothing returns early, so a single call refreshes every field's error mark at once.
    ''' </summary>
    Private Function IsAllRowErrorAndOtherError()
        Dim IsError As Boolean = False
        Try


            ' Every row is checked, even after the first error, so that IsRowError can mark each
            ' bad row.
            For Each dtgRow As DataGridViewRow In Me.dtgView.Rows
                If IsRowError(dtgRow) = True Then
                    IsError = True
                End If
            Next


            ' ClientSet looks up the typed client number through objcnn. Its isOK flag decides
            ' whether the number is treated as valid.
            Dim cls As New Client.Share.ClientSet(Me.mskClientNo.Text.ToString.Trim, mycls, objcnn)

            If cls.isOK = False Then
                ErrPro.SetError(Me.mskClientNo, "无效的客户编号。")
                IsError = True
            Else
                ErrPro.SetError(Me.mskClientNo, "")
            End If

            If Me.txtDeliveryAddress.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(Me.txtDeliveryAddress, "请输入交货地址。")
                IsError = True
            Else
                ErrPro.SetError(Me.txtDeliveryAddress, "")
            End If

            ' Category and currency are checked through SelectedValue, which is Nothing when no
            ' list item is chosen. Receipt method, department, employee and operator are checked
            ' through their display Text instead.
            If Me.cmbManufactureSortNo.SelectedValue Is Nothing Then
                ErrPro.SetError(Me.cmbManufactureSortNo, "请选择定单类别。")
                IsError = True
            Else
                ErrPro.SetError(Me.cmbManufactureSortNo, "")
            End If

            If Me.mskNO.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(Me.mskNO, "请输入生产定单号。")
                IsError = True
            Else
                ErrPro.SetError(Me.mskNO, "")
            End If

            ' A non-empty number can still fail here. The message names the selected department
            ' value as the required first two characters. This check runs after the empty check,
            ' so its outcome is what remains on mskNO.
            If Me.NoIsError(Me.mskNO.Text.ToString.Trim) Then

                ErrPro.SetError(Me.mskNO, "单号的前两位必需为：" & Me.cmbBmNo.SelectedValue.ToString.Trim)
                IsError = True
            Else
                ErrPro.SetError(mskNO, "")


            End If

            If Me.txtNote.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(Me.txtNote, "请输入备注。")
                IsError = True
            Else
                ErrPro.SetError(Me.txtNote, "")
            End If

            If Me.cmbReceivableNo.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(Me.cmbReceivableNo, "请选择收款方式。")
                IsError = True
            Else
                ErrPro.SetError(Me.cmbReceivableNo, "")
            End If

            If Me.cmbMoneySortNo.SelectedValue Is Nothing Then
                ErrPro.SetError(Me.cmbMoneySortNo, "请选择币别。")
                IsError = True
            Else
                ErrPro.SetError(Me.cmbMoneySortNo, "")
            End If


            If Me.cmbBmNo.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(Me.cmbBmNo, "请选择接单部门。")
                IsError = True
            Else
                ErrPro.SetError(Me.cmbBmNo, "")
            End If

            If Me.cmbEmployeeNo.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(Me.cmbEmployeeNo, "请选择接单人。")
                IsError = True
            Else
                ErrPro.SetError(Me.cmbEmployeeNo, "")
            End If

            If Me.cmbUserNo.Text.ToString.Trim = String.Empty Then
                ErrPro.SetError(Me.cmbUserNo, "请选择操作员。")
                IsError = True
            Else
                ErrPro.SetError(Me.cmbUserNo, "")
            End If

            ' The parsed value is thrown away. The conversion only proves the rate text is
            ' numeric, because SaveInsert and SaveUpdate later convert the same text with CDbl.
            ' For example, "6.5" passes and "abc" shows the message and sets the error flag.
            Try
                Dim Rw As Double = CDbl(txtRate.Text.ToString.Trim())
            Catch ex As Exception
                MsgBox("汇率无效。", MsgBoxStyle.Exclamation, "提示窗口")
                IsError = True
            End Try
        Catch ex As Exception
            IsError = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return IsError
    End Function

    Private Sub DelErrOrRows()
        Try
            ' Moving focus away from the grid, followed by EndEdit, commits any cell still being
            ' edited so that its value is seen below.
            mskNO.Focus()
            dtgView.EndEdit()
            Dim I As Integer = 0
            ' Walks from the last row to the first, so that deleting a row does not shift the
            ' index of rows still to be visited.
            I = dtgView.Rows.Count - 1
            While I >= 0
                Dim dtgRow As DataGridViewRow = CType(dtgView.Rows.Item(I), DataGridViewRow)

                ' A row counts as blank only when both product number and product name are empty
                ' and the quantity is missing, empty or zero.
                If dtgRow.Cells.Item("产品编号").Value.ToString.Trim = String.Empty AndAlso _
               dtgRow.Cells.Item("产品名称").Value.ToString.Trim = String.Empty Then

                    If dtgRow.Cells("数量").Value Is Nothing OrElse _
                    (dtgRow.Cells("数量").Value IsNot Nothing AndAlso _
                    dtgRow.Cells("数量").Value.ToString.Trim = String.Empty OrElse dtgRow.Cells("数量").Value = 0) Then


                        ' Removes the row through the shared DeleteLines helper, which receives
                        ' the grid and the wrapped row.
                        Meclass.Share.Data.DeleteLines(dtgView, Meclass.Share.Data.BoundLines({dtgRow}))

                    End If

                End If

                I = I - 1
            End While
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try




    End Sub

    Private Sub txtNote_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNote.TextChanged

        If txtNote.Text.ToString.Trim <> String.Empty Then
            ErrPro.SetError(txtNote, "")

        End If

    End Sub

    Private Sub ToolGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolGoto.Click
        Try
            ' A throwaway TextBox is passed to the FindDan dialog, seeded with the current number.
            ' Its Text is read back once the dialog closes.
            Dim txtText As New TextBox
            txtText.Text = CurrentDisplayBillNo

            Dim frmFinddan As New Meclass.FindDan(txtText)

            frmFinddan.ShowDialog()


            ' The bill is loaded only when the text is not empty after the dialog closes, so an
            ' empty text leaves the form unchanged.
            If txtText IsNot Nothing AndAlso txtText.Text <> String.Empty Then

                DisplayBill(txtText.Text.ToString.Trim)

            End If
        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub DisplayBill(ByVal BillNo As String)
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            ' This first query runs only to check access. SqlAddListImpowerWhere adds the user's
            ' permission filter, and an empty result stops the load before any control is changed.
            Dim sql As String = "select 生产定单号 from ManufactureOrderList WHERE 生产定单号 IN (@BillNo) "
            sql = Manufacture.Share.ManufactureOrder.SqlAddListImpowerWhere(myLogin, sql)
            Dim tb As New DataTable
            objadp.SelectCommand = New SqlClient.SqlCommand(sql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BillNo", BillNo.Trim())
            objadp.Fill(tb)
            If tb.Rows.Count = 0 Then
                MsgBox("无权查看此生产定单［" & BillNo.Trim() & "］。或没有此生产定单号。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If



            Dim dansql As String
            dansql = " select No,ClientNo,DeliveryAddress,DeliveryDate,ClientOrderNo,bmNo,EmployeeNo,UserNo,Date,Note,ManufactureSortNo,Auditing,auditingDate,AuditingUserNo,Complete,ReceivableNo,MoneySortNo,ExchangeRate from d_ManufactureOrderBill where No=@BillNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(dansql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BillNo", BillNo.Trim)
            ' DataAdapter.Fill appends rows, so the cached danMan table is cleared first.
            ' Otherwise Rows(0) could still be the previously shown bill.
            If objds.Tables("danMan") IsNot Nothing Then
                objds.Tables("danMan").Clear()
            End If
            objadp.Fill(objds, "danMan")
            If objds.Tables("danMan").Rows.Count > 0 Then

                cmbBmNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("bmNo").ToString.Trim
                cmbEmployeeNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("EmployeeNo").ToString.Trim
                txtNote.Text = objds.Tables("danMan").Rows(0).Item("Note").ToString.Trim
                mskNO.Text = objds.Tables("danMan").Rows(0).Item("No").ToString.Trim
                txtDeliveryAddress.Text = objds.Tables("danMan").Rows(0).Item("DeliveryAddress").ToString.Trim
                txtClientOrderNo.Text = objds.Tables("danMan").Rows(0).Item("ClientOrderNo").ToString.Trim
                ' The date columns are assigned to the pickers without conversion, so a DBNull
                ' value in either column throws and lands in the catch.
                dtpDate.Value = objds.Tables("danMan").Rows(0).Item("Date")
                dtpDeliveryDate.Value = objds.Tables("danMan").Rows(0).Item("DeliveryDate")


                ' An empty auditing user means the bill is not audited. The "No" marker makes
                ' DisplayAuditing hide the audit display, which SetAuditingBtn then reads as
                ' unlocked.
                If objds.Tables("danMan").Rows(0).Item("AuditingUserNo").ToString.Trim = String.Empty Then

                    DisplayAuditing(Date.Now, "No")
                Else
                    Dim m_AuditinDate As Date = objds.Tables("danMan").Rows(0).Item("auditingDate")
                    Dim auditinguser As String = objds.Tables("danMan").Rows(0).Item("AuditingUserNo").ToString.Trim
                    DisplayAuditing(m_AuditinDate, auditinguser)
                End If


                cmbManufactureSortNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("ManufactureSortNo")

                txtComp.Text = objds.Tables("danMan").Rows(0).Item("Complete").ToString.Trim


                cmbReceivableNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("ReceivableNo").ToString.Trim
                cmbMoneySortNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("MoneySortNo").ToString.Trim
                txtRate.Text = objds.Tables("danMan").Rows(0).Item("ExchangeRate").ToString.Trim

                cmbUserNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("UserNO").ToString.Trim
                Dim m_clientNo As String = objds.Tables("danMan").Rows(0).Item("clientNo").ToString.Trim
                ' Client name and contact are filled only when the lookup succeeds. Otherwise they
                ' keep whatever text they already held.
                Dim cls As New Client.Share.ClientSet(m_clientNo.Trim, mycls, objcnn)
                mskClientNo.Text = m_clientNo.Trim

                If cls.isOK = True Then
                    Me.txtClientName.Text = cls.ClientName.Trim
                    Me.txtLinkMan.Text = cls.LinkManName.Trim
                End If

                ' The grid is loaded before CurrentDisplayBillNo and isEditView change, so a
                ' failure in FilldtgView leaves the form still pointing at the previous bill.
                FilldtgView(BillNo)

                CurrentDisplayBillNo = BillNo.Trim()
                isEditView = True

                ' Runs last because it reads pic.Visible, which DisplayAuditing set above.
                Call SetAuditingBtn()

            Else
                MsgBox("没有找到要显示的生产定单［" & BillNo.Trim() & "］，或者对该单没有查看权限。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub ToolRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolRefresh.Click

        ' Reloading replaces every control value from the database, so unsaved edits on the form
        ' are lost.
        If CurrentDisplayBillNo IsNot Nothing Then
            DisplayBill(CurrentDisplayBillNo)

        End If

    End Sub


    Private Sub 废除当前单据ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 废除当前单据ToolStripMenuItem.Click

        If CurrentDisplayBillNo IsNot Nothing AndAlso CurrentDisplayBillNo.ToString.Trim <> String.Empty Then


            ' AndAlso means DeleteBill runs only after the user answers Yes. Button2 makes No the
            ' default answer. The form is cleared only when the delete reports success.
            If MessageBox.Show("确定要删除生产定单［" & CurrentDisplayBillNo & "］吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes AndAlso Manufacture.Share.ManufactureOrder.DeleteBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) = True Then

                ' Clearing depends on the Items table existing. CurrentCell is set to Nothing
                ' before the clear so the grid is not holding a current cell on a row that is
                ' being removed.
                If objds.Tables("Items") IsNot Nothing Then
                    dtgView.CurrentCell = Nothing
                    objds.Tables("Items").Clear()
                    mskNO.Text = String.Empty
                    CurrentDisplayBillNo = String.Empty
                    IsEditView = False
                    ' Recalculates the totals after the item rows have been cleared.
                    SumJe()
                    mskClientNo.Text = String.Empty
                    txtClientName.Text = String.Empty
                    txtLinkMan.Text = String.Empty
                    txtNote.Text = String.Empty
                    txtDeliveryAddress.Text = String.Empty
                    txtClientOrderNo.Text = String.Empty
                End If

            End If
        End If

    End Sub

    Private Sub 审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 审核ToolStripMenuItem.Click

        If CurrentDisplayBillNo IsNot Nothing Then


            ' On success the audit display shows the current time and the logged-in user, not
            ' values read back from the database.
            If Manufacture.Share.ManufactureOrder.AuditingBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) = True Then
                DisplayAuditing(Date.Now, myLogin.UserNo)
                MsgBox("审核成功。此单据不能再修改。", MsgBoxStyle.Information, "提示窗口")

            Else
                ' A failed audit hides the audit display, so SetAuditingBtn below leaves the bill
                ' editable.
                DisplayAuditing(Date.Now, "No")


            End If
            SetAuditingBtn()
        End If

    End Sub

    Private Sub DisplayAuditing(ByVal AuditingDate As Date, ByVal AuditingUserNo As String)

        ' Treats "No", in any case and with surrounding spaces, as the not-audited marker. Any
        ' other value shows the picture, the time and the auditing user.
        If AuditingUserNo.Trim.ToUpper = "NO" Then
            pic.Visible = False
            AuditingTime.Visible = False
            cmbAuditingUserNo.Visible = False
        Else
            pic.Visible = True
            AuditingTime.Visible = True
            cmbAuditingUserNo.Visible = True
            AuditingTime.Text = AuditingDate.ToString
            ' The auditing user is selected by value in the combo box. Only the visibility of pic
            ' is read later as the audited state.
            cmbAuditingUserNo.SelectedValue = AuditingUserNo
        End If


    End Sub

    Private Sub SetAuditingBtn()

        ' When audited, saving, deleting, row editing and the key fields are locked, and only
        ' reverse audit stays enabled. The Else branch undoes exactly the same set of controls.
        If pic.Visible = True Then
            Me.审核ToolStripMenuItem.Enabled = False
            Me.反审核ToolStripMenuItem.Enabled = True

            ToolDelete.Enabled = False
            ToolSelect.Enabled = False
            ToolAddRow.Enabled = False
            ToolSave.Enabled = False
            toolSet.Enabled = False
            mskNO.Enabled = False
            txtRate.ReadOnly = True
            cmbMoneySortNo.Enabled = False
            dtgView.Columns("产品编号").ReadOnly = True
            dtgView.Columns("数量").ReadOnly = True
            dtgView.Columns("单价").ReadOnly = True
            新增行ToolStripMenuItem.Enabled = False
            删除行ToolStripMenuItem1.Enabled = False
            选择ToolStripMenuItem.Enabled = False
            保存ToolStripMenuItem.Enabled = False
        Else

            审核ToolStripMenuItem.Enabled = True
            反审核ToolStripMenuItem.Enabled = False
            ' Leaving the audited state re-enables every control that the audited branch disabled
            ' and makes the three item columns editable again.
            ToolDelete.Enabled = True
            ToolSelect.Enabled = True
            ToolAddRow.Enabled = True
            ToolSave.Enabled = True
            toolSet.Enabled = True
            mskNO.Enabled = True
            txtRate.ReadOnly = False
            cmbMoneySortNo.Enabled = True
            dtgView.Columns("产品编号").ReadOnly = False
            dtgView.Columns("数量").ReadOnly = False
            dtgView.Columns("单价").ReadOnly = False
            新增行ToolStripMenuItem.Enabled = True
            删除行ToolStripMenuItem1.Enabled = True
            选择ToolStripMenuItem.Enabled = True
            保存ToolStripMenuItem.Enabled = True
        End If
    End Sub

End Class
