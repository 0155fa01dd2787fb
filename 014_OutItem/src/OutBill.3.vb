Imports System.Data.SqlClient
Imports leather

Partial Public Class OutBill
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Read in Load from the ShowLeatherProperty key. When True, LeatherClass exists and the
    ''' leather columns are added to Items.
    ''' </summary>
    Private isLeather As Boolean '是否是皮类企业。
    ''' <summary>
    ''' Stays Nothing unless isLeather is True.
    ''' </summary>
    Private LeatherClass As PropertyLeather '皮类类
    ''' <summary>
    ''' Nothing for a new bill. Set only by the constructor that takes BillNo, and shown at the end
    ''' of Load.
    ''' </summary>
    Private OpenBillNo As String '打开窗体时要显示的出库单号

    ''' <summary>True while the form shows a saved bill, so Save updates it instead of inserting.</summary>
    Private Property IsEditView As Boolean

    ''' <summary>新建出库单。</summary>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        InitializeComponent()
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        ' The connection string is kept so that later code can reopen a closed connection without
        ' asking the helper again.
        cnnTxt = mycls.SqlCnnTxt
        objadp = New SqlDataAdapter
        ' One adapter and one DataSet serve every query. The DataSet keeps the "Items" table bound
        ' to the grid.
        objds = New DataSet
    End Sub

    ''' <summary>显示出库单BillNo。</summary>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ' Chains to the first constructor so the form, adapter and DataSet exist before the bill
        ' number is stored.
        Me.New(LoginInformation, meClassObj, c)
        OpenBillNo = BillNo
    End Sub

    Private Sub OutBill_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            isLeather = Meclass.Share.SystemConfig.SystemSet.GetSysKey("ShowLeatherProperty", mycls, objcnn)
            If isLeather Then LeatherClass = New PropertyLeather(myLogin, mycls, objcnn)

            ' The department comes first: the number check and the employee lists read it.
            Meclass.Share.Data.SetCmb(cmbBmNo, "select BmNo,BmName from b_bm order by BmNo", "BmNo", "BmName", mycls)
            ' Setting the department raises its change handler when the index changes. That
            ' handler fills the lists that depend on it.
            cmbBmNo.SelectedValue = myLogin.BmNo
            ' Joined here, not with Handles: Mono raises TextChanged when InitializeComponent sets
            ' the mask, before there is a department to check the number against.
            AddHandler mskNO.TextChanged, AddressOf mskNO_TextChanged
            Meclass.Share.Data.SetCmb(cmbOutSortNo, "select OutSortNo,OutSortName from b_OutSort order by OutSortNo", "OutSortNo", "OutSortName", mycls)
            Meclass.Share.Data.SetCmb(cmbReceivableNo, "select No,ReceivableName from b_ReceivableSet order by No", "No", "ReceivableName", mycls)
            Meclass.Share.Data.SetCmb(cmbAuditingUserNo, "select UserNo,UserName from b_users order by UserNo", "UserNo", "UserName", mycls)
            ' The base currency is read before the currency combo fires its change handler.
            CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(mycls, objcnn)
            SetcmbMoneySortNo()

            ' An empty number gives an empty Items table with all its columns. ColumnsManager and
            ' SetAuditingBtn need those columns to exist.
            FilldtgView(String.Empty)
            colM = New ColumnsManager.ColumnsManagerClass(myLogin, Me.Text, dtgView, mycls)
            colM.ReadSet()

            dtpDate.Value = Date.Now
            ' The new-bill state is not audited, so SetAuditingBtn enables editing.
            DisplayAuditing(Date.Now, "No")
            txtComp.Text = String.Empty
            IsEditView = False
            SetAuditingBtn()

            ' The bill is shown last, so its header values replace the new-bill defaults set
            ' above.
            If OpenBillNo IsNot Nothing Then DisplayOutBill(OpenBillNo)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the currency list with CurrentMoneySortNo as the base. Errors are shown and logged so
    ''' Load goes on.
    ''' </summary>
    Private Sub SetcmbMoneySortNo()
        Try
            Meclass.Share.MoneySort.SetCmbMoneySortNo(cmbMoneySortNo, CurrentMoneySortNo, mycls)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>把出库单OutNo的条目读入Items表；空的单号得到新单据的空表。</summary>
    Private Sub FilldtgView(ByVal OutNo As String)
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            ' The left joins keep items whose product or unit is gone. 类别名称 starts empty and is
            ' filled per row below.
            Dim CmdTxt As String = "SELECT c_OutItems.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称, b_dw.dwName AS 单位," & _
                                   " b_Product.ClassNo AS 类别编号, '' AS 类别名称, c_OutItems.Number AS 数量, c_OutItems.UnitPrice AS 单价," & _
                                   " c_OutItems.Note AS 备注" & _
                                   " FROM c_OutItems LEFT OUTER JOIN b_Product ON c_OutItems.ProductNo = b_Product.No" & _
                                   " LEFT OUTER JOIN b_dw ON b_Product.DwNo = b_dw.dwNO" & _
                                   " WHERE c_OutItems.OutBillNo=@OutBillNo"
            objadp.SelectCommand = New SqlCommand(CmdTxt, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@OutBillNo", OutNo.Trim)

            ' The table stays bound to the grid: it is emptied and refilled, keeping its columns.
            If objds.Tables("Items") IsNot Nothing Then objds.Tables("Items").Clear()
            objadp.Fill(objds, "Items")
            Dim tb As DataTable = objds.Tables("Items")
            ' The computed column is added only once because the table outlives refills. Quantity
            ' 4 and price 2.5 give 10. A NULL operand gives NULL.
            If Not tb.Columns.Contains("合计金额") Then tb.Columns.Add("合计金额", GetType(Double), "数量*单价")
            AddColLeather()
            For Each r As DataRow In tb.Rows
                r("类别名称") = Product.Share.GetFullClassName(r("类别编号").ToString.Trim, "\", mycls, objcnn)
            Next
            ' The grid is bound only on the first fill. Later refills change the same bound table.
            If dtgView.DataSource Is Nothing Then dtgView.DataSource = tb
            For Each r As DataGridViewRow In dtgView.Rows
                FillLeatherPropertyCell(r)
            Next
            SumJe()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>红字冲帐单：有数量为负的行。</summary>
    Private Function IsRedBill() As Boolean
        ' Returns True at the first negative quantity. NULL quantities are skipped by AndAlso
        ' before the comparison. For example, quantities 5 and -2 give True; an empty grid gives
        ' False.
        For Each r As DataGridViewRow In dtgView.Rows
            If r.Cells("数量").Value IsNot DBNull.Value AndAlso r.Cells("数量").Value < 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>填充皮类属性的单元格</summary>
    Private Sub FillLeatherPropertyCell(ByVal r As DataGridViewRow)
        ' Reads the row's product into LeatherClass and copies its seven properties into the row.
        ' Errors go through mycls.MsgboxShow.
        Try
            If isLeather Then
                LeatherClass.Read(r.Cells("产品编号").Value.ToString.Trim())
                r.Cells("规格").Value = LeatherClass.Specification
                r.Cells("花纹套印").Value = LeatherClass.HuaWen
                r.Cells("色号").Value = LeatherClass.ColorNo
                r.Cells("颜色").Value = LeatherClass.Color
                r.Cells("光度").Value = LeatherClass.Light
                r.Cells("贝斯").Value = LeatherClass.BeiSi
                r.Cells("表面处理").Value = LeatherClass.FaceDispose
            End If
        Catch ex As Exception
            mycls.MsgboxShow(ex.Message, ex.Message & ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
    End Sub

    ''' <summary>添加皮类属性的列</summary>
    Private Sub AddColLeather()
        Try
            If isLeather Then
                For Each ColName As String In New String() {"规格", "花纹套印", "色号", "颜色", "光度", "贝斯", "表面处理"}
                    If Not objds.Tables("Items").Columns.Contains(ColName) Then
                        Dim dc As New DataColumn(ColName, GetType(System.String))
                        ' A longer value set into one of these columns throws.
                        ' FillLeatherPropertyCell's Catch reports it.
                        dc.MaxLength = 100
                        objds.Tables("Items").Columns.Add(dc)
                    End If
                Next
            End If
        Catch ex As Exception
            mycls.MsgboxShow(ex.Message, ex.Message & ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the bill total with two decimals. Errors are shown and logged.
    ''' </summary>
    Private Sub SumJe()
        Try
            lbSum.Text = "本出库金额合计：" & SumTotal().ToString("N2")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Function SumTotal() As Double
        ' Rows with a NULL 合计金额 add nothing, and any error resets the total to 0.
        Dim temp As Double = 0.0
        Try
            For Each r As DataGridViewRow In dtgView.Rows
                If r.Cells("合计金额").Value IsNot DBNull.Value Then
                    temp += r.Cells("合计金额").Value
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            temp = 0.0
        End Try
        Return temp
    End Function

    Private Sub ToolClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolClose.Click
        Me.Close()
    End Sub

    Private Sub ToolHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolHelp.Click
        ' Help opens for the topic named by the form title.
        mycls.Help(Me.Text.Trim)
    End Sub

    Private Sub ToolAddRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolAddRow.Click
        AddRow()
    End Sub

    Private Sub AddRow()
        Try
            ' The new row in the bound table appears in the grid with NULL values, which add
            ' nothing to the total.
            objds.Tables("Items").Rows.Add()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub 删除行ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 删除行ToolStripMenuItem.Click
        DeleteRows()
    End Sub

    Private Sub DeleteRows()
        Try
            ' Selected rows take priority; otherwise the current row is used. The bound DataRows
            ' are collected before any row is removed. No is the default answer.
            If dtgView.SelectedRows.Count > 0 Then
                Dim lines As List(Of DataRow) = Meclass.Share.Data.BoundLines(dtgView.SelectedRows)
                If MessageBox.Show("确定要删除选择的［" & dtgView.SelectedRows.Count.ToString.Trim & "］行记录吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    Meclass.Share.Data.DeleteLines(dtgView, lines)
                End If
            ElseIf dtgView.CurrentCell IsNot Nothing Then
                Dim lines As List(Of DataRow) = Meclass.Share.Data.BoundLines({dtgView.CurrentRow})
                If MessageBox.Show("确定要删除当前行吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    Meclass.Share.Data.DeleteLines(dtgView, lines)
                End If
            Else
                MsgBox("没有要删除的行。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
            ' The totals are refreshed whether or not rows were deleted. The received total is
            ' reset to the bill total.
            SumJe()
            txtRealSumPrice.Text = SumTotal().ToString("N2")
        Catch ex As Exception
            MsgBox("没有要删除的行。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub ToolSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolSelect.Click
        '判断是否是单头部分
        If mskClientNo.Focused OrElse txtClientName.Focused OrElse txtLinkMan.Focused Then
            SelectOnClient()
        ElseIf dtgView.CurrentCell IsNot Nothing Then
            SelectOndtgView()
        End If
    End Sub

    Private Sub SelectOnClient()
        Try
            ' An empty ClientSet is handed to ClientManager, and the choice is read from it after
            ' the dialog closes.
            Dim ClientInformation As New Client.Share.ClientSet(mycls, objcnn)
            Dim cm As New Client.ClientManager(myLogin, ClientInformation, mycls, objcnn)
            cm.StartPosition = FormStartPosition.CenterScreen
            cm.ShowDialog()
            ' ClientNo stays Nothing when the dialog closes without a choice.
            If ClientInformation.ClientNo IsNot Nothing Then
                mskClientNo.Text = ClientInformation.ClientNo.Trim
                txtClientName.Text = ClientInformation.ClientName.Trim
                If ClientInformation.LinkManName IsNot Nothing Then
                    txtLinkMan.Text = ClientInformation.LinkManName.Trim
                Else
                    txtLinkMan.Text = String.Empty
                End If
                ' Clears a mark left by a failed lookup of a typed number.
                ErrPro.SetError(mskClientNo, "")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub SelectOndtgView()
        Try
            ' Without a current row there is nowhere to put the product, so the user is asked to
            ' pick one.
            If dtgView.CurrentCell IsNot Nothing Then
                Dim ProductInformation As New Product.ProductSet(mycls, objcnn)
                Dim pm As New Product.ProductManager(myLogin, ProductInformation, mycls, objcnn)
                pm.StartPosition = FormStartPosition.CenterScreen
                pm.ShowDialog()
                FillCells(ProductInformation, dtgView.Rows(dtgView.CurrentCell.RowIndex).Cells(0))
            Else
                MsgBox("请先选择要填充的行。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>把产品信息填充到单元格所在的行。</summary>
    Private Sub FillCells(ByVal ProductInformation As Product.ProductSet, ByVal e As DataGridViewCell)
        Try
            ' A Nothing or blank product number leaves the row unchanged.
            If ProductInformation.ProductNo IsNot Nothing Then
                If ProductInformation.ProductNo.Trim = String.Empty Then Exit Sub
                dtgView.Rows(e.RowIndex).Cells("产品编号").Value = ProductInformation.ProductNo
                dtgView.Rows(e.RowIndex).Cells("产品名称").Value = ProductInformation.ProductName
                dtgView.Rows(e.RowIndex).Cells("单位").Value = ProductInformation.ProductDw
                dtgView.Rows(e.RowIndex).Cells("类别编号").Value = ProductInformation.ProductSortNo
                dtgView.Rows(e.RowIndex).Cells("类别名称").Value = ProductInformation.ProductFullSortName

                ' e.OwningRow is the same row as e.RowIndex and carries the leather values.
                FillLeatherPropertyCell(e.OwningRow)

                ' A count of zero or less keeps the row's quantity as it was.
                If ProductInformation.Count > 0 Then dtgView.Rows(e.RowIndex).Cells("数量").Value = ProductInformation.Count
                ' A product number cell still in edit is being validated: its editor gets the
                ' found number and the grid moves on by itself. Otherwise the cursor goes to 数量.
                If dtgView.CurrentCell IsNot Nothing AndAlso dtgView.CurrentCell.OwningColumn.Name.Trim = "产品编号" AndAlso dtgView.CurrentCell.IsInEditMode Then
                    dtgView.CurrentCell.InitializeEditingControl(e.RowIndex, ProductInformation.ProductNo, dtgView.CurrentCell.Style)
                Else
                    dtgView.CurrentCell = dtgView.Rows(e.RowIndex).Cells("数量")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' e.Cancel is never set, so the cell always commits. The product lookup fills the row while
    ''' validation is still running.
    ''' </summary>
    Private Sub dtgView_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dtgView.CellValidating
        Try
            If dtgView.Columns(e.ColumnIndex).Name = "产品编号" Then
                ' The lookup runs only when the typed number is new and not blank.
                If e.FormattedValue.ToString.Trim <> dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim AndAlso e.FormattedValue.ToString.Trim <> String.Empty Then
                    Dim ProductInformation As New Product.ProductSet(e.FormattedValue.ToString.Trim, mycls, objcnn)
                    FillCells(ProductInformation, dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex))
                End If
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
        End Try
    End Sub

    Private Sub dtgView_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dtgView.DataError
        ' An emptied number cell is no error but an empty value (Mono reports it here).
        If dtgView.IsCurrentCellInEditMode AndAlso dtgView.EditingControl IsNot Nothing AndAlso dtgView.EditingControl.Text.Trim = String.Empty Then
            ' The edit is cancelled and the cell is set to NULL, so an emptied number cell counts
            ' as empty and not as invalid text.
            dtgView.CancelEdit()
            dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = DBNull.Value
            Exit Sub
        End If
        MsgBox("输入了无效数据。在输入数字的地方输入了非数字字符，如：空格、字母等。" & vbCr & vbCr & "按Esc取消。", MsgBoxStyle.Exclamation, "提示窗口")
    End Sub

    Private Sub dtgView_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dtgView.CellValidated
        ' Re-marks all three required cells of the row after each cell validates. The returned
        ' flag is not used here.
        IsRowError(dtgView.Rows(e.RowIndex))
    End Sub

    Private Sub dtgView_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dtgView.CellEndEdit
        ' A new quantity or price recomputes the bill total and the received total. Done once the
        ' edit has ended, since Mono validates a cell before it writes the value.
        If dtgView.Columns(e.ColumnIndex).Name = "数量" OrElse dtgView.Columns(e.ColumnIndex).Name = "单价" Then
            SumJe()
            ' The received total is overwritten with the bill total on each quantity or price
            ' edit.
            txtRealSumPrice.Text = SumTotal().ToString("N2")
        End If
    End Sub

    ''' <summary>
    ''' Checks all three cells even after the first failure, so every bad cell gets its mark. A cell
    ''' that passes has its mark cleared. An exception counts as an error.
    ''' </summary>
    Private Function IsRowError(ByVal r As DataGridViewRow) As Boolean
        Dim isError As Boolean = False
        Try
            If r.Cells("产品编号").Value.ToString.Trim = String.Empty Then
                r.Cells("产品编号").ErrorText = "请输入产品编号。"
                isError = True
            Else
                r.Cells("产品编号").ErrorText = ""
            End If
            ' The name is filled by the product lookup, so a blank name means an unknown number.
            If r.Cells("产品名称").Value.ToString.Trim = String.Empty Then
                r.Cells("产品名称").ErrorText = "此行的产品编号无效，在产品库中不存在。"
                isError = True
            Else
                r.Cells("产品名称").ErrorText = ""
            End If
            ' A NULL quantity turns into "" and is caught by the blank test before the comparison
            ' with 0. Negative quantities pass, which red bills need.
            If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value.ToString.Trim = String.Empty OrElse r.Cells("数量").Value = 0 Then
                r.Cells("数量").ErrorText = "数量没有输入。"
                isError = True
            Else
                r.Cells("数量").ErrorText = ""
            End If
        Catch ex As Exception
            isError = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return isError
    End Function

    Private Sub mskClientNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskClientNo.LostFocus
        ' A blank number leaves the name, contact and error mark as they are.
        If mskClientNo.Text.ToString.Trim = String.Empty Then Exit Sub
        Dim tempClient As New Client.Share.ClientSet(mskClientNo.Text.ToString.Trim, mycls, objcnn)
        If tempClient.isOK Then
            ErrPro.SetError(mskClientNo, "")
            txtClientName.Text = tempClient.ClientName.Trim
            txtLinkMan.Text = tempClient.LinkManName.Trim
        Else
            ErrPro.SetError(mskClientNo, "此客户编号无效。")
            txtClientName.Text = ""
            txtLinkMan.Text = ""
        End If
    End Sub

    Private Sub mskNO_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.MouseHover
        ' The tooltip is set on each hover and tells the user that a double-click makes a number.
        ToolTip.SetToolTip(mskNO, "双击此输入框可自动生成编号。")
    End Sub

End Class
