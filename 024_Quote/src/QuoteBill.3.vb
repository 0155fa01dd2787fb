' Partial code of the quote bill form that manages the displayed bill's audit and processed
' status, drag-and-drop of product rows, currency and exchange-rate selection, and several combo
' boxes, menus and print actions. The visibility of the audit stamp picture serves as the form's
' audit state: DisplayAuditing sets it, and SetAuditingBtn reads it to lock or unlock every
' editing control, so the two must run in that order. Bill-level actions first check
' CurrentDisplayBillNo and do nothing while no bill is displayed. Context-menu items forward to
' the matching toolbar handlers, so both entry points run the same logic.
Imports System.Data.SqlClient
Imports Product

Partial Public Class QuoteBill
    Inherits System.Windows.Forms.Form

    '定义一个定制表头对象
    Private colM As ColumnsManager.ColumnsManagerClass
    ''' <summary>
    ''' Base currency number that cmbMoneySortNo_SelectedIndexChanged compares against; it is
    ''' re-read after the exchange-rate dialog closes, and it must be set before that combo raises
    ''' its event because Trim is called on it.
    ''' </summary>
    Private CurrentMoneySortNo As String

    Friend WithEvents 新增行ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 删除行ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 选择ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 保存ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lbRate As System.Windows.Forms.Label
    Friend WithEvents AuditingTime As System.Windows.Forms.Label
    Friend WithEvents cmbAuditingUserNo As System.Windows.Forms.ComboBox
    Friend WithEvents pic As System.Windows.Forms.PictureBox
    Friend WithEvents ToolAddRow As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolSelect As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolDelete As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents 审核ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 反审核ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolSet As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents lbPercent As System.Windows.Forms.Label

#Region "审核  反审核"
    ''' <summary>
    ''' Audits the displayed bill; success shows the stamp with the current time and user, failure
    ''' hides it, and SetAuditingBtn then rebuilds the control state from the stamp's visibility.
    ''' </summary>
    Private Sub 审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 审核ToolStripMenuItem.Click
        If CurrentDisplayBillNo Is Nothing Then Exit Sub

        If QUOTE.Share.Quote.AuditingBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) Then
            DisplayAuditing(Date.Now, myLogin.UserNo)
            MsgBox("审核成功。此单据不能再修改。", MsgBoxStyle.Information, "提示窗口")
        Else
            ' Passing "No" is the sentinel DisplayAuditing uses to hide the stamp, not a real user
            ' number.
            DisplayAuditing(Date.Now, "No")
        End If
        SetAuditingBtn()
    End Sub
    ''' <summary>
    ''' A user number of "no" in any letter case, ignoring surrounding spaces, hides the stamp, the
    ''' time label and the auditor combo; any other value shows all three, sets the time text and
    ''' selects that user in the combo.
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
    ''' The two branches are exact mirrors covering the toolbar buttons, their context-menu
    ''' equivalents, the header fields and three grid columns, so any new editing control has to be
    ''' added to both branches to stay consistent.
    ''' </summary>
    Private Sub SetAuditingBtn()
        '当显示了审核图片的时候说明已经审核过，这时不允许再修改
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

            ' Only these three grid columns are locked; the ReadOnly state of every other column
            ' is left as it is.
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
    ''' When un-auditing fails nothing is hidden, but SetAuditingBtn still runs and re-applies the
    ''' state that matches the stamp as it stands.
    ''' </summary>
    Private Sub 反审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反审核ToolStripMenuItem.Click
        If CurrentDisplayBillNo Is Nothing Then Exit Sub
        If QUOTE.Share.Quote.CancelAuditingBill(myLogin, CurrentDisplayBillNo, True, mycls, objcnn) Then
            DisplayAuditing(Date.Now, "No")
            MsgBox("反审核成功。", MsgBoxStyle.Information, "提示窗口")
        End If
        SetAuditingBtn()
    End Sub
#End Region
#Region "新增行  保存 ..."
    ''' <summary>
    ''' The context-menu items here reuse the toolbar handlers, so SetAuditingBtn has to disable
    ''' both the menu item and its button to block an action.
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

    ''' <summary>
    ''' Despite its name, this handler is attached to the 指定到报价单 item and forwards to
    ''' ToolGoto_Click.
    ''' </summary>
    Private Sub 指定到入库单ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 指定到报价单ToolStripMenuItem.Click
        ToolGoto_Click(sender, e)
    End Sub

    Private Sub 刷新ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 刷新ToolStripMenuItem.Click
        ToolRefresh_Click(sender, e)
    End Sub

    Private Sub 全选ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 全选ToolStripMenuItem.Click
        dtgView.SelectAll()
    End Sub
#End Region

    ''' <summary>
    ''' On success the processed box shows the logged-in user's trimmed name inside the full-width
    ''' brackets; 反处理 clears it again.
    ''' </summary>
    Private Sub 设置已处理ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 设置已处理ToolStripMenuItem1.Click
        If CurrentDisplayBillNo Is Nothing Then Exit Sub
        If QUOTE.Share.Quote.DisposalBill(myLogin, CurrentDisplayBillNo, True, True, mycls, objcnn) Then
            txtComp.Text = "已处理［" & myLogin.UserName.Trim & "］"
        End If
    End Sub

    Private Sub 反处理ToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反处理ToolStripMenuItem2.Click
        If CurrentDisplayBillNo Is Nothing Then Exit Sub
        If QUOTE.Share.Quote.CancelDisposalBill(myLogin, CurrentDisplayBillNo, True, mycls, objcnn) Then
            txtComp.Text = ""
        End If
    End Sub

    '拖放效果
    Private Sub dtgView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dtgView.MouseDown
        ' Any mouse press while rows are selected copies each selected row into a new ProductSet
        ' and starts a copy drag carrying the array.
        Dim i As Integer
        Dim myProduct As ProductSet()
        Dim myRowCount As Integer

        If dtgView.SelectedRows.Count <= 0 Then Exit Sub

        ' myRowCount is the upper index, not a count: with 3 selected rows it is 2, and ReDim
        ' gives indices 0 to 2.
        myRowCount = dtgView.SelectedRows.Count - 1
        ReDim myProduct(myRowCount)

        i = 0
        For i = 0 To myRowCount
            myProduct(i) = New ProductSet(mycls, objcnn)
            myProduct(i).ProductNo = dtgView.SelectedRows(i).Cells("产品编号").Value.ToString.Trim
            myProduct(i).ProductName = dtgView.SelectedRows(i).Cells("产品名称").Value.ToString.Trim
            myProduct(i).ProductDw = dtgView.SelectedRows(i).Cells("单位").Value.ToString.Trim
            myProduct(i).ProductSortNo = dtgView.SelectedRows(i).Cells("类别编号").Value.ToString.Trim
            myProduct(i).ProductFullSortName = dtgView.SelectedRows(i).Cells("类别名称").Value.ToString.Trim
            ' A quantity that cannot be converted, such as an empty cell, drags as 0 and does not
            ' abort the drag.
            Try
                myProduct(i).Count = CDbl(dtgView.SelectedRows(i).Cells("数量").Value.ToString.Trim)
            Catch ex As Exception
                myProduct(i).Count = 0
            End Try
        Next
        ' The data's format is the ProductSet() array type, which is exactly the type DragEnter
        ' and DragDrop test for with GetType(ProductSet()).
        DoDragDrop(myProduct, DragDropEffects.Copy)
    End Sub
    Private Sub dtgView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(ProductSet())) Then
                ' KeyState 8 is the Ctrl flag alone; the mouse button is already released at drop
                ' time, so a drop is only taken while Ctrl is held.
                If e.KeyState = 8 Then
                    Dim MyDragProduct As ProductSet() = e.Data.GetData(GetType(ProductSet()))
                    ' One dragged product goes into the current cell, or into a new last row when
                    ' there is no current cell; several products each get their own new row.
                    If MyDragProduct.Length = 1 Then
                        If dtgView.CurrentCell Is Nothing Then
                            AddRow()
                            ' AddRow's row is taken to be the last row, and its first cell becomes
                            ' the target passed to FillCells.
                            dtgView.CurrentCell = dtgView.Rows(dtgView.Rows.Count - 1).Cells(0)
                        End If
                        FillCells(MyDragProduct(0), dtgView.CurrentCell)
                    Else
                        For Each MyProduct As ProductSet In MyDragProduct
                            AddRow()
                            dtgView.CurrentCell = dtgView.Rows(dtgView.Rows.Count - 1).Cells(0)
                            FillCells(MyProduct, dtgView.CurrentCell)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Drop errors are only written to the error file; the user sees no message.
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Private Sub dtgView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragEnter
        Try
            ' 9 is left mouse button (1) plus Ctrl (8); without both, Effect stays None and the
            ' grid refuses the drop.
            If e.KeyState = 9 Then
                If e.Data.GetDataPresent(GetType(ProductSet())) Then
                    e.Effect = DragDropEffects.Copy
                End If
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#Region "币别设置 汇率"
    ''' <summary>
    ''' Choosing the base currency hides the rate and forces it to 1; any other currency shows the
    ''' rate box, filled with that currency's rate as returned by GetExchangeRateFromMoneyNo.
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
    ''' The base currency is read again after the dialog closes and the combo is refilled, so rates
    ''' or base-currency changes made in the dialog take effect on this form.
    ''' </summary>
    Private Sub 汇率设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 汇率设置ToolStripMenuItem.Click
        Try
            Dim myset As New Meclass.MoneyExchangeRate(myLogin, mycls, objcnn)
            myset.ShowDialog()
            CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(mycls, objcnn)
            SetcmbMoneySortNo()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>填充币别，没有选择时为基本币别。</summary>
    Private Sub SetcmbMoneySortNo()
        Meclass.Share.MoneySort.SetCmbMoneySortNo(cmbMoneySortNo, CurrentMoneySortNo, mycls)
    End Sub
#End Region
#Region "报价类型设置"
    ''' <summary>
    ''' The quote-type combo is refilled after the dialog closes so that types added or changed
    ''' there appear in the list.
    ''' </summary>
    Private Sub 报价类型设置_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        Try
            Dim MyBillSort As New Meclass.BjSort(myLogin, mycls, objcnn)
            MyBillSort.ShowDialog()
            SetcmbBjSortNo()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>填充报价类型。</summary>
    Private Sub SetcmbBjSortNo()
        ' Items are ordered by SortNo, with SortNo as the value and SortName as the displayed
        ' text.
        Meclass.Share.Data.SetCmb(cmbBjSortNo, "select SortNo,SortName from b_Bjsort order by SortNo", "SortNo", "SortName", mycls)
    End Sub
#End Region
#Region "预计成交时间 提醒"
    ''' <summary>
    ''' The reminder date can only be edited while the reminder box is checked.
    ''' </summary>
    Private Sub chkRemind_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRemind.CheckedChanged
        If chkRemind.Checked Then
            dtpRemindDateTime.Enabled = True
        Else
            dtpRemindDateTime.Enabled = False
        End If
    End Sub
#End Region
#Region "设置成交百分比"
    Private Sub barPercent_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles barPercent.Scroll
        SetBarMessage()
    End Sub
    Private Sub SetBarMessage()
        Try
            ' A bar value of 60 gives "预计成交指数60% ", keeping the trailing space.
            lbPercent.Text = "预计成交指数" + barPercent.Value.ToString.Trim + "% "
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region
#Region "表格样式定制"
    Private Sub 表格样式设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 表格样式设置ToolStripMenuItem.Click
        Try
            ' colM has to be created before this menu is used, because every call goes through it.
            colM.SetColumnFm()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub ToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem2.Click
        表格样式设置ToolStripMenuItem_Click(sender, e)
    End Sub
#End Region
#Region "SetcmbQuoteEmployeeNo"
    ''' <summary>
    ''' Changing the department refills the employee combo for that department and preselects the
    ''' logged-in user, then refills the user combo.
    ''' </summary>
    Private Sub cmbQuoteBmNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbQuoteBmNo.SelectedIndexChanged
        Try
            Dim MyTable As New DataTable
            Meclass.Share.Data.SetCmbEmployeeNo(cmbQuoteEmployeeNo, MyTable, cmbQuoteBmNo.SelectedValue.ToString.Trim, mycls, objcnn)
            cmbQuoteEmployeeNo.SelectedValue = myLogin.UserNo
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        ' The separate Try block lets the user combo still be filled when filling the employee
        ' combo fails.
        Try
            Dim MyTable1 As New DataTable
            Meclass.Share.Data.SetCmbUserNo(cmbUserNo, MyTable1, cmbQuoteBmNo.SelectedValue.ToString.Trim, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "打印单据"
    Private Sub 打印预览ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 打印预览ToolStripMenuItem.Click
        Try
            If CurrentDisplayBillNo Is Nothing Then Exit Sub
            ' The only difference from the toolbar print button is the third argument, which is
            ' True here and False there.
            QUOTE.Share.Quote.PrintBill(myLogin, CurrentDisplayBillNo.Trim, True, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub ToolPrint_ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolPrint.ButtonClick
        Try
            If CurrentDisplayBillNo Is Nothing Then Exit Sub
            QUOTE.Share.Quote.PrintBill(myLogin, CurrentDisplayBillNo.Trim, False, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

End Class
