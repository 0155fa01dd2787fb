' Handles the sale form's context menus, grid drag and drop, and field validation, mostly by
' passing work to toolbar handlers and to the OutItem, Product and Client helpers over the shared
' mycls and objcnn. The reversing-entry path runs from the menu check through RedInsert, which
' writes a negated header and item rows and then opens the new bill in an OutItem.OutBill form.
' Grid edits run through CellValidating, which fills product data, and then CellValidated, which
' re-sums amounts, so that order decides when txtRealSumPrice is overwritten. Dragging packs the
' selected rows into a Product.ProductSet array that a Ctrl-drop turns back into rows.
Imports OutItem

Partial Public Class ShopSale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Column manager for the grid; the table-style menu items open its column settings through
    ''' SetColumnFm.
    ''' </summary>
    Private colM As ColumnsManager.ColumnsManagerClass

    ''' <summary>
    ''' Refreshed from Meclass.Share.MoneySort after the exchange-rate dialog closes, so it follows
    ''' whatever rates were saved there.
    ''' </summary>
    Private CurrentMoneySortNo As String

    ''' <summary>
    ''' Shows the processed state of the displayed bill; set with the user name when it is marked
    ''' processed, cleared when that is undone.
    ''' </summary>
    Friend WithEvents txtComp As System.Windows.Forms.TextBox
    Friend WithEvents 生成ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Used only to give the bill number box its hover hint.
    ''' </summary>
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip


#Region "重算实收金额"

    ''' <summary>
    ''' Recomputes the received amount from the grid through SumTotal and shows it with two
    ''' decimals, discarding any amount typed by hand.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        Try
            Dim OutItemsRealSumPrice As Double
            OutItemsRealSumPrice = SumTotal()
            Me.txtRealSumPrice.Text = OutItemsRealSumPrice.ToString("N2")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

#End Region

#Region "手动打折"
    Private Sub 手动打折ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 手动打折ToolStripMenuItem.Click
        ' Each click flips the lock, so one click lets the user type a discounted amount and the
        ' next click locks the box again.
        Me.txtRealSumPrice.ReadOnly = Not Me.txtRealSumPrice.ReadOnly
        Me.txtRealSumPrice.Focus()
    End Sub
#End Region

#Region "汇率设置和表格"
    Private Sub 汇率设置ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 汇率设置ToolStripMenuItem.Click
        Try
            Dim frmExchangeRate As Meclass.MoneyExchangeRate
            frmExchangeRate = New Meclass.MoneyExchangeRate(Me.MyLogin, Me.mycls, Me.objcnn)
            frmExchangeRate.ShowDialog()
            ' Runs after ShowDialog returns, so the current currency and the currency combo pick
            ' up changes made in the rate dialog.
            Me.CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(Me.mycls, Me.objcnn)
            Me.SetcmbMoneySortNo()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub 表格样式设置ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 表格样式设置ToolStripMenuItem.Click
        Try
            Me.colM.SetColumnFm()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "调用工具栏操作"

    ''' <summary>
    ''' These menu items only forward to the toolbar handlers with the same sender and arguments, so
    ''' menu and toolbar behave the same.
    ''' </summary>
    Private Sub 新增行ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 新增行ToolStripMenuItem.Click
        ToolAddRow_Click(sender, e)
    End Sub

    Private Sub 删除行ToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 删除行ToolStripMenuItem1.Click
        删除行ToolStripMenuItem_Click(sender, e)
    End Sub

    Private Sub 选择ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 选择ToolStripMenuItem.Click
        ToolSelect_Click(sender, e)
    End Sub

    Private Sub 保存ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 保存ToolStripMenuItem.Click
        ToolSave_Click(sender, e)
    End Sub

    Private Sub 指定到入库单ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 指定到入库单ToolStripMenuItem.Click
        ToolGoto_Click(sender, e)
    End Sub

    Private Sub 刷新ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 刷新ToolStripMenuItem.Click
        ToolRefresh_Click(sender, e)
    End Sub

    Private Sub 设置已处理ToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 设置已处理ToolStripMenuItem1.Click
        ' Nothing happens without a displayed bill; the status text changes only when DisposalBill
        ' returns True.
        If Me.CurrentDisplayBillNo IsNot Nothing Then
            If OutItem.Share.DisposalBill(Me.MyLogin, Me.CurrentDisplayBillNo, True, True, Me.mycls, Me.objcnn) = True Then
                Me.txtComp.Text = "已处理［" + Me.MyLogin.UserName.Trim() + "］"
            End If
        End If
    End Sub

    Private Sub 反处理ToolStripMenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 反处理ToolStripMenuItem2.Click
        If Me.CurrentDisplayBillNo IsNot Nothing Then
            ' The status text is cleared only when CancelDisposalBill reports success.
            If OutItem.Share.CancelDisposalBill(Me.MyLogin, Me.CurrentDisplayBillNo, True, Me.mycls, Me.objcnn) = True Then
                Me.txtComp.Text = ""
            End If
        End If
    End Sub
#End Region

#Region "生成红字冲帐 "
    Private Sub 生成ToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 生成ToolStripMenuItem1.Click
        Try
            ' A reversing entry is allowed only for an audited bill; with no displayed bill, Trim
            ' throws and the catch below shows the message.
            If OutItem.Share.IsAuditingOutBill(Me.CurrentDisplayBillNo.Trim(), Me.mycls, Me.objcnn) = True Then
                RedInsert()
            Else
                MsgBox("当前的单据没有被审核，不能自动生成红字冲帐。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a new out bill that mirrors the displayed one with the received amount and every
    ''' quantity negated, then opens it for checking and audit.
    ''' </summary>
    Private Sub RedInsert()
        Try
            Dim strSQL As String
            ' Opens the shared connection only when it is closed, so a connection already open
            ' elsewhere is reused as it is.
            If Me.objcnn.State = ConnectionState.Closed Then
                Me.objcnn.ConnectionString = Me.mycls.SqlCnnTxt
                Me.objcnn.Open()
            End If
            ' The permission check comes before a number is generated or any row is written.
            If Me.MyLogin.Impower("NewOutBill") = False Then
                MsgBox("当前用户［" & Me.MyLogin.UserName.Trim & "］无权新建出库单。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                Exit Sub
            End If
            ' The max-number query is limited to the selected department, with single quotes
            ' doubled so the value stays inside the SQL literal.
            Dim outNo As String = Me.mycls.GetNO("select max(No) as no from c_OutBill where bmno='" & Me.cmbBmNo.SelectedValue.ToString.Replace("'", "''") & "'", Me.mycls.GetLongSet("OutNo"))
            If Me.NoIsError(outNo) Then
                ' When NoIsError flags the number, its first two characters are replaced by the
                ' user's department code, e.g. a generated "XX0012" with code "A1" becomes
                ' "A10012".
                outNo = Me.MyLogin.BmNo.Trim + outNo.Trim.Substring(2, outNo.Length - 2)
            End If
            strSQL = "INSERT INTO c_OutBill (No, BmNo, EmployeeNo,UserNo ,Date, Note, OutSortNo, ClientNO, ReceivableNo,MoneySortNo,RealSumPrice,ExchangeRate, RowGuid) VALUES (" & _
                                    "@No, @BmNo, @EmployeeNo, @UserNo, @Date, @Note, @OutSortNo, @ClientNO, @ReceivableNo, @MoneySortNo, @RealSumPrice, @ExchangeRate, NEWID())"

            ' Overwrites the shared adapter's insert command, so any later use of
            ' objadp.InsertCommand gets the last command built here.
            Me.objadp.InsertCommand = New SqlClient.SqlCommand(strSQL, Me.objcnn)
            With Me.objadp.InsertCommand.Parameters
                .AddWithValue("@No", outNo.Trim)
                .AddWithValue("@BmNo", Me.cmbBmNo.SelectedValue.ToString.Trim)
                .AddWithValue("@EmployeeNo", Me.cmbEmployeeNo.SelectedValue.ToString.Trim)
                .AddWithValue("@UserNo", Me.cmbUserNo.SelectedValue.ToString.Trim)
                ' The current time is sent as text in the current culture's format, not as a
                ' DateTime parameter.
                .AddWithValue("@Date", System.DateTime.Now.ToString)
                ' The note records the source bill number, which is the only link the new bill
                ' keeps to the original.
                .AddWithValue("@Note", "红字冲帐。对应出库单为：" & Me.CurrentDisplayBillNo.Trim)
                .AddWithValue("@OutSortNo", Me.cmbOutSortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@ClientNO", Me.mskClientNo.Text.ToString.Trim)
                .AddWithValue("@ReceivableNo", Me.cmbReceivableNo.SelectedValue.ToString.Trim)
                .AddWithValue("@MoneySortNo", Me.cmbMoneySortNo.SelectedValue.ToString.Trim)
                ' Negating the received amount makes the header cancel the original, e.g. 1,250.00
                ' becomes -1250.
                .AddWithValue("@RealSumPrice", -CDbl(Me.txtRealSumPrice.Text.ToString.Trim))
                .AddWithValue("@ExchangeRate", CDbl(Me.txtRate.Text.ToString.Trim))
            End With
            ' Any failure up to and including this insert lands in the outer catch, which reports
            ' it as a duplicate bill number.
            Me.objadp.InsertCommand.ExecuteNonQuery()
            Me.mycls.WriteSqlLog(Me.MyLogin.UserName, System.DateTime.Now, "新增红字冲帐出库单［" + outNo.Trim + "］。")

            '以上是新增出库单。以下是新增表体。
            Try
                Dim row As DataGridViewRow, num As String, unitPrice As String
                For Each row In Me.dtgView.Rows
                    ' Quantities are negated by putting a minus sign in front of the text, e.g.
                    ' "5" becomes "-5" and CDbl gives -5; unit prices keep their sign.
                    num = "-" & row.Cells("数量").Value.ToString.Trim
                    ' A DBNull quantity gives "" from ToString, so the line above would produce
                    ' just "-"; this replaces it with "0" so CDbl does not fail.
                    If row.Cells("数量").Value Is Nothing OrElse row.Cells("数量").Value Is DBNull.Value Then
                        num = "0"
                    End If
                    unitPrice = row.Cells("单价").Value.ToString.Trim
                    If row.Cells("单价").Value Is Nothing OrElse row.Cells("单价").Value Is DBNull.Value Then
                        unitPrice = "0"
                    End If

                    strSQL = "INSERT INTO c_OutItems (OutBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (" & _
                                        "@OutBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"

                    Me.objadp.InsertCommand = New SqlClient.SqlCommand(strSQL, Me.objcnn)
                    With Me.objadp.InsertCommand.Parameters
                        .AddWithValue("@OutBillNo", outNo.Trim)
                        .AddWithValue("@ProductNo", row.Cells("产品编号").Value.ToString.Trim)
                        .AddWithValue("@Number", CDbl(num))
                        .AddWithValue("@UnitPrice", CDbl(unitPrice))
                        ' Every row is read through the same column names, so they must match the
                        ' grid's column names.
                        .AddWithValue("@Note", row.Cells("备注").Value.ToString.Trim)
                    End With
                    Me.objadp.InsertCommand.ExecuteNonQuery()
                Next
                MsgBox("自动生成完成，请核对并审核。", MsgBoxStyle.Information, "提示窗口")
                Me.mycls.WriteSqlLog(Me.MyLogin.UserName, Date.Now, "新增红字冲帐出库单［" & outNo.Trim & "］的条目。")
                ' The new bill opens non-modally under the generated number so the user can review
                ' and audit it.
                Dim frm As OutItem.OutBill = New OutItem.OutBill(Me.MyLogin, outNo.Trim(), Me.mycls, Me.objcnn)
                frm.Show()


            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Me.mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        Catch ex As Exception
            ' The text always blames a duplicate number, even when the exception came from the
            ' connection, the permission call or the header insert.
            MsgBox("出库单号有重复。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Me.mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub
#End Region

#Region "全选"
    ''' <summary>
    ''' Forwards to the table-style handler, so it opens column settings rather than selecting rows.
    ''' </summary>
    Private Sub ToolStripMenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem2.Click
        表格样式设置ToolStripMenuItem_Click(sender, e)
    End Sub

    Private Sub 全选ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 全选ToolStripMenuItem.Click
        Me.dtgView.SelectAll()
    End Sub
#End Region

    Private Sub dtgViewMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles dtgViewMenu.Opening
        Try
            ' The reversing-entry item is enabled only when IsEditView is True, and this is
            ' re-checked each time the grid menu opens.
            If Me.IsEditView = True Then
                '生成
                Me.生成ToolStripMenuItem1.Enabled = True

            Else
                '生成
                Me.生成ToolStripMenuItem1.Enabled = False

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub txtRealSumPrice_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtRealSumPrice.Validating
        Try
            ' Round trip through CDbl normalizes the text, e.g. "1234.5" becomes "1,234.50"; any
            ' text CDbl rejects cancels validation and keeps focus in the box.
            Dim realsum As String = CDbl(Me.txtRealSumPrice.Text).ToString("N2")
            Me.txtRealSumPrice.Text = realsum
        Catch ex As Exception
            e.Cancel = True
            MsgBox("实收金额无效。", MsgBoxStyle.Exclamation, "提示窗口")
        End Try
    End Sub

    Private Sub dtgView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragEnter
        Try
            'DragDropEffects.Copy
            '    在被拖放到目标中时，源数据被复制。
            If e.KeyState = 9 AndAlso _
                e.Data.GetDataPresent(GetType(Product.ProductSet())) = True Then
                'Ctrl + 鼠标左键按下
                e.Effect = DragDropEffects.Copy
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub dtgView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragDrop
        Try
            ' The button is released at drop time, so only the Ctrl bit 8 is expected here.
            If e.Data.GetDataPresent(GetType(Product.ProductSet())) = True AndAlso e.KeyState = 8 Then
                'Ctrl 键按下
                Dim objProductSet() As Product.ProductSet
                Dim object1 As Object
                object1 = e.Data.GetData(GetType(Product.ProductSet()))
                objProductSet = CType(object1, Product.ProductSet())
                ' A single product fills the current cell, after adding a row if there is none;
                ' several products each get a new row at the bottom.
                If objProductSet.Length = 1 Then
                    If Me.dtgView.CurrentCell Is Nothing Then
                        Me.AddRow()
                        ' FillCells is given the first cell of the last row, which must be the row
                        ' AddRow just appended.
                        Me.dtgView.CurrentCell = Me.dtgView.Rows(Me.dtgView.Rows.Count - 1).Cells(0)
                    End If
                    Me.FillCells(objProductSet(0), Me.dtgView.CurrentCell)
                Else
                    Dim objProduct As Product.ProductSet
                    For Each objProduct In objProductSet
                        Me.AddRow()
                        Me.dtgView.CurrentCell = Me.dtgView.Rows(Me.dtgView.Rows.Count - 1).Cells(0)
                        Me.FillCells(objProduct, Me.dtgView.CurrentCell)
                    Next

                End If
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Every mouse press with rows selected starts a copy drag of those rows as Product.ProductSet
    ''' objects, which the grid's own DragDrop can read back.
    ''' </summary>
    Private Sub dtgView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dtgView.MouseDown
        '如果选择了行
        If Me.dtgView.SelectedRows.Count > 0 Then
            ' VB arrays are declared by upper bound, so Count - 1 gives exactly one element per
            ' selected row.
            Dim len As Integer = Me.dtgView.SelectedRows.Count - 1
            Dim objProduct(len) As Product.ProductSet
            Dim i As Integer = 0
            For i = 0 To len Step 1
                objProduct(i) = New Product.ProductSet(Me.mycls, Me.objcnn)
                objProduct(i).ProductNo = Me.dtgView.SelectedRows(i).Cells("产品编号").Value.ToString.Trim
                objProduct(i).ProductName = Me.dtgView.SelectedRows(i).Cells("产品名称").Value.ToString.Trim
                objProduct(i).ProductDw = Me.dtgView.SelectedRows(i).Cells("单位").Value.ToString.Trim
                objProduct(i).ProductSortNo = Me.dtgView.SelectedRows(i).Cells("类别编号").Value.ToString.Trim
                objProduct(i).ProductFullSortName = Me.dtgView.SelectedRows(i).Cells("类别名称").Value.ToString.Trim()
                Try
                    ' A blank or non-numeric quantity makes CDbl throw, and the catch stores 0 for
                    ' that product.
                    objProduct(i).Count = CDbl(Me.dtgView.SelectedRows(i).Cells("数量").Value.ToString.Trim)
                Catch ex As Exception
                    '数量可能为空
                    objProduct(i).Count = 0.0
                End Try
            Next
            Me.DoDragDrop(objProduct, DragDropEffects.Copy)
        End If
    End Sub

    Private Sub txtNote_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNote.TextChanged
        ' Only clears the error; blank text leaves any earlier error in place.
        If Me.txtNote.Text.ToString().Trim() <> String.Empty Then
            Me.ErrPro.SetError(Me.txtNote, "")
        End If
    End Sub
    ''' <summary>
    ''' Checks the typed bill number against the selected department's two-character prefix; empty
    ''' text returns without changing the error mark.
    ''' </summary>
    Private Sub mskNO_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Me.cmbBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。")
            End If
            If Me.mskNO.Text.ToString().Trim() = String.Empty Then
                Return
            Else
                If Me.NoIsError(Me.mskNO.Text.ToString().Trim()) Then
                    Me.ErrPro.SetError(Me.mskNO, "单号的前两位必需为：" + Me.cmbBmNo.SelectedValue.ToString().Trim())
                Else
                    Me.ErrPro.SetError(Me.mskNO, "")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            Me.mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub

    Private Sub mskNO_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.MouseHover
        Me.ToolTip.SetToolTip(Me.mskNO, "双击此输入框可自动生成编号。")
    End Sub

    ''' <summary>
    ''' Looks the typed client number up through ClientSet; a valid number fills name and contact,
    ''' an invalid one flags the box and clears both.
    ''' </summary>
    Private Sub mskProvideNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskClientNo.LostFocus
        If Me.mskClientNo.Text.ToString().Trim() = String.Empty Then
            Return
        Else
            Dim objProv As New Client.Share.ClientSet(Me.mskClientNo.Text.ToString().Trim(), Me.mycls, Me.objcnn)
            If objProv.isOK = True Then
                Me.ErrPro.SetError(Me.mskClientNo, "")
                Me.txtClientName.Text = objProv.ClientName.Trim()
                Me.txtLinkMan.Text = objProv.LinkManName.Trim()
            Else
                Me.ErrPro.SetError(Me.mskClientNo, "此客户编号无效。")
                Me.txtClientName.Text = ""
                Me.txtLinkMan.Text = ""
            End If
        End If
    End Sub



    Private Sub dtgView_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dtgView.CellValidating
        Try
            ' Only the product number column is handled, and only when the edited value differs
            ' from the stored one and is not blank, so retyping the same code does not reload it.
            If Me.dtgView.Columns(e.ColumnIndex).Name = "产品编号" Then
                Dim OldProductNo As String = Me.dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim
                If e.FormattedValue.ToString.Trim <> Me.dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim AndAlso e.FormattedValue.ToString.Trim <> String.Empty Then
                    Dim objProduct As New Product.ProductSet(e.FormattedValue.ToString.Trim, Me.mycls, Me.objcnn)
                    Me.FillCells(objProduct, Me.dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex))
                End If
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
        End Try
    End Sub
    ''' <summary>
    ''' Raised for every grid data error, such as letters or spaces in a numeric column; it shows
    ''' the message and sets nothing on the event.
    ''' </summary>
    Private Sub dtgView_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dtgView.DataError
        MsgBox("输入了无效数据。在输入数字的地方输入了非数字字符，如：空格、字母等。" + vbCr + vbCr + "按Esc取消。", MsgBoxStyle.Exclamation, "提示窗口")
    End Sub
    ''' <summary>
    ''' Runs after each edited cell: the row check and RedSet always run, but amounts are re-summed
    ''' only after quantity or price edits.
    ''' </summary>
    Private Sub dtgView_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dtgView.CellValidated

        Me.IsRowError(Me.dtgView.Rows(e.RowIndex))
        If Me.dtgView.Columns(e.ColumnIndex).Name = "数量" OrElse Me.dtgView.Columns(e.ColumnIndex).Name = "单价" Then
            Me.SumJe()
            Me.SumRealSumPrice()
        End If
        Me.RedSet()
    End Sub
    ''' <summary>
    ''' Called after quantity or price edits, so it replaces any manually discounted received amount
    ''' with the recomputed total.
    ''' </summary>
    Private Sub SumRealSumPrice()
        Try
            Me.txtRealSumPrice.Text = Me.SumTotal().ToString("N2")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub


End Class
