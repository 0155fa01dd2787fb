' Lets the user view and work on an outbound stock bill. DisplayOutBill first checks that the
' current login may see the bill, then loads its header into the form, fills the item grid and
' records the bill number in CurrentDisplayBillNo. The audit, delete, processed-mark, print and
' red-reversal actions all act on that number. The audited state is kept only through the
' visibility of the audit stamp controls: DisplayAuditing sets it, and SetAuditingBtn then reads
' it to lock or unlock editing, so those two calls must run in that order. The remaining handlers
' cover dragging products between grids, discount and received-amount entry, currency and
' exchange-rate switching, and department-driven refilling of the staff combos.
Imports System.Data.SqlClient
Imports Meclass.Share
Imports Meclass.Share.Data
Imports Client.Share

Partial Public Class OutBill
    Inherits System.Windows.Forms.Form

#Region "模块变量"

    ''' <summary>
    ''' Shared dataset for the form: DisplayOutBill refills its "danMan" table with the bill header,
    ''' and the delete handler clears its "Items" table.
    ''' </summary>
    Dim objds As DataSet
    ''' <summary>
    ''' Grid column layout helper; only the table-style menu item uses it here, calling SetColumnFm.
    ''' </summary>
    Private colM As ColumnsManager.ColumnsManagerClass
    ''' <summary>
    ''' Currency number that cmbMoneySortNo_SelectedIndexChanged compares against: choosing it hides
    ''' the rate fields and forces the rate to 1. It is refreshed after the exchange-rate dialog
    ''' closes.
    ''' </summary>
    Private CurrentMoneySortNo As String
#End Region

    Friend WithEvents ToolAddRow As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolSelect As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolDelete As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents 审核ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 反审核ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtClientName As System.Windows.Forms.TextBox
    Friend WithEvents 新增行ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 删除行ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 选择ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 保存ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 生成ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtComp As System.Windows.Forms.TextBox
    Friend WithEvents AuditingTime As System.Windows.Forms.Label
    Friend WithEvents cmbAuditingUserNo As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' The pic, AuditingTime and cmbAuditingUserNo controls are shown or hidden together by
    ''' DisplayAuditing, and pic.Visible is what SetAuditingBtn reads as "bill is audited".
    ''' </summary>
    Friend WithEvents pic As System.Windows.Forms.PictureBox
    Friend WithEvents txtLinkMan As System.Windows.Forms.TextBox
    Friend WithEvents toolSet As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents lbRate As System.Windows.Forms.Label

    ''' <summary>
    ''' Loads one bill into the form in two queries. The first is a permission check, the second
    ''' fills the header fields, and the grid, current bill number and edit mode are set last. Any
    ''' exception is shown to the user and logged, and then the form is left as it was at that
    ''' moment.
    ''' </summary>
    Private Sub DisplayOutBill(ByVal OutNo As String)
        Try
            ' The shared connection is opened only when closed, so repeated refreshes reuse an
            ' already open connection.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If

            Dim CmdTxt As String
            ' The IN list holds the single parameter, so this matches exactly one bill number. The
            ' query serves only to test visibility before the real load.
            CmdTxt = "select 出库单号 from OutList WHERE 出库单号 IN (@OutNo) "

            ' Appends the login's permission conditions to the query. If those filters exclude the
            ' bill, no row comes back and the load stops with the "no permission or no such bill"
            ' message.
            CmdTxt = SqlAddListImpowerWhere(myLogin, CmdTxt)

            Dim tb As New DataTable
            objadp.SelectCommand = New SqlCommand(CmdTxt, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            objadp.Fill(tb)

            If tb.Rows.Count = 0 Then
                MsgBox("无权查看此出库单［" + OutNo.Trim + "］。或没有此出库单号。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            CmdTxt = " select No,bmNo,EmployeeNo,UserNo,Date,Note,OutSortNo,Auditing,auditingDate,AuditingUserNo,Complete,ClientNo,ReceivableNo,MoneySortNo,RealSumPrice,ExchangeRate from c_OutBill where No=@OutNo"

            objadp.SelectCommand = New SqlCommand(CmdTxt, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim())

            ' The table is emptied before Fill because Fill adds rows to an existing table;
            ' without this, Rows(0) could still be the previously shown bill.
            If objds.Tables("danMan") IsNot Nothing Then
                objds.Tables("danMan").Clear()
            End If

            objadp.Fill(objds, "danMan")

            If objds.Tables("danMan").Rows.Count > 0 Then
                cmbBmNo.SelectedValue = objds.Tables("danMan").Rows(0)("bmNo").ToString().Trim()
                cmbEmployeeNo.SelectedValue = objds.Tables("danMan").Rows(0)("EmployeeNo").ToString().Trim()
                txtNote.Text = objds.Tables("danMan").Rows(0)("Note").ToString().Trim()
                mskNO.Text = objds.Tables("danMan").Rows(0)("No").ToString().Trim()
                dtpDate.Value = CDate(objds.Tables("danMan").Rows(0)("Date"))

                ' An empty AuditingUserNo means not audited, and the "No" marker hides the audit
                ' stamp. Otherwise the stored audit date and user are shown.
                If objds.Tables("danMan").Rows(0)("AuditingUserNo").ToString().Trim() = String.Empty Then
                    DisplayAuditing(Date.Now, "No")
                Else
                    Dim tmpdate As Date = CDate(objds.Tables("danMan").Rows(0)("auditingDate"))
                    Dim UserNo As String = objds.Tables("danMan").Rows(0)("AuditingUserNo").ToString().Trim()
                    DisplayAuditing(tmpdate, UserNo)

                End If

                cmbOutSortNo.SelectedValue = objds.Tables("danMan").Rows(0)("OutSortNo")
                txtComp.Text = objds.Tables("danMan").Rows(0)("Complete").ToString().Trim()
                cmbReceivableNo.SelectedValue = objds.Tables("danMan").Rows(0)("ReceivableNo").ToString().Trim()
                cmbMoneySortNo.SelectedValue = objds.Tables("danMan").Rows(0)("MoneySortNo").ToString().Trim()
                txtRate.Text = objds.Tables("danMan").Rows(0)("ExchangeRate").ToString().Trim()
                cmbUserNo.SelectedValue = objds.Tables("danMan").Rows(0)("UserNO").ToString().Trim()
                ' A NULL received amount is shown as 0.00 rather than failing the CDbl conversion.
                ' For example, a stored 1234.5 is shown as "1,234.50" in a culture that uses comma
                ' grouping.
                If objds.Tables("danMan").Rows(0)("RealSumPrice") IsNot DBNull.Value Then
                    Dim tmpSumPrice As Double = CDbl(objds.Tables("danMan").Rows(0)("RealSumPrice"))
                    txtRealSumPrice.Text = tmpSumPrice.ToString("N2")

                Else
                    txtRealSumPrice.Text = CDbl(0).ToString("N2")

                End If
                Dim tmpClientNo As String
                tmpClientNo = objds.Tables("danMan").Rows(0)("clientNo").ToString().Trim()

                ' The client number is written to the form even when the lookup fails; the name
                ' and contact fields are filled only when isOK reports a match.
                Dim MeClient As New Client.Share.ClientSet(tmpClientNo.Trim(), mycls, objcnn)
                mskClientNo.Text = tmpClientNo.Trim()
                If MeClient.isOK Then
                    txtClientName.Text = MeClient.ClientName.Trim()
                    txtLinkMan.Text = MeClient.LinkManName.Trim()
                End If

                ' These steps run in a fixed order: grid rows first, then the current number and
                ' edit flag that other handlers check, and finally the button lock. The lock must
                ' come after DisplayAuditing has set pic.Visible.
                FilldtgView(OutNo)
                CurrentDisplayBillNo = OutNo.Trim
                IsEditView = True

                SetAuditingBtn()
                Exit Sub

            Else
                MsgBox("没有找到要显示的出库单［" + OutNo.Trim + "］，或者对该单没有查看权限。", MsgBoxStyle.Exclamation, "提示窗口")

                Exit Sub

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Reloads the current bill from the database through DisplayOutBill, which repeats the
    ''' permission check.
    ''' </summary>
    Private Sub ToolRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolRefresh.Click
        If CurrentDisplayBillNo Is Nothing Then
            Exit Sub
        Else
            DisplayOutBill(CurrentDisplayBillNo)
        End If
    End Sub

    Private Sub 废除当前单据ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 废除当前单据ToolStripMenuItem.Click
        ' Nothing or a blank number means no bill is loaded. Once a deletion succeeds, the number
        ' is set to an empty string, so this guard also stops a second delete.
        If CurrentDisplayBillNo Is Nothing OrElse CurrentDisplayBillNo.ToString.Trim = String.Empty Then
            Exit Sub
        End If
        Dim MyResult As DialogResult = MessageBox.Show("确定要删除出库单［" + CurrentDisplayBillNo + "］吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)

        If MyResult = Windows.Forms.DialogResult.Yes Then
            ' The form is reset only when the deletion reports success and the Items table exists.
            ' On failure or a "No" answer, everything on screen stays as it was.
            If DeleteOutBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) Then
                '成功
                If objds.Tables("Items") IsNot Nothing Then
                    dtgView.CurrentCell = Nothing      '先结束表格中的编辑，再清空条目。
                    objds.Tables("Items").Clear()
                    SumJe()
                    ' After the rows are cleared, the received amount is recomputed from the now
                    ' empty grid.
                    txtRealSumPrice.Text = SumTotal().ToString("N2")

                    mskNO.Text = String.Empty
                    CurrentDisplayBillNo = String.Empty
                    IsEditView = False
                    mskClientNo.Text = String.Empty
                    txtClientName.Text = String.Empty
                    txtLinkMan.Text = String.Empty
                    txtNote.Text = String.Empty
                End If


            Else
                '失败
                Exit Sub

            End If

        Else
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Audits the loaded bill. On success the stamp shows the current time and the login user; on
    ''' failure the stamp is hidden. SetAuditingBtn then applies the matching lock.
    ''' </summary>
    Private Sub 审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 审核ToolStripMenuItem.Click
        If CurrentDisplayBillNo Is Nothing Then
            Exit Sub

        End If

        If AuditingOutBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) Then
            '审核成功！
            DisplayAuditing(Date.Now, myLogin.UserNo)

            MsgBox("审核成功。此单据不能再修改。", MsgBoxStyle.Information, "提示窗口")

        Else
            '审核没有被通过...
            DisplayAuditing(Date.Now, "No")

        End If

        SetAuditingBtn()


    End Sub

    ''' <summary>
    ''' Passing "No" as the user, in any letter case and with surrounding spaces, hides the three
    ''' stamp controls. Any other value shows them with the given date and selects that user in the
    ''' combo.
    ''' </summary>
    Private Sub DisplayAuditing(ByVal AuditingDate As Date, ByVal AuditingUserNo As String)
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
    ''' Locks or unlocks editing from pic.Visible alone. When the bill is audited, the toolbar edit
    ''' buttons, the bill number, the currency and rate fields and the product, quantity and price
    ''' columns become read-only, and the unaudit item is enabled. When it is not audited, all of
    ''' these are reversed.
    ''' </summary>
    Private Sub SetAuditingBtn()
        If pic.Visible Then
            审核ToolStripMenuItem.Enabled = False
            反审核ToolStripMenuItem.Enabled = True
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

    ''' <summary>
    ''' Cancels the audit of the loaded bill. Only on success is the stamp hidden; on failure it
    ''' stays as it was. SetAuditingBtn always runs afterwards and relocks the form from whatever
    ''' stamp state remains.
    ''' </summary>
    Private Sub 反审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反审核ToolStripMenuItem.Click
        If CurrentDisplayBillNo Is Nothing Then
            Exit Sub
        End If

        If CancelAuditingOutBill(myLogin, CurrentDisplayBillNo, True, mycls, objcnn) Then
            'sucess
            DisplayAuditing(Date.Now, "No")

            MsgBox("反审核成功。", MsgBoxStyle.Information, "提示窗口")

        Else
            'error

        End If
        SetAuditingBtn()
    End Sub

    ''' <summary>
    ''' The context-menu items in this group forward to their toolbar handlers, so each action is
    ''' defined in one place.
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


    Private Sub 指定到入库单ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 指定到入库单ToolStripMenuItem.Click
        ToolGoto_Click(sender, e)
    End Sub
    Private Sub 刷新ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 刷新ToolStripMenuItem.Click
        ToolRefresh_Click(sender, e)
    End Sub



    Private Sub 全选ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 全选ToolStripMenuItem.Click
        dtgView.SelectAll()
    End Sub


    ''' <summary>
    ''' Marks the bill as processed; on success the processed field shows the acting user's name in
    ''' brackets.
    ''' </summary>
    Private Sub 设置已处理ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 设置已处理ToolStripMenuItem1.Click
        If CurrentDisplayBillNo Is Nothing Then Exit Sub

        If DisposalBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) Then
            txtComp.Text = "已处理［" + myLogin.UserName.Trim + "］"
        End If

    End Sub

    ''' <summary>
    ''' Removes the processed mark and, on success, clears the processed field.
    ''' </summary>
    Private Sub 反处理ToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反处理ToolStripMenuItem2.Click
        If CurrentDisplayBillNo Is Nothing Then Exit Sub
        If CancelDisposalBill(myLogin, CurrentDisplayBillNo, True, mycls, objcnn) Then
            txtComp.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Starts a copy drag that carries the selected grid rows as an array of product records. For
    ''' example, three selected rows give ItemCount 2 and an array indexed 0 to 2, because VB array
    ''' bounds are inclusive.
    ''' </summary>
    Private Sub dtgView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dtgView.MouseDown
        If dtgView.SelectedRows.Count > 0 Then
            Dim ItemCount As Integer = dtgView.SelectedRows.Count - 1
            Dim R(ItemCount) As Product.ProductSet
            Dim i As Integer = 0

            For i = 0 To ItemCount
                R(i) = New Product.ProductSet(mycls, objcnn)

                R(i).ProductNo = dtgView.SelectedRows(i).Cells("产品编号").Value.ToString.Trim()
                R(i).ProductName = dtgView.SelectedRows(i).Cells("产品名称").Value.ToString.Trim()
                R(i).ProductDw = dtgView.SelectedRows(i).Cells("单位").Value.ToString.Trim()

                R(i).ProductSortNo = dtgView.SelectedRows(i).Cells("类别编号").Value.ToString.Trim()
                R(i).ProductFullSortName = dtgView.SelectedRows(i).Cells("类别名称").Value.ToString.Trim()
                ' A quantity cell that is empty or not numeric is sent as a count of 0 instead of
                ' aborting the whole drag.
                Try
                    R(i).Count = CDbl(dtgView.SelectedRows(i).Cells("数量").Value.ToString.Trim())
                Catch ex As Exception
                    R(i).Count = CDbl(0)
                End Try
            Next

            Me.DoDragDrop(R, DragDropEffects.Copy)


        End If


    End Sub

    ''' <summary>
    ''' Accepts a dropped product array only when KeyState is exactly 8, which means the Ctrl key is
    ''' held and no mouse button is down, as at the moment of release. A single product fills the
    ''' current cell, adding a row only if there is none. Several products each get a new last row.
    ''' </summary>
    Private Sub dtgView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(Product.ProductSet())) AndAlso e.KeyState = 8 Then
                Dim Rs As Product.ProductSet() = CType(e.Data.GetData(GetType(Product.ProductSet())), Product.ProductSet())
                If Rs.Length = 1 Then
                    If dtgView.CurrentCell Is Nothing Then
                        AddRow()
                        dtgView.CurrentCell = dtgView.Rows(dtgView.Rows.Count - 1).Cells(0)
                    End If

                    FillCells(Rs(0), dtgView.CurrentCell)
                Else
                    '多个产品加入，添加行...
                    Dim tmpr As Product.ProductSet
                    For Each tmpr In Rs
                        AddRow()
                        dtgView.CurrentCell = dtgView.Rows(dtgView.Rows.Count - 1).Cells(0)
                        FillCells(tmpr, dtgView.CurrentCell)
                    Next
                End If

            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Offers the copy effect only when KeyState is 9, meaning the left mouse button plus the Ctrl
    ''' key, and the data is a product array. Without this, DragDrop is not raised.
    ''' </summary>
    Private Sub dtgView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragEnter
        Try

            If e.KeyState = 9 AndAlso e.Data.GetDataPresent(GetType(Product.ProductSet())) Then e.Effect = DragDropEffects.Copy
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try


    End Sub

    ''' <summary>
    ''' Normalises the received amount to two decimals in the current culture's number format. Text
    ''' that does not convert cancels validation, which keeps focus in the box, and shows a warning.
    ''' </summary>
    Private Sub txtRealSumPrice_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtRealSumPrice.Validating
        Try

            Dim tmpdata As String = CDbl(txtRealSumPrice.Text).ToString("N2")
            txtRealSumPrice.Text = tmpdata

        Catch ex As Exception
            e.Cancel = True
            MsgBox("实收金额无效。", MsgBoxStyle.Exclamation, "提示窗口")

        End Try
    End Sub

    Private Sub 打折率设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 打折率设置ToolStripMenuItem.Click
        Try
            Dim tmprebate As Client.Rebate
            tmprebate = New Client.Rebate(myLogin)
            tmprebate.ShowDialog()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")

        End Try
    End Sub

    ''' <summary>
    ''' Each click switches the received amount between read-only and editable, then moves focus
    ''' there for manual entry.
    ''' </summary>
    Private Sub 手动打折ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 手动打折ToolStripMenuItem.Click

        txtRealSumPrice.ReadOnly = Not txtRealSumPrice.ReadOnly
        txtRealSumPrice.Focus()

    End Sub

    ''' <summary>
    ''' The received amount is the client's rebate factor times the grid total. For example, a
    ''' factor of 0.9 on a total of 200 gives 180.00.
    ''' </summary>
    Private Sub 进行打打折ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 进行打打折ToolStripMenuItem.Click
        Try
            Dim tmpdata As Double = GetRebateFromClientNo(mskClientNo.Text.Trim, mycls, objcnn) * SumTotal()
            txtRealSumPrice.Text = tmpdata.ToString("N2")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the received amount to the undiscounted grid total.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        Try
            Dim tmpdata As Double = SumTotal()
            txtRealSumPrice.Text = tmpdata.ToString("N2")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub
    ''' <summary>
    ''' Choosing the currency held in CurrentMoneySortNo hides the rate controls and sets the rate
    ''' to 1. Any other currency shows the rate controls and loads that currency's stored exchange
    ''' rate.
    ''' </summary>
    Private Sub cmbMoneySortNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMoneySortNo.SelectedIndexChanged
        If cmbMoneySortNo.SelectedValue.ToString.Trim = CurrentMoneySortNo.Trim Then
            lbRate.Visible = False
            txtRate.Visible = False
            txtRate.Text = 1
        Else
            lbRate.Visible = True
            txtRate.Visible = True
            txtRate.Text = Meclass.Share.MoneySort.GetExchangeRateFromMoneyNo(cmbMoneySortNo.SelectedValue.ToString.Trim, mycls, objcnn)
        End If

    End Sub

    ''' <summary>
    ''' After the rate dialog closes, the current currency number is read again before the currency
    ''' combo is rebuilt. That way, if the rebuild raises SelectedIndexChanged, the comparison there
    ''' already uses the new value.
    ''' </summary>
    Private Sub 汇率设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 汇率设置ToolStripMenuItem.Click
        Try
            Dim MoneyExRateFrm As Meclass.MoneyExchangeRate
            MoneyExRateFrm = New Meclass.MoneyExchangeRate(myLogin, mycls, objcnn)
            MoneyExRateFrm.ShowDialog()

            CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(mycls, objcnn)
            SetcmbMoneySortNo()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub 表格样式设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 表格样式设置ToolStripMenuItem.Click
        Try
            colM.SetColumnFm()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    Private Sub ToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem2.Click
        表格样式设置ToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Refills the employee list for the chosen department and preselects the login user, then
    ''' refills the user list. The two refills are in separate Try blocks, so a failure in the first
    ''' still lets the second run.
    ''' </summary>
    Private Sub cmbBmNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBmNo.SelectedIndexChanged
        Try
            Dim tmpTB As New DataTable

            Meclass.Share.Data.SetCmbEmployeeNo(cmbEmployeeNo, tmpTB, cmbBmNo.SelectedValue.ToString.Trim, mycls, objcnn)
            cmbEmployeeNo.SelectedValue = myLogin.UserNo

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Try
            Dim tmptb1 As New DataTable
            Meclass.Share.Data.SetCmbUserNo(cmbUserNo, tmptb1, cmbBmNo.SelectedValue.ToString.Trim, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Creates a red reversal bill only for a bill that is already audited. A bill that is not
    ''' audited gets a warning instead.
    ''' </summary>
    Private Sub 生成ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 生成ToolStripMenuItem1.Click
        Try
            If Share.IsAuditingOutBill(CurrentDisplayBillNo.Trim, mycls, objcnn) Then
                '已经审核，可以插入红字冲帐单...
                RedInsert()
            Else
                '还没有被审核，不能插入红字冲帐单...
                MsgBox("当前的单据没有被审核，不能自动生成红字冲帐。", MsgBoxStyle.Exclamation, "提示窗口")

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' Generating a reversal is offered only while an existing bill is loaded, which is when
    ''' IsEditView is True.
    ''' </summary>
    Private Sub dtgViewMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles dtgViewMenu.Opening
        Try
            If Me.IsEditView Then
                生成ToolStripMenuItem1.Enabled = True

            Else
                生成ToolStripMenuItem1.Enabled = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' The preview menu item passes True as the third argument to PrintBill, while the toolbar
    ''' print button below passes False.
    ''' </summary>
    Private Sub 打印预览ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 打印预览ToolStripMenuItem.Click
        Try
            If CurrentDisplayBillNo Is Nothing Then
                Exit Sub
            End If

            PrintBill(myLogin, CurrentDisplayBillNo, True, mycls, objcnn)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    Private Sub ToolPrint_ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolPrint.ButtonClick
        Try
            If CurrentDisplayBillNo Is Nothing Then
                Exit Sub
            End If

            PrintBill(myLogin, CurrentDisplayBillNo, False, mycls, objcnn)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    '查看红字冲帐成本，不能修改成本...
    Private Sub 查看红字冲帐成本不能修改成本ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 查看红字冲帐成本不能修改成本ToolStripMenuItem.Click
        ' Opens the red-bill cost form with False as its first argument and the grid's current
        ' data source. Bills for which IsRedBill is False get a warning instead.
        Try
            If IsRedBill() Then
                Dim frm As RedBillCostSet = New RedBillCostSet(False, CurrentDisplayBillNo.Trim, dtgView.DataSource, myLogin, mycls, objcnn)
                frm.ShowDialog()

            Else
                MsgBox("当前单据不是红字冲帐单据。", MsgBoxStyle.Exclamation, "提示窗口")

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    ''' <summary>
    ''' The second context-menu entry for viewing red-bill costs forwards to the handler above.
    ''' </summary>
    Private Sub ToolStripMenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem3.Click
        查看红字冲帐成本不能修改成本ToolStripMenuItem_Click(sender, e)

    End Sub
End Class
