' Runs the outbound bill form: the user edits an item grid and header fields, and the form saves
' the header to c_OutBill and the lines to c_OutItems inside one SqlTransaction. A save runs
' ToolSave_Click, then DelErrOrRows, then IsAllRowErrorAndOtherError, then SaveInsert or
' SaveUpdate, with IsEditView choosing between the last two. After a successful save, IsEditView
' is True and CurrentDisplayBillNo holds the saved number, so the next save updates instead of
' inserting. CurrentDisplayBillNo is also the key that the void, audit, refresh, goto and print
' handlers pass on. Failures are shown in a message box and logged through mycls.ErrWriteToFile.
Imports System.Data.SqlClient

Partial Public Class ShopSale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Helper object passed to the OutItem, Client and dialog calls; this form reads the connection
    ''' string from it and writes its SQL log, error log and help through it.
    ''' </summary>
    Private mycls As Meclass.MeClass
    ''' <summary>
    ''' Supplies UserName for the SQL log and UserNo for the audit display, and is passed to the
    ''' OutItem.Share calls as the acting login.
    ''' </summary>
    Private MyLogin As Meclass.Share.Login         '登录类。
    ''' <summary>
    ''' One connection shared by the saves and lookups; the save paths open it only when it is
    ''' Closed, because ConnectionString can be assigned only while the connection is closed.
    ''' </summary>
    Private objcnn As SqlConnection
    ''' <summary>
    ''' Holds the grid data; its "Items" table is cleared when the current bill is voided.
    ''' </summary>
    Private objds As DataSet
    ''' <summary>
    ''' Serves only as a holder for the insert, update and delete commands, which are run directly
    ''' with ExecuteNonQuery and never through the adapter's Update.
    ''' </summary>
    Private objadp As SqlDataAdapter
    Private CurrentDisplayBillNo As String

    ''' <summary>
    ''' The save paths write each combo box's SelectedValue, not its Text.
    ''' </summary>
    Friend WithEvents cmbMoneySortNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbUserNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbEmployeeNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbBmNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbReceivableNo As System.Windows.Forms.ComboBox
    Friend WithEvents mskNO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cmbOutSortNo As System.Windows.Forms.ComboBox
    Friend WithEvents txtNote As System.Windows.Forms.TextBox
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents txtLinkMan As System.Windows.Forms.TextBox
    Friend WithEvents txtClientName As System.Windows.Forms.TextBox
    Friend WithEvents mskClientNo As System.Windows.Forms.MaskedTextBox
    Friend WithEvents dtgView As System.Windows.Forms.DataGridView
    Friend WithEvents ErrPro As System.Windows.Forms.ErrorProvider
    Friend WithEvents txtRate As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Amount actually charged. Deleting rows overwrites it with SumTotal and the rebate action
    ''' overwrites it with the discounted total, so a manual edit is lost after either.
    ''' </summary>
    Friend WithEvents txtRealSumPrice As System.Windows.Forms.TextBox

    Private Sub 删除行ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 删除行ToolStripMenuItem.Click
        DeleteRows()
    End Sub
    ''' <summary>
    ''' Deletes all selected grid rows, or the row holding the current cell when none is selected,
    ''' after a Yes/No prompt whose default is No; the totals are recalculated afterwards.
    ''' </summary>
    Private Sub DeleteRows()
        '删除行
        Try
            If dtgView.SelectedRows.Count > 0 Then
                ' The selected grid rows are mapped to their bound DataRows, and that list is
                ' handed to DeleteLines together with the grid.
                Dim lines As List(Of DataRow) = Meclass.Share.Data.BoundLines(dtgView.SelectedRows)
                If MessageBox.Show("确定要删除选择的［" & dtgView.SelectedRows.Count.ToString.Trim & "］行记录吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    Meclass.Share.Data.DeleteLines(dtgView, lines)
                End If
            ElseIf dtgView.CurrentCell IsNot Nothing Then
                ' With no full-row selection, the current row is wrapped in a one-element array so
                ' the same BoundLines and DeleteLines pair can handle it.
                Dim lines As List(Of DataRow) = Meclass.Share.Data.BoundLines({dtgView.CurrentRow})
                If MessageBox.Show("确定要删除当前行吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    Meclass.Share.Data.DeleteLines(dtgView, lines)
                End If
            Else
                ' Exit Sub skips the total recalculation because nothing was removed.
                MsgBox("没有要删除的行。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' The totals are recalculated whether the user answered Yes or No.
            SumJe()
            txtRealSumPrice.Text = SumTotal().ToString("N2")
        Catch ex As Exception
            ' Any exception, including one from DeleteLines, is shown with the same "no row to
            ' delete" text plus the exception message, and is logged.
            MsgBox("没有要删除的行。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Voids the bill named by CurrentDisplayBillNo through OutItem.Share.DeleteOutBill. On success
    ''' it empties the item table and the header fields, which puts the form back into the new-bill
    ''' state.
    ''' </summary>
    Private Sub 废除当前单据ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 废除当前单据ToolStripMenuItem.Click
        If CurrentDisplayBillNo IsNot Nothing Then
            ' An empty number, such as the one left behind by an earlier void, means there is
            ' nothing to void.
            If CurrentDisplayBillNo.ToString.Trim = String.Empty Then Exit Sub
            If MessageBox.Show("确定要删除出库单［" & CurrentDisplayBillNo & "］吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                If OutItem.Share.DeleteOutBill(MyLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) = True Then
                    ' The form is reset only when objds contains an "Items" table.
                    If objds.Tables("Items") IsNot Nothing Then
                        objds.Tables("Items").Clear()
                        SumJe()
                        txtRealSumPrice.Text = SumTotal().ToString("N2")
                        mskNO.Text = String.Empty
                        ' Clearing the number and IsEditView makes the next save an insert.
                        CurrentDisplayBillNo = String.Empty
                        IsEditView = False
                        mskClientNo.Text = String.Empty
                        txtClientName.Text = String.Empty
                        txtLinkMan.Text = String.Empty
                        txtNote.Text = String.Empty
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Blank rows are removed first so they neither fail validation nor get inserted. Validation
    ''' then marks every faulty cell and control, and the insert or update path runs only if nothing
    ''' failed and at least one row remains.
    ''' </summary>
    Private Sub ToolSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolSave.Click
        DelErrOrRows()                          '添加或修改前，要删除全空的行或标记为错误的行。
        If Not IsAllRowErrorAndOtherError() Then                    '检查是否有错误或空行。
            If dtgView.Rows.Count > 0 Then
                ' IsEditView is True when the form shows a bill that is already stored; both save
                ' paths set it after a successful commit.
                If IsEditView = True Then SaveUpdate() Else SaveInsert()
            Else
                MsgBox("没有要保存的行项目。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rewrites an existing bill. It first checks that the bill may be updated and is not audited.
    ''' Then, in one transaction, it updates the header row found by the old number, deletes every
    ''' item row of that bill and inserts one row per grid line, and commits only after every insert
    ''' has succeeded.
    ''' </summary>
    Private Sub SaveUpdate()
        '保存单据及内容。
        Dim tran As SqlTransaction = Nothing
        Try
            ' An open connection is reused as it is; the connection string is assigned only when
            ' the connection is closed.
            If objcnn.State = ConnectionState.Closed Then objcnn.ConnectionString = mycls.SqlCnnTxt : objcnn.Open()
            ' When IsCanUpdateOutBill returns False, the Message of this object is what gets
            ' shown.
            Dim myex As New Exception
            If OutItem.Share.IsCanUpdateOutBill(MyLogin, CurrentDisplayBillNo.Trim, myex, mycls, objcnn) = False Then
                MsgBox(myex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' Both checks run before BeginTransaction, so an early Exit Sub leaves no transaction
            ' open.
            If OutItem.Share.IsAuditingOutBill(CurrentDisplayBillNo, mycls, objcnn) = True Then
                MsgBox("此单据已审核，不能修改已审核的单据。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            tran = objcnn.BeginTransaction()
            ' Both the new number (@No) and the old one (@OldNo) are sent, so renumbering changes
            ' the key in place; editing 01-0005 to 01-0006 updates the row found by 01-0005.
            Dim mys = "UPDATE c_OutBill set No =@No, " & _
                                                   "BmNo =@BmNo, " & _
                                                    "EmployeeNo = @EmployeeNo, " & _
                                                    "Date =@Date, " & _
                                                    "Note = @Note, " & _
                                                    "OutsortNo =@OutsortNo, " & _
                                                    "ClientNo = @ClientNo, " & _
                                                    "ReceivableNo =@ReceivableNo," & _
                                                    "MoneySortNo=@MoneySortNo," & _
                                                    "UserNo=@UserNo," & _
                                                    "RealSumPrice=@RealSumPrice," & _
                                                    "ExchangeRate=@ExchangeRate" & _
                                                    " where No=@OldNo"
            objadp.UpdateCommand = New SqlClient.SqlCommand(mys, objcnn)
            objadp.UpdateCommand.Parameters.AddWithValue("@No", Me.mskNO.Text.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@BmNo", Me.cmbBmNo.SelectedValue.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@EmployeeNo", Me.cmbEmployeeNo.SelectedValue.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@Date", Me.dtpDate.Value)
            objadp.UpdateCommand.Parameters.AddWithValue("@Note", Me.txtNote.Text.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@OutsortNo", Me.cmbOutSortNo.SelectedValue.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@ClientNo", Me.mskClientNo.Text.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@ReceivableNo", cmbReceivableNo.SelectedValue.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@MoneySortNo", cmbMoneySortNo.SelectedValue.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@UserNo", cmbUserNo.SelectedValue.ToString.Trim)
            ' The text in txtRealSumPrice is written with the "N2" format elsewhere in this form,
            ' and CDbl turns it back into a number using the current culture.
            objadp.UpdateCommand.Parameters.AddWithValue("@RealSumPrice", CDbl(txtRealSumPrice.Text))
            objadp.UpdateCommand.Parameters.AddWithValue("@ExchangeRate", CDbl(txtRate.Text.ToString.Trim))
            objadp.UpdateCommand.Parameters.AddWithValue("@OldNo", CurrentDisplayBillNo.Trim)
            objadp.UpdateCommand.Transaction = tran
            objadp.UpdateCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(MyLogin.UserName, Date.Now, "修改出库单［" & Me.mskNO.Text.ToString.Trim & "］。")
            ' The header UPDATE has already run in the transaction when this block starts, so a
            ' failure here rolls it back. It is reported by this inner catch, not the outer one.
            Try
                ' Every existing line is removed by the old number and the set is rebuilt from the
                ' grid, so rows deleted in the grid disappear and no row-by-row matching is
                ' needed.
                mys = "delete from c_OutItems where OutBillNo=@OutBillNo"
                objadp.DeleteCommand = New SqlClient.SqlCommand(mys, objcnn)
                objadp.DeleteCommand.Transaction = tran
                ' The delete uses the old number while the inserts below use mskNO.Text; because
                ' the header UPDATE has already renamed the bill, the new lines attach to the new
                ' number.
                objadp.DeleteCommand.Parameters.AddWithValue("@OutBillNo", CurrentDisplayBillNo.Trim)
                objadp.DeleteCommand.ExecuteNonQuery()

                Dim s As String
                Dim p As String
                Dim ss As String
                For Each r As DataGridViewRow In dtgView.Rows
                    ' A quantity or price cell holding Nothing or DBNull is saved as 0.
                    s = r.Cells("数量").Value.ToString.Trim
                    If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value Is DBNull.Value Then s = "0"
                    p = r.Cells("单价").Value.ToString.Trim
                    If r.Cells("单价").Value Is Nothing OrElse r.Cells("单价").Value Is DBNull.Value Then p = "0"

                    ' Each line gets a fresh RowGuid from NEWID(), so line GUIDs change on every
                    ' update.
                    ss = "INSERT INTO c_OutItems (OutBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (@OutBillNo, " & _
                                                                                                                  "@ProductNo," & _
                                                                                                                  "@Number, " & _
                                                                                                                  "@UnitPrice, " & _
                                                                                                                  "@Note," & _
                                                                                                                  "NEWID())"

                    objadp.InsertCommand = New SqlClient.SqlCommand(ss, objcnn)
                    objadp.InsertCommand.Parameters.AddWithValue("@OutBillNo", Me.mskNO.Text.ToString.Trim)
                    objadp.InsertCommand.Parameters.AddWithValue("@ProductNo", r.Cells("产品编号").Value.ToString.Trim)
                    objadp.InsertCommand.Parameters.AddWithValue("@Number", CDbl(s))
                    objadp.InsertCommand.Parameters.AddWithValue("@UnitPrice", CDbl(p))
                    objadp.InsertCommand.Parameters.AddWithValue("@Note", r.Cells("备注").Value.ToString.Trim)
                    ' A new command is built for each row and must be enlisted in tran, because
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command carries that transaction.
                    objadp.InsertCommand.Transaction = tran
                    objadp.InsertCommand.ExecuteNonQuery()
                Next
                ' The commit happens once, after the header update, the delete and every insert;
                ' an exception before this point reaches a catch that rolls all of them back.
                tran.Commit()
                MsgBox("修改完成。", MsgBoxStyle.Information, "提示窗口")
                ' The form state changes only after the commit, and from then on the new number is
                ' the key for later saves, voids and audits.
                IsEditView = True
                CurrentDisplayBillNo = mskNO.Text.ToString.Trim
                mycls.WriteSqlLog(MyLogin.UserName, Date.Now, "修改出库单［" & Me.mskNO.Text.ToString.Trim & "］的条目。")
            Catch ex As Exception
                ' tran.Connection is Nothing once the transaction has been committed or rolled
                ' back, so this guard skips Rollback when Commit has already run, for example if
                ' the message box or the log call after Commit throws.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        Catch ex As Exception
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            ' The outer catch reports every header-stage error with the duplicate-number text,
            ' followed by the actual exception message.
            MsgBox("出库单号有重复。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Creates a new bill: in one transaction it inserts the header into c_OutBill with a new
    ''' RowGuid, then inserts one c_OutItems row per grid line, all under the number in mskNO.Text.
    ''' </summary>
    Private Sub SaveInsert()
        Dim tran As SqlTransaction = Nothing
        Try
            If objcnn.State = ConnectionState.Closed Then objcnn.ConnectionString = mycls.SqlCnnTxt : objcnn.Open()
            ' Unlike SaveUpdate, this path has no can-update or audited check, and the transaction
            ' starts straight away.
            tran = objcnn.BeginTransaction()
            Dim mys = "INSERT INTO c_OutBill (No, BmNo, EmployeeNo,UserNo ,Date, Note, OutSortNo, ClientNO, ReceivableNo,MoneySortNo,RealSumPrice,ExchangeRate, RowGuid) VALUES (@No, " & _
                                                                                           "@BmNo, " & _
                                                                                           "@EmployeeNo," & _
                                                                                            "@UserNo," & _
                                                                                          "@Date, " & _
                                                                                          "@Note," & _
                                                                                          "@OutSortNo ," & _
                                                                                          "@ClientNo, " & _
                                                                                          "@ReceivableNo," & _
                                                                                          "@MoneySortNo," & _
                                                                                          "@RealSumPrice," & _
                                                                                          "@ExchangeRate, NEWID())"

            objadp.InsertCommand = New SqlClient.SqlCommand(mys, objcnn)
            objadp.InsertCommand.Parameters.AddWithValue("@No", Me.mskNO.Text.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@BmNo", Me.cmbBmNo.SelectedValue.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@EmployeeNo", Me.cmbEmployeeNo.SelectedValue.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@UserNo", Me.cmbUserNo.SelectedValue.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@Date", Me.dtpDate.Value)
            objadp.InsertCommand.Parameters.AddWithValue("@Note", Me.txtNote.Text.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@OutSortNo", Me.cmbOutSortNo.SelectedValue.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@ClientNo", Me.mskClientNo.Text.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@ReceivableNo", cmbReceivableNo.SelectedValue.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@MoneySortNo", cmbMoneySortNo.SelectedValue.ToString.Trim)
            objadp.InsertCommand.Parameters.AddWithValue("@RealSumPrice", CDbl(txtRealSumPrice.Text.ToString.Trim))
            objadp.InsertCommand.Parameters.AddWithValue("@ExchangeRate", CDbl(txtRate.Text.ToString.Trim))
            objadp.InsertCommand.Transaction = tran
            ' If the header insert fails, the outer catch rolls back and shows its
            ' duplicate-number message together with the exception text.
            objadp.InsertCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(MyLogin.UserName, Date.Now, "新增出库单［" & Me.mskNO.Text.ToString.Trim & "］。")
            Try
                Dim s As String
                Dim p As String
                Dim ss As String
                ' The lines are converted exactly as in SaveUpdate: a missing quantity or price
                ' becomes 0, and each line is linked by mskNO.Text.
                For Each r As DataGridViewRow In dtgView.Rows
                    s = r.Cells("数量").Value.ToString.Trim
                    If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value Is DBNull.Value Then s = "0"
                    p = r.Cells("单价").Value.ToString.Trim
                    If r.Cells("单价").Value Is Nothing OrElse r.Cells("单价").Value Is DBNull.Value Then p = "0"

                    ss = "INSERT INTO c_OutItems (OutBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (@OutBillNo, " & _
                                                                                                                  "@ProductNo," & _
                                                                                                                  "@Number, " & _
                                                                                                                  "@UnitPrice, " & _
                                                                                                                  "@Note," & _
                                                                                                                  "NEWID())"

                    objadp.InsertCommand = New SqlClient.SqlCommand(ss, objcnn)
                    objadp.InsertCommand.Parameters.AddWithValue("@OutBillNo", Me.mskNO.Text.ToString.Trim)
                    objadp.InsertCommand.Parameters.AddWithValue("@ProductNo", r.Cells("产品编号").Value.ToString.Trim)
                    objadp.InsertCommand.Parameters.AddWithValue("@Number", CDbl(s))
                    objadp.InsertCommand.Parameters.AddWithValue("@UnitPrice", CDbl(p))
                    objadp.InsertCommand.Parameters.AddWithValue("@Note", r.Cells("备注").Value.ToString.Trim)
                    objadp.InsertCommand.Transaction = tran
                    objadp.InsertCommand.ExecuteNonQuery()
                Next
                tran.Commit()
                MsgBox("保存完成。", MsgBoxStyle.Information, "提示窗口")
                IsEditView = True
                CurrentDisplayBillNo = mskNO.Text.ToString.Trim
                mycls.WriteSqlLog(MyLogin.UserName, Date.Now, "新增出库单［" & Me.mskNO.Text.ToString.Trim & "］的条目。")
                ' Only the insert path refreshes the audit buttons after saving; SaveUpdate does
                ' not call SetAuditingBtn.
                SetAuditingBtn()
            Catch ex As Exception
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        Catch ex As Exception
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            MsgBox("出库单号有重复。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Removes grid rows that have neither a product number nor a product name and whose quantity
    ''' is missing, empty or zero. A row with any product number or name is kept so that validation
    ''' can flag it.
    ''' </summary>
    Private Sub DelErrOrRows()
        Try
            ' Moving focus off the grid and calling EndEdit commits any cell still being edited,
            ' so the checks below and the later save see the typed value.
            mskNO.Focus()
            dtgView.EndEdit()
            Dim i As Integer = 0
            i = dtgView.Rows.Count - 1                  '删除产品编号和名称都为空，或者数量为空或零的行。
            ' The loop walks from the last row down, so deleting row i does not shift the indices
            ' still to be visited.
            While i >= 0
                Dim r As DataGridViewRow = dtgView.Rows(i)
                If r.Cells("产品编号").Value.ToString.Trim = String.Empty AndAlso r.Cells("产品名称").Value.ToString.Trim = String.Empty Then
                    ' A quantity of Nothing counts as empty, and the row is deleted without its
                    ' value being read.
                    If r.Cells("数量").Value IsNot Nothing Then
                        ' Example: a blank number, a blank name and quantity 0 get the row
                        ' deleted; a blank number and name with quantity 5 keep the row, and
                        ' IsRowError flags it later.
                        If r.Cells("数量").Value.ToString.Trim = String.Empty OrElse r.Cells("数量").Value = 0 Then
                            Meclass.Share.Data.DeleteLines(dtgView, Meclass.Share.Data.BoundLines({r}))
                        End If
                    Else
                        Meclass.Share.Data.DeleteLines(dtgView, Meclass.Share.Data.BoundLines({r}))
                    End If
                End If
                i -= 1
            End While
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when anything blocks saving. Every check runs regardless of earlier failures,
    ''' so each problem gets its ErrorProvider mark or cell ErrorText in one pass, and a check that
    ''' passes clears its earlier mark.
    ''' </summary>
    Private Function IsAllRowErrorAndOtherError()
        Dim mys = False
        Try
            '检查所有行，当前是否有标记为错误的行。产品编号不能为空，数量不能为空，名称不能为空。
            '名称为空，由于是查出来的，说明是无效的产品编号。
            '数量如为空，检查是否不为（0），可以不是整数。
            For Each r As DataGridViewRow In dtgView.Rows
                ' Every row is checked with no early exit, so all faulty cells are marked at once.
                If IsRowError(r) = True Then mys = True
            Next
            '检查客户编号是否有效，必填。
            Dim c As New Client.Share.ClientSet(Me.mskClientNo.Text.ToString.Trim, mycls, objcnn)
            If c.isOK = False Then
                Me.ErrPro.SetError(Me.mskClientNo, "无效的客户编号。")
                mys = True
            Else
                Me.ErrPro.SetError(Me.mskClientNo, "")
            End If

            '出库类别必填。
            If Me.cmbOutSortNo.SelectedValue Is Nothing Then
                Me.ErrPro.SetError(Me.cmbOutSortNo, "请选择出库类别。")
                mys = True
            Else
                Me.ErrPro.SetError(Me.cmbOutSortNo, "")
            End If

            '单据号必填。
            If Me.mskNO.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.mskNO, "请输入出库单号。")
                mys = True
            Else
                Me.ErrPro.SetError(Me.mskNO, "")
            End If
            '检查单据编号的前两位是否是单据部门编号。
            If NoIsError(Me.mskNO.Text.ToString.Trim) = True Then
                ' This check and the empty check above write the same single error slot on mskNO,
                ' so the result of this later check decides the text shown; the message names the
                ' value expected from cmbBmNo.
                Me.ErrPro.SetError(Me.mskNO, "单号的前两位必需为：" & Me.cmbBmNo.SelectedValue.ToString.Trim)
                mys = True
            Else
                Me.ErrPro.SetError(Me.mskNO, "")
            End If
            '检查收款方式必选。
            If Me.cmbReceivableNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbReceivableNo, "请选择收款方式。")
                mys = True
            Else
                Me.ErrPro.SetError(Me.cmbReceivableNo, "")
            End If
            ' Out-sort and currency are tested on SelectedValue being Nothing, while receivable,
            ' department, employee and user are tested on their displayed Text.
            If Me.cmbMoneySortNo.SelectedValue Is Nothing Then
                Me.ErrPro.SetError(Me.cmbMoneySortNo, "请选择币别。")
                mys = True
            Else
                Me.ErrPro.SetError(Me.cmbMoneySortNo, "")
            End If
            '出库部门必选。
            If Me.cmbBmNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbBmNo, "请选择出库部门。")
                mys = True
            Else
                Me.ErrPro.SetError(Me.cmbBmNo, "")
            End If
            '检查出货人必选。
            If Me.cmbEmployeeNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbEmployeeNo, "请选择出货人。")
                mys = True
            Else
                Me.ErrPro.SetError(Me.cmbEmployeeNo, "")
            End If
            '检查操作人必选。
            If Me.cmbUserNo.Text.ToString.Trim = String.Empty Then
                Me.ErrPro.SetError(Me.cmbUserNo, "请选择操作人。")
                mys = True
            Else
                Me.ErrPro.SetError(Me.cmbUserNo, "")
            End If
            ' The rate is only test-converted here, with the same CDbl the save paths use; a
            ' failure is reported in a message box, not with an ErrorProvider mark.
            Try
                Dim newrate = CDbl(txtRate.Text.ToString.Trim)
            Catch ex As Exception
                MsgBox("汇率无效。", MsgBoxStyle.Exclamation, "提示窗口")
                mys = True
            End Try
        Catch ex As Exception
            ' An unexpected exception counts as an error, so the save is blocked.
            mys = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return mys
    End Function
    ''' <summary>
    ''' Sets ErrorText on the cells of one grid row and returns True if the product number, product
    ''' name or quantity fails. A cell's text is cleared when it passes, so corrected rows lose
    ''' their marks on the next save attempt.
    ''' </summary>
    Private Function IsRowError(ByVal r As DataGridViewRow) As Boolean
        Dim mys = False
        Try
            '产品编号不能为空。无效的产品编号。
            If r.Cells("产品编号").Value.ToString.Trim = String.Empty Then
                r.Cells("产品编号").ErrorText = "请输入产品编号。"
                mys = True
            Else
                r.Cells("产品编号").ErrorText = ""
            End If
            '产品名称不能为空。该值会根据产品编号自动填充，。
            If r.Cells("产品名称").Value.ToString.Trim = String.Empty Then
                ' A blank name is reported as an unknown product number, not as a missing name.
                r.Cells("产品名称").ErrorText = "此行的产品编号无效，在产品库中不存在。"
                mys = True
            Else
                r.Cells("产品名称").ErrorText = ""
            End If
            '数量不能为空。必须输入数字，不能是@#￥%等特殊字符。可以不是整数。不可以等于零。
            If r.Cells("数量").Value IsNot Nothing Then
                ' A quantity of 0 or blank is rejected, but a fraction such as 2.5 passes.
                ' DelErrOrRows uses the same test, so a zero-quantity row reaches this point only
                ' when it has a product number or name.
                If r.Cells("数量").Value.ToString.Trim = String.Empty OrElse r.Cells("数量").Value = 0 Then
                    r.Cells("数量").ErrorText = "数量没有输入。"
                    mys = True
                Else
                    r.Cells("数量").ErrorText = ""
                End If
            Else
                r.Cells("数量").ErrorText = "数量没有输入。"
                mys = True
            End If
        Catch ex As Exception
            mys = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return mys
    End Function
    ''' <summary>
    ''' Audits the bill on display. DisplayAuditing receives the current time with the login's
    ''' UserNo on success, or with "No" on failure, and the audit buttons are refreshed in both
    ''' cases.
    ''' </summary>
    Private Sub 审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 审核ToolStripMenuItem.Click
        If CurrentDisplayBillNo Is Nothing Then Exit Sub
        If OutItem.Share.AuditingOutBill(MyLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) = True Then
            DisplayAuditing(Date.Now, MyLogin.UserNo)
            MsgBox("审核成功。此单据不能再修改。", MsgBoxStyle.Information, "提示窗口")
        Else
            DisplayAuditing(Date.Now, "No")
        End If
        SetAuditingBtn()
    End Sub
    ''' <summary>
    ''' Cancels the audit. Unlike the audit handler, a failure here leaves the display untouched,
    ''' but the buttons are still refreshed.
    ''' </summary>
    Private Sub 反审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反审核ToolStripMenuItem.Click
        If CurrentDisplayBillNo Is Nothing Then Exit Sub
        If OutItem.Share.CancelAuditingOutBill(MyLogin, CurrentDisplayBillNo, True, mycls, objcnn) = True Then
            DisplayAuditing(Date.Now, "No")
            MsgBox("反审核成功。", MsgBoxStyle.Information, "提示窗口")
        End If
        SetAuditingBtn()
    End Sub
    ''' <summary>
    ''' Passes the current number to the FindDan dialog in a throwaway TextBox and reads that
    ''' TextBox's Text after the dialog closes; a non-empty value is loaded, so an unchanged text
    ''' simply reloads the current bill.
    ''' </summary>
    Private Sub ToolGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolGoto.Click
        Try
            Dim t As New TextBox
            t.Text = CurrentDisplayBillNo
            Dim myfind As New Meclass.FindDan(t)
            myfind.ShowDialog()
            If t IsNot Nothing AndAlso t.Text <> String.Empty Then
                DisplayOutBill(t.Text.ToString.Trim)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Refresh reloads by CurrentDisplayBillNo, not by mskNO.Text, so a number that was retyped but
    ''' not saved is ignored.
    ''' </summary>
    Private Sub ToolRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolRefresh.Click
        '刷新
        If CurrentDisplayBillNo IsNot Nothing Then DisplayOutBill(CurrentDisplayBillNo)
    End Sub
    ''' <summary>
    ''' Preview and print both call PrintBill on the current number; the Boolean is True for this
    ''' preview item and False for the print button.
    ''' </summary>
    Private Sub 打印预览ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 打印预览ToolStripMenuItem.Click
        Try
            If CurrentDisplayBillNo IsNot Nothing Then OutItem.Share.PrintBill(MyLogin, CurrentDisplayBillNo, True, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Private Sub ToolPrint_ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolPrint.ButtonClick
        Try
            If CurrentDisplayBillNo IsNot Nothing Then OutItem.Share.PrintBill(MyLogin, CurrentDisplayBillNo, False, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' The help topic is chosen by the form's caption.
    ''' </summary>
    Private Sub ToolHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolHelp.Click
        mycls.Help(Me.Text.Trim)
    End Sub

    Private Sub ToolClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Errors from the defaults dialog are logged only, not shown.
    ''' </summary>
    Private Sub 默认值设置ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 默认值设置ToolStripMenuItem1.Click
        Try
            Dim myset As New DefaultSet(MyLogin, mycls, objcnn)
            myset.ShowDialog()
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Errors here are shown but not logged.
    ''' </summary>
    Private Sub 打折率设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 打折率设置ToolStripMenuItem.Click
        Try
            Dim myrebate As New Client.Rebate(MyLogin)
            myrebate.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the charged amount to the client's rebate value multiplied by SumTotal; for example, a
    ''' value of 0.9 and a total of 200 give "180.00". Only txtRealSumPrice changes, not the grid
    ''' lines or their prices.
    ''' </summary>
    Private Sub 进行打打折ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 进行打打折ToolStripMenuItem.Click
        Try
            Dim newsumprice = Client.Share.GetRebateFromClientNo(mskClientNo.Text.Trim, mycls, objcnn) * Me.SumTotal()
            txtRealSumPrice.Text = newsumprice.ToString("N2")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
End Class
