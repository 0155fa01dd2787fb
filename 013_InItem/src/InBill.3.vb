' Handles the events of a stock-in bill form. The events cover dragging products between grids,
' the currency and its exchange rate, employee lists that follow the chosen department, settings
' dialogs that refill their combos when closed, printing, and cancelling a disposal. FilldtgView
' loads a bill's items into the shared dataset table "Items", which stays bound to dtgView across
' reloads. The handlers share the connection objcnn, the dataset objds, CurrentMoneySortNo,
' IsEditView and CurrentDisplayBillNo.
Imports System.Data.SqlClient
Partial Public Class InBill
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the column setup form for the grid from the table-style menu items.
    ''' </summary>
    Private colM As ColumnsManager.ColumnsManagerClass
    ''' <summary>
    ''' Compared with the selected currency to decide whether an exchange rate is needed, and reread
    ''' after the exchange-rate dialog closes.
    ''' </summary>
    Private CurrentMoneySortNo As String '基本币别
    Friend WithEvents txtComp As System.Windows.Forms.TextBox
    Friend WithEvents 生成ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmbUserNo As System.Windows.Forms.ComboBox
    Friend WithEvents lbRate As System.Windows.Forms.Label


    Private Sub 反处理ToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 反处理ToolStripMenuItem2.Click
        ' With no bill displayed there is nothing to cancel, and txtComp is cleared only when the
        ' cancel call reports success.
        If Me.CurrentDisplayBillNo Is Nothing Then Exit Sub
        If Share.CancelDisposalBill(myLogin, Me.CurrentDisplayBillNo, True, mycls, objcnn) Then
            Me.txtComp.Text = ""
        End If
    End Sub


    Private Sub dtgView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dtgView.MouseDown
        If dtgView.SelectedRows.Count <= 0 Then Exit Sub
        Dim I As Integer = dtgView.SelectedRows.Count - 1
        Dim ProductSets(I) As Product.ProductSet
        Dim j As Integer = 0
        For j = 0 To I
            ProductSets(j) = New Product.ProductSet(mycls, objcnn)
            ProductSets(j).ProductNo = dtgView.SelectedRows(j).Cells("产品编号").Value.ToString.Trim
            ProductSets(j).ProductName = dtgView.SelectedRows(j).Cells("产品名称").Value.ToString.Trim
            ProductSets(j).ProductDw = dtgView.SelectedRows(j).Cells("单位").Value.ToString.Trim
            ProductSets(j).ProductSortNo = dtgView.SelectedRows(j).Cells("类别编号").Value.ToString.Trim
            ProductSets(j).ProductFullSortName = dtgView.SelectedRows(j).Cells("类别名称").Value.ToString.Trim
            ' A blank or non-numeric quantity makes the conversion throw, so that product is
            ' dragged with a count of 0.
            Try
                ProductSets(j).Count = dtgView.SelectedRows(j).Cells("数量").Value.ToString.Trim
            Catch ex As Exception
                ProductSets(j).Count = 0
            End Try
        Next
        ' Starts a copy drag carrying the whole array, which the DragEnter and DragDrop handlers
        ' below accept.
        Me.DoDragDrop(ProductSets, DragDropEffects.Copy)
    End Sub

    Private Sub dtgView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(Product.ProductSet())) Then
                ' At drop time the mouse button is already released, so KeyState 8 means only the
                ' Ctrl key is held, and any other combination is ignored.
                If e.KeyState = 8 Then
                    Dim ProductSets() As Product.ProductSet
                    Dim ProductSet As Product.ProductSet
                    ProductSets = e.Data.GetData(GetType(Product.ProductSet()))
                    ' A single product fills the current row, and a row is added first if there is
                    ' no current cell; several products each get a new row at the end.
                    If ProductSets.Length = 1 Then
                        If dtgView.CurrentCell Is Nothing Then
                            Me.AddRow()  '添加一行
                            dtgView.CurrentCell = dtgView.Rows(dtgView.Rows.Count - 1).Cells(0)
                        End If
                        FillCells(ProductSets(0), dtgView.CurrentCell)
                    Else
                        For Each ProductSet In ProductSets
                            AddRow() '添加一行
                            dtgView.CurrentCell = dtgView.Rows(dtgView.Rows.Count - 1).Cells(0)
                            FillCells(ProductSet, dtgView.CurrentCell)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Drag errors are only logged, so a failed drop shows no message.
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub


    Private Sub dtgView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dtgView.DragEnter
        Try
            ' KeyState 9 is the left button (1) plus Ctrl (8); in any other case Effect is not set
            ' here, so the grid does not take the drop.
            If e.KeyState = 9 Then
                If e.Data.GetDataPresent(GetType(Product.ProductSet())) Then
                    e.Effect = DragDropEffects.Copy
                End If
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub cmbMoneySortNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMoneySortNo.SelectedIndexChanged
        ' For the base currency the rate is forced to 1 and hidden, while any other currency shows
        ' the rate looked up for it.
        If Me.cmbMoneySortNo.SelectedValue.ToString.Trim = Me.CurrentMoneySortNo.Trim Then
            Me.lbRate.Visible = False
            Me.txtRate.Visible = False
            Me.txtRate.Text = 1
        Else
            Me.lbRate.Visible = True
            Me.txtRate.Visible = True
            Me.txtRate.Text = Meclass.Share.MoneySort.GetExchangeRateFromMoneyNo(Me.cmbMoneySortNo.SelectedValue.ToString.Trim, mycls, objcnn)
        End If
    End Sub

    Private Sub 币别汇率设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 币别汇率设置ToolStripMenuItem.Click
        Try
            Dim Fm As New Meclass.MoneyExchangeRate(myLogin, mycls, objcnn)
            Fm.ShowDialog()
            ' Reread before the combo refill so that the refilled list defaults to the current
            ' base currency.
            CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(mycls, objcnn)
            Call SetcmbMoneySortNo()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    '入库类型设置
    Private Sub 入库类型设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 入库类型设置ToolStripMenuItem.Click
        Try
            Dim Fm As New Meclass.InSort(myLogin, mycls, objcnn)
            Fm.ShowDialog()
            ' Refilled after the dialog closes so the combo shows any changes made there.
            Call SetcmbInSortNo()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    '设置表样样式
    Private Sub 表样样式设置ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 表样样式设置ToolStripMenuItem.Click
        Try
            colM.SetColumnFm()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        ' Shares the table-style handler so both menu items open the same column setup.
        Call 表样样式设置ToolStripMenuItem_Click(sender, e)
    End Sub

    Private Sub cmbBmNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBmNo.SelectedIndexChanged
        Try
            Dim dt As New DataTable
            ' Reloads the employees of the chosen department and then preselects the logged-in
            ' user.
            Meclass.Share.Data.SetCmbEmployeeNo(cmbEmployeeNo, dt, cmbBmNo.SelectedValue.ToString.Trim, mycls, objcnn)
            cmbEmployeeNo.SelectedValue = myLogin.UserNo
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        ' A separate Try means a failure loading employees still lets the user list load.
        Try
            Dim dt As New DataTable
            Meclass.Share.Data.SetCmbUserNo(cmbUserNo, dt, cmbBmNo.SelectedValue.ToString.Trim, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub dtgViewMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles dtgViewMenu.Opening
        Try
            ' 生成, which runs RedInsert, is enabled only while a saved bill is shown.
            If Me.IsEditView Then
                Me.生成ToolStripMenuItem1.Enabled = True
            Else
                Me.生成ToolStripMenuItem1.Enabled = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub 生成ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 生成ToolStripMenuItem1.Click
        Try
            Me.RedInsert()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    '直接打印
    Private Sub ToolPrint_ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolPrint.ButtonClick
        Try
            If Me.CurrentDisplayBillNo Is Nothing Then Exit Sub
            ' False prints directly, while the preview menu item below passes True.
            Share.PrintBill(myLogin, Me.CurrentDisplayBillNo, False, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    '打印预览
    Private Sub 打印预览ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 打印预览ToolStripMenuItem.Click
        Try
            If Me.CurrentDisplayBillNo Is Nothing Then Exit Sub
            Share.PrintBill(myLogin, Me.CurrentDisplayBillNo.Trim, True, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub


    ''' <summary>是否在显示已保存的单据，是则保存时修改，否则新增。</summary>
    Private Property IsEditView As Boolean

    ''' <summary>
    ''' 把入库单InNo的条目填充到Items表并显示在表格中。空单号得到新单据用的空表。
    ''' </summary>
    Private Sub FilldtgView(ByVal InNo As String)
        Try
            ' Reuses the shared connection and opens it only if it is closed.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim str As String = "SELECT c_InItems.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称, b_dw.dwName AS 单位, " & _
                "b_Product.ClassNo AS 类别编号, '' AS 类别名称, c_InItems.Number AS 数量, c_InItems.UnitPrice AS 单价, c_InItems.Note AS 备注 " & _
                "FROM c_InItems LEFT OUTER JOIN b_Product ON c_InItems.ProductNo = b_Product.No " & _
                "LEFT OUTER JOIN b_dw ON b_Product.DwNo = b_dw.dwNO where c_InItems.InBillNo=@InNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(str, objcnn)
            ' The bill number is passed as a parameter, and an empty number matches no rows, which
            ' yields the empty table a new bill needs.
            objadp.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            If objds.Tables("Items") IsNot Nothing Then
                dtgView.CurrentCell = Nothing      '先结束表格中的编辑，再清空条目。
                objds.Tables("Items").Clear()
            End If
            ' Fill reuses the existing "Items" table and its columns, so the grid binding survives
            ' each reload.
            objadp.Fill(objds, "Items")

            With objds.Tables("Items")
                ' The computed column is added only on the first load and placed just before 备注,
                ' so 数量 3 and 单价 2.5 show 7.5.
                If Not .Columns.Contains("合计金额") Then
                    .Columns.Add("合计金额", GetType(Double), "[数量]*[单价]").SetOrdinal(.Columns("备注").Ordinal)
                End If
                AddColLeather()
                For Each row As DataRow In .Rows
                    ' Each row gets the full category path of its 类别编号, built with "\" as the
                    ' separator.
                    row("类别名称") = Product.Share.GetFullClassName(row("类别编号").ToString.Trim, "\", mycls, objcnn)
                Next
                ' Marks the rows unchanged so the filled-in category names are not treated as
                ' edits.
                .AcceptChanges()
            End With
            ' The grid is bound only once; later loads refresh the same table in place.
            If dtgView.DataSource Is Nothing Then
                dtgView.DataSource = objds.Tables("Items")
                ' The total is computed from the quantity and price, so it is made read-only.
                dtgView.Columns("合计金额").ReadOnly = True
            End If
            For Each r As DataGridViewRow In dtgView.Rows
                FillLeatherPropertyCell(r)
            Next
            ' Totals and the red settings are refreshed after the rows and leather cells are
            ' filled.
            SumJe()
            RedSet()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>填充入库类别。</summary>
    Private Sub SetcmbInSortNo()
        ' Binds InSortNo as the value and InSortName as the text, ordered by InSortNo.
        Meclass.Share.Data.SetCmb(cmbInSortNo, "select InSortNo,InSortName from b_InSort order by InSortNo", "InSortNo", "InSortName", mycls)
    End Sub

    ''' <summary>填充币别，没有选择时为基本币别。</summary>
    Private Sub SetcmbMoneySortNo()
        ' Passes CurrentMoneySortNo in, so it must be read before this is called, as the
        ' exchange-rate handler does.
        Meclass.Share.MoneySort.SetCmbMoneySortNo(cmbMoneySortNo, CurrentMoneySortNo, mycls)
    End Sub

End Class
