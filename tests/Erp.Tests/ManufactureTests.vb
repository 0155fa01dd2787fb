Imports Manufacture

''' <summary>The production-order form, driven through its controls and menus.</summary>
Public Class ManufactureTests
    Inherits ErpTest

    Private ReadOnly Client As String = Unique("C")
    Private ReadOnly P1 As String = Unique("P")
    Private ReadOnly P2 As String = Unique("P")
    Private ReadOnly Emp As String = Unique("E")
    ''' <summary>The 定单类别 a first start seeds.</summary>
    Private ReadOnly Sort As String = "01"
    Private ReadOnly Recv As String = Unique("R")

    Public Sub New()
        ' The class number MF is fixed rather than unique, so it is inserted only when absent; the
        ' rest of the rows use this instance's unique numbers.
        Sql("insert into b_ProductClass (ClassNo,ClassName) select 'MF',N'成品' where not exists (select ClassNo from b_ProductClass where ClassNo='MF')")
        Sql("insert into b_Client (ClientNo,ClientName,LinkMan,Address) values (@p0,N'客户甲',N'张三',N'上海路1号')", Client)
        ' P1 and P2 are given different units, '01' and '02'; the picker test reads the unit name
        ' of P2 back from the grid.
        Sql("insert into b_Product (No,ProductName,DwNo,ClassNo) values (@p0,N'桌子','01','MF'),(@p1,N'椅子','02','MF')", P1, P2)
        ' The employee sits in department 01, the department the form's numbers start with.
        Sql("insert into b_Employee (No,Name,BmNo) values (@p0,N'李四','01')", Emp)
        Sql("insert into b_ReceivableSet (No,ReceivableName) values (@p0,N'现金')", Recv)
    End Sub


    ''' <summary>
    ''' With no number a blank form opens; with one the form loads that saved order, as the lists
    ''' open it.
    ''' </summary>
    Private Function Open(Optional ByVal billNo As String = Nothing) As ManufactureOrderBill
        Dim fm As ManufactureOrderBill = If(billNo Is Nothing, New ManufactureOrderBill(Admin, Mc, Cnn), New ManufactureOrderBill(Admin, billNo, Mc, Cnn))
        fm.Show()
        Pump()
        Return fm
    End Function

    ''' <summary>Fills the header as a user does: a typed client number, the combos, a generated number.</summary>
    Private Sub FillHeader(ByVal fm As ManufactureOrderBill)
        ' The client lookup runs on lost focus, filling name, contact and delivery address; a
        ' wrong number leaves the name empty and an error on the box.
        fm.mskClientNo.Text = Client
        Raise(fm.mskClientNo, "OnLostFocus")
        fm.cmbManufactureSortNo.SelectedValue = Sort
        fm.cmbReceivableNo.SelectedValue = Recv
        fm.cmbEmployeeNo.SelectedValue = Emp
        ' A note is required: saving with an empty one sets an error on txtNote.
        fm.txtNote.Text = "急单"
        ' Double-clicking the number box gives the form's next number, which always starts with
        ' the department prefix 01.
        Raise(fm.mskNO, "OnDoubleClick")
    End Sub

    ''' <summary>A saved order of two lines; its number.</summary>
    Private Function SavedOrder(ByVal fm As ManufactureOrderBill) As String
        FillHeader(fm)
        ' Both rows are added before any typing so that rows 0 and 1 exist.
        fm.ToolAddRow.PerformClick()
        fm.ToolAddRow.PerformClick()
        TypeProductAndTab(fm.dtgView, 0, P1)
        TypeCell(fm.dtgView, 0, "数量", "10")
        TypeCell(fm.dtgView, 0, "单价", "12.5")
        TypeProductAndTab(fm.dtgView, 1, P2)
        TypeCell(fm.dtgView, 1, "数量", "5")
        fm.ToolSave.PerformClick()
        Pump()
        ' The saved number is read back from the mask box, trimmed of padding.
        Return fm.mskNO.Text.Trim
    End Function

    ''' <summary>Types a product number into a line and presses Tab, which opens the editor of 产品名称.</summary>
    Private Sub TypeProductAndTab(ByVal g As DataGridView, ByVal row As Integer, ByVal product As String)
        g.Focus()
        g.CurrentCell = g.Rows(row).Cells("产品编号")
        g.BeginEdit(True)
        g.EditingControl.Text = product
        ' ProcessDialogKey is protected, so it is reached by reflection; calling it with Tab moves
        ' past the product cell as a key press would.
        GetType(DataGridView).GetMethod("ProcessDialogKey", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(g, New Object() {Keys.Tab})
        Pump()
    End Sub

    <Fact>
    Public Sub NewOrderIsSavedThenEditedAndSavedAgain()
        ' Opened from the main window's menu, as the user opens it.
        Dim main As New Erp.MainFm(Admin, Mc, Cnn)
        main.Show()
        ' The menu item is found by its text, so renaming it in the main window breaks this
        ' lookup.
        main.BillMenu.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "生产定单").PerformClick()
        Pump()
        ' The form opens as an MDI child of the main window, and Single requires exactly one such
        ' form.
        Dim fm As ManufactureOrderBill = main.MdiChildren.OfType(Of ManufactureOrderBill).Single
        Dim no As String = SavedOrder(fm)
        ' Only the save message appears, so no validation or lookup raised a message box along the
        ' way.
        Assert.Equal(New String() {"保存完成。"}, Messages.ToArray)
        Assert.StartsWith("01", no)
        Dim h As DataTable = Sql("select ClientNo,DeliveryAddress,BmNo,EmployeeNo,UserNo,Note,ManufactureSortNo,ReceivableNo,MoneySortNo,ExchangeRate from d_ManufactureOrderBill where No=@p0", no)
        ' The delivery address comes from the client's address by the lookup, not from typing;
        ' currency '01' at rate 1.0 is the form's default.
        Assert.Equal(New Object() {Client, "上海路1号", "01", Emp, "admin", "急单", Sort, Recv, "01", 1.0}, h.Rows(0).ItemArray)
        ' Sorting by Number descending puts the 10-piece P1 line first.
        Dim it As DataTable = Sql("select ProductNo,Number,UnitPrice from d_ManufactureOrderItems where ManufactureOrderNO=@p0 order by Number desc", no)
        Assert.Equal(New Object() {P1, 10.0, 12.5}, it.Rows(0).ItemArray)
        Assert.Equal(New Object() {P2, 5.0, 0.0}, it.Rows(1).ItemArray)
        Assert.Equal("金额合计：125.00", fm.lbSum.Text)
        Assert.Equal("桌子", fm.dtgView.Rows(0).Cells("产品名称").Value)
        Assert.Equal("成品", fm.dtgView.Rows(0).Cells("类别名称").Value)

        fm.txtNote.Text = "改期"
        TypeCell(fm.dtgView, 1, "单价", "20")
        fm.ToolSave.PerformClick()
        Pump()
        Assert.Equal("修改完成。", Messages.Last)
        Assert.Equal("改期", Sql("select Note from d_ManufactureOrderBill where No=@p0", no).Rows(0)(0))
        Assert.Equal(20.0, Sql("select UnitPrice from d_ManufactureOrderItems where ManufactureOrderNO=@p0 and ProductNo=@p1", no, P2).Rows(0)(0))
        Assert.Equal(2, Sql("select ProductNo from d_ManufactureOrderItems where ManufactureOrderNO=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub PickersAndDragFillTheOrder()
        Dim fm As ManufactureOrderBill = Open()
        ' OnForm sets up what to do with the client picker when it opens; ToolSelect opens it
        ' because the client box has focus.
        OnForm(Of Client.ClientManager)(Sub(f)
                                            f.txtFind.Text = Client
                                            f.btnFind.PerformClick()
                                            f.btnOK.PerformClick()
                                        End Sub)
        fm.mskClientNo.Focus()
        fm.ToolSelect.PerformClick()
        Assert.Equal(New String() {Client, "客户甲", "张三", "上海路1号"}, New String() {fm.mskClientNo.Text, fm.txtClientName.Text, fm.txtLinkMan.Text, fm.txtDeliveryAddress.Text})

        fm.新增行ToolStripMenuItem.PerformClick()
        fm.dtgView.Focus()
        fm.dtgView.CurrentCell = fm.dtgView.Rows(0).Cells("产品编号")
        ' With the product cell current, the same select command opens the product picker, and its
        ' count of 3 becomes the line's quantity.
        OnForm(Of Product.ProductManager)(Sub(f)
                                              f.txtFind.Text = P2
                                              f.btnFind.PerformClick()
                                              f.numCount.Value = 3
                                              f.btnOK.PerformClick()
                                          End Sub)
        fm.选择ToolStripMenuItem.PerformClick()
        Pump()
        Dim r As DataGridViewRow = fm.dtgView.Rows(0)
        ' Name and unit are filled from the product, so the unit here is the name of unit '02'.
        Assert.Equal(New Object() {P2, "椅子", "件", 3.0}, New Object() {r.Cells("产品编号").Value, r.Cells("产品名称").Value, r.Cells("单位").Value, r.Cells("数量").Value})

        ' Ctrl+drag of two lines from another grid appends a row for each.
        Dim dragged() As Product.ProductSet = {New Product.ProductSet(P1, Mc, Cnn), New Product.ProductSet(P2, Mc, Cnn)}
        dragged(1).Count = 6
        Dim data As New DataObject(dragged)
        ' Key state 9 is Ctrl (8) plus the left button (1); DragEnter must set the effect to Copy
        ' before a drop is taken.
        Dim enter As New DragEventArgs(data, 9, 0, 0, DragDropEffects.Copy, DragDropEffects.None)
        Raise(fm.dtgView, "OnDragEnter", enter)
        Assert.Equal(DragDropEffects.Copy, enter.Effect)
        ' The drop uses key state 8, Ctrl alone; each dragged product adds one row after the
        ' existing one.
        Raise(fm.dtgView, "OnDragDrop", New DragEventArgs(data, 8, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Pump()
        Assert.Equal(3, fm.dtgView.Rows.Count)
        ' P1 was dragged without a count, so its quantity cell stays DBNull, while P2 carries its
        ' count of 6.
        Assert.Equal(New Object() {"桌子", DBNull.Value}, New Object() {fm.dtgView.Rows(1).Cells("产品名称").Value, fm.dtgView.Rows(1).Cells("数量").Value})
        Assert.Equal(New Object() {P2, 6.0}, New Object() {fm.dtgView.Rows(2).Cells("产品编号").Value, fm.dtgView.Rows(2).Cells("数量").Value})
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub EmptyOrWrongFieldsAreRefused()
        Dim fm As ManufactureOrderBill = Open()
        ' Saving a blank form sets errors on each required box instead of showing messages.
        fm.ToolSave.PerformClick()
        Assert.Equal("无效的客户编号。", fm.ErrPro.GetError(fm.mskClientNo))
        Assert.Equal("请输入交货地址。", fm.ErrPro.GetError(fm.txtDeliveryAddress))
        Assert.Equal("请输入备注。", fm.ErrPro.GetError(fm.txtNote))

        FillHeader(fm)
        fm.mskClientNo.Text = "X" & Client
        Raise(fm.mskClientNo, "OnLostFocus")
        Assert.Equal("此客户编号无效。", fm.ErrPro.GetError(fm.mskClientNo))
        Assert.Equal("", fm.txtClientName.Text)
        ' Numbers must start with the department prefix 01; 99 is flagged as soon as the text
        ' changes.
        fm.mskNO.Text = "9900000001"
        Assert.Equal("单号的前两位必需为：01", fm.ErrPro.GetError(fm.mskNO))
        fm.ToolAddRow.PerformClick()
        TypeCell(fm.dtgView, 0, "产品编号", "X" & P1)
        TypeCell(fm.dtgView, 0, "数量", "2")
        ' An unknown product blocks the save with an error on the row's name cell, and the query
        ' after proves no header was written under either the client or the typed number.
        fm.ToolSave.PerformClick()
        Assert.Equal("此行的产品编号无效，在产品库中不存在。", fm.dtgView.Rows(0).Cells("产品名称").ErrorText)
        Assert.Equal(0, Sql("select No from d_ManufactureOrderBill where ClientNo=@p0 or No='9900000001'", Client).Rows.Count)
        Assert.Empty(Messages)
        ' A number cell takes only a number; an empty one is no value.
        TypeCell(fm.dtgView, 0, "单价", "x")
        Assert.StartsWith("输入了无效数据。", Messages.Single)
        fm.dtgView.CancelEdit()
    End Sub

    <Fact>
    Public Sub AuditUnauditAndMarkProcessed()
        Dim fm As ManufactureOrderBill = Open()
        Dim no As String = SavedOrder(fm)
        ' Auditing locks the form: the stamp picture shows and save is disabled until the audit is
        ' cancelled.
        fm.审核ToolStripMenuItem.PerformClick()
        Assert.Equal("审核成功。此单据不能再修改。", Messages.Last)
        Assert.Equal(New Object() {"已审核", "admin"}, Sql("select Auditing,AuditingUserNo from d_ManufactureOrderBill where No=@p0", no).Rows(0).ItemArray)
        Assert.True(fm.pic.Visible)
        Assert.False(fm.ToolSave.Enabled)

        fm.设置已处理ToolStripMenuItem1.PerformClick()
        Assert.StartsWith("已处理［admin｜", Sql("select Complete from d_ManufactureOrderBill where No=@p0", no).Rows(0)(0).ToString)
        ' The database stamp holds more after the user number, but the form shows only the user in
        ' brackets.
        Assert.Equal("已处理［admin］", fm.txtComp.Text)
        fm.反处理ToolStripMenuItem2.PerformClick()
        Assert.Equal("", Sql("select Complete from d_ManufactureOrderBill where No=@p0", no).Rows(0)(0))

        fm.反审核ToolStripMenuItem.PerformClick()
        Assert.Equal("反审核成功。", Messages.Last)
        ' Cancelling the audit sets AuditingDate back to null and unlocks the form.
        Assert.True(IsDBNull(Sql("select AuditingDate from d_ManufactureOrderBill where No=@p0", no).Rows(0)(0)))
        Assert.False(fm.pic.Visible)
        Assert.True(fm.ToolSave.Enabled)
        ' Only an audited order can be marked processed.
        fm.设置已处理ToolStripMenuItem1.PerformClick()
        ' With the audit gone, marking processed is refused and txtComp stays empty.
        Assert.Equal("未审核的生产定单［" & no & "］不能设置为已处理状态。", Messages.Last)
        Assert.Equal("", fm.txtComp.Text)
    End Sub

    <Fact>
    Public Sub DeleteVoidsTheOrderAndTheFormSavesANewOne()
        Dim fm As ManufactureOrderBill = Open()
        Dim no As String = SavedOrder(fm)
        ' The Yes answer confirms the deletion.
        Answer(DialogResult.Yes)
        ' Deleting removes header and lines and clears the form, which can then take a new order
        ' without reopening.
        fm.废除当前单据ToolStripMenuItem.PerformClick()
        Assert.Equal(0, Sql("select No from d_ManufactureOrderBill where No=@p0", no).Rows.Count)
        Assert.Equal(0, Sql("select ProductNo from d_ManufactureOrderItems where ManufactureOrderNO=@p0", no).Rows.Count)
        Assert.Equal(0, fm.dtgView.Rows.Count)
        Assert.Equal("金额合计：0.00", fm.lbSum.Text)
        Dim again As String = SavedOrder(fm)
        Assert.Equal("保存完成。", Messages.Last)
        Assert.Equal(1, Sql("select No from d_ManufactureOrderBill where No=@p0", again).Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteRowsAsksAndUpdatesTheTotal()
        Dim fm As ManufactureOrderBill = Open()
        FillHeader(fm)
        ' The number is read before saving, so the checks on saved lines use it.
        Dim no As String = fm.mskNO.Text.Trim
        For i As Integer = 0 To 2
            fm.ToolAddRow.PerformClick()
            ' Lines are P1 6 × 12 = 72, P2 1 × 8 = 8 and P1 2 × 3 = 6, 86 in all.
            TypeCell(fm.dtgView, i, "产品编号", {P1, P2, P1}(i))
            TypeCell(fm.dtgView, i, "数量", {"6", "1", "2"}(i))
            TypeCell(fm.dtgView, i, "单价", {"12", "8", "3"}(i))
        Next
        Dim saved = Function() String.Join(",", Joined("select ProductNo,Number from d_ManufactureOrderItems where ManufactureOrderNO=@p0 order by Number", no))
        ' Removing the P2 line leaves 86 − 8 = 78, and the save holds P1 at 2 and 6; removing the
        ' 2-piece line leaves 72; the last state adds P2 at 1 back beside P1 at 6.
        Assert.Equal({"确定要删除选择的［1］行记录吗？ 金额合计：78.00", "保存完成。 " & P1 & "|2," & P1 & "|6",
                      "确定要删除当前行吗？ 金额合计：72.00", "修改完成。 " & P1 & "|6", "修改完成。 " & P2 & "|1," & P1 & "|6"},
                     DeleteLinesAndSave(fm.dtgView, fm.删除行ToolStripMenuItem, fm.ToolAddRow, fm.ToolSave, P2, Function() fm.lbSum.Text, saved))
        ' Answered No, nothing is deleted.
        ClickCell(fm.dtgView, 0, -1)
        ' A No answer to the question about deleting leaves both rows in the grid.
        Answer(DialogResult.No)
        fm.删除行ToolStripMenuItem1.PerformClick()
        Assert.Equal(2, fm.dtgView.Rows.Count)
    End Sub

    <Fact>
    Public Sub GotoAnotherOrderAndRefresh()
        ' Saved through one form and then opened in a second, so the goto command below has to
        ' load it from the database.
        Dim no As String = SavedOrder(Open())
        Dim fm As ManufactureOrderBill = Open()
        OnForm(Of Meclass.FindDan)(Sub(f)
                                       f.txtNo.Text = no
                                       f.btnOK.PerformClick()
                                   End Sub)
        fm.ToolGoto.PerformClick()
        Assert.Equal(New String() {no, "客户甲", "张三", "急单"}, New String() {fm.mskNO.Text, fm.txtClientName.Text, fm.txtLinkMan.Text, fm.txtNote.Text})
        Assert.Equal(2, fm.dtgView.Rows.Count)
        Assert.Equal("金额合计：125.00", fm.lbSum.Text)
        ' The note is changed behind the form's back, and refresh shows it by reading it again
        ' from the database.
        Sql("update d_ManufactureOrderBill set Note=N'电话改期' where No=@p0", no)
        fm.刷新ToolStripMenuItem.PerformClick()
        Assert.Equal("电话改期", fm.txtNote.Text)
        ' Opened with its number, as the lists open an order.
        Assert.Equal(Emp, Open(no).cmbEmployeeNo.SelectedValue)
        OnForm(Of Meclass.FindDan)(Sub(f)
                                       f.txtNo.Text = "X" & no
                                       f.btnOK.PerformClick()
                                   End Sub)
        ' An unknown number is refused with a message, and the form keeps the order it showed
        ' before.
        fm.指定到入库单ToolStripMenuItem.PerformClick()
        Assert.Equal("无权查看此生产定单［X" & no & "］。或没有此生产定单号。", Messages.Last)
        Assert.Equal(no, fm.mskNO.Text)
    End Sub

    <Fact>
    Public Sub PrintAndPreview()
        Dim fm As ManufactureOrderBill = Open()
        Dim no As String = SavedOrder(fm)
        Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Print")
        ' Counts files before printing so the assert can prove exactly one new file was written.
        Dim before As Integer = If(IO.Directory.Exists(dir), IO.Directory.GetFiles(dir).Length, 0)
        fm.ToolPrint.PerformButtonClick()
        ' The newest file by write time is taken as the one this print produced.
        Dim printed As String = IO.File.ReadAllText(IO.Directory.GetFiles(dir).OrderBy(Function(p) IO.File.GetLastWriteTime(p)).Last)
        Assert.Equal(before + 1, IO.Directory.GetFiles(dir).Length)
        Assert.Contains("ReportManufactureOrderBill", printed)
        Assert.Contains("TotalJE = 总计：￥125.00", printed)
        ' The amount in words is the same 125.00 total from SavedOrder.
        Assert.Contains("UpperJe = 人民币大写壹佰贰拾伍元整", printed)
        Assert.Contains(no, printed)
        Dim shown As String = Nothing
        ' The preview handler reads the viewer's text and closes the window; the loop waits for it
        ' up to 40 × 50 ms = 2 seconds.
        OnForm(Of Meclass.ReportView)(Sub(f)
                                          shown = f.CrystalReportViewer1.Controls(0).Text
                                          f.Close()
                                      End Sub)
        fm.打印预览ToolStripMenuItem.PerformClick()
        For i As Integer = 1 To 40
            If shown IsNot Nothing Then Exit For
            Threading.Thread.Sleep(50)
            Pump()
        Next
        Assert.Contains("桌子", shown)
        ' The first message is the save message from SavedOrder; nothing after it is allowed.
        Assert.Empty(Messages.Skip(1))
    End Sub

    <Fact>
    Public Sub CurrencyRateAndColumnLayout()
        Dim usd As String = Unique("M")
        Sql("insert into b_MoneySort (No,MoneySortName,Sign,ExchangeRate,IsCurrent) values (@p0,'USD','$',6.5,0)", usd)
        Dim fm As ManufactureOrderBill = Open()
        ' The rate box shows only for a currency other than the default, and takes that currency's
        ' stored rate, 6.5 here.
        Assert.False(fm.txtRate.Visible)
        fm.cmbMoneySortNo.SelectedValue = usd
        Assert.True(fm.txtRate.Visible)
        Assert.Equal(6.5, CDbl(fm.txtRate.Text))
        ' Cancelling the rate dialog leaves the chosen currency in place.
        OnForm(Of Meclass.MoneyExchangeRate)(Sub(f) f.btnCancel.PerformClick())
        fm.汇率设置ToolStripMenuItem.PerformClick()
        Assert.Equal(usd, fm.cmbMoneySortNo.SelectedValue)
        ' A rate that is not a number is refused.
        FillHeader(fm)
        fm.ToolAddRow.PerformClick()
        TypeCell(fm.dtgView, 0, "产品编号", P1)
        TypeCell(fm.dtgView, 0, "数量", "1")
        fm.txtRate.Text = "abc"
        fm.ToolSave.PerformClick()
        ' A rate that is not a number stops the save with this message alone; no save message
        ' follows.
        Assert.Equal(New String() {"汇率无效。"}, Messages.ToArray)
        fm.txtRate.Text = "7"
        fm.ToolSave.PerformClick()
        ' The typed rate 7 is saved rather than the stored 6.5.
        Assert.Equal(New Object() {usd, 7.0}, Sql("select MoneySortNo,ExchangeRate from d_ManufactureOrderBill where No=@p0", fm.mskNO.Text).Rows(0).ItemArray)

        ' A width no earlier run saved: the layout is kept in Erp.config and read by each new form.
        Dim w As Integer = fm.dtgView.Columns("产品名称").Width + 7
        OnForm(Of ColumnsManager.ColumnsManager)(Sub(f)
                                                     ' Row 1 of the settings grid must be the 产品名称 column
                                                     ' for the asserts below to hold.
                                                     f.dtgSet.Rows(1).Cells("ColumnWidth").Value = w
                                                     f.btnOK.PerformClick()
                                                 End Sub)
        fm.ToolStripMenuItem1.PerformClick()
        ' The new width is waited for up to 40 × 50 ms = 2 seconds.
        For i As Integer = 1 To 40
            If fm.dtgView.Columns("产品名称").Width = w Then Exit For
            Threading.Thread.Sleep(50)
            Pump()
        Next
        Assert.Equal(w, fm.dtgView.Columns("产品名称").Width)
        ' A form opened afterwards shows the same width, so the layout was stored and not only
        ' applied to this form.
        Assert.Equal(w, Open().dtgView.Columns("产品名称").Width)
    End Sub
End Class
