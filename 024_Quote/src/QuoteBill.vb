' Edits one quote bill: header fields for department, bill number and client on top, and a grid of
' line items bound to the "Items" table of objds. Load opens the shared connection, reads whether
' leather properties are shown, fills the combo boxes, builds the empty grid and then, when the
' form was built with a bill number, displays that bill. A product number typed into 产品编号 is
' looked up in CellValidating and written into the row by FillCells, which also fills the leather
' cells. CellValidated then posts a row check and, after quantity or price edits, a new total.
' Saving first drops bad rows, checks what remains, then updates or inserts depending on
' IsEditView.
Imports System.Data.SqlClient

Partial Public Class QuoteBill
    Inherits System.Windows.Forms.Form

    Friend WithEvents mskNO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents lbSum As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents dtgView As System.Windows.Forms.DataGridView
    Friend WithEvents ErrPro As System.Windows.Forms.ErrorProvider
    Friend WithEvents cmbQuoteBmNo As System.Windows.Forms.ComboBox
    Friend WithEvents txtLinkMan As System.Windows.Forms.TextBox
    Friend WithEvents txtClientName As System.Windows.Forms.TextBox
    Friend WithEvents mskClientNo As System.Windows.Forms.MaskedTextBox

    ''' <summary>
    ''' The connection is handed in by the caller; Load gives it a connection string and opens it
    ''' only when it is found closed.
    ''' </summary>
    Private objcnn As SqlConnection
    Private mycls As Meclass.MeClass
    Private myLogin As Meclass.Share.Login
    Private objds As DataSet
    ''' <summary>
    ''' Read once in Load from the system settings; every leather column step below is gated on it.
    ''' </summary>
    Private isLeather As Boolean      '是否是皮料
    ''' <summary>
    ''' Created in Load only when isLeather is True, so any use of it must sit behind an isLeather
    ''' check, as FillLeatherPropertyCell does.
    ''' </summary>
    Private LeatherClass As leather.PropertyLeather
    ''' <summary>是否在显示已保存的单据，是则保存时修改，否则新增。</summary>
    Private Property IsEditView As Boolean
    Private BillNoToShow As String    '打开窗体时要显示的报价单号，新建单据时为Nothing

    ''' <summary>新建报价单。</summary>
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        InitializeComponent()
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        ' Kept so that Load can open objcnn if the caller passed it closed.
        cnnTxt = mycls.SqlCnnTxt
        objadp = New SqlDataAdapter
        objds = New DataSet
    End Sub

    ''' <summary>打开并显示报价单BillNo。</summary>
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ' Chains to the other constructor so every field is set up first; the bill itself is only
        ' shown in Load, once the grid and combo boxes exist.
        Me.New(LoginInformation, meClassObj, c)
        BillNoToShow = BillNo
    End Sub

    Private Sub QuoteBill_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' An already open connection is used as it is, with its own connection string left
            ' untouched.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            isLeather = Meclass.Share.SystemConfig.SystemSet.GetSysKey("ShowLeatherProperty", mycls, objcnn)
            If isLeather Then LeatherClass = New leather.PropertyLeather(myLogin, mycls, objcnn)

            '报价部门先于单号、报价人和操作员，缺省为当前用户的部门。
            Meclass.Share.Data.SetCmb(cmbQuoteBmNo, "select BmNo,BmName from b_bm order by BmNo", "BmNo", "BmName", mycls)
            ' The department defaults to the logged-in user's department, trimmed to match the
            ' BmNo values loaded just above.
            cmbQuoteBmNo.SelectedValue = myLogin.BmNo.Trim
            SetcmbBjSortNo()
            Meclass.Share.Data.SetCmb(cmbReceivableNo, "select No,ReceivableName from b_ReceivableSet order by No", "No", "ReceivableName", mycls)
            Meclass.Share.Data.SetCmb(cmbAuditingUserNo, "select UserNo,UserName from b_users order by UserNo", "UserNo", "UserName", mycls)
            '基本币别要先于币别列表，cmbMoneySortNo_SelectedIndexChanged要用到它。
            CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(mycls, objcnn)
            SetcmbMoneySortNo()

            FilldtgView(String.Empty)      '新单据的空表格
            ' The leather columns are looked up by name, so this must come after the grid has been
            ' filled.
            SetReadOnlyOnLeatherCol()
            colM = New ColumnsManager.ColumnsManagerClass(myLogin, Me.Text, dtgView, mycls)
            colM.ReadSet()

            dtpDate.Value = DateTime.Now
            dtpRemindDateTime.Enabled = chkRemind.Checked
            SetBarMessage()
            DisplayAuditing(DateTime.Now, "No")
            ' Starts in new-bill mode; ToolSave_Click reads this flag to choose between SaveInsert
            ' and SaveUpdate.
            IsEditView = False
            SetAuditingBtn()

            ' Only a non-blank number is displayed; Nothing or spaces leave the new, empty bill.
            If BillNoToShow IsNot Nothing AndAlso BillNoToShow.Trim <> String.Empty Then
                DisplayBill(BillNoToShow.Trim)
            End If
        Catch ex As Exception
            ' A failure at any step is shown and logged, and the form still opens with whatever
            ' was set up before it.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The seven leather columns are made read-only because FillLeatherPropertyCell writes them
    ''' from the product's leather data. A missing column raises an error that is reported by
    ''' MsgboxShow.
    ''' </summary>
    Private Sub SetReadOnlyOnLeatherCol()
        Try
            If isLeather = True Then
                Me.dtgView.Columns("规格").ReadOnly = True
                Me.dtgView.Columns("花纹套印").ReadOnly = True
                Me.dtgView.Columns("色号").ReadOnly = True
                Me.dtgView.Columns("颜色").ReadOnly = True
                Me.dtgView.Columns("光度").ReadOnly = True
                Me.dtgView.Columns("贝斯").ReadOnly = True
                Me.dtgView.Columns("表面处理").ReadOnly = True
            End If
        Catch ex As Exception
            mycls.MsgboxShow(ex.Message, ex.Message + ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the leather properties of the product in the row's 产品编号 cell and copies them into the
    ''' seven leather cells. It does nothing when leather properties are off.
    ''' </summary>
    Private Sub FillLeatherPropertyCell(ByRef r As DataGridViewRow)
        Try
            If Me.isLeather = True Then
                LeatherClass.Read(r.Cells("产品编号").Value.ToString.Trim)
                r.Cells("规格").Value = LeatherClass.Specification
                r.Cells("花纹套印").Value = LeatherClass.HuaWen
                r.Cells("色号").Value = LeatherClass.ColorNo
                r.Cells("颜色").Value = LeatherClass.Color
                r.Cells("光度").Value = LeatherClass.Light
                r.Cells("贝斯").Value = LeatherClass.BeiSi
                r.Cells("表面处理").Value = LeatherClass.FaceDispose
            End If
        Catch ex As Exception
            mycls.MsgboxShow(ex.Message, ex.Message + ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the seven leather string columns, each limited to 100 characters, to the Items table.
    ''' Each is added only when no column of that name exists yet, so a second call adds nothing.
    ''' The Items table must already exist, or the error is reported.
    ''' </summary>
    Private Sub AddColLeather()
        Try
            If Me.isLeather = True Then
                Dim GGCol As New DataColumn("规格", GetType(System.String))
                GGCol.MaxLength = 100
                If Me.objds.Tables("Items").Columns.Contains(GGCol.ColumnName) = False Then
                    Me.objds.Tables("Items").Columns.Add(GGCol)
                End If

                Dim HWCol As New DataColumn("花纹套印", GetType(System.String))
                HWCol.MaxLength = 100
                If Me.objds.Tables("Items").Columns.Contains(HWCol.ColumnName) = False Then
                    Me.objds.Tables("Items").Columns.Add(HWCol)
                End If

                Dim shCol As New DataColumn("色号", GetType(System.String))
                shCol.MaxLength = 100
                If Me.objds.Tables("Items").Columns.Contains(shCol.ColumnName) = False Then
                    Me.objds.Tables("Items").Columns.Add(shCol)
                End If

                Dim yscol As New DataColumn("颜色", GetType(System.String))
                yscol.MaxLength = 100
                If Me.objds.Tables("Items").Columns.Contains(yscol.ColumnName) = False Then
                    Me.objds.Tables("Items").Columns.Add(yscol)
                End If

                Dim gdCol As New DataColumn("光度", GetType(System.String))
                gdCol.MaxLength = 100
                If Me.objds.Tables("Items").Columns.Contains(gdCol.ColumnName) = False Then
                    Me.objds.Tables("Items").Columns.Add(gdCol)
                End If

                Dim bside As New DataColumn("贝斯", GetType(System.String))
                bside.MaxLength = 100
                If Me.objds.Tables("Items").Columns.Contains(bside.ColumnName) = False Then
                    Me.objds.Tables("Items").Columns.Add(bside)
                End If

                Dim facedispose As New DataColumn("表面处理", GetType(System.String))
                facedispose.MaxLength = 100
                If Me.objds.Tables("Items").Columns.Contains(facedispose.ColumnName) = False Then
                    Me.objds.Tables("Items").Columns.Add(facedispose)
                End If
            End If
        Catch ex As Exception
            mycls.MsgboxShow(ex.Message, ex.Message + ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the grand total with two decimals, for example 1234.5 shows as 1,234.50 under a
    ''' culture that groups with commas.
    ''' </summary>
    Private Sub SumJe()
        Try
            Me.lbSum.Text = "金额合计：" & SumTotal.ToString("N2")
        Catch se As Exception
            MsgBox(se.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(se.Message, se.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Adds up the 合计金额 cells of every grid row and skips DBNull cells, so rows of 10.5, DBNull and
    ''' 4 give 14.5. Any error is reported and makes the result 0.
    ''' </summary>
    Private Function SumTotal() As Double
        Dim temp As Double = 0.0
        Try
            ' This commits the pending row states of Items before the grid is read, except while a
            ' cell edit is being committed: resetting the rows then pulls them from under the grid.
            If Not Me.dtgView.IsCurrentCellInEditMode Then Me.objds.Tables("Items").AcceptChanges()
            For Each r As DataGridViewRow In Me.dtgView.Rows
                If r.Cells("合计金额").Value IsNot DBNull.Value Then
                    temp += r.Cells("合计金额").Value
                End If
            Next
        Catch se As Exception
            MsgBox(se.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(se.Message, se.StackTrace)
            temp = 0.0
        End Try
        Return temp
    End Function
    Private Sub ToolClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolClose.Click
        Me.Close()
    End Sub
    Private Sub ToolHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolHelp.Click
        mycls.Help(Me.Text.Trim)
    End Sub
    Private Sub ToolAddRow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolAddRow.Click
        AddRow()
    End Sub
    ''' <summary>
    ''' The row goes into the Items table, and the bound grid shows it as a new line.
    ''' </summary>
    Private Sub AddRow()
        Try
            Me.objds.Tables("Items").Rows.Add()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Private Sub 删除行ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 删除行ToolStripMenuItem.Click
        DeleteRows()
    End Sub
    ''' <summary>
    ''' Selected rows take priority over the current cell. Both prompts default to No. The total is
    ''' refreshed after each path, even when the user declines.
    ''' </summary>
    Private Sub DeleteRows()
        Try
            If Me.dtgView.SelectedRows.Count > 0 Then
                ' The bound DataRows are gathered before the prompt, so the deletion works on
                ' table rows rather than on grid rows that shift as lines go.
                Dim lines As List(Of DataRow) = Meclass.Share.Data.BoundLines(Me.dtgView.SelectedRows)
                If MessageBox.Show("确定要删除选择的［" & Me.dtgView.SelectedRows.Count.ToString.Trim & "］行记录吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    Meclass.Share.Data.DeleteLines(Me.dtgView, lines)   '从绑定的Items表中删除，表格随之移去此行
                End If
            ElseIf Me.dtgView.CurrentCell IsNot Nothing Then
                Dim lines As List(Of DataRow) = Meclass.Share.Data.BoundLines({Me.dtgView.CurrentRow})
                If MessageBox.Show("确定要删除当前行吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
                    Meclass.Share.Data.DeleteLines(Me.dtgView, lines)
                End If
            Else
                MsgBox("没有要删除的行。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
            Me.SumJe()
        Catch ex As Exception
            MsgBox("没有要删除的行。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Focus on a client header field opens the client picker. Otherwise, the product picker opens
    ''' for the current grid row, and nothing happens if there is no current cell.
    ''' </summary>
    Private Sub ToolSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolSelect.Click
        '判断是否是单头部分
        If mskClientNo.Focused OrElse txtClientName.Focused OrElse txtLinkMan.Focused Then
            SelectOnClient()
        Else
            If Me.dtgView.CurrentCell IsNot Nothing Then
                SelectOndtgView()
            End If
        End If
    End Sub
    Private Sub SelectOnClient()
        Try
            ' The picker dialog fills this object; a ClientNo still Nothing afterwards means
            ' nothing was picked, and the header is left as it was.
            Dim ClientInformation As New Client.Share.ClientSet(mycls, Me.objcnn)
            Dim cm As New Client.ClientManager(myLogin, ClientInformation, mycls, objcnn)
            cm.StartPosition = FormStartPosition.CenterScreen
            cm.ShowDialog()
            If ClientInformation.ClientNo IsNot Nothing Then
                Me.mskClientNo.Text = ClientInformation.ClientNo.Trim
                Me.txtClientName.Text = ClientInformation.ClientName.Trim
                If ClientInformation.LinkManName IsNot Nothing Then
                    Me.txtLinkMan.Text = ClientInformation.LinkManName.Trim
                Else
                    Me.txtLinkMan.Text = String.Empty
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Private Sub SelectOndtgView()
        Try
            If Me.dtgView.CurrentCell IsNot Nothing Then
                Dim ProductInformation As New Product.ProductSet(mycls, Me.objcnn)
                Dim cm As New Product.ProductManager(myLogin, ProductInformation, mycls, objcnn)
                cm.StartPosition = FormStartPosition.CenterScreen
                cm.ShowDialog()
                ' Cell 0 only marks the row. FillCells uses just its RowIndex and OwningRow, so
                ' the column does not matter.
                FillCells(ProductInformation, Me.dtgView.Rows(Me.dtgView.CurrentCell.RowIndex).Cells(0))
            Else
                MsgBox("请先选择要填充的行。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    '通过检索编号选择产品输出填充行
    Private Sub FillCells(ByVal ProductInformation As Product.ProductSet, ByVal e As DataGridViewCell)
        ' Reached from the product picker and from CellValidating on 产品编号; both pass a ProductSet
        ' that is either filled or has no product number.
        Try
            If ProductInformation.ProductNo IsNot Nothing Then
                ' A blank or missing product number leaves the row unchanged.
                If ProductInformation.ProductNo.Trim = String.Empty Then Exit Sub
                Me.dtgView.Rows(e.RowIndex).Cells("产品编号").Value = ProductInformation.ProductNo
                Me.dtgView.Rows(e.RowIndex).Cells("产品名称").Value = ProductInformation.ProductName
                Me.dtgView.Rows(e.RowIndex).Cells("单位").Value = ProductInformation.ProductDw
                Me.dtgView.Rows(e.RowIndex).Cells("类别编号").Value = ProductInformation.ProductSortNo
                Me.dtgView.Rows(e.RowIndex).Cells("类别名称").Value = ProductInformation.ProductFullSortName

                FillLeatherPropertyCell(e.OwningRow)

                ' While 产品编号 is still being edited, its editing control is reset to the looked-up
                ' number, so the committed text matches the product found.
                If Me.dtgView.CurrentCell.OwningColumn.Name.Trim = "产品编号" And Me.dtgView.CurrentCell.IsInEditMode Then
                    Me.dtgView.CurrentCell.InitializeEditingControl(e.RowIndex, ProductInformation.ProductNo, Me.dtgView.CurrentCell.Style)
                End If
                ' A quantity from the product lookup is written only when it is positive;
                ' otherwise the existing 数量 value stays.
                If ProductInformation.Count > 0 Then Me.dtgView.Rows(e.RowIndex).Cells("数量").Value = ProductInformation.Count  '如果指定了数量，填充数量列
                If ProductInformation.ProductNo IsNot Nothing AndAlso ProductInformation.ProductNo.ToString.Trim <> String.Empty Then   '如果产品编号不为空，定位光标在数量列
                    ' The move waits until the grid has finished the cell change in progress: from
                    ' CellValidating the grid cannot move its current cell.
                    Dim RowIndex As Integer = e.RowIndex
                    ' The row index is checked again when the posted call runs, because the row
                    ' may have been deleted in the meantime.
                    Me.BeginInvoke(New MethodInvoker(Sub() If RowIndex < Me.dtgView.Rows.Count Then Me.dtgView.CurrentCell = Me.dtgView.Rows(RowIndex).Cells("数量")))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Only 产品编号 edits trigger a lookup, and only when the trimmed new text is non-blank and
    ''' differs from the stored value. For example, a stored A01 and a typed " A01 " count as equal,
    ''' so there is no lookup. Clearing the cell leaves the other product cells as they were.
    ''' </summary>
    Private Sub dtgView_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dtgView.CellValidating
        Try
            If Me.dtgView.Columns(e.ColumnIndex).Name = "产品编号" Then
                Dim oldvalue As String = Me.dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim  '原先的值
                If e.FormattedValue.ToString.Trim <> Me.dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim AndAlso e.FormattedValue.ToString.Trim <> String.Empty Then
                    Dim ProductInformation As New Product.ProductSet(e.FormattedValue.ToString.Trim, mycls, objcnn)
                    FillCells(ProductInformation, Me.dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex))
                End If
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
        End Try
    End Sub
    ''' <summary>
    ''' Every grid data error, such as letters typed into a numeric column, shows the same hint
    ''' about pressing Esc.
    ''' </summary>
    Private Sub dtgView_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dtgView.DataError
        MsgBox("输入了无效数据。在输入数字的地方输入了非数字字符，如：空格、字母等。" & vbCr & vbCr & "按Esc取消。", MsgBoxStyle.Exclamation, "提示窗口")
    End Sub
    Private Sub dtgView_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dtgView.CellValidated
        ' Every validated cell rechecks its whole row. The total is recalculated only after
        ' quantity or price edits. Both wait until the grid has stored the edited value, which
        ' Mono's grid does only after raising this event.
        Dim RowIndex As Integer = e.RowIndex, ColumnIndex As Integer = e.ColumnIndex
        ' The indices are copied into locals so the posted call uses this event's cell, not
        ' whatever is current when it runs.
        Me.BeginInvoke(New MethodInvoker(Sub()
                                             ' The row may have gone by the time the posted call
                                             ' runs, for example after a delete.
                                             If RowIndex >= Me.dtgView.Rows.Count Then Exit Sub
                                             IsRowError(dtgView.Rows(RowIndex))
                                             If Me.dtgView.Columns(ColumnIndex).Name = "数量" OrElse Me.dtgView.Columns(ColumnIndex).Name = "单价" Then
                                                 SumJe()
                                             End If
                                         End Sub))
    End Sub
    ''' <summary>
    ''' Checks product number, product name and quantity in turn and sets or clears each cell's
    ''' ErrorText. Every check runs even after an earlier one fails, so all three cells show their
    ''' state. The result is True if any check fails or an exception occurs.
    ''' </summary>
    Private Function IsRowError(ByVal r As DataGridViewRow) As Boolean
        Dim result As Boolean = False '检测到错误就为True
        Try
            If r.Cells("产品编号").Value.ToString.Trim = String.Empty Then  '产品编号不能为空
                r.Cells("产品编号").ErrorText = "请输入产品编号。"
                result = True
            Else
                r.Cells("产品编号").ErrorText = ""
            End If
            ' A blank name after a product number was entered means the lookup in FillCells found
            ' no product.
            If r.Cells("产品名称").Value.ToString.Trim = String.Empty Then
                r.Cells("产品名称").ErrorText = "此行的产品编号无效，在产品库中不存在。"
                result = True
            Else
                r.Cells("产品名称").ErrorText = ""
            End If
            ' The tests run in order: Nothing, then blank text, then zero. A DBNull value turns
            ' into blank text and is caught before the numeric comparison, so 0 and an empty cell
            ' both count as missing.
            If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value.ToString.Trim = String.Empty OrElse r.Cells("数量").Value = 0 Then
                r.Cells("数量").ErrorText = "数量没有输入。"
                result = True
            Else
                r.Cells("数量").ErrorText = ""
            End If
        Catch ex As Exception
            result = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Leaving the client number field looks the client up. A valid number fills name and link man
    ''' and clears the error mark; an invalid one sets the mark and blanks both fields. A blank
    ''' field is skipped.
    ''' </summary>
    Private Sub mskProvideNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskClientNo.LostFocus
        If Me.mskClientNo.Text.ToString.Trim = String.Empty Then Exit Sub
        Dim tempClient As New Client.Share.ClientSet(Me.mskClientNo.Text.ToString.Trim, mycls, objcnn)
        If tempClient.isOK = True Then
            ErrPro.SetError(mskClientNo, "")
            Me.txtClientName.Text = tempClient.ClientName.Trim
            Me.txtLinkMan.Text = tempClient.LinkManName.Trim
        Else
            ErrPro.SetError(mskClientNo, "此客户编号无效。")
            Me.txtClientName.Text = ""
            Me.txtLinkMan.Text = ""
        End If
    End Sub
    Private Sub mskNO_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.MouseHover
        ToolTip.SetToolTip(Me.mskNO, "双击此输入框可自动生成编号。")
    End Sub
    ''' <summary>
    ''' Builds the next number from the largest No among this department's bills, using the BjNo
    ''' length setting. If the result does not start with the selected department, its first two
    ''' characters are replaced with the user's department. For example, a generated AB0007 with
    ''' user department CD becomes CD0007.
    ''' </summary>
    Private Sub MaskedTextBox2_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.DoubleClick
        Try
            If cmbQuoteBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。")
                Exit Sub
            End If
            ' Single quotes in the department value are doubled so it stays one SQL string
            ' literal.
            Dim no As String = mycls.GetNO("select max(No) as no from c_QuoteBill where QuoteBmNo='" & cmbQuoteBmNo.SelectedValue.ToString.Replace("'", "''") & "'", mycls.GetLongSet("BjNo"))
            If NoIsError(no) = True Then
                no = myLogin.BmNo.Trim & no.Trim.Substring(2, no.Length - 2)   '生成的编号不对
            End If
            Me.mskNO.Text = no
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, " 提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Private Sub mskNO_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.TextChanged
        Try
            chkMskNo()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every text change of the bill number and marks it with ErrPro when its first two
    ''' characters differ from the selected department. For example, 03xxxx passes under department
    ''' 03.
    ''' </summary>
    Private Sub chkMskNo()
        Try
            ' An empty number needs no check: setting the mask raises TextChanged with blank text
            ' while the form is being built, before any department is listed.
            If Me.mskNO.Text.ToString.Trim = String.Empty Then Exit Sub
            If Me.cmbQuoteBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择报价部门，不能生成编号。")
            End If
            If NoIsError(Me.mskNO.Text.ToString.Trim) = True Then
                ErrPro.SetError(mskNO, "单号的前两位必需为部门编号：" & Me.cmbQuoteBmNo.SelectedValue.ToString.Trim)
            Else
                ErrPro.SetError(mskNO, "")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Compares the first two characters of the trimmed number with the selected department. For
    ''' example, 0512 against 05 returns False. A number shorter than two characters is compared
    ''' whole, so it never matches a two-character department.
    ''' </summary>
    Private Function NoIsError(ByVal No As String) As Boolean
        Dim tempresult As Boolean = True
        If Me.cmbQuoteBmNo.SelectedValue Is Nothing Then
            MsgBox("当前没有选择报价部门，不能生成编号。")
            Return False
        End If
        If Microsoft.VisualBasic.Left(No.Trim, 2) <> Me.cmbQuoteBmNo.SelectedValue.ToString.Trim Then
            tempresult = True
        Else
            tempresult = False
        End If
        Return tempresult
    End Function
    ''' <summary>
    ''' Rows with errors are dropped before the overall check, so only the remaining rows decide
    ''' whether saving goes ahead. The IsEditView flag then picks update for a displayed bill or
    ''' insert for a new one.
    ''' </summary>
    Private Sub ToolSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolSave.Click
        DelErrOrRows()
        If Not IsAllRowErrorAndOtherError() Then
            If Me.dtgView.Rows.Count > 0 Then
                If Me.IsEditView = True Then
                    SaveUpdate()
                Else
                    SaveInsert()
                End If
            Else
                MsgBox("没有要保存的行项目。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        End If
    End Sub

End Class
