' Form for entering and editing a stock-in bill: a header (department, supplier, bill type,
' currency, rate) and a grid of product lines backed by the Items table of a DataSet. Loading
' fills the lookup lists, builds an empty grid and, when the constructor was given a bill number,
' displays that bill. Product and supplier numbers are looked up as they are typed or picked from
' dialog forms. Each finished cell is checked and the total is recomputed. Saving an existing bill
' rewrites its header and replaces all of its lines within one transaction on the connection the
' caller passed in.
Imports leather
Imports System.Data.SqlClient
Partial Public Class InBill
    Inherits System.Windows.Forms.Form
#Region "公共变量定义"
    ''' <summary>
    ''' Connection supplied by the caller and shared with the lookup helpers. Load and SaveUpdate
    ''' open it with cnnTxt only when it is closed, so an open connection is reused as it is.
    ''' </summary>
    Dim objcnn As SqlConnection
    Dim objadp As SqlDataAdapter
    ''' <summary>
    ''' Holds the Items table behind the grid. AddColLeather, SumJe and AddRow all reach it by the
    ''' name "Items".
    ''' </summary>
    Dim objds As DataSet
    Dim mycls As Meclass.MeClass
    Dim cnnTxt As String
    Dim myLogin As Meclass.Share.Login
    ''' <summary>
    ''' Read once in Load from the system key ShowLeatherProperty. It gates both the extra leather
    ''' columns and the reading of leather properties.
    ''' </summary>
    Dim isLeather As Boolean '是否是皮类企业。

    ''' <summary>
    ''' Created in Load only when isLeather is True. Callers must check isLeather first, because the
    ''' field is Nothing otherwise.
    ''' </summary>
    Dim LeatherClass As PropertyLeather '皮类类

    ''' <summary>
    ''' Number of the bill as it is stored in the database. SaveUpdate uses it as the key of the row
    ''' to change and of the lines to delete, then sets it to the new number after a commit.
    ''' </summary>
    Dim CurrentDisplayBillNo As String

#End Region

    Friend WithEvents txtNote As System.Windows.Forms.TextBox
    Friend WithEvents lbSum As System.Windows.Forms.Label
    Friend WithEvents dtgView As System.Windows.Forms.DataGridView
    Friend WithEvents mskNO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cmbEmployeeNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbBmNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbPayableNo As System.Windows.Forms.ComboBox
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents txtLinkMan As System.Windows.Forms.TextBox
    Friend WithEvents txtProvideName As System.Windows.Forms.TextBox
    Friend WithEvents mskProvideNo As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cmbInSortNo As System.Windows.Forms.ComboBox
    Friend WithEvents ErrPro As System.Windows.Forms.ErrorProvider
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents cmbMoneySortNo As System.Windows.Forms.ComboBox
    Friend WithEvents txtRate As System.Windows.Forms.TextBox
    Dim BillNoToShow As String '打开窗体时要显示的单据编号，新建单据时为Nothing

    ''' <summary>新建入库单。</summary>
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        InitializeComponent()
        ' Joined here, not by Handles: Mono raises TextChanged while InitializeComponent sets the
        ' mask, before the department list the handler reads exists.
        AddHandler mskNO.TextChanged, AddressOf mskNO_TextChanged
        ' The constructor only stores its arguments. The connection is opened, and the lists are
        ' filled, later in Load.
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        cnnTxt = mycls.SqlCnnTxt
        objadp = New SqlDataAdapter
        objds = New DataSet
    End Sub

    ''' <summary>打开并显示入库单BillNo。</summary>
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ' Runs the whole first constructor, then records which bill Load should display once the
        ' empty form is built.
        Me.New(LoginInformation, meClassObj, c)
        BillNoToShow = BillNo
    End Sub

    Private Sub InBill_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Opens the shared connection only if it is closed, so every later query in Load has a
            ' live connection.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            isLeather = Meclass.Share.SystemConfig.SystemSet.GetSysKey("ShowLeatherProperty", mycls, objcnn)
            ' The leather helper shares the form's connection and is built before any grid row can
            ' ask it for properties.
            If isLeather Then LeatherClass = New PropertyLeather(myLogin, mycls, objcnn)

            '部门先于单号、收货人和操作员，缺省为当前用户的部门。
            Meclass.Share.Data.SetCmb(cmbBmNo, "select BmNo,BmName from b_bm order by BmNo", "BmNo", "BmName", mycls)
            cmbBmNo.SelectedValue = myLogin.BmNo.Trim
            ' Bill types are filled right after the department list. This follows the order set by
            ' the comment above.
            SetcmbInSortNo()
            Meclass.Share.Data.SetCmb(cmbPayableNo, "select No,PayableName from b_PayableSet order by No", "No", "PayableName", mycls)
            Meclass.Share.Data.SetCmb(cmbAuditingUserNo, "select UserNo,UserName from b_users order by UserNo", "UserNo", "UserName", mycls)
            '基本币别要先于币别列表，cmbMoneySortNo_SelectedIndexChanged要用到它。
            CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(mycls, objcnn)
            ' Currency list comes after CurrentMoneySortNo, as the comment above requires.
            SetcmbMoneySortNo()

            ' An empty bill number gives the empty table of a new bill. The grid columns must
            ' exist before the column manager below reads its saved settings for this grid.
            FilldtgView(String.Empty)      '新单据的空表格
            ' Column settings are keyed by the form's caption and the login, and they apply to
            ' dtgView.
            colM = New ColumnsManager.ColumnsManagerClass(myLogin, Me.Text, dtgView, mycls)
            colM.ReadSet()

            dtpDate.Value = DateTime.Now
            DisplayAuditing(DateTime.Now, "No")
            txtComp.Text = String.Empty
            ' Starts in new-bill mode, so a Save on the fresh form goes to SaveInsert unless
            ' DisplayInBill switches the mode.
            IsEditView = False
            SetAuditingBtn()

            ' Nothing and a blank number both mean a new bill. Only a real number loads an
            ' existing one.
            If BillNoToShow IsNot Nothing AndAlso BillNoToShow.Trim <> String.Empty Then
                DisplayInBill(BillNoToShow.Trim)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>填充皮类属性的单元格</summary>
    ''' <remarks></remarks>
    Private Sub FillLeatherPropertyCell(ByRef r As DataGridViewRow)

        Try
            If isLeather Then
                ' Looks up the properties by the trimmed product number. The values below are read
                ' from the helper after this call.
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
    ''' <remarks></remarks>
    Private Sub AddColLeather()
        Try
            If isLeather Then
                Dim dc As New DataColumn("规格", System.Type.GetType("System.String"))
                dc.MaxLength = 100
                ' Each column is added only if its name is not already in Items, so repeated calls
                ' leave one copy and do not raise a duplicate-column error.
                If Not objds.Tables("Items").Columns.Contains(dc.ColumnName) Then
                    objds.Tables("Items").Columns.Add(dc)
                End If


                Dim dcHuaWen As New DataColumn("花纹套印", System.Type.GetType("System.String"))
                dcHuaWen.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(dcHuaWen.ColumnName) Then
                    objds.Tables("Items").Columns.Add(dcHuaWen)
                End If

                Dim dcSerialNumber As New DataColumn("色号", System.Type.GetType("System.String"))
                dcSerialNumber.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(dcSerialNumber.ColumnName) Then
                    objds.Tables("Items").Columns.Add(dcSerialNumber)
                End If

                Dim dccolor As New DataColumn("颜色", System.Type.GetType("System.String"))
                dccolor.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(dccolor.ColumnName) Then
                    objds.Tables("Items").Columns.Add(dccolor)
                End If

                Dim dcLight As New DataColumn("光度", System.Type.GetType("System.String"))
                dcLight.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(dcLight.ColumnName) Then
                    objds.Tables("Items").Columns.Add(dcLight)
                End If

                Dim dcBeiSi As New DataColumn("贝斯", System.Type.GetType("System.String"))
                dcBeiSi.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(dcBeiSi.ColumnName) Then
                    objds.Tables("Items").Columns.Add(dcBeiSi)
                End If

                Dim dcFaceDispose As New DataColumn("表面处理", System.Type.GetType("System.String"))
                dcFaceDispose.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(dcFaceDispose.ColumnName) Then
                    objds.Tables("Items").Columns.Add(dcFaceDispose)
                End If
            End If
        Catch ex As Exception
            mycls.MsgboxShow(ex.Message, ex.Message & ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
    End Sub

    ''' <summary>合计金额。</summary>
    ''' <remarks></remarks>
    Private Sub SumJe()

        Try
            ' AcceptChanges marks every row of Items as Unchanged and drops rows already marked
            ' Deleted. Saving here goes through explicit commands per grid row, not through row
            ' states. Not while a cell edit is open: resetting the rows then pulls them from under
            ' the grid.
            If Not dtgView.IsCurrentCellInEditMode Then objds.Tables("Items").AcceptChanges()
            ' Cells holding DBNull are skipped, so rows with no amount yet count as zero. For
            ' example, amounts 10.5, empty and 4 give 14.5, shown with the "N" format as 14.50
            ' (digit grouping follows the current culture).
            Dim sum As Double = 0
            Dim r As DataGridViewRow
            For Each r In dtgView.Rows
                If r.Cells("合计金额").Value IsNot DBNull.Value Then
                    sum += r.Cells("合计金额").Value
                End If

            Next
            lbSum.Text = "金额合计：" & sum.ToString("N")
        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub ToolClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolClose.Click
        Me.Close()
    End Sub

    Private Sub ToolHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolHelp.Click
        mycls.Help(Me.Text.Trim)
    End Sub

    Private Sub ToolAddRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolAddRow.Click
        AddRow()
    End Sub

    ''' <summary>
    ''' Adds a blank DataRow to Items, the table that backs the grid. An exception is reported and
    ''' logged rather than thrown.
    ''' </summary>
    Private Sub AddRow()
        Try
            objds.Tables("Items").Rows.Add()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub 删除行ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 删除行ToolStripMenuItem.Click
        DeleteRows()
    End Sub

    ''' <summary>
    ''' Deletes the selected rows or, if none are selected, the current row. Each deletion asks for
    ''' confirmation, with No as the default button.
    ''' </summary>
    Private Sub DeleteRows()
        Try
            If dtgView.SelectedRows.Count > 0 Then
                ' The bound DataRows are collected before the dialog, so the rows that get deleted
                ' are the ones that were selected when the user asked.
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
                MsgBox("没有要删除的行。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                Exit Sub
            End If
            ' Recomputing the total also accepts changes on Items, which drops the rows just
            ' marked as deleted. This runs even when the user answered No.
            SumJe()
        Catch ex As Exception
            MsgBox("没有要删除的行。原因请参考：" & ControlChars.Cr & ControlChars.Cr + ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub ToolSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolSelect.Click
        ' Chooses the picker by focus: any of the three supplier fields opens the supplier list,
        ' and otherwise a current grid cell opens the product list.
        If mskProvideNo.Focused = True Or txtProvideName.Focused = True Or txtLinkMan.Focused Then
            SelectOnProvide()
        ElseIf dtgView.CurrentCell IsNot Nothing Then
            SelectOndtgView()
        End If
    End Sub

    ''' <summary>
    ''' Opens the supplier manager as a modal dialog that fills myset. A ProvideName of Nothing
    ''' afterwards is taken to mean nothing was chosen, and the header is left as it was.
    ''' </summary>
    Private Sub SelectOnProvide()
        Dim myset As New Provide.Share.ProvideSet(mycls, objcnn)
        Dim bm As New Provide.ProvideManager(myLogin, myset, mycls, objcnn)
        bm.StartPosition = FormStartPosition.CenterScreen
        bm.ShowDialog()
        If myset.ProvideName IsNot Nothing Then
            Me.mskProvideNo.Text = myset.ProvideNo.Trim
            Me.txtProvideName.Text = myset.ProvideName.Trim
            Me.txtLinkMan.Text = myset.LinkMan.Trim
        End If

    End Sub

    ''' <summary>
    ''' Opens the product manager as a modal dialog, then fills the current row from whatever it
    ''' left in myset.
    ''' </summary>
    Private Sub SelectOndtgView()
        Try
            If dtgView.CurrentCell Is Nothing = False Then

                Dim myset As New Product.ProductSet(mycls, objcnn)
                Dim bm As New Product.ProductManager(myLogin, myset, mycls, objcnn)
                bm.StartPosition = FormStartPosition.CenterScreen
                bm.ShowDialog()

                ' Passes the row's first cell only to give FillCells the row. FillCells writes to
                ' the named columns, not to this cell.
                FillCells(myset, dtgView.Rows(dtgView.CurrentCell.RowIndex).Cells(0))


            Else
                MsgBox("请先选择要填充的行。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message & "001", ex.StackTrace)
        End Try
    End Sub

    ''' <summary>把产品信息填充到单元格。</summary>
    ''' <remarks></remarks>
    Private Sub FillCells(ByVal ProductInformation As Product.ProductSet, ByVal e As DataGridViewCell)

        Try
            If ProductInformation.ProductNo IsNot Nothing Then

                If ProductInformation.ProductNo.Trim = String.Empty Then Exit Sub

                dtgView.Rows(e.RowIndex).Cells("产品编号").Value = ProductInformation.ProductNo
                dtgView.Rows(e.RowIndex).Cells("产品名称").Value = ProductInformation.ProductName
                dtgView.Rows(e.RowIndex).Cells("单位").Value = ProductInformation.ProductDw
                dtgView.Rows(e.RowIndex).Cells("类别编号").Value = ProductInformation.ProductSortNo
                dtgView.Rows(e.RowIndex).Cells("类别名称").Value = ProductInformation.ProductFullSortName

                FillLeatherPropertyCell(e.OwningRow)

                ' When the user is typing in the product-number cell, the open editor is reset to
                ' the looked-up number, so the text committed at the end of the edit agrees with
                ' the filled row.
                If dtgView.CurrentCell.OwningColumn.Name.Trim = "产品编号" And dtgView.CurrentCell.IsInEditMode Then
                    Dim st As DataGridViewCellStyle = dtgView.CurrentCell.Style
                    dtgView.CurrentCell.InitializeEditingControl(e.RowIndex, ProductInformation.ProductNo, st)
                End If

                ' A quantity is copied only when it is positive. A count of 0 keeps whatever the
                ' user already entered.
                If ProductInformation.Count > 0 Then
                    dtgView.Rows(e.RowIndex).Cells("数量").Value = ProductInformation.Count
                End If

                '如果是产品编号列，选择后，焦点移到“数量”设置为默认输入状态 
                If ProductInformation.ProductNo IsNot Nothing Then
                    If ProductInformation.ProductNo.ToString.Trim <> String.Empty Then
                        ' Moved once the grid is done: inside CellValidating an immediate move is a
                        ' reentrant change of the current cell, which breaks the grid's own edit.
                        Dim RowIndex As Integer = e.RowIndex
                        Me.BeginInvoke(New MethodInvoker(Sub() dtgView.CurrentCell = dtgView.Rows(RowIndex).Cells("数量")))
                    End If
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' When an edit of the product-number cell ends with different text, the product is looked up
    ''' by the typed number and the row is filled from it.
    ''' </summary>
    Private Sub dtgView_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dtgView.CellValidating
        Try
            If dtgView.Columns(e.ColumnIndex).Name = "产品编号" Then
                Dim oldValue As String = dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim
                ' Compares the typed text with the stored value, both trimmed, so re-entering the
                ' same number or changing only its spaces does no lookup.
                If e.FormattedValue.ToString.Trim <> dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim Then
                    ' Clearing the cell does no lookup and leaves the other cells of the row as
                    ' they are.
                    If e.FormattedValue.ToString.Trim = String.Empty Then Exit Sub

                    ' Builds the product record from the typed number. If the number is unknown
                    ' and the record comes back without one, FillCells leaves the row unchanged,
                    ' and IsRowError later flags the empty name.
                    Dim myset As New Product.ProductSet(e.FormattedValue.ToString.Trim, mycls, objcnn)

                    FillCells(myset, dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex))

                End If
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
        End Try
    End Sub

    Private Sub dtgView_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dtgView.DataError
        MsgBox("输入了无效数据。在输入数字的地方输入了非数字字符，如：空格、字母等。" & ControlChars.Cr & ControlChars.Cr & "按Esc取消。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
    End Sub

    ''' <summary>
    ''' After a cell edit is committed, rechecks the row, refreshes the total when quantity or price
    ''' changed, and calls RedSet.
    ''' </summary>
    Private Sub dtgView_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dtgView.CellValidated
        ' Run once the grid has stored the edited value, which Mono's grid does only after raising
        ' this event.
        Me.BeginInvoke(New MethodInvoker(Sub()
        ' The deferred call may run after the row has gone (for example, after a delete), so an
        ' index past the end of the grid is ignored.
        If e.RowIndex >= dtgView.Rows.Count Then Exit Sub

        IsRowError(dtgView.Rows(e.RowIndex))

        If dtgView.Columns(e.ColumnIndex).Name = "数量" OrElse dtgView.Columns(e.ColumnIndex).Name = "单价" Then
            SumJe() '计算合计。
        End If

        RedSet()
                                         End Sub))

    End Sub

    ''' <summary>
    ''' Sets or clears an error mark on the product number, product name and quantity cells of one
    ''' row. It returns True if any of them fails or if reading them throws.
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

            ' A product number with an empty name is treated as a number missing from the product
            ' list, because FillCells never filled the name.
            If r.Cells("产品名称").Value.ToString.Trim = String.Empty Then
                r.Cells("产品名称").ErrorText = "此行的产品编号无效，在产品库中不存在。"
                isError = True
            Else
                r.Cells("产品名称").ErrorText = ""
            End If

            ' Blank, missing or zero quantity all count as not entered. For example, a row with
            ' quantity 0 gets the error text even though a number is present.
            If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value.ToString.Trim = String.Empty OrElse r.Cells("数量").Value = 0 Then
                r.Cells("数量").ErrorText = "数量没有输入。"
                isError = True
            Else
                r.Cells("数量").ErrorText = ""
            End If
        Catch ex As Exception
            isError = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return isError

    End Function

    ''' <summary>
    ''' When the cursor leaves the supplier number, the supplier is looked up by the typed number. A
    ''' found supplier fills the name and contact, and an unknown number marks the field and clears
    ''' both.
    ''' </summary>
    Private Sub mskProvideNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskProvideNo.LostFocus
        ' A blank number leaves the name, contact and any earlier error mark as they are.
        If mskProvideNo.Text.ToString.Trim = String.Empty Then Exit Sub
        Dim myset As New Provide.Share.ProvideSet(mskProvideNo.Text.ToString.Trim, mycls, objcnn)
        If myset.isOk Then
            ErrPro.SetError(mskProvideNo, "")
            Me.mskProvideNo.Text = myset.ProvideNo.Trim
            Me.txtProvideName.Text = myset.ProvideName.Trim
            Me.txtLinkMan.Text = myset.LinkMan.Trim
        Else
            ErrPro.SetError(mskProvideNo, "此供应商编号无效。")
            Me.txtProvideName.Text = ""
            Me.txtLinkMan.Text = ""
        End If

    End Sub

    Private Sub mskNO_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.MouseHover
        Me.ToolTip.SetToolTip(mskNO, "双击此输入框可自动生成编号。")
    End Sub

    ''' <summary>
    ''' Double-clicking suggests the next bill number for the selected department.
    ''' </summary>
    Private Sub MaskedTextBox2_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.DoubleClick
        Try
            If Me.cmbBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。")
                Exit Sub
            End If
            ' Selects the largest existing number of this department, with quotes in the
            ' department code doubled, and passes it and the length setting InNo to mycls.GetNO to
            ' build the next number.
            Dim st As String = mycls.GetNO("select max(No) as no from c_InBill where bmno='" & Me.cmbBmNo.SelectedValue.ToString.Replace("'", "''") & "'", mycls.GetLongSet("InNo"))
            If NoIsError(st) Then
                ' If the generated number does not start with the selected department, its first
                ' two characters are dropped and the selected department's code is put in front. For
                ' example, "XX0015" becomes BmNo & "0015".
                st = Me.cmbBmNo.SelectedValue.ToString.Trim & st.Trim.Substring(2, st.Length - 2)
            End If
            Me.mskNO.Text = st

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, " 提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the bill number with an error while its start does not match the selected department,
    ''' and clears the mark once it does.
    ''' </summary>
    Private Sub mskNO_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            ' Warns when no department is selected but does not stop. A non-blank number then goes
            ' through NoIsError, which also warns.
            If Me.cmbBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。")

            End If
            If Me.mskNO.Text.ToString.Trim = String.Empty Then Exit Sub

            If NoIsError(Me.mskNO.Text.ToString.Trim) Then
                ErrPro.SetError(Me.mskNO, "单号的前两位必需为：" & Me.cmbBmNo.SelectedValue.ToString.Trim)
            Else
                ErrPro.SetError(Me.mskNO, "")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when no department is selected or when the first two characters of No differ
    ''' from the trimmed department code. For example, with department 01, "010015" gives False and
    ''' "020015" gives True.
    ''' </summary>
    Private Function NoIsError(ByVal No As String) As Boolean
        Dim nise As Boolean = True
        If Me.cmbBmNo.SelectedValue Is Nothing Then
            MsgBox("当前没有选择部门，不能生成编号。")
            Return True
        End If
        If Strings.Left(No.Trim, 2) <> Me.cmbBmNo.SelectedValue.ToString.Trim Then
            nise = True
        Else
            nise = False
        End If
        Return nise
    End Function

    ''' <summary>
    ''' Save path: first DelErrOrRows, then the whole-bill check, and only then, when rows remain,
    ''' an update of the displayed bill or the insert of a new one, chosen by IsEditView.
    ''' </summary>
    Private Sub ToolSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolSave.Click
        DelErrOrRows()
        If Not IsAllRowErrorAndOtherError() Then
            If dtgView.Rows.Count > 0 Then
                If IsEditView Then
                    SaveUpdate()
                Else
                    SaveInsert()
                End If
            Else
                MsgBox("没有要保存的行项目。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the displayed bill: permission and audit checks come first, then the header update,
    ''' the deletion of all old lines and the insertion of every grid row, all in one transaction
    ''' committed at the end.
    ''' </summary>
    Private Sub SaveUpdate()
        Dim tran As SqlClient.SqlTransaction = Nothing
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim ErrStr As New Exception
            ' IsCanUpdateInBill returns its reason through ErrStr, and that reason is what the
            ' user sees when the bill may not be changed.
            If Share.IsCanUpdateInBill(myLogin, Me.CurrentDisplayBillNo.Trim, ErrStr, mycls, objcnn) = False Then
                MsgBox(ErrStr.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                Exit Sub
            End If

            ' An audited bill is never changed, so this returns before a transaction is opened.
            If Share.IsAuditingInBill(Me.CurrentDisplayBillNo, mycls, objcnn) Then
                MsgBox("此单据已审核，不能修改已审核的单据。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                Exit Sub
            End If

            ' The row is found by the old number (@OldNo), so the bill number itself can be
            ' changed here. The lines are then re-saved under the new number.
            Dim CmdText As String = "UPDATE c_InBill set No =@No, BmNo =@BmNo, " & _
            "EmployeeNo = @EmployeeNo, Date =@Date, Note = " & _
            "@Note, InsortNo =@InsortNo, ProvideNo = " & _
            "@ProvideNo, PayableNo =@PayableNo" & _
            ",MoneySortNo=@MoneySortNo,UserNo=@UserNo,ExchangeRate=@ExchangeRate" & _
            "  where No=@OldNo"
            ' Everything from here to the commit runs in this transaction. A failure at any point
            ' rolls back the header change together with the line changes.
            tran = objcnn.BeginTransaction()
            Me.objadp.UpdateCommand = New SqlClient.SqlCommand(CmdText, objcnn, tran)
            With objadp.UpdateCommand.Parameters
                .AddWithValue("@No", mskNO.Text.ToString.Trim)
                .AddWithValue("@BmNo", cmbBmNo.SelectedValue.ToString.Trim)
                .AddWithValue("@EmployeeNo", cmbEmployeeNo.SelectedValue.ToString.Trim)
                .AddWithValue("@Date", dtpDate.Value)
                .AddWithValue("@Note", txtNote.Text.ToString.Trim)
                .AddWithValue("@InsortNo", cmbInSortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@ProvideNo", mskProvideNo.Text.ToString.Trim)
                .AddWithValue("@PayableNo", cmbPayableNo.SelectedValue.ToString.Trim)
                .AddWithValue("@MoneySortNo", cmbMoneySortNo.SelectedValue.ToString.Trim)
                .AddWithValue("@UserNo", myLogin.UserNo.Trim)
                ' CDbl throws on a rate that is not a number. The outer handler then rolls back
                ' and shows the error.
                .AddWithValue("@ExchangeRate", CDbl(Me.txtRate.Text.ToString.Trim))
                .AddWithValue("@OldNo", Me.CurrentDisplayBillNo.Trim)
            End With
            objadp.UpdateCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(myLogin.UserName, Date.Now, "修改入库单［" & mskNO.Text.ToString.Trim & "］。")
            '开始修改条目信息，先删除已有的，再增加。
            Try
                '增加InBill条件，在修改时，只影响当前单据的条目，不影响其它单据
                CmdText = "delete from c_InItems where InBillNo=@InBillNo"
                objadp.DeleteCommand = New SqlClient.SqlCommand(CmdText, objcnn, tran)
                objadp.DeleteCommand.Parameters.AddWithValue("@InBillNo", Me.CurrentDisplayBillNo.Trim)
                objadp.DeleteCommand.ExecuteNonQuery()
                Dim SaveRowSQL As String
                Dim r As DataGridViewRow
                For Each r In dtgView.Rows
                    Dim strNum As String = r.Cells("数量").Value.ToString.Trim
                    ' A DBNull quantity gives the text "0", which is passed as the number of the
                    ' line.
                    If r.Cells("数量").Value Is Nothing OrElse r.Cells("数量").Value Is DBNull.Value Then
                        strNum = "0"
                    End If
                    Dim strUP As String = r.Cells("单价").Value.ToString.Trim
                    If r.Cells("单价").Value Is Nothing OrElse r.Cells("单价").Value Is DBNull.Value Then
                        strUP = "0"
                    End If
                    ' Each line gets a fresh NEWID() row identifier, so lines from before the edit
                    ' do not keep their identifiers.
                    SaveRowSQL = "INSERT INTO c_InItems (InBillNo, ProductNo, Number, UnitPrice, Note, RowGuid) VALUES (" & _
                    "@InBillNo, @ProductNo, @Number, @UnitPrice, @Note, NEWID())"
                    objadp.InsertCommand = New SqlClient.SqlCommand(SaveRowSQL, objcnn, tran)
                    With objadp.InsertCommand.Parameters
                        .AddWithValue("@InBillNo", mskNO.Text.ToString.Trim)
                        .AddWithValue("@ProductNo", r.Cells("产品编号").Value.ToString.Trim)
                        .AddWithValue("@Number", strNum)
                        .AddWithValue("@UnitPrice", strUP)
                        .AddWithValue("@Note", r.Cells("备注").Value.ToString.Trim)
                    End With
                    objadp.InsertCommand.ExecuteNonQuery()

                Next
                ' The commit is reached only after every row is inserted. The log entry for the
                ' lines is written after it.
                tran.Commit()
                MsgBox("修改完成。", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "提示窗口")
                IsEditView = True
                ' From now on the form's key is the number just saved, so a further save updates
                ' this row rather than the old number.
                Me.CurrentDisplayBillNo = mskNO.Text.ToString.Trim
                mycls.WriteSqlLog(myLogin.UserName, Date.Now, "修改入库单［" & mskNO.Text.ToString.Trim & "］的条目。")

            Catch ex As Exception
                ' After a commit or rollback the transaction no longer has a connection, so this
                ' check avoids a second rollback of a finished transaction.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        Catch ex As Exception
            ' The outer handler covers the connection, the checks and the header update. Its
            ' message reports any failure here as a duplicate bill number, with the actual error
            ' text added.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            MsgBox("入库单号有重复。原因请参考：" & ControlChars.Cr & ControlChars.Cr + ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
End Class
