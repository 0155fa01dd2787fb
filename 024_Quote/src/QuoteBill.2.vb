' Saves, validates, loads and deletes quote bills on this form. A bill is one header row in
' c_QuoteBill plus item rows in c_QuoteItems, and the items are shown in dtgView. DisplayBill
' first checks that the user may see the bill, then fills the header controls and calls
' FilldtgView, which loads the items into the DataSet table "Items" bound to the grid. SaveInsert
' and SaveUpdate write the header and then each row of dtgView.Rows inside one transaction on the
' shared connection objcnn, which is opened from cnnTxt when it is closed. CurrentDisplayBillNo
' holds the number of the bill last loaded or saved, and SaveUpdate uses it to find the stored
' row.
Imports System.Data
Imports System.Data.SqlClient
Imports ProductCost
Partial Public Class QuoteBill
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Connection string that is applied to objcnn each time a method finds the connection closed.
    ''' </summary>
    Dim cnnTxt As String
    ''' <summary>
    ''' A single adapter shared by every method here. Each method replaces the Select, Insert,
    ''' Update or Delete command before using it, so no command keeps its parameters from an earlier
    ''' call.
    ''' </summary>
    Dim objadp As SqlDataAdapter
    Dim CurrentDisplayBillNo As String

    Friend WithEvents cmbUserNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbBjSortNo As System.Windows.Forms.ComboBox
    Friend WithEvents txtNote As System.Windows.Forms.TextBox
    Friend WithEvents txtRate As System.Windows.Forms.TextBox
    Friend WithEvents cmbMoneySortNo As System.Windows.Forms.ComboBox
    Friend WithEvents txtComp As System.Windows.Forms.TextBox
    Friend WithEvents cmbQuoteEmployeeNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbReceivableNo As System.Windows.Forms.ComboBox
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkRemind As System.Windows.Forms.CheckBox
    Friend WithEvents barPercent As System.Windows.Forms.TrackBar
    Friend WithEvents dtpRemindDateTime As System.Windows.Forms.DateTimePicker


#Region "保存"
    '保存修改
    Private Sub SaveUpdate()
        '本函数保存修改的单据信息
        Dim MyDataTime As DateTime
        Dim MsSql As String
        Dim Num As String
        Dim objRow As DataGridViewRow
        Dim Num2 As String
        Dim InsertSql As String
        Dim tran As SqlTransaction = Nothing
        Try
            ' Reuses the shared connection when it is already open and only sets the connection
            ' string when it is closed.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim myErr As System.Exception = New System.Exception
            ' When IsCanUpdateBill returns False, the text in myErr is shown and nothing is
            ' written.
            If Share.Quote.IsCanUpdateBill(myLogin, CurrentDisplayBillNo.Trim, myErr, mycls, objcnn) = False Then
                MsgBox(myErr.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' Audited bills are refused before any transaction is started.
            If Share.Quote.IsAuditingBill(CurrentDisplayBillNo, mycls, objcnn) = True Then
                MsgBox("此单据已审核，不能修改已审核的单据。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' Two SQL variants: when the reminder is off, RemindDateTime is written as a literal
            ' null, so no parameter is needed for it.
            If chkRemind.Checked = True Then
                MyDataTime = CDate(dtpRemindDateTime.Value)
                MsSql = "UPDATE c_QuoteBill set No =@No, ClientNo = @ClientNo,Date =@Date, Note = @Note,BJSortNo =@BJSortNo, QuoteBmNo =@QuoteBmNo, " & _
                "QuoteEmployeeNo = @QuoteEmployeeNo,UserNo=@UserNo,RemindDateTime=@RemindDateTime,BJPercent=@BJPercent, " & _
                "ReceivableNo =@ReceivableNo,MoneySortNo=@MoneySortNo,ExchangeRate=@ExchangeRate where No=@OldNo"

            Else
                MsSql = "UPDATE c_QuoteBill set No =@No, ClientNo = @ClientNo,Date =@Date, Note = @Note,BJSortNo =@BJSortNo, QuoteBmNo =@QuoteBmNo, " & _
                "QuoteEmployeeNo = @QuoteEmployeeNo,UserNo=@UserNo,RemindDateTime=null,BJPercent=@BJPercent, " & _
                "ReceivableNo =@ReceivableNo,MoneySortNo=@MoneySortNo,ExchangeRate=@ExchangeRate where No=@OldNo"
            End If

            ' Everything from here on runs in one transaction. The permission and audit checks
            ' above run outside it.
            tran = objcnn.BeginTransaction()
            objadp.UpdateCommand = New SqlCommand(MsSql, objcnn, tran)
            With objadp.UpdateCommand.Parameters
                .AddWithValue("@No", CStr(mskNO.Text.ToString.Trim))
                .AddWithValue("@ClientNo", CStr(mskClientNo.Text.ToString.Trim))
                .AddWithValue("@Date", CDate(dtpDate.Value))
                .AddWithValue("@Note", CStr(txtNote.Text.ToString.Trim))
                .AddWithValue("@BJSortNo", CStr(cmbBjSortNo.SelectedValue.ToString.Trim))
                .AddWithValue("@QuoteBmNo", CStr(cmbQuoteBmNo.SelectedValue.ToString.Trim))
                .AddWithValue("@QuoteEmployeeNo", CStr(cmbQuoteEmployeeNo.SelectedValue.ToString.Trim))
                .AddWithValue("@UserNo", CStr(cmbUserNo.SelectedValue.ToString.Trim))
                ' Only added in the checked case, because only that SQL text contains
                ' @RemindDateTime.
                If chkRemind.Checked = True Then .AddWithValue("@RemindDateTime", MyDataTime)
                .AddWithValue("@BJPercent", CInt(barPercent.Value))
                .AddWithValue("@ReceivableNo", CStr(cmbReceivableNo.SelectedValue.ToString.Trim))
                .AddWithValue("@MoneySortNo", CStr(cmbMoneySortNo.SelectedValue.ToString.Trim))
                ' CDbl raises on a rate that is not a number. The outer Catch then rolls back and
                ' reports the error.
                .AddWithValue("@ExchangeRate", CDbl(txtRate.Text.ToString.Trim))
                ' The old number picks the row to change, while @No may set a new number in the
                ' same statement.
                .AddWithValue("@OldNo", CurrentDisplayBillNo.Trim)
            End With
            ' ExecuteNonQuery returns the count of affected rows. 0 means no header has the old
            ' number, so the transaction is rolled back and the items are left untouched.
            If objadp.UpdateCommand.ExecuteNonQuery() = 0 Then
                tran.Rollback()
                MsgBox("没有找到要修改的报价单［" & CurrentDisplayBillNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            mycls.WriteSqlLog(myLogin.UserName, DateTime.Now, "修改报价单［" & CStr(mskNO.Text.ToString.Trim) & "］。")
            ' The header update, the delete and the inserts commit together. If one insert fails,
            ' none of them is kept.
            Try
                ' The items are deleted under the old number but reinserted under the current
                ' mskNO. This keeps them attached to the header even when this save renamed the
                ' bill.
                MsSql = "delete from c_QuoteItems where QuoteBillNo=@QuoteBillNo"
                objadp.DeleteCommand = New SqlCommand(MsSql, objcnn, tran)
                objadp.DeleteCommand.Parameters.AddWithValue("@QuoteBillNo", CurrentDisplayBillNo.Trim)
                objadp.DeleteCommand.ExecuteNonQuery()
                For Each objRow In Me.dtgView.Rows
                    ' A DBNull cell turns into an empty string here and is then replaced by "0"
                    ' below. For example, a blank quantity is stored as 0.
                    Num = objRow.Cells("数量").Value.ToString.Trim
                    If objRow.Cells("数量").Value Is Nothing OrElse objRow.Cells("数量").Value Is DBNull.Value Then
                        Num = "0"
                    End If
                    Num2 = objRow.Cells("单价").Value.ToString.Trim
                    If objRow.Cells("单价").Value Is Nothing OrElse objRow.Cells("单价").Value Is DBNull.Value Then
                        Num2 = "0"
                    End If
                    InsertSql = "INSERT INTO c_QuoteItems (QuoteBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (" & _
                        "@QuoteBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"

                    ' A new command is built for each row, so the parameters of one row never
                    ' carry over to the next.
                    objadp.InsertCommand = New SqlCommand(InsertSql, objcnn, tran)
                    With objadp.InsertCommand.Parameters
                        .AddWithValue("@QuoteBillNo", Me.mskNO.Text.ToString.Trim)
                        .AddWithValue("@ProductNo", CStr(objRow.Cells("产品编号").Value.ToString.Trim))
                        .AddWithValue("@Number", Num)
                        .AddWithValue("@UnitPrice", Num2)
                        .AddWithValue("@Note", objRow.Cells("备注").Value.ToString.Trim)
                    End With
                    objadp.InsertCommand.ExecuteNonQuery()
                Next
                ' The commit happens only after every row has been inserted.
                tran.Commit()
                MsgBox("修改完成。", MsgBoxStyle.Information, "提示窗口")
                Me.IsEditView = True
                ' After the commit, the new number becomes the key that the next SaveUpdate will
                ' match against.
                Me.CurrentDisplayBillNo = CStr(Me.mskNO.Text.ToString.Trim)
                mycls.WriteSqlLog(myLogin.UserName, DateTime.Now, "修改报价单［" & CStr(mskNO.Text.ToString.Trim) & "］的条目。")
            Catch ex As Exception
                ' After a commit or rollback the transaction's Connection becomes Nothing, so this
                ' check keeps it from being rolled back twice.
                If tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try


        Catch myerr As Exception
            ' Any exception that reaches this point, including a failed conversion, shows the
            ' duplicate-number message with the exception text appended.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            MsgBox("报价单号有重复。原因请参考：" & vbCr & vbCr & myerr.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(myerr.Message, myerr.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new bill: the header row first, then one c_QuoteItems row for each grid row, all
    ''' committed together. Unlike SaveUpdate, it checks neither update permission nor audit state.
    ''' </summary>
    Private Sub SaveInsert()
        Dim tran As SqlTransaction = Nothing
        '本函数保存新建的单据信息
        Dim MyDataTime As DateTime
        Dim MsSql As String
        Dim Num As String
        Dim objRow As DataGridViewRow
        Dim Num2 As String
        Dim InsertSql As String

        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            ' Same two-variant pattern as SaveUpdate: the reminder column gets either
            ' @RemindDateTime or a literal null.
            If chkRemind.Checked = True Then
                MyDataTime = CDate(dtpRemindDateTime.Value)
                MsSql = "INSERT INTO c_QuoteBill (No,ClientNO,Date,Note, BJSortNo,QuoteBmNo, " & _
                "QuoteEmployeeNo,UserNo ,RemindDateTime,BJPercent, " & _
                " ReceivableNo,MoneySortNo,ExchangeRate, RowGuid)" & _
                " VALUES (@No, @ClientNo,@Date,@Note,@BJSortNo ,@QuoteBmNo, @QuoteEmployeeNo,@UserNo," & _
                "@RemindDateTime,@BJPercent,@ReceivableNo,@MoneySortNo,@ExchangeRate, NEWID()) "
            Else
                MsSql = "INSERT INTO c_QuoteBill (No,ClientNO,Date,Note, BJSortNo,QuoteBmNo, " & _
                "QuoteEmployeeNo,UserNo ,RemindDateTime,BJPercent, " & _
                " ReceivableNo,MoneySortNo,ExchangeRate, RowGuid)" & _
                " VALUES (@No, @ClientNo,@Date,@Note,@BJSortNo ,@QuoteBmNo, @QuoteEmployeeNo,@UserNo," & _
                "null,@BJPercent,@ReceivableNo,@MoneySortNo,@ExchangeRate, NEWID()) "
            End If
            ' The header insert and all item inserts share this transaction, so a failing item
            ' also removes the new header.
            tran = objcnn.BeginTransaction()
            objadp.InsertCommand = New SqlCommand(MsSql, objcnn, tran)
            With objadp.InsertCommand.Parameters
                .AddWithValue("@No", CStr(mskNO.Text.ToString.Trim))
                .AddWithValue("@ClientNo", CStr(mskClientNo.Text.ToString.Trim))
                .AddWithValue("@Date", CDate(dtpDate.Value))
                .AddWithValue("@Note", CStr(txtNote.Text.ToString.Trim))
                .AddWithValue("@BJSortNo", CStr(cmbBjSortNo.SelectedValue.ToString.Trim))
                .AddWithValue("@QuoteBmNo", CStr(cmbQuoteBmNo.SelectedValue.ToString.Trim))
                .AddWithValue("@QuoteEmployeeNo", CStr(cmbQuoteEmployeeNo.SelectedValue.ToString.Trim))
                .AddWithValue("@UserNo", CStr(cmbUserNo.SelectedValue.ToString.Trim))
                If chkRemind.Checked = True Then .AddWithValue("@RemindDateTime", MyDataTime)
                .AddWithValue("@BJPercent", CInt(barPercent.Value))
                .AddWithValue("@ReceivableNo", CStr(cmbReceivableNo.SelectedValue.ToString.Trim))
                .AddWithValue("@MoneySortNo", CStr(cmbMoneySortNo.SelectedValue.ToString.Trim))
                .AddWithValue("@ExchangeRate", CDbl(txtRate.Text.ToString.Trim))
            End With
            ' A second header with an existing number makes this call raise. The outer Catch then
            ' shows the duplicate-number message.
            objadp.InsertCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(myLogin.UserName, DateTime.Now, "新增报价单［" & CStr(mskNO.Text.ToString.Trim) & "］。")
            Try
                For Each objRow In Me.dtgView.Rows
                    Num = objRow.Cells("数量").Value.ToString.Trim
                    If objRow.Cells("数量").Value Is Nothing OrElse objRow.Cells("数量").Value Is DBNull.Value Then
                        Num = "0"
                    End If
                    Num2 = objRow.Cells("单价").Value.ToString.Trim
                    If objRow.Cells("单价").Value Is Nothing OrElse objRow.Cells("单价").Value Is DBNull.Value Then
                        Num2 = "0"
                    End If
                    InsertSql = "INSERT INTO c_QuoteItems (QuoteBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (" & _
                        "@QuoteBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"

                    objadp.InsertCommand = New SqlCommand(InsertSql, objcnn, tran)
                    With objadp.InsertCommand.Parameters
                        ' Items are keyed by the number just inserted as the header's No.
                        .AddWithValue("@QuoteBillNo", Me.mskNO.Text.ToString.Trim)
                        .AddWithValue("@ProductNo", CStr(objRow.Cells("产品编号").Value.ToString.Trim))
                        .AddWithValue("@Number", Num)
                        .AddWithValue("@UnitPrice", Num2)
                        .AddWithValue("@Note", objRow.Cells("备注").Value.ToString.Trim)
                    End With
                    objadp.InsertCommand.ExecuteNonQuery()
                Next
                tran.Commit()
                MsgBox("保存完成。", MsgBoxStyle.Information, "提示窗口")
                Me.IsEditView = True
                ' From now on the form treats the bill as saved: later saves can go through
                ' SaveUpdate with this number as @OldNo.
                Me.CurrentDisplayBillNo = CStr(Me.mskNO.Text.ToString.Trim)
                mycls.WriteSqlLog(myLogin.UserName, DateTime.Now, "新增报价单［" & CStr(Me.mskNO.Text.ToString.Trim) & "］的条目。")
                ' Refreshes the audit buttons now that the bill exists in the database.
                SetAuditingBtn()
            Catch Myerr As Exception
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(Myerr.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(Myerr.Message, Myerr.StackTrace)
            End Try


        Catch myerr As Exception
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            MsgBox("报价单号有重复。原因请参考：" & vbCr & vbCr & myerr.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(myerr.Message, myerr.StackTrace)
        End Try
    End Sub

    '是否整行都是错误和其它地方有错误
    Private Function IsAllRowErrorAndOtherError()
        ' Every check below runs even after an error is found, so each bad control gets its own
        ' ErrPro mark in a single pass. Because the Function has no As clause, the Boolean is
        ' returned as Object.
        Dim IsErr As Boolean = False
        Try
            '检查整行是不是都是错误
            For Each DGVR As DataGridViewRow In Me.dtgView.Rows
                ' There is no early exit, so IsRowError is called for every row.
                If Me.IsRowError(DGVR) = True Then IsErr = True
            Next
            '检查客户编号
            Dim clientset As New Client.Share.ClientSet(Me.mskClientNo.Text.ToString.Trim, mycls, objcnn)
            If clientset.isOK = False Then
                Me.ErrPro.SetError(mskClientNo, "无效的客户编号。")
                IsErr = True
            Else
                Me.ErrPro.SetError(mskClientNo, "")
            End If
            '检查其它的错误
            If Me.cmbBjSortNo.SelectedValue Is Nothing Then
                Me.ErrPro.SetError(Me.cmbBjSortNo, "请选择报价类型。")
                IsErr = True
            Else
                Me.ErrPro.SetError(Me.cmbBjSortNo, "")
            End If
            If Me.mskNO.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.mskNO, "请输入报价单号。")
                IsErr = True
            Else
                Me.ErrPro.SetError(Me.mskNO, "")
            End If
            ' The note is required; a blank note blocks the save.
            If Me.txtNote.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.txtNote, "请输入备注。")
                IsErr = True
            Else
                Me.ErrPro.SetError(Me.txtNote, "")
            End If
            If Me.cmbReceivableNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbReceivableNo, "请选择收款方式。")
                IsErr = True
            Else
                Me.ErrPro.SetError(Me.cmbReceivableNo, "")
            End If
            If Me.cmbMoneySortNo.SelectedValue Is Nothing Then
                Me.ErrPro.SetError(Me.cmbMoneySortNo, "请选择币别。")
                IsErr = True
            Else
                Me.ErrPro.SetError(Me.cmbMoneySortNo, "")
            End If
            If Me.cmbQuoteBmNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbQuoteBmNo, "请选择报价部门。")
                IsErr = True
            Else
                Me.ErrPro.SetError(Me.cmbQuoteBmNo, "")
            End If
            If Me.cmbQuoteEmployeeNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbQuoteEmployeeNo, "请选择报价人。")
                IsErr = True
            Else
                Me.ErrPro.SetError(Me.cmbQuoteEmployeeNo, "")
            End If
            If Me.cmbUserNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbUserNo, "请选择操作人。")
                IsErr = True
            Else
                Me.ErrPro.SetError(Me.cmbUserNo, "")
            End If
            Try
                Dim myDouble As Double
                ' The conversion is only a test. For example, "6.5" passes, while "abc" or an
                ' empty box raises, and this is reported by a message box rather than an ErrPro
                ' mark.
                myDouble = CDbl(Me.txtRate.Text.ToString.Trim)
            Catch myerr As Exception
                MsgBox("汇率无效。", MsgBoxStyle.Exclamation, "提示窗口")
                IsErr = True
            End Try
        Catch myerr As Exception
            ' Any unexpected failure during validation also makes the result True.
            IsErr = True
            MsgBox(myerr.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(myerr.Message, myerr.StackTrace)
        End Try
        Return IsErr
    End Function

    Private Sub DelErrOrRows()
        '本函数处理错误。
        Try
            ' Moving focus away from the grid and calling EndEdit commits the cell being edited,
            ' so the values read below are current.
            Me.mskNO.Focus()
            Me.dtgView.EndEdit()
            Dim j As Integer = 0
            ' Goes from the last row to the first, because deleting a row shifts the index of
            ' every row after it.
            For j = Me.dtgView.Rows.Count - 1 To 0 Step -1
                Dim Row As DataGridViewRow = Me.dtgView.Rows(j)
                '检查空行：只有产品名称为空和产品编号为空的行将被删除。
                If Row.Cells("产品编号").Value.ToString.Trim = String.Empty AndAlso Row.Cells("产品名称").Value.ToString.Trim = String.Empty Then
                    ' When the quantity is Nothing, this block is skipped and control falls
                    ' straight into DoDelRows, so the row is deleted.
                    If Not Row.Cells("数量").Value Is Nothing Then
                        If CStr(Row.Cells("数量").Value.ToString.Trim) = String.Empty Then
                            GoTo DoDelRows
                        ElseIf Row.Cells("数量").Value = 0 Then
                            GoTo DoDelRows
                        Else
                            GoTo NextLoop
                        End If
                    End If
DoDelRows:
                    Meclass.Share.Data.DeleteLines(Me.dtgView, Meclass.Share.Data.BoundLines({Row}))   '从绑定的Items表中删除，表格随之移去此行
                End If
' Kept rows jump here and skip the delete.
NextLoop:
            Next
        Catch myerr As Exception
            MsgBox(myerr.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(myerr.Message, myerr.StackTrace)
        End Try
    End Sub
#End Region

    Private Sub txtNote_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNote.TextChanged
        ' Only clears the error mark. An emptied note gets its mark again from
        ' IsAllRowErrorAndOtherError.
        If Me.txtNote.Text.ToString.Trim <> String.Empty Then
            Me.ErrPro.SetError(Me.txtNote, "")
        End If
    End Sub

    Private Sub ToolGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolGoto.Click
        Try
            ' A TextBox that is never shown carries the bill number into the dialog and back. It
            ' starts with the current number.
            Dim SBill As System.Windows.Forms.TextBox = New System.Windows.Forms.TextBox
            SBill.Text = Me.CurrentDisplayBillNo
            Dim find As Meclass.FindDan = New Meclass.FindDan(SBill, "指定到报价单", "报价单号：")
            find.ShowDialog()
            ' An empty result, such as a cleared box, leaves the form unchanged.
            If SBill Is Nothing OrElse SBill.Text = String.Empty Then
                Exit Sub
            End If
            Call DisplayBill(SBill.Text.ToString.Trim)
        Catch myerr As Exception
            MsgBox(myerr.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(myerr.Message, myerr.StackTrace)
        End Try
    End Sub

    Private Sub DisplayBill(ByVal BillNo As String)
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim MsSql As String
            ' With a single parameter, IN (@BillNo) matches exactly that one number.
            ' SqlAddListImpowerWhere extends the query with the user's access rule, so an empty
            ' result means either no permission or no such bill.
            MsSql = "select 报价单号 from BjList WHERE 报价单号 IN (@BillNo) "
            MsSql = Share.Quote.SqlAddListImpowerWhere(myLogin, MsSql)
            Dim Dtb As DataTable = New DataTable
            objadp.SelectCommand = New SqlCommand(MsSql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BillNo", BillNo.Trim)
            objadp.Fill(Dtb)
            If Dtb.Rows.Count = 0 Then
                MsgBox("无权查看此报价单［" & BillNo.Trim & "］。或没有此报价单号。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            MsSql = " select No,ClientNo,Date,Note,BJSortNo,QuoteBmNo,QuoteEmployeeNo,UserNo,Remind,RemindDateTime,BJPercent,Auditing,auditingDate,AuditingUserNo,Complete,ReceivableNo,MoneySortNo,ExchangeRate from c_QuoteBill where No=@BillNo"
            objadp.SelectCommand = New SqlCommand(MsSql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BillNo", BillNo.Trim)
            ' The header table is cleared before Fill, so the DataSet holds only the requested
            ' bill and Rows(0) is always that bill.
            If objds.Tables("danMan") Is Nothing = False Then
                objds.Tables("danMan").Clear()
            End If
            objadp.Fill(objds, "danMan")
            If objds.Tables("danMan").Rows.Count > 0 Then
                Dim id As String = CStr(objds.Tables("danMan").Rows(0).Item("clientNo").ToString.Trim)
                Dim CHset As New Client.Share.ClientSet(id.Trim, mycls, objcnn)
                Me.mskClientNo.Text = id.Trim
                If CHset.isOK = True Then
                    Me.txtClientName.Text = CHset.ClientName.Trim
                    Me.txtLinkMan.Text = CHset.LinkManName.Trim
                End If
                ' A stored reminder time turns the reminder on. NULL turns it off and leaves the
                ' picker's value as it was.
                If objds.Tables("danMan").Rows(0).Item("RemindDateTime") Is DBNull.Value = False Then
                    Me.dtpRemindDateTime.Value = CDate(objds.Tables("danMan").Rows(0).Item("RemindDateTime"))
                    Me.chkRemind.Checked = True
                Else
                    Me.chkRemind.Checked = False
                End If
                Me.cmbBjSortNo.SelectedValue = objds.Tables("danMan").Rows(0).Item("BJSortNo")
                Me.txtNote.Text = CStr(objds.Tables("danMan").Rows(0).Item("Note").ToString.Trim)
                ' Fills the trackbar from BJPercent, then calls SetBarMessage to update the text
                ' tied to the bar.
                Me.barPercent.Value = CInt(objds.Tables("danMan").Rows(0).Item("BJPercent"))
                Call SetBarMessage()
                Me.mskNO.Text = CStr(objds.Tables("danMan").Rows(0).Item("No").ToString.Trim)
                Me.dtpDate.Value = CDate(objds.Tables("danMan").Rows(0).Item("Date"))
                Me.cmbReceivableNo.SelectedValue = CStr(objds.Tables("danMan").Rows(0).Item("ReceivableNo").ToString.Trim)

                ' With no auditing user, the bill is shown as unaudited, with the current time and
                ' "No".
                If CStr(objds.Tables("danMan").Rows(0).Item("AuditingUserNo").ToString.Trim) = String.Empty Then
                    DisplayAuditing(DateTime.Now, "No")
                Else
                    Dim tempDate As DateTime = CDate(objds.Tables("danMan").Rows(0).Item("auditingDate"))
                    Dim tempUserNo As String = CStr(objds.Tables("danMan").Rows(0).Item("AuditingUserNo").ToString.Trim)
                    DisplayAuditing(tempDate, tempUserNo)
                End If
                Me.cmbMoneySortNo.SelectedValue = CStr(objds.Tables("danMan").Rows(0).Item("MoneySortNo").ToString.Trim)
                Me.txtRate.Text = CStr(objds.Tables("danMan").Rows(0).Item("ExchangeRate").ToString.Trim)
                Me.cmbQuoteBmNo.SelectedValue = CStr(objds.Tables("danMan").Rows(0).Item("QuoteBmNo").ToString.Trim)
                Me.cmbQuoteEmployeeNo.SelectedValue = CStr(objds.Tables("danMan").Rows(0).Item("QuoteEmployeeNo").ToString.Trim)
                Me.cmbUserNo.SelectedValue = CStr(objds.Tables("danMan").Rows(0).Item("UserNO").ToString.Trim)
                Me.txtComp.Text = CStr(objds.Tables("danMan").Rows(0).Item("Complete").ToString.Trim)
                Call Me.chkMskNo()
                ' The items are loaded only after all header controls are set.
                Call Me.FilldtgView(BillNo)

                ' Set only after everything has loaded. An exception earlier in the method leaves
                ' the previous bill number in place.
                Me.CurrentDisplayBillNo = BillNo.Trim
                Me.IsEditView = True
                Me.SetAuditingBtn()
            Else
                MsgBox("没有找到要显示的报价单［" & BillNo.Trim & "］，或者对该单没有查看权限。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch myerr As Exception
            MsgBox(myerr.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(myerr.Message, myerr.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' 把报价单BillNo的条目填充到Items表并显示在表格中。空单号得到新单据用的空表。
    ''' </summary>
    Private Sub FilldtgView(ByVal BillNo As String)
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            ' The outer joins keep items whose product or unit row is missing; their name and unit
            ' come back empty. 类别名称 starts as '' and is filled row by row below.
            Dim MsSql As String = "SELECT c_QuoteItems.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称, b_dw.dwName AS 单位, " & _
                "b_Product.ClassNo AS 类别编号, '' AS 类别名称, c_QuoteItems.Number AS 数量, c_QuoteItems.UnitPrice AS 单价, c_QuoteItems.Note AS 备注 " & _
                "FROM c_QuoteItems LEFT OUTER JOIN b_Product ON c_QuoteItems.ProductNo = b_Product.No " & _
                "LEFT OUTER JOIN b_dw ON b_Product.DwNo = b_dw.dwNO where c_QuoteItems.QuoteBillNo=@BillNo"
            objadp.SelectCommand = New SqlCommand(MsSql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BillNo", BillNo.Trim)
            If objds.Tables("Items") Is Nothing = False Then
                Me.dtgView.EndEdit()      '正在编辑的单元格先结束编辑，否则清空表格时它还指向已删除的行
                ' Clears the rows before Fill refills them, so the same table object stays bound
                ' to the grid.
                objds.Tables("Items").Clear()
            End If
            objadp.Fill(objds, "Items")

            With objds.Tables("Items")
                ' Columns are added only on the first load, when 合计金额 does not yet exist. Later
                ' fills reuse the columns already there.
                If Not .Columns.Contains("合计金额") Then
                    ' Expression column inserted just before 备注. For example, 数量 3 and 单价 2.5 give
                    ' 7.5, and the value updates as either cell changes.
                    .Columns.Add("合计金额", GetType(Double), "[数量]*[单价]").SetOrdinal(.Columns("备注").Ordinal)
                    '新行的数量、单价为0：表格不能把空白单元格存为数字
                    .Columns("数量").DefaultValue = 0
                    .Columns("单价").DefaultValue = 0
                End If
                AddColLeather()
                For Each Row As DataRow In .Rows
                    ' Builds the full class path with "\" as the separator from each row's class
                    ' number.
                    Row("类别名称") = Product.Share.GetFullClassName(Row("类别编号").ToString.Trim, "\", mycls, objcnn)
                Next
                ' Marks the rows as unchanged, so the class names filled in above do not count as
                ' user edits.
                .AcceptChanges()
            End With
            ' The DataSource is bound only once. Later calls refill the same table and the grid
            ' follows it.
            If Me.dtgView.DataSource Is Nothing Then
                Me.dtgView.DataSource = objds.Tables("Items")
                Me.dtgView.Columns("合计金额").ReadOnly = True
            End If
            For Each r As DataGridViewRow In Me.dtgView.Rows
                FillLeatherPropertyCell(r)
            Next
            ' Recalculates the totals after every reload.
            SumJe()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    '刷新
    Private Sub ToolRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolRefresh.Click
        ' Reloads the current bill from the database, which replaces any unsaved changes in the
        ' controls and the grid.
        If Not Me.CurrentDisplayBillNo Is Nothing Then
            Me.DisplayBill(Me.CurrentDisplayBillNo)
        End If
    End Sub

    '删除
    Private Sub 废除当前单据ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 废除当前单据ToolStripMenuItem.Click
        If Not Me.CurrentDisplayBillNo Is Nothing AndAlso Me.CurrentDisplayBillNo.ToString.Trim <> String.Empty Then
            ' The No button is the default, so pressing Enter cancels the deletion.
            If MessageBox.Show("确定要删除报价单［" & Me.CurrentDisplayBillNo & "］吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                If Share.Quote.DeleteBill(myLogin, Me.CurrentDisplayBillNo, True, True, mycls, objcnn) = True Then
                    ' The form is reset only when the delete succeeds and the Items table exists.
                    If Me.objds.Tables("Items") Is Nothing = False Then
                        ' Ends the edit first so no cell is left pointing at a row that is about
                        ' to be cleared.
                        Me.dtgView.EndEdit()      '正在编辑的单元格先结束编辑，否则清空表格时它还指向已删除的行
                        Me.objds.Tables("Items").Clear()
                        Me.SumJe()
                        Me.mskNO.Text = String.Empty
                        ' Clearing the number and IsEditView marks that no saved bill is shown any
                        ' more.
                        Me.CurrentDisplayBillNo = String.Empty
                        Me.IsEditView = False
                        Me.mskClientNo.Text = String.Empty
                        Me.txtClientName.Text = String.Empty
                        Me.txtLinkMan.Text = String.Empty
                        Me.txtNote.Text = String.Empty
                    End If
                End If
            End If
        End If
    End Sub

End Class
