Imports System.Data.SqlClient
Imports leather

Partial Public Class ShopSale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Read in Load from the ShowLeatherProperty system key. When True, LeatherClass exists and the
    ''' seven leather columns are added to Items. Every leather method checks this flag first.
    ''' </summary>
    Private isLeather As Boolean '是否是皮类企业。
    ''' <summary>
    ''' Created only when isLeather is True; otherwise it stays Nothing.
    ''' </summary>
    Private LeatherClass As PropertyLeather '皮类类

    ''' <summary>True while the form shows a saved bill, so Save updates it instead of inserting.</summary>
    Private Property IsEditView As Boolean

    ''' <summary>新建门店销售单。</summary>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        InitializeComponent()
        ' The shared login, helper object and connection are kept for all queries. One adapter and
        ' one DataSet are created here and reused. The DataSet holds the "Items" table bound to
        ' the grid and the "danMan" header table.
        MyLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        objadp = New SqlDataAdapter
        objds = New DataSet
    End Sub

    Private Sub ShopSale_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' A closed connection is reopened with the helper's connection string before any
            ' lookup.
            If objcnn.State = ConnectionState.Closed Then objcnn.ConnectionString = mycls.SqlCnnTxt : objcnn.Open()
            isLeather = Meclass.Share.SystemConfig.SystemSet.GetSysKey("ShowLeatherProperty", mycls, objcnn)
            If isLeather Then LeatherClass = New PropertyLeather(MyLogin, mycls, objcnn)

            ' The department comes first: the number check and the employee lists read it.
            Meclass.Share.Data.SetCmb(cmbBmNo, "select BmNo,BmName from b_bm order by BmNo", "BmNo", "BmName", mycls)
            ' Selecting the login's department raises cmbBmNo_SelectedIndexChanged when the index
            ' changes. That handler loads this department's employees and users.
            cmbBmNo.SelectedValue = MyLogin.BmNo
            ' Joined here, not with Handles: Mono raises TextChanged when InitializeComponent sets
            ' the mask, before there is a department to check the number against.
            AddHandler mskNO.TextChanged, AddressOf mskNO_TextChanged
            Meclass.Share.Data.SetCmb(cmbOutSortNo, "select OutSortNo,OutSortName from b_OutSort order by OutSortNo", "OutSortNo", "OutSortName", mycls)
            Meclass.Share.Data.SetCmb(cmbReceivableNo, "select No,ReceivableName from b_ReceivableSet order by No", "No", "ReceivableName", mycls)
            ' The auditing user list is filled here so that DisplayAuditing can select the auditor
            ' of a shown bill.
            Meclass.Share.Data.SetCmb(cmbAuditingUserNo, "select UserNo,UserName from b_users order by UserNo", "UserNo", "UserName", mycls)
            ' The base currency is read before the currency combo fires its change handler.
            CurrentMoneySortNo = Meclass.Share.MoneySort.CurrentMoneySortNo(mycls, objcnn)
            SetcmbMoneySortNo()

            ' An empty bill number gives an empty Items table that has all its columns. Binding it
            ' before ColumnsManager and SetAuditingBtn run matters, because both look up grid
            ' columns by name.
            FilldtgView(String.Empty)
            ' Column layout settings are kept per login and per form title.
            colM = New ColumnsManager.ColumnsManagerClass(MyLogin, Me.Text, dtgView, mycls)
            colM.ReadSet()

            dtpDate.Value = Date.Now
            ' The "No" value hides the audit stamp, so SetAuditingBtn, which reads pic.Visible,
            ' enables every editing control for the new sale.
            DisplayAuditing(Date.Now, "No")
            txtComp.Text = String.Empty
            IsEditView = False
            SetAuditingBtn()

            ' The values set with 默认值设置 start each new sale.
            Dim DefaultValue As String = DefaultSet.ReadSet(MyLogin)
            ' A blank saved client leaves the client box empty.
            Dim ClientNo As String = Meclass.Config.ConifgManager.GetStringValue("ClientNo", DefaultValue).Trim
            If ClientNo <> String.Empty Then
                mskClientNo.Text = ClientNo
                ' The lost-focus handler is called directly with the client box as sender, right
                ' after the number is set.
                mskProvideNo_LostFocus(mskClientNo, EventArgs.Empty)
            End If
            Dim OutSortNo As String = Meclass.Config.ConifgManager.GetStringValue("OutSortNo", DefaultValue).Trim
            ' Only non-blank defaults replace a selection. A blank saved value keeps whatever
            ' SetCmb selected.
            If OutSortNo <> String.Empty Then cmbOutSortNo.SelectedValue = OutSortNo
            Dim ReceivableNo As String = Meclass.Config.ConifgManager.GetStringValue("ReceivableNo", DefaultValue).Trim
            If ReceivableNo <> String.Empty Then cmbReceivableNo.SelectedValue = ReceivableNo
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the currency list through the shared helper, marking CurrentMoneySortNo as the base.
    ''' Errors are shown and logged here, so Load goes on.
    ''' </summary>
    Private Sub SetcmbMoneySortNo()
        Try
            Meclass.Share.MoneySort.SetCmbMoneySortNo(cmbMoneySortNo, CurrentMoneySortNo, mycls)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' SelectedValue.ToString throws when no currency is selected. The Catch reports it. Setting
    ''' the text to the integer 1 stores "1".
    ''' </summary>
    Private Sub cmbMoneySortNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMoneySortNo.SelectedIndexChanged
        Try
            ' The base currency needs no conversion: the rate is hidden and 1. Any other currency
            ' shows its stored rate.
            If cmbMoneySortNo.SelectedValue.ToString.Trim = CurrentMoneySortNo.Trim Then
                lbRate.Visible = False
                txtRate.Visible = False
                txtRate.Text = 1
            Else
                lbRate.Visible = True
                txtRate.Visible = True
                txtRate.Text = Meclass.Share.MoneySort.GetExchangeRateFromMoneyNo(cmbMoneySortNo.SelectedValue.ToString.Trim, mycls, objcnn)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Each list has its own Try, so a failure loading employees does not stop the user list from
    ''' loading. Both lists preselect the login's user number.
    ''' </summary>
    Private Sub cmbBmNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBmNo.SelectedIndexChanged
        Try
            ' The department's employees, with the logged-in user preselected.
            Dim tmpTB As New DataTable
            Meclass.Share.Data.SetCmbEmployeeNo(cmbEmployeeNo, tmpTB, cmbBmNo.SelectedValue.ToString.Trim, mycls, objcnn)
            cmbEmployeeNo.SelectedValue = MyLogin.UserNo
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Try
            Dim tmptb1 As New DataTable
            Meclass.Share.Data.SetCmbUserNo(cmbUserNo, tmptb1, cmbBmNo.SelectedValue.ToString.Trim, mycls, objcnn)
            cmbUserNo.SelectedValue = MyLogin.UserNo
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Without a department no number can be made, so the method stops with a message.
    ''' </summary>
    Private Sub mskNO_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNO.DoubleClick
        Try
            If Me.cmbBmNo.SelectedValue Is Nothing Then
                MsgBox("当前没有选择部门，不能生成编号。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' The next number after the department's highest out-bill number.
            Dim No As String = mycls.GetNO("select max(No) as no from c_OutBill where bmno='" & Me.cmbBmNo.SelectedValue.ToString.Replace("'", "''") & "'", mycls.GetLongSet("OutNo"))
            ' A number not starting with the department gets its first two characters replaced.
            ' For example, department "03" and "01000123" give "03000123". A number shorter than
            ' two characters makes Substring throw, which the Catch reports.
            If NoIsError(No) Then No = Me.cmbBmNo.SelectedValue.ToString.Trim & No.Trim.Substring(2, No.Trim.Length - 2)
            Me.mskNO.Text = No
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>True when the first two characters of No are not the selected department's number.</summary>
    Private Function NoIsError(ByVal No As String) As Boolean
        ' Strings.Left returns the whole string when it is shorter than two characters. For
        ' example, with department "03", "03000124" gives False and "1" gives True. With no
        ' department, the method shows a message and returns True.
        If Me.cmbBmNo.SelectedValue Is Nothing Then
            MsgBox("当前没有选择部门，不能生成编号。", MsgBoxStyle.Exclamation, "提示窗口")
            Return True
        End If
        Return Strings.Left(No.Trim, 2) <> Me.cmbBmNo.SelectedValue.ToString.Trim
    End Function

    ''' <summary>
    ''' Runs two queries. The first checks the bill through the rights filter on OutList. The second
    ''' reads the header into "danMan".
    ''' </summary>
    Private Sub DisplayOutBill(ByVal OutNo As String)
        Try
            If objcnn.State = ConnectionState.Closed Then objcnn.ConnectionString = mycls.SqlCnnTxt : objcnn.Open()
            ' The login's rights filter the list, so no row means no right or no such bill.
            Dim CmdTxt As String = OutItem.Share.SqlAddListImpowerWhere(MyLogin, "select 出库单号 from OutList WHERE 出库单号 IN (@OutNo) ")
            Dim tb As New DataTable
            objadp.SelectCommand = New SqlCommand(CmdTxt, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            objadp.Fill(tb)
            If tb.Rows.Count = 0 Then
                MsgBox("无权查看此出库单［" & OutNo.Trim & "］。或没有此出库单号。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            CmdTxt = "select No,BmNo,EmployeeNo,UserNo,Date,Note,OutSortNo,AuditingDate,AuditingUserNo,Complete,ClientNo,ReceivableNo,MoneySortNo,RealSumPrice,ExchangeRate from c_OutBill where No=@OutNo"
            objadp.SelectCommand = New SqlCommand(CmdTxt, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            ' The header table is emptied before Fill, so Rows(0) is this bill and not one shown
            ' earlier.
            If objds.Tables("danMan") IsNot Nothing Then objds.Tables("danMan").Clear()
            objadp.Fill(objds, "danMan")
            If objds.Tables("danMan").Rows.Count = 0 Then
                MsgBox("没有找到要显示的出库单［" & OutNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            Dim r As DataRow = objds.Tables("danMan").Rows(0)
            ' The department is set first. Its change handler reloads the employee and user lists
            ' and preselects the login user, so the bill's own employee and user must be set after
            ' it.
            cmbBmNo.SelectedValue = r("BmNo").ToString.Trim
            cmbEmployeeNo.SelectedValue = r("EmployeeNo").ToString.Trim
            cmbUserNo.SelectedValue = r("UserNo").ToString.Trim
            txtNote.Text = r("Note").ToString.Trim
            mskNO.Text = r("No").ToString.Trim
            ' CDate throws on a NULL date, and the Catch reports it.
            dtpDate.Value = CDate(r("Date"))
            ' A blank auditing user means the bill is not audited. A filled one needs a non-NULL
            ' AuditingDate for CDate.
            If r("AuditingUserNo").ToString.Trim = String.Empty Then
                DisplayAuditing(Date.Now, "No")
            Else
                DisplayAuditing(CDate(r("AuditingDate")), r("AuditingUserNo").ToString.Trim)
            End If
            cmbOutSortNo.SelectedValue = r("OutSortNo").ToString.Trim
            txtComp.Text = r("Complete").ToString.Trim
            cmbReceivableNo.SelectedValue = r("ReceivableNo").ToString.Trim
            cmbMoneySortNo.SelectedValue = r("MoneySortNo").ToString.Trim
            ' The rate is set after the currency because the currency change handler writes the
            ' stored rate, or 1. This order keeps the rate saved with the bill.
            txtRate.Text = r("ExchangeRate").ToString.Trim
            ' A NULL received total shows as 0.00. N2 uses the current culture, so 1234.5 shows as
            ' 1,234.50 under an English culture.
            If r("RealSumPrice") IsNot DBNull.Value Then
                txtRealSumPrice.Text = CDbl(r("RealSumPrice")).ToString("N2")
            Else
                txtRealSumPrice.Text = CDbl(0).ToString("N2")
            End If
            mskClientNo.Text = r("ClientNo").ToString.Trim
            ' The client number is kept even when the client is not found. Only the name and
            ' contact are blanked.
            Dim MeClient As New Client.Share.ClientSet(mskClientNo.Text.Trim, mycls, objcnn)
            If MeClient.isOK Then
                txtClientName.Text = MeClient.ClientName.Trim
                txtLinkMan.Text = MeClient.LinkManName.Trim
            Else
                txtClientName.Text = String.Empty
                txtLinkMan.Text = String.Empty
            End If

            ' Items load after the header. IsEditView and the button states follow, using the
            ' audit stamp set above.
            FilldtgView(OutNo)
            ' Refresh, audit, delete and print act on the bill now shown.
            CurrentDisplayBillNo = OutNo.Trim
            IsEditView = True
            SetAuditingBtn()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>把出库单OutNo的条目读入Items表；空的单号得到新单据的空表。</summary>
    Private Sub FilldtgView(ByVal OutNo As String)
        ' The connection is reopened if it is closed.
        Try
            If objcnn.State = ConnectionState.Closed Then objcnn.ConnectionString = mycls.SqlCnnTxt : objcnn.Open()
            ' The left joins keep item rows whose product or unit no longer exists, with a NULL
            ' name or unit. 类别名称 starts empty and is filled in the loop below.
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
            ' Fill appends into the existing table, which is why it was cleared first.
            objadp.Fill(objds, "Items")
            Dim tb As DataTable = objds.Tables("Items")
            ' The computed column is added only once, since the table outlives each refill. For
            ' example, quantity 3 and price 12.5 give 37.5. A NULL quantity or price gives NULL.
            If Not tb.Columns.Contains("合计金额") Then tb.Columns.Add("合计金额", GetType(Double), "数量*单价")
            ' The leather columns are added after Fill, so they start NULL in every row until
            ' FillLeatherPropertyCell sets them.
            AddColLeather()
            For Each r As DataRow In tb.Rows
                ' Each row looks up its full category name, using "\" as the separator.
                r("类别名称") = Product.Share.GetFullClassName(r("类别编号").ToString.Trim, "\", mycls, objcnn)
            Next
            ' The grid is bound only on the first fill. Later fills change the same table, so the
            ' grid follows.
            If dtgView.DataSource Is Nothing Then dtgView.DataSource = tb
            For Each r As DataGridViewRow In dtgView.Rows
                FillLeatherPropertyCell(r)
            Next
            ' The total runs before the red marking. Both read the refilled grid rows.
            SumJe()
            RedSet()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>添加皮类属性的列</summary>
    Private Sub AddColLeather()
        ' Only missing columns are added, so calling this after every fill does not throw on
        ' duplicate names.
        If isLeather Then
            For Each ColName As String In New String() {"规格", "花纹套印", "色号", "颜色", "光度", "贝斯", "表面处理"}
                If Not objds.Tables("Items").Columns.Contains(ColName) Then objds.Tables("Items").Columns.Add(ColName, GetType(System.String))
            Next
        End If
    End Sub

    ''' <summary>填充皮类属性的单元格</summary>
    Private Sub FillLeatherPropertyCell(ByVal r As DataGridViewRow)
        ' Reads the row's product into LeatherClass, then copies its seven values into the leather
        ' cells. Errors go through mycls.MsgboxShow and are not written to the error file.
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

    Private Sub DisplayAuditing(ByVal AuditingDate As Date, ByVal AuditingUserNo As String)
        ' "No" shows the bill as not audited; any other value is the auditing user.
        If AuditingUserNo.Trim.ToUpper = "NO" Then
            pic.Visible = False
            AuditingTime.Visible = False
            cmbAuditingUserNo.Visible = False
        Else
            pic.Visible = True
            AuditingTime.Visible = True
            cmbAuditingUserNo.Visible = True
            ' The audit time is shown with Date.ToString in the current culture.
            AuditingTime.Text = AuditingDate.ToString
            cmbAuditingUserNo.SelectedValue = AuditingUserNo
        End If
    End Sub

    ''' <summary>
    ''' This must run after DisplayAuditing has set pic.Visible and after the grid has its columns,
    ''' since the named column lookups throw otherwise.
    ''' </summary>
    Private Sub SetAuditingBtn()
        ' The audited stamp locks the bill: only un-audit stays enabled.
        Dim Editable As Boolean = Not pic.Visible
        审核ToolStripMenuItem.Enabled = Editable
        反审核ToolStripMenuItem.Enabled = Not Editable
        ToolDelete.Enabled = Editable
        ToolSelect.Enabled = Editable
        ToolAddRow.Enabled = Editable
        ToolSave.Enabled = Editable
        toolSet.Enabled = Editable
        mskNO.Enabled = Editable
        ' The rate can be edited only while the bill is not audited.
        txtRate.ReadOnly = Not Editable
        cmbMoneySortNo.Enabled = Editable
        dtgView.Columns("产品编号").ReadOnly = Not Editable
        dtgView.Columns("数量").ReadOnly = Not Editable
        dtgView.Columns("单价").ReadOnly = Not Editable
        新增行ToolStripMenuItem.Enabled = Editable
        删除行ToolStripMenuItem1.Enabled = Editable
        选择ToolStripMenuItem.Enabled = Editable
        保存ToolStripMenuItem.Enabled = Editable
    End Sub

    ''' <summary>
    ''' Shows the bill total with two decimals. Errors are shown and logged.
    ''' </summary>
    Private Sub SumJe()
        Try
            lbSum.Text = "本销售金额合计：" & SumTotal().ToString("N2")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Function SumTotal() As Double
        ' Rows whose 合计金额 is NULL add nothing. For example, rows of 2×10.5 and 3×4 give 33. Any
        ' error resets the total to 0.
        Dim temp As Double = 0.0
        Try
            For Each r As DataGridViewRow In dtgView.Rows
                If r.Cells("合计金额").Value IsNot DBNull.Value Then temp += r.Cells("合计金额").Value
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            temp = 0.0
        End Try
        Return temp
    End Function

    ''' <summary>数量为负数的行设置为红字</summary>
    Private Sub RedSet()
        ' A negative quantity turns the row red; zero and positive turn it black. Rows with a NULL
        ' quantity keep their current colour.
        Try
            For Each r As DataGridViewRow In dtgView.Rows
                If r.Cells("数量").Value IsNot System.DBNull.Value Then
                    If r.Cells("数量").Value < 0 Then
                        r.DefaultCellStyle.ForeColor = Color.Red
                    Else
                        r.DefaultCellStyle.ForeColor = Color.Black
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Only the quantity and price columns trigger the totals and the red marking.
    ''' </summary>
    Private Sub dtgView_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dtgView.CellEndEdit
        ' Mono validates a cell before it writes the value, so a new quantity or price is summed
        ' again once the edit has ended.
        If dtgView.Columns(e.ColumnIndex).Name = "数量" OrElse dtgView.Columns(e.ColumnIndex).Name = "单价" Then
            SumJe()
            SumRealSumPrice()
            RedSet()
        End If
    End Sub

    Private Sub ToolAddRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolAddRow.Click
        AddRow()
    End Sub

    ''' <summary>
    ''' The row goes into the bound table, so the grid shows it. Its NULL values add nothing to the
    ''' total.
    ''' </summary>
    Private Sub AddRow()
        Try
            objds.Tables("Items").Rows.Add()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub ToolSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolSelect.Click
        ' A client field with the focus picks a client; otherwise the grid's current row gets a product.
        If mskClientNo.Focused OrElse txtClientName.Focused OrElse txtLinkMan.Focused Then
            SelectOnClient()
        ElseIf dtgView.CurrentCell IsNot Nothing Then
            SelectOndtgView()
        End If
    End Sub

    Private Sub SelectOnClient()
        Try
            ' An empty ClientSet is handed to ClientManager, and the chosen client is read from it
            ' after ShowDialog returns.
            Dim ClientInformation As New Client.Share.ClientSet(mycls, objcnn)
            Dim cm As New Client.ClientManager(MyLogin, ClientInformation, mycls, objcnn)
            cm.StartPosition = FormStartPosition.CenterScreen
            cm.ShowDialog()
            ' ClientNo stays Nothing when the dialog closes without a choice.
            If ClientInformation.ClientNo IsNot Nothing Then
                mskClientNo.Text = ClientInformation.ClientNo.Trim
                txtClientName.Text = ClientInformation.ClientName.Trim
                ' The contact name may be Nothing, and then the box is cleared.
                If ClientInformation.LinkManName IsNot Nothing Then txtLinkMan.Text = ClientInformation.LinkManName.Trim Else txtLinkMan.Text = String.Empty
                ' Clears a mark left by an earlier failed lookup of a typed number.
                ErrPro.SetError(mskClientNo, "")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub SelectOndtgView()
        Try
            ' The product picked in the dialog fills the current row. Cells(0) only carries the
            ' row index to FillCells.
            Dim ProductInformation As New Product.ProductSet(mycls, objcnn)
            Dim pm As New Product.ProductManager(MyLogin, ProductInformation, mycls, objcnn)
            pm.StartPosition = FormStartPosition.CenterScreen
            pm.ShowDialog()
            FillCells(ProductInformation, dtgView.Rows(dtgView.CurrentCell.RowIndex).Cells(0))
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>把产品信息填充到单元格所在的行。</summary>
    Private Sub FillCells(ByVal ProductInformation As Product.ProductSet, ByVal e As DataGridViewCell)
        Try
            ' When no product was chosen, the row stays as it was.
            If ProductInformation.ProductNo Is Nothing OrElse ProductInformation.ProductNo.Trim = String.Empty Then Exit Sub
            Dim r As DataGridViewRow = dtgView.Rows(e.RowIndex)
            r.Cells("产品编号").Value = ProductInformation.ProductNo
            r.Cells("产品名称").Value = ProductInformation.ProductName
            r.Cells("单位").Value = ProductInformation.ProductDw
            r.Cells("类别编号").Value = ProductInformation.ProductSortNo
            r.Cells("类别名称").Value = ProductInformation.ProductFullSortName
            FillLeatherPropertyCell(r)
            ' A product count of zero or less leaves the row's quantity as it was.
            If ProductInformation.Count > 0 Then r.Cells("数量").Value = ProductInformation.Count
            ' A product number cell still in edit is being validated: its editor gets the found
            ' number and the grid moves on by itself. Otherwise the cursor goes to 数量.
            If dtgView.CurrentCell IsNot Nothing AndAlso dtgView.CurrentCell.OwningColumn.Name = "产品编号" AndAlso dtgView.CurrentCell.IsInEditMode Then
                ' The editor shows the found number. The grid then commits it when validation
                ' ends.
                dtgView.CurrentCell.InitializeEditingControl(e.RowIndex, ProductInformation.ProductNo, dtgView.CurrentCell.Style)
            Else
                ' Moves the cursor to the quantity cell of the filled row.
                dtgView.CurrentCell = r.Cells("数量")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
