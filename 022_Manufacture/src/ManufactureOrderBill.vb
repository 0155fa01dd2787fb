' A form for creating or showing one manufacturing order: header fields for department, client,
' dates and currency, plus a grid of line items bound to the "Items" table in objds. Load opens
' the shared connection, fills the lookup combos and builds the Items table through FilldtgView,
' then shows a bill if the second constructor supplied one. Products typed or picked in the grid
' go through FillCells, which writes the product's details into the row. CellValidated then checks
' the row and refreshes the total label. Order numbers are checked against the selected
' department's two-character code, and ToolSave inserts or updates depending on IsEditView.
Imports Meclass

Partial Public Class ManufactureOrderBill
    Inherits System.Windows.Forms.Form

#Region "变量"

    ''' <summary>
    ''' The caller's connection, received ByRef, so the form works on the caller's object. Load and
    ''' FilldtgView reopen it with cnnTxt whenever they find it closed.
    ''' </summary>
    Private objcnn As SqlClient.SqlConnection

    Private mycls As Meclass.MeClass

    Private myLogin As Meclass.Share.Login

    ''' <summary>
    ''' Connection string copied from mycls in the constructor; used only when objcnn has to be
    ''' reopened.
    ''' </summary>
    Private cnnTxt As String

    ''' <summary>
    ''' One adapter serves every grid fill; FilldtgView replaces its SelectCommand on each call.
    ''' </summary>
    Private objadp As SqlClient.SqlDataAdapter

    ''' <summary>The order to show when the form opens; Nothing for a new order.</summary>
    Private OpenBillNo As String
#End Region

    ''' <summary>新建生产定单。</summary>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        InitializeComponent()
        ' Joined here, not by Handles: setting the mask in InitializeComponent raises TextChanged,
        ' before there is a department to check the number against.
        AddHandler mskNO.TextChanged, AddressOf mskNO_TextChanged
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        cnnTxt = mycls.SqlCnnTxt
        ' Adapter and DataSet are created here, before Load, because FilldtgView, AddRow and
        ' SumTotal all read objds.Tables("Items") without creating it.
        objadp = New SqlClient.SqlDataAdapter
        objds = New DataSet
    End Sub

    ''' <summary>显示生产定单BillNo。</summary>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        ' Chaining runs the first constructor, so the TextChanged wiring and the fields are set up
        ' first. OpenBillNo is then left for Load to display as its last step.
        Me.New(LoginInformation, meClassObj, c)
        OpenBillNo = BillNo
    End Sub

    Private Sub ManufactureOrderBill_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' A connection the caller already opened is used as it is; only a closed one gets
            ' cnnTxt and is opened here.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            ' The leather setting decides whether seven extra property columns exist. LeatherClass
            ' is only created when the setting is on, which is why AddColLeather and
            ' FillLeatherPropertyCell both test isLeather first.
            isLeather = Meclass.Share.SystemConfig.SystemSet.GetSysKey("ShowLeatherProperty", mycls, objcnn)
            If isLeather Then LeatherClass = New leather.PropertyLeather(myLogin, mycls, objcnn)

            ' The department comes first: the number check and the employee and user lists read it.
            Meclass.Share.Data.SetCmb(cmbBmNo, "select BmNo,BmName from b_bm order by BmNo", "BmNo", "BmName", mycls)
            ' Preselects the logged-in user's department; NoIsError and the number generator read
            ' their prefix from this combo's SelectedValue.
            cmbBmNo.SelectedValue = myLogin.BmNo.Trim
            cmbUserNo.SelectedValue = myLogin.UserNo.Trim
            Meclass.Share.Data.SetCmb(cmbManufactureSortNo, "select ManufactureSortNo,SortName from b_ManufactureOrderSort order by ManufactureSortNo", "ManufactureSortNo", "SortName", mycls)
            Meclass.Share.Data.SetCmb(cmbReceivableNo, "select No,ReceivableName from b_ReceivableSet order by No", "No", "ReceivableName", mycls)
            Meclass.Share.Data.SetCmb(cmbAuditingUserNo, "select UserNo,UserName from b_users order by UserNo", "UserNo", "UserName", mycls)
            ' The base currency is read before the currency combo fires its change handler.
            CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(mycls, objcnn)
            SetcmbMoneySortNo()

            ' Builds and binds the Items table before colM is created, so the grid already has its
            ' columns when ReadSet applies the saved column settings.
            FilldtgView(String.Empty)
            colM = New ColumnsManager.ColumnsManagerClass(myLogin, Me.Text, dtgView, mycls)
            colM.ReadSet()

            ' Defaults for a new order. IsEditView False sends ToolSave to SaveInsert.
            dtpDate.Value = Date.Now
            dtpDeliveryDate.Value = Date.Now
            DisplayAuditing(Date.Now, "No")
            IsEditView = False
            SetAuditingBtn()

            ' Runs after the defaults above, so anything DisplayBill sets replaces them.
            If OpenBillNo IsNot Nothing Then DisplayBill(OpenBillNo)
        Catch ex As Exception
            ' Any failure during Load is shown and logged, and the form still opens with whatever
            ' had been filled before the error.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the currency combo with CurrentMoneySortNo, which Load reads first. Errors are
    ''' reported here rather than stopping the caller.
    ''' </summary>
    Private Sub SetcmbMoneySortNo()
        Try
            Meclass.Share.MoneySort.SetCmbMoneySortNo(cmbMoneySortNo, CurrentMoneySortNo, mycls)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>把生产定单BillNo的条目读入Items表；空的单号得到新单据的空表。</summary>
    Private Sub FilldtgView(ByVal BillNo As String)
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            ' The LEFT OUTER JOINs keep item lines whose product or unit no longer exists, with
            ' null name and unit. 类别名称 starts as an empty placeholder and is filled by the loop
            ' below.
            Dim CmdTxt As String = "SELECT d_ManufactureOrderItems.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称, b_dw.dwName AS 单位," & _
                                   " b_Product.ClassNo AS 类别编号, d_ManufactureOrderItems.Number AS 数量, d_ManufactureOrderItems.UnitPrice AS 单价," & _
                                   " '' AS 类别名称, d_ManufactureOrderItems.Note AS 备注" & _
                                   " FROM d_ManufactureOrderItems LEFT OUTER JOIN b_Product ON d_ManufactureOrderItems.ProductNo = b_Product.No" & _
                                   " LEFT OUTER JOIN b_dw ON b_Product.DwNo = b_dw.dwNO" & _
                                   " WHERE d_ManufactureOrderItems.ManufactureOrderNO=@BillNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(CmdTxt, objcnn)
            ' Trim is called on BillNo, so it must not be Nothing; Load passes String.Empty for a
            ' new order.
            objadp.SelectCommand.Parameters.AddWithValue("@BillNo", BillNo.Trim)

            ' The table stays bound to the grid: it is emptied and refilled, keeping its columns. The
            ' cell being edited is left first, so clearing does not validate a row that is gone.
            dtgView.CurrentCell = Nothing
            If objds.Tables("Items") IsNot Nothing Then objds.Tables("Items").Clear()
            ' On the first call Fill creates the Items table. Later calls append into the same
            ' cleared table, keeping its added columns and its binding.
            objadp.Fill(objds, "Items")
            Dim tb As DataTable = objds.Tables("Items")
            ' 合计金额 follows 单价, in the column order FillTables adds rows in.
            If Not tb.Columns.Contains("合计金额") Then tb.Columns.Add("合计金额", GetType(Double), "数量*单价").SetOrdinal(6)
            ' Called after Fill so the table exists; on refills the leather columns are already
            ' there and nothing is added.
            AddColLeather()
            For Each r As DataRow In tb.Rows
                ' Builds the full class path joined with "\". A row with no class number passes an
                ' empty string, since DBNull.ToString is empty.
                r("类别名称") = Product.Share.GetFullClassName(r("类别编号").ToString.Trim, "\", mycls, objcnn)
            Next
            ' The grid is bound only once; later calls refill the same table in place.
            If dtgView.DataSource Is Nothing Then dtgView.DataSource = tb
            ' Leather cells are written through grid cells, so this runs after binding. It does
            ' one LeatherClass.Read per row.
            For Each r As DataGridViewRow In dtgView.Rows
                FillLeatherPropertyCell(r)
            Next
            SumJe()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub


#Region "窗体"

    ''' <summary>
    ''' Holds the Items table, bound to dtgView; row edits in the grid land in this table.
    ''' </summary>
    Private objds As DataSet

    Private isLeather As Boolean

    Private LeatherClass As leather.PropertyLeather

    Friend WithEvents mskNO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents lbSum As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents dtgView As System.Windows.Forms.DataGridView
    Friend WithEvents ErrPro As System.Windows.Forms.ErrorProvider
    Friend WithEvents cmbBmNo As System.Windows.Forms.ComboBox
    Friend WithEvents txtLinkMan As System.Windows.Forms.TextBox
    Friend WithEvents txtClientName As System.Windows.Forms.TextBox
    Friend WithEvents mskClientNo As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtDeliveryAddress As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Reads the product in the row's 产品编号 cell through LeatherClass and copies its seven
    ''' properties into the columns AddColLeather created. The cell names here must match those
    ''' column names. Errors are shown, not rethrown, so the caller carries on.
    ''' </summary>
    Private Sub FillLeatherPropertyCell(ByRef r As DataGridViewRow)
        Try


            If isLeather Then
                '规格
                '花纹套印
                '色号
                '颜色
                '光度
                '贝斯
                '表面处理



                LeatherClass.Read(r.Cells("产品编号").Value.ToString.Trim)
                ' After Read, LeatherClass's properties hold the values of the product just read.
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

    ''' <summary>
    ''' Adds the seven leather property columns as strings of at most 100 characters. The Contains
    ''' checks let every FilldtgView call run this again without duplicates. These columns are not
    ''' in the SELECT, so they start as DBNull and get values only from FillLeatherPropertyCell.
    ''' </summary>
    Private Sub AddColLeather()
        Try
            If isLeather Then

                '规格
                '花纹套印
                '色号
                '颜色
                '光度
                '贝斯
                '表面处理


                Dim colGuiGe As DataColumn = New DataColumn("规格", GetType(System.String))
                colGuiGe.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(colGuiGe.ColumnName) Then
                    objds.Tables("Items").Columns.Add(colGuiGe)
                End If

                Dim colHuaWenTYin As DataColumn = New DataColumn("花纹套印", GetType(System.String))
                colHuaWenTYin.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(colHuaWenTYin.ColumnName) Then
                    objds.Tables("Items").Columns.Add(colHuaWenTYin)
                End If

                Dim colSeNo As DataColumn = New DataColumn("色号", GetType(System.String))
                colSeNo.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(colSeNo.ColumnName) Then
                    objds.Tables("Items").Columns.Add(colSeNo)
                End If

                Dim colSe As DataColumn = New DataColumn("颜色", GetType(System.String))
                colSe.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(colSe.ColumnName) Then
                    objds.Tables("Items").Columns.Add(colSe)
                End If

                Dim colGm As DataColumn = New DataColumn("光度", GetType(System.String))
                colGm.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(colGm.ColumnName) Then
                    objds.Tables("Items").Columns.Add(colGm)
                End If

                Dim colBs As DataColumn = New DataColumn("贝斯", GetType(System.String))
                colBs.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(colBs.ColumnName) Then
                    objds.Tables("Items").Columns.Add(colBs)
                End If

                Dim colBmXX As DataColumn = New DataColumn("表面处理", GetType(System.String))
                colBmXX.MaxLength = 100
                If Not objds.Tables("Items").Columns.Contains(colBmXX.ColumnName) Then
                    objds.Tables("Items").Columns.Add(colBmXX)
                End If


            End If
        Catch ex As Exception
            mycls.MsgboxShow(ex.Message, ex.Message & ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)

        End Try
    End Sub


    ''' <summary>
    ''' False for a new order. ToolSave chooses SaveUpdate when True and SaveInsert otherwise.
    ''' </summary>
    Private Property IsEditView As Boolean
    Private Sub SumJe()
        Try
            ' N2 formats with two decimals in the current culture, for example 1234.5 shows as
            ' 1,234.50 where the comma is the group separator.
            lbSum.Text = "金额合计：" & SumTotal.ToString("N2")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Adds 合计金额 over the table's rows. For example, lines of 7.5, DBNull (no price yet) and a
    ''' deleted 10 give 7.5. On an exception the error is shown and 0 is returned.
    ''' </summary>
    Private Function SumTotal() As Double
        Dim st As Double = 0
        Try
            ' Rows removed from the grid stay in the table marked Deleted and are skipped. (An
            ' AcceptChanges here resets the bound grid, which re-enters this sum while a cell is
            ' still being committed.)
            For Each row As DataRow In objds.Tables("Items").Rows
                If row.RowState <> DataRowState.Deleted AndAlso Not row("合计金额") Is DBNull.Value Then
                    st += row("合计金额")
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            st = 0
        End Try
        Return st
    End Function
    Private Function SumTotalbak() As Double
        Dim st As Double = 0
        Try
            objds.Tables("Items").AcceptChanges()
            For Each row As DataGridViewRow In dtgView.Rows
                If Not row.Cells("合计金额").Value Is DBNull.Value Then
                    st += row.Cells("合计金额").Value
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            st = 0
        End Try
        Return st
    End Function
#Region "工具栏"

    Private Sub ToolClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolClose.Click
        Me.Close()
    End Sub
    Private Sub ToolHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolHelp.Click
        ' Help is looked up by the form's title.
        mycls.Help(Me.Text.Trim)
    End Sub

    Private Sub ToolAddRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolAddRow.Click
        AddRow()
    End Sub
    Private Sub AddRow()
        Try
            ' A row added to the bound table appears in the grid with every cell DBNull, so its
            ' 合计金额 is DBNull until 数量 and 单价 are set.
            objds.Tables("Items").Rows.Add()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

#End Region

    Private Sub 删除行ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 删除行ToolStripMenuItem.Click
        DeleteRows()
    End Sub
    ''' <summary>
    ''' The table rows are collected before the confirmation dialog, so the lines deleted are the
    ''' ones selected when the menu was used. The total is refreshed afterwards, whether or not
    ''' anything was deleted.
    ''' </summary>
    Private Sub DeleteRows()

        Try
            ' Selected rows take priority over the current cell. "No" is the default button so
            ' Enter does not delete. A line is deleted from the Items table, which takes its row off
            ' the grid (Mono's grid would drop only its own row and leave the line in the table).
            If dtgView.SelectedRows.Count > 0 Then
                Dim lines As List(Of DataRow) = Meclass.Share.Data.BoundLines(dtgView.SelectedRows)
                If MessageBox.Show("确定要删除选择的［" & dtgView.SelectedRows.Count.ToString.Trim & "］行记录吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    Meclass.Share.Data.DeleteLines(dtgView, lines)
                End If
            Else
                If Not dtgView.CurrentCell Is Nothing Then
                    ' The current row is wrapped in an array so the same BoundLines helper handles
                    ' both the single-row and the selection case.
                    Dim lines As List(Of DataRow) = Meclass.Share.Data.BoundLines({dtgView.CurrentRow})
                    If MessageBox.Show("确定要删除当前行吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                        Meclass.Share.Data.DeleteLines(dtgView, lines)

                    End If
                Else
                    MsgBox("没有要删除的行。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
            End If
            SumJe()
        Catch ex As Exception
            MsgBox("没有要删除的行。原因请参考：" & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub

    Private Sub ToolSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolSelect.Click
        ' Focus decides the picker. ToolStrip buttons don't take focus, so Focused still shows the
        ' field the user was in: client fields open the client picker, anything else opens the
        ' product picker for the current grid row.
        If mskClientNo.Focused = True OrElse txtClientName.Focused = True OrElse txtLinkMan.Focused = True Then
            SelectOnClient()
        Else
            If Not dtgView.CurrentCell Is Nothing Then
                SelectOndtgView()
            End If
        End If

    End Sub
    Private Sub SelectOnClient()
        Try


            ' ClientInformation is handed to the dialog and read back after ShowDialog returns. A
            ' ClientNo of Nothing means nothing was picked, and the fields are left as they were.
            Dim ClientInformation As Client.Share.ClientSet = New Client.Share.ClientSet(mycls, objcnn)
            Dim Frm As Client.ClientManager = New Client.ClientManager(myLogin, ClientInformation, mycls, objcnn)
            Frm.StartPosition = FormStartPosition.CenterScreen
            Frm.ShowDialog()

            If Not ClientInformation.ClientNo Is Nothing Then
                mskClientNo.Text = ClientInformation.ClientNo.Trim
                txtClientName.Text = ClientInformation.ClientName.Trim
                If Not ClientInformation.LinkManName Is Nothing Then
                    txtLinkMan.Text = ClientInformation.LinkManName.Trim
                Else
                    txtLinkMan.Text = String.Empty
                End If
                ' The address is only overwritten when the client has a non-blank one, so an
                ' address typed by the user survives. The contact name, by contrast, is cleared
                ' when the client has none.
                If Not ClientInformation.Address Is Nothing Then
                    If ClientInformation.Address.ToString.Trim <> String.Empty Then
                        txtDeliveryAddress.Text = ClientInformation.Address.Trim
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub SelectOndtgView()
        Try
            If Not dtgView.CurrentCell Is Nothing Then
                Dim ProductInformation As Product.ProductSet = New Product.ProductSet(mycls, objcnn)
                Dim Frm As Product.ProductManager = New Product.ProductManager(myLogin, ProductInformation, mycls, objcnn)
                Frm.StartPosition = FormStartPosition.CenterScreen
                Frm.ShowDialog()
                ' Only the row index of this cell is used by FillCells, so the product goes into
                ' the current row whichever column is current.
                Dim e As DataGridViewCell = dtgView.Rows(dtgView.CurrentCell.RowIndex).Cells(0)
                FillCells(ProductInformation, e)
            Else
                MsgBox("请先选择要填充的行。", MsgBoxStyle.Exclamation, "提示窗口")

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the product's number, name, unit and class into row e.RowIndex, then its leather
    ''' properties. A ProductNo of Nothing or blank returns without touching the row, as happens
    ''' when the picker is closed without a choice or a typed number isn't found.
    ''' </summary>
    Private Sub FillCells(ByVal ProductInformation As Product.ProductSet, ByRef e As DataGridViewCell)

        Try

            If Not ProductInformation.ProductNo Is Nothing Then
                If ProductInformation.ProductNo.Trim = String.Empty Then Exit Sub
                dtgView.Rows(e.RowIndex).Cells("产品编号").Value = ProductInformation.ProductNo
                dtgView.Rows(e.RowIndex).Cells("产品名称").Value = ProductInformation.ProductName
                dtgView.Rows(e.RowIndex).Cells("单位").Value = ProductInformation.ProductDw
                dtgView.Rows(e.RowIndex).Cells("类别编号").Value = ProductInformation.ProductSortNo
                dtgView.Rows(e.RowIndex).Cells("类别名称").Value = ProductInformation.ProductFullSortName
                FillLeatherPropertyCell(e.OwningRow)
                ' While 产品编号 is still being edited, the editor is reset to the product number, so
                ' the text the grid commits when the edit ends is the stored number.
                If dtgView.CurrentCell.OwningColumn.Name.Trim = "产品编号" And dtgView.CurrentCell.IsInEditMode = True Then
                    Dim sty As DataGridViewCellStyle = dtgView.CurrentCell.Style
                    dtgView.CurrentCell.InitializeEditingControl(e.RowIndex, ProductInformation.ProductNo, sty)
                End If
                ' Quantity is copied only when the product set carries a positive count; otherwise
                ' the row keeps the quantity it has.
                If ProductInformation.Count > 0D Then
                    dtgView.Rows(e.RowIndex).Cells("数量").Value = ProductInformation.Count

                End If

                If Not ProductInformation.ProductNo Is Nothing Then
                    If ProductInformation.ProductNo.ToString.Trim <> String.Empty Then
                        ' Focus moves to the quantity so the user can type it next, once the grid is
                        ' done: inside CellValidating an immediate move breaks the grid's own edit.
                        Dim RowIndex As Integer = e.RowIndex
                        Me.BeginInvoke(New MethodInvoker(Sub() dtgView.CurrentCell = dtgView.Rows(RowIndex).Cells("数量")))
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try


    End Sub


    Private Sub dtgView_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dtgView.CellValidating

        Try
            ' Only 产品编号 triggers a lookup, and only when the trimmed typed text differs from the
            ' stored value and isn't blank. For example, stored "P01" with typed "P02" looks up
            ' P02, while typed "P01 " does nothing. e.Cancel is never set, so the edit is always
            ' accepted; IsRowError flags a row whose lookup found nothing through its empty name.
            If dtgView.Columns(e.ColumnIndex).Name = "产品编号" Then
                Dim ty As String = dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim
                If e.FormattedValue.ToString.Trim <> dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString.Trim AndAlso e.FormattedValue.ToString.Trim <> String.Empty Then
                    Dim ProductInformation As Product.ProductSet = New Product.ProductSet(e.FormattedValue.ToString.Trim, mycls, objcnn)
                    Dim ee As DataGridViewCell = dtgView.Rows(e.RowIndex).Cells(e.ColumnIndex)
                    FillCells(ProductInformation, ee)
                End If
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
        End Try
    End Sub

    Private Sub dtgView_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dtgView.DataError

        ' A number cell left empty has no value. (Mono's grid, unlike .NET's, can't read "" as
        ' one and reports it here: the edit is dropped instead.)
        If dtgView.IsCurrentCellInEditMode AndAlso dtgView.EditingControl.Text.Trim = String.Empty Then
            dtgView.CancelEdit()
            Exit Sub
        End If
        MsgBox("输入了无效数据。在输入数字的地方输入了非数字字符，如：空格、字母等。" & vbCr & vbCr & "按Esc取消。", MsgBoxStyle.Exclamation, "提示窗口")

    End Sub

    Private Sub dtgView_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dtgView.CellValidated
        ' Under Mono the grid raises CellValidated before the cell holds its new value, so the
        ' check and the total run once it does.
        Me.BeginInvoke(New MethodInvoker(Sub() If e.RowIndex < dtgView.Rows.Count Then CellValidated(e)))
    End Sub

    ''' <summary>
    ''' Every validated cell rechecks its whole row. The total is refreshed only for 数量 and 单价,
    ''' since 合计金额 is computed from them.
    ''' </summary>
    Private Sub CellValidated(ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        IsRowError(dtgView.Rows(e.RowIndex))
        If dtgView.Columns(e.ColumnIndex).Name = "数量" OrElse dtgView.Columns(e.ColumnIndex).Name = "单价" Then
            SumJe()
        End If


    End Sub

    ''' <summary>
    ''' Sets or clears the error text on 产品编号, 产品名称 and 数量, and returns True if any of them fails.
    ''' For example, number "P01" with an empty name and 数量 5 returns True, with only the name cell
    ''' marked. A quantity that is blank, DBNull or 0 counts as missing. Any exception also returns
    ''' True.
    ''' </summary>
    Private Function IsRowError(ByVal r As DataGridViewRow) As Boolean
        Dim flag As Boolean = False
        Try


            If r.Cells("产品编号").Value.ToString.Trim = String.Empty Then
                r.Cells("产品编号").ErrorText = "请输入产品编号。"
                flag = True
            Else
                r.Cells("产品编号").ErrorText = ""

            End If
            If r.Cells("产品名称").Value.ToString.Trim = String.Empty Then
                r.Cells("产品名称").ErrorText = "此行的产品编号无效，在产品库中不存在。"
                flag = True

            Else
                r.Cells("产品名称").ErrorText = ""

            End If
            If Not r.Cells("数量").Value Is Nothing Then
                If r.Cells("数量").Value.ToString.Trim = String.Empty OrElse r.Cells("数量").Value = 0 Then
                    r.Cells("数量").ErrorText = "数量没有输入。"
                    flag = True
                Else
                    r.Cells("数量").ErrorText = ""

                End If
            Else
                r.Cells("数量").ErrorText = "数量没有输入。"
                flag = True

            End If


        Catch ex As Exception
            flag = True

            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
        Return flag

    End Function

    Private Sub mskProvideNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskClientNo.LostFocus

        ' A blank client number returns at once, leaving any earlier error icon and the filled
        ' fields as they are.
        If mskClientNo.Text.ToString.Trim = String.Empty Then Exit Sub
        Dim ProvideInformation As Client.Share.ClientSet = New Client.Share.ClientSet(mskClientNo.Text.ToString.Trim, mycls, objcnn)

        ' A valid number fills name, contact and, when non-blank, address, as SelectOnClient does.
        ' An invalid one clears name and contact but keeps the address.
        If ProvideInformation.isOK = True Then
            ErrPro.SetError(mskClientNo, "")
            txtClientName.Text = ProvideInformation.ClientName.Trim
            If Not ProvideInformation.LinkManName Is Nothing Then
                txtLinkMan.Text = ProvideInformation.LinkManName.Trim
            Else
                txtLinkMan.Text = String.Empty
            End If
            If Not ProvideInformation.Address Is Nothing Then
                If ProvideInformation.Address.ToString.Trim <> String.Empty Then
                    txtDeliveryAddress.Text = ProvideInformation.Address.Trim
                End If
            End If
        Else
            ErrPro.SetError(mskClientNo, "此客户编号无效。")
            txtClientName.Text = ""
            txtLinkMan.Text = ""
        End If

    End Sub
    Private Sub mskNO_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.MouseHover
        ToolTip.SetToolTip(mskNO, "双击此输入框可自动生成编号。")
    End Sub

    ''' <summary>
    ''' Generates the next order number for the selected department. Without a department nothing is
    ''' generated.
    ''' </summary>
    Private Sub MaskedTextBox2_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mskNO.DoubleClick
        Try
            If cmbBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。")
                Exit Sub
            End If
            ' GetNO gets the highest existing number of this department plus the length set under
            ' "ManufactureOrderNo". Apostrophes in the department value are doubled so it stays
            ' inside the SQL string literal.
            Dim no As String = mycls.GetNO("select max(No) as no from d_ManufactureOrderBill where bmno='" & cmbBmNo.SelectedValue.ToString.Replace("'", "''") & "'", mycls.GetLongSet("ManufactureOrderNo"))
            If NoIsError(no) Then
                ' If the result doesn't start with the department code, its first two characters
                ' are replaced by the selected department's code, e.g. "XX0001" with "AB" becomes
                ' "AB0001". A result shorter than two characters throws here and is reported by
                ' the Catch.
                no = cmbBmNo.SelectedValue.ToString.Trim & no.Trim.Substring(2, no.Length - 2)
            End If
            ' Setting Text raises TextChanged, which checks the prefix of the new number again.
            mskNO.Text = no

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, " 提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the number box with the required prefix, for example department "AB" with number
    ''' "XY0001" gives the error text that the first two characters must be AB. A blank number
    ''' returns before the check, leaving any earlier error text.
    ''' </summary>
    Private Sub mskNO_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If cmbBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。")
            End If
            If mskNO.Text.ToString.Trim = String.Empty Then Exit Sub
            If NoIsError(mskNO.Text.ToString.Trim) Then
                ErrPro.SetError(mskNO, "单号的前两位必需为：" & cmbBmNo.SelectedValue.ToString.Trim)
            Else
                ErrPro.SetError(mskNO, "")

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Sub
    ''' <summary>
    ''' Returns False only when the first two characters of the trimmed number equal the whole
    ''' trimmed department value, for example "AB0001" against "AB". With no department selected it
    ''' returns True after a message.
    ''' </summary>
    Private Function NoIsError(ByVal No As String) As Boolean
        Dim flag As Boolean = True
        If cmbBmNo.SelectedValue Is Nothing Then
            MsgBox("当前没有选择部门，不能生成编号。")
            Return True
        End If
        If Strings.Left(No.Trim, 2) <> cmbBmNo.SelectedValue.ToString.Trim Then
            flag = True
        Else
            flag = False
        End If
        Return flag
    End Function



    Private Sub ToolSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolSave.Click

        ' The row cleanup runs before validation. Saving happens only when the check returns False
        ' and the grid still has rows; IsEditView then picks update or insert.
        DelErrOrRows()
        If Not IsAllRowErrorAndOtherError() Then
            If dtgView.Rows.Count > 0 Then
                If IsEditView Then
                    SaveUpdate()
                Else
                    SaveInsert()
                End If
            Else
                MsgBox("没有要保存的行项目。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Else
            Exit Sub
        End If
    End Sub

#End Region

End Class
