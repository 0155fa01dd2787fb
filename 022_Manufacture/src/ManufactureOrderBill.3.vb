' Partial form code for a manufacture order bill covering bill-state actions, drag-and-drop of
' product rows, currency and rate display, department-driven staff lists and printing. Many
' context-menu items only forward to toolbar handlers, so both entry points share one path.
' CurrentDisplayBillNo gates the bill actions: the cancel-audit, processed, unprocessed and print
' handlers all exit while it is Nothing. Dragging starts in MouseDown, which packs the selected
' rows into a ProductSet array. DragEnter and DragDrop accept only that array type and require
' specific KeyState values. CurrentMoneySortNo holds the base currency that the currency combo
' compares against, and it is re-read after the rate dialog closes.
Option Strict Off
Option Explicit On
Imports Meclass.Share.String
Imports Meclass.Share.Data
Imports Meclass.Share.MoneySort
Imports Meclass.Share.BillLock
Imports Manufacture.Share.ManufactureOrder
Imports System.Data.SqlClient

Partial Public Class ManufactureOrderBill
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Grid column manager; the grid style menu items call its SetColumnFm.
    ''' </summary>
    Private colM As ColumnsManager.ColumnsManagerClass
    ''' <summary>
    ''' Number of the bill now on screen; Nothing means no bill is loaded, and the bill action
    ''' handlers return at once in that case.
    ''' </summary>
    Private CurrentDisplayBillNo As String
    ''' <summary>
    ''' Base currency number, compared in cmbMoneySortNo_SelectedIndexChanged, so it must be set
    ''' before that handler first fires.
    ''' </summary>
    Private CurrentMoneySortNo As String

    Friend WithEvents cmbUserNo As System.Windows.Forms.ComboBox
    Friend WithEvents lbRate As System.Windows.Forms.Label
    Friend WithEvents txtRate As System.Windows.Forms.TextBox
    Friend WithEvents cmbMoneySortNo As System.Windows.Forms.ComboBox
    Friend WithEvents txtComp As System.Windows.Forms.TextBox
    Friend WithEvents cmbEmployeeNo As System.Windows.Forms.ComboBox

#Region "撤消单据"
    Private Sub 反审核ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反审核ToolStripMenuItem.Click
        If Me.CurrentDisplayBillNo Is Nothing Then Exit Sub
        ' The display is marked unaudited with the current time only when CancelAuditingBill
        ' reports success.
        If CancelAuditingBill(Me.myLogin, Me.CurrentDisplayBillNo, True, Me.mycls, Me.objcnn) Then
            DisplayAuditing(Date.Now, "No")
            MsgBox("反审核成功。", MsgBoxStyle.Information, "提示窗口")
        End If
        ' Runs whether or not the cancel succeeded, so the audit buttons always match the state
        ' after the attempt.
        SetAuditingBtn()
    End Sub

    ''' <summary>
    ''' The menu item reuses the toolbar add-row handler so both paths behave the same.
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
        ' Selects every grid row, for example to drag all of them at once.
        Me.dtgView.SelectAll()
    End Sub

    Private Sub 设置已处理ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 设置已处理ToolStripMenuItem1.Click
        If Me.CurrentDisplayBillNo Is Nothing Then Exit Sub
        ' If DisposalBill fails, the status text keeps its previous value.
        If Not DisposalBill(Me.myLogin, Me.CurrentDisplayBillNo, True, True, Me.mycls, Me.objcnn) Then Exit Sub
        ' Shows the processed mark with the trimmed user name, e.g. user name "abc " gives
        ' "已处理［abc］".
        Me.txtComp.Text = "已处理［" & Me.myLogin.UserName.Trim & "］"
    End Sub

    Private Sub 反处理ToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反处理ToolStripMenuItem2.Click
        If Me.CurrentDisplayBillNo Is Nothing Then Exit Sub
        If Not CancelDisposalBill(Me.myLogin, Me.CurrentDisplayBillNo, True, Me.mycls, Me.objcnn) Then Exit Sub
        ' An empty status text shows that the bill is no longer marked processed.
        Me.txtComp.Text = ""
    End Sub
#End Region

#Region "拖动操作"
    Private Sub dtgView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dtgView.MouseDown
        ' With no selected rows, no drag starts.
        If Me.dtgView.SelectedRows.Count <= 0 Then Exit Sub
        Dim count As Integer = Me.dtgView.SelectedRows.Count - 1
        Dim iLoop As Integer
        ' VB arrays are sized by upper bound, so 3 selected rows give count 2 and an array of 3
        ' elements.
        Dim objProductSet(count) As Product.ProductSet
        For iLoop = 0 To count
            objProductSet(iLoop) = New Product.ProductSet(Me.mycls, Me.objcnn)
            objProductSet(iLoop).ProductNo = Me.dtgView.SelectedRows(iLoop).Cells("产品编号").Value.ToString.Trim
            objProductSet(iLoop).ProductName = Me.dtgView.SelectedRows(iLoop).Cells("产品名称").Value.ToString.Trim
            objProductSet(iLoop).ProductDw = Me.dtgView.SelectedRows(iLoop).Cells("单位").Value.ToString.Trim
            objProductSet(iLoop).ProductSortNo = Me.dtgView.SelectedRows(iLoop).Cells("类别编号").Value.ToString.Trim
            objProductSet(iLoop).ProductFullSortName = Me.dtgView.SelectedRows(iLoop).Cells("类别名称").Value.ToString.Trim
            Try
                ' A quantity that does not parse as a number becomes 0 instead of aborting the
                ' whole drag.
                objProductSet(iLoop).Count = CDbl(Me.dtgView.SelectedRows(iLoop).Cells("数量").Value.ToString.Trim)
            Catch ex As Exception
                objProductSet(iLoop).Count = 0
            End Try
        Next
        ' The ProductSet array type is the data format that DragEnter and DragDrop test for.
        Me.DoDragDrop(objProductSet, DragDropEffects.Copy)
    End Sub

    Private Sub dtgView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragDrop
        Try
            If Not e.Data.GetDataPresent(GetType(Product.ProductSet())) Then Exit Sub
            ' KeyState 8 is the Ctrl key alone; by drop time the left button has been released, so
            ' only a Ctrl-held drag is accepted.
            If e.KeyState <> 8 Then Exit Sub
            Dim ObjProductSets() As Product.ProductSet
            ObjProductSets = CType(e.Data.GetData(GetType(Product.ProductSet())), Product.ProductSet())
            ' A single product fills the current row position; when there are several products,
            ' each one gets a newly appended row instead.
            If ObjProductSets.Length = 1 Then
                If Me.dtgView.CurrentCell Is Nothing Then
                    Me.AddRow()
                    ' Moves the current cell to the first cell of the new last row so FillCells
                    ' writes into it.
                    Me.dtgView.CurrentCell = Me.dtgView.Rows(Me.dtgView.Rows.Count - 1).Cells(0)
                End If
                With Me.dtgView
                    FillCells(ObjProductSets(0), .CurrentCell)
                End With
                Exit Sub
            End If
            For Each ObjProductSet As Product.ProductSet In ObjProductSets
                Me.AddRow()
                Me.dtgView.CurrentCell = Me.dtgView.Rows(Me.dtgView.Rows.Count - 1).Cells(0)
                With Me.dtgView
                    FillCells(ObjProductSet, .CurrentCell)
                End With
            Next
        Catch ex As Exception
            ' Errors are only logged; the user sees no message.
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Appends a product straight to the Items table; the nine values must follow that table's
    ''' column order: number, name, unit, sort number, count, three nulls, full sort name.
    ''' </summary>
    Private Sub FillTables(ByVal ProductInformation As Product.ProductSet)
        Try
            If ProductInformation.ProductNo Is Nothing Then Exit Sub
            ' Products with no number, or only spaces as a number, are skipped.
            If ProductInformation.ProductNo.Trim = String.Empty Then Exit Sub
            Dim ThisCount As Double = 0
            ' Zero or negative counts are stored as 0, e.g. Count -2 gives 0.
            If ProductInformation.Count > 0 Then
                ThisCount = ProductInformation.Count
            Else
                ThisCount = 0
            End If
            objds.Tables("Items").Rows.Add(New Object() {ProductInformation.ProductNo, _
                                                         ProductInformation.ProductName, _
                                                         ProductInformation.ProductDw, _
                                                         ProductInformation.ProductSortNo, _
                                                         ThisCount, _
                                                         System.DBNull.Value, _
                                                         System.DBNull.Value, _
                                                         ProductInformation.ProductFullSortName, _
                                                         System.DBNull.Value})
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub dtgView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragEnter
        Try
            ' KeyState 9 is the left mouse button plus Ctrl; any other combination leaves the
            ' effect at None, so the drop is refused.
            If e.KeyState <> 9 Then Exit Sub
            If Not e.Data.GetDataPresent(GetType(Product.ProductSet())) Then Exit Sub
            e.Effect = DragDropEffects.Copy
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "币别选择"
    Private Sub cmbMoneySortNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMoneySortNo.SelectedIndexChanged
        ' Choosing the base currency hides the rate and fixes it at 1; any other currency shows
        ' the field and loads its stored exchange rate.
        IF Me.cmbMoneySortNo.SelectedValue.ToString.Trim = Me.CurrentMoneySortNo.Trim Then
            Me.lbRate.Visible = False
            Me.txtRate.Visible = False
            Me.txtRate.Text = 1
        Else
            Me.lbRate.Visible = True
            Me.txtRate.Visible = True
            Me.txtRate.Text = GetExchangeRateFromMoneyNo(Me.cmbMoneySortNo.SelectedValue.ToString.Trim, Me.mycls, Me.objcnn)
        End If
    End Sub
#End Region

#Region "设置汇率"
    Private Sub 汇率设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 汇率设置ToolStripMenuItem.Click
        Try
            Dim ObjMoneyExchangeRate As New Meclass.MoneyExchangeRate(Me.myLogin, Me.mycls, Me.objcnn)
            ObjMoneyExchangeRate.ShowDialog()
            ' After the dialog closes, the base currency is re-read and the combo rebuilt, because
            ' the dialog may have changed either of them.
            Me.CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(Me.mycls, Me.objcnn)
            Me.SetcmbMoneySortNo()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "送货地址"
    Private Sub txtDeliveryAddress_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDeliveryAddress.TextChanged
        ' Only clears the error marker once text is entered; it never sets one here.
        If Me.txtDeliveryAddress.Text.ToString.Trim <> String.Empty Then
            ErrPro.SetError(Me.txtDeliveryAddress, "")
        End If
    End Sub
#End Region

#Region "表格样式设置"
    Private Sub 表格样式设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 表格样式设置ToolStripMenuItem.Click
        Try
            colM.SetColumnFm()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "标准菜单操作"
    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        表格样式设置ToolStripMenuItem_Click(sender, e)
    End Sub
#End Region

#Region "部门指定"
    ''' <summary>
    ''' Reloads the employee and user combos for the chosen department and preselects the logged-in
    ''' user as employee.
    ''' </summary>
    Private Sub cmbBmNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBmNo.SelectedIndexChanged
        Try
            Dim objdt As New DataTable
            Call SetCmbEmployeeNo(Me.cmbEmployeeNo, objdt, Me.cmbBmNo.SelectedValue.ToString.Trim, Me.mycls, Me.objcnn)
            Me.cmbEmployeeNo.SelectedValue = Me.myLogin.UserNo
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        ' A separate Try keeps a failure in the employee list from stopping the user list from
        ' loading.
        Try
            Dim objdt1 As New DataTable
            SetCmbUserNo(Me.cmbUserNo, objdt1, Me.cmbBmNo.SelectedValue.ToString.Trim, Me.mycls, Me.objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "打印单据"
    Private Sub 打印预览ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 打印预览ToolStripMenuItem.Click
        Try
            If Me.CurrentDisplayBillNo Is Nothing Then Exit Sub
            ' Passes True to PrintBill, while the toolbar button passes False; the two handlers
            ' differ only in this flag.
            PrintBill(Me.myLogin, Me.CurrentDisplayBillNo, True, Me.mycls, Me.objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub ToolPrint_ButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolPrint.ButtonClick
        Try
            If Me.CurrentDisplayBillNo Is Nothing Then Exit Sub
            ' Same as the preview menu item except for the False flag.
            PrintBill(Me.myLogin, Me.CurrentDisplayBillNo, False, Me.mycls, Me.objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region
End Class
