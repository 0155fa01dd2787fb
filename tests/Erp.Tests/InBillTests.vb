''' <summary>The in-bill form InItem.InBill, driven through its controls as a user would.</summary>
Public Class InBillTests
    Inherits ErpTest

    ''' <summary>
    ''' The supplier and the two products that New makes, each with a unique number.
    ''' </summary>
    Private Prov, P1, P2 As String

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own supplier and products
    ''' on top of the shared lookup rows.
    ''' </summary>
    Public Sub New()
        ' The lookups a bill needs; the first start has none of them.
        If Sql("select InSortNo from b_InSort where InSortNo='01'").Rows.Count = 0 Then Sql("insert into b_InSort (InSortNo,InSortName) values ('01',N'采购入库')")
        If Sql("select No from b_PayableSet where No='01'").Rows.Count = 0 Then Sql("insert into b_PayableSet (No,PayableName) values ('01',N'现金')")
        If Sql("select No from b_Employee where No='admin'").Rows.Count = 0 Then Sql("insert into b_Employee (No,Name,BmNo) values ('admin',N'管理员','01')")
        ' The supplier's link man is 张三, which the picker test reads back.
        Prov = Unique("V")
        Sql("insert into b_Provide (No,Name,LinkMan) values (@p0,@p1,N'张三')", Prov, "供应商" & Prov)
        P1 = Unique("A")
        P2 = Unique("B")
        ' The two products use units 01 and 02, which the grid later shows as 个 and 件.
        Sql("insert into b_Product (No,ProductName,DwNo) values (@p0,@p1,'01')", P1, "产品" & P1)
        Sql("insert into b_Product (No,ProductName,DwNo) values (@p0,@p1,'02')", P2, "产品" & P2)
    End Sub

    Private Function Open() As InItem.InBill
        Dim fm As New InItem.InBill(Admin, Mc, Cnn)
        fm.Show()
        Pump()
        Return fm
    End Function


    ''' <summary>Fills a new bill: a generated number, the supplier typed, rows of (product, number, price) typed.</summary>
    Private Function NewBill(ByVal fm As InItem.InBill, ByVal ParamArray rows() As Object) As InItem.InBill
        ' Double-clicking the number box makes the form generate a number. LostFocus on the
        ' supplier box makes it look up the supplier's name.
        Raise(fm.mskNO, "OnDoubleClick")
        fm.mskProvideNo.Text = Prov
        Raise(fm.mskProvideNo, "OnLostFocus")
        fm.txtNote.Text = "test"
        fm.cmbInSortNo.SelectedValue = "01"
        fm.cmbPayableNo.SelectedValue = "01"
        ' rows is read in threes (product, quantity, price). Each triple adds a line and types its
        ' three cells, and each TypeCell leaves its cell so the form validates it.
        For i As Integer = 0 To rows.Length - 1 Step 3
            fm.ToolAddRow.PerformClick()
            ' The line just added is the grid's last row.
            Dim r As Integer = fm.dtgView.Rows.Count - 1
            TypeCell(fm.dtgView, r, "产品编号", rows(i))
            TypeCell(fm.dtgView, r, "数量", rows(i + 1))
            TypeCell(fm.dtgView, r, "单价", rows(i + 2))
        Next
        Return fm
    End Function

    Private Function Items(ByVal no As String) As DataTable
        ' The lines are ordered by product number, so tests can pick lines by index.
        Return Sql("select ProductNo,Number,UnitPrice from c_InItems where InBillNo=@p0 order by ProductNo", no)
    End Function

    ''' <summary>A saved bill of 5 × 2.5 of P1 and 3 × 4 of P2 (24.50); its number.</summary>
    Private Function Saved(ByVal fm As InItem.InBill) As String
        ' The total is 5 × 2.5 + 3 × 4 = 12.5 + 12 = 24.50.
        NewBill(fm, P1, "5", "2.5", P2, "3", "4")
        fm.ToolSave.PerformClick()
        Assert.Contains("保存完成。", Messages)
        ' Cleared so the caller's message assertions see only its own messages.
        Messages.Clear()
        Return fm.mskNO.Text.Trim
    End Function

    Private Function Head(ByVal no As String) As DataRow
        Dim t As DataTable = Sql("select * from c_InBill where No=@p0", no)
        ' Returns Nothing when no head has the number, as after a delete or a refused save.
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
    End Function

    <Fact>
    Public Sub NewBillIsSavedThenEditedAndSavedAgain()
        Dim fm As InItem.InBill = NewBill(Open(), P1, "5", "2.5", P2, "3", "4")
        Dim no As String = fm.mskNO.Text.Trim
        ' A new bill's number is led by department 01.
        Assert.StartsWith("01", no)
        Assert.Equal("供应商" & Prov, fm.txtProvideName.Text)
        Assert.Equal("产品" & P1, fm.dtgView.Rows(0).Cells("产品名称").Value)
        ' P1's unit 01 shows as 个.
        Assert.Equal("个", fm.dtgView.Rows(0).Cells("单位").Value)
        Assert.Contains("24.50", fm.lbSum.Text)
        fm.ToolSave.PerformClick()
        Assert.Equal(New String() {"保存完成。"}, Messages.ToArray)
        Dim h As DataTable = Sql("select BmNo,EmployeeNo,UserNo,InSortNo,ProvideNo,PayableNo,MoneySortNo,ExchangeRate,Note from c_InBill where No=@p0", no)
        ' The head fields are joined in select order; MoneySortNo 01 and rate 1 are the new bill's
        ' defaults.
        Assert.Equal("01|admin|admin|01|" & Prov & "|01|01|1|test", String.Join("|", h.Rows(0).ItemArray))
        Dim it As DataTable = Items(no)
        Assert.Equal(2, it.Rows.Count)
        Assert.Equal(5.0, it.Rows(0)("Number"))
        Assert.Equal(4.0, it.Rows(1)("UnitPrice"))

        ' Edit: another quantity, a third row, another note; saved again under the same number.
        TypeCell(fm.dtgView, 0, "数量", "7")
        fm.ToolAddRow.PerformClick()
        TypeCell(fm.dtgView, 2, "产品编号", P1)
        TypeCell(fm.dtgView, 2, "数量", "1")
        fm.txtNote.Text = "changed"
        fm.ToolSave.PerformClick()
        ' A bill already saved under its number is updated, and the message is 修改完成 rather than
        ' 保存完成.
        Assert.Equal("修改完成。", Messages.Last)
        Assert.Equal("changed", Sql("select Note from c_InBill where No=@p0", no).Rows(0)(0))
        it = Items(no)
        Assert.Equal(3, it.Rows.Count)
        ' In product order the two P1 lines (7 and 1) come first: 7 + 1 = 8.
        Assert.Equal(8.0, it.Rows(0)("Number") + it.Rows(1)("Number"))
    End Sub

    <Fact>
    Public Sub PickersChooseSupplierAndProduct()
        Dim fm As InItem.InBill = Open()
        ' A number is generated, and focus on the supplier box makes ToolSelect open the supplier
        ' picker.
        Raise(fm.mskNO, "OnDoubleClick")
        fm.Activate()
        fm.mskProvideNo.Focus()
        ' The handler finds the supplier and confirms, and the form then fills in the number and
        ' link man.
        OnForm(Of Provide.ProvideManager)(Sub(f)
                                              f.txtFind.Text = Prov
                                              f.btnFind.PerformClick()
                                              f.btnOK.PerformClick()
                                          End Sub)
        fm.ToolSelect.PerformClick()
        Assert.Equal(Prov, fm.mskProvideNo.Text)
        Assert.Equal("张三", fm.txtLinkMan.Text)
        fm.ToolAddRow.PerformClick()
        fm.dtgView.Focus()
        ' With the product cell current, the same ToolSelect opens the product picker instead.
        fm.dtgView.CurrentCell = fm.dtgView.Rows(0).Cells("产品编号")
        OnForm(Of Product.ProductManager)(Sub(f)
                                              f.txtFind.Text = P2
                                              f.btnFind.PerformClick()
                                              ' numCount is the quantity put on the picked line:
                                              ' 3.
                                              f.numCount.Value = 3
                                              f.btnOK.PerformClick()
                                          End Sub)
        fm.ToolSelect.PerformClick()
        ' The extra pump lets the grid finish filling in the picked line.
        Pump()
        Assert.Equal("件", fm.dtgView.Rows(0).Cells("单位").Value)
        TypeCell(fm.dtgView, 0, "单价", "2")
        fm.ToolSave.PerformClick()
        Assert.Equal(New String() {"保存完成。"}, Messages.ToArray)
        Dim it As DataTable = Items(fm.mskNO.Text.Trim)
        ' The price 2 was typed after picking, so the saved line is P2, 3, 2.
        Assert.Equal(P2 & "|3|2", String.Join("|", it.Rows(0).ItemArray))
        Assert.Equal(Prov, Head(fm.mskNO.Text.Trim)("ProvideNo"))
    End Sub

    <Fact>
    Public Sub MissingOrWrongInputIsRefused()
        ' A one-line bill that is then broken field by field. Each refused save flags an error
        ' icon and shows no message box.
        Dim fm As InItem.InBill = NewBill(Open(), P1, "1", "1")
        Dim no As String = fm.mskNO.Text.Trim
        fm.mskProvideNo.Text = ""
        fm.txtProvideName.Text = ""
        fm.ToolSave.PerformClick()
        Assert.Equal("无效的供应商编号。", fm.ErrPro.GetError(fm.mskProvideNo))
        fm.mskProvideNo.Text = Prov
        ' A number not led by department 01 is flagged as soon as it is set, before any save.
        fm.mskNO.Text = "0299999999"
        Assert.Equal("单号的前两位必需为：01", fm.ErrPro.GetError(fm.mskNO))
        ' The save is refused with the wrong number as well; no head under 0299999999 is checked
        ' below.
        fm.ToolSave.PerformClick()
        fm.mskNO.Text = no
        ' An unknown product sets the row error on save.
        TypeCell(fm.dtgView, 0, "产品编号", "NOSUCH")
        fm.ToolSave.PerformClick()
        Assert.Equal("此行的产品编号无效，在产品库中不存在。", fm.dtgView.Rows(0).Cells("产品名称").ErrorText)
        Assert.Null(Head(no))
        Assert.Null(Head("0299999999"))
        ' None of the refusals above showed a message box.
        Assert.Empty(Messages)
        ' Text typed into a numeric cell gives the grid's data-error box, the only message in this
        ' test.
        TypeCell(fm.dtgView, 0, "数量", "abc")
        Assert.StartsWith("输入了无效数据。", Messages.Single)
    End Sub

    <Fact>
    Public Sub AuditAndUnauditMarkProcessedAndUndo()
        Dim fm As InItem.InBill = Open()
        Dim no As String = Saved(fm)
        ' Setting an unaudited bill as processed is refused with a message that names it.
        fm.设置已处理ToolStripMenuItem1.PerformClick()
        Assert.Equal("未审核的入库单［" & no & "］不能设置为已处理状态。", Messages.Single)
        fm.审核ToolStripMenuItem.PerformClick()
        ' Auditing stores 已审核 and the user. The form then shows its picture and disables save.
        Assert.Equal("已审核|admin", Head(no)("Auditing") & "|" & Head(no)("AuditingUserNo"))
        Assert.True(fm.pic.Visible)
        Assert.False(fm.ToolSave.Enabled)
        fm.设置已处理ToolStripMenuItem1.PerformClick()
        ' The processed mark stores the user and today's date, while the text box shows only the
        ' user.
        Assert.StartsWith("已处理［admin｜" & Date.Today.ToString("yyyy-MM-dd"), Head(no)("Complete").ToString)
        Assert.Equal("已处理［admin］", fm.txtComp.Text)
        fm.反处理ToolStripMenuItem2.PerformClick()
        Assert.Equal("", Head(no)("Complete").ToString.Trim)
        ' Unauditing clears the audit date, hides the picture and enables save again.
        fm.反审核ToolStripMenuItem.PerformClick()
        Assert.True(IsDBNull(Head(no)("AuditingDate")))
        Assert.False(fm.pic.Visible)
        Assert.True(fm.ToolSave.Enabled)
        ' All messages in order: the refusal to process before audit, the audit and the unaudit.
        ' Processing and undoing it showed none.
        Assert.Equal(New String() {"未审核的入库单［" & no & "］不能设置为已处理状态。", "审核成功。此单据不能再修改。", "反审核成功。"}, Messages.ToArray)
    End Sub

    <Fact>
    Public Sub RedReversalNegatesTheLinesOfAnAuditedBill()
        Dim fm As InItem.InBill = Open()
        Dim no As String = Saved(fm)
        ' A red reversal is refused for an unaudited bill.
        fm.生成ToolStripMenuItem1.PerformClick()
        Assert.Equal("当前的单据没有被审核，不能自动生成红字冲帐。", Messages.Single)
        fm.审核ToolStripMenuItem.PerformClick()
        fm.生成ToolStripMenuItem1.PerformClick()
        Pump()
        Assert.Contains("自动生成红字冲帐保存完成，请核对并审核。", Messages)
        ' The red bill is found through the note the form writes, which names the source bill.
        Dim red As String = Sql("select No from c_InBill where Note=@p0", "红字冲帐，相关的入库单号为：" & no).Rows(0)(0)
        Assert.StartsWith("01", red)
        ' Each line's quantity is negated: 5 and 3 become -5 and -3.
        Assert.Equal(New Double() {-5, -3}, Items(red).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Number"))).ToArray)
        ' The red bill opens in a form of its own; reversing it in turn gives the first quantities back.
        Dim fm2 As InItem.InBill = Application.OpenForms.OfType(Of InItem.InBill).Single(Function(f) f.mskNO.Text.Trim = red)
        ' The red bill is open in a second form, with its lines drawn in red.
        Assert.Equal(Color.Red, fm2.dtgView.Rows(0).DefaultCellStyle.ForeColor)
        ' Auditing and reversing the red bill negates again, from -5, -3 back to 5, 3.
        fm2.审核ToolStripMenuItem.PerformClick()
        fm2.生成ToolStripMenuItem1.PerformClick()
        Dim back As String = Sql("select No from c_InBill where Note=@p0", "红字冲帐，相关的入库单号为：" & red).Rows(0)(0)
        Assert.Equal(New Double() {5, 3}, Items(back).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Number"))).ToArray)
    End Sub

    <Fact>
    Public Sub DeletedLinesLeaveTheGridTheTotalAndTheSavedBill()
        ' Three lines: P1 2 × 50, P2 1 × 9 and P1 3 × 4, a total of 100 + 9 + 12 = 121.
        Dim fm As InItem.InBill = NewBill(Open(), P1, "2", "50", P2, "1", "9", P1, "3", "4")
        Dim no As String = fm.mskNO.Text.Trim
        ' Lists the saved lines as product|number|price, ordered so the two P1 lines come in
        ' quantity order.
        Dim saved = Function() String.Join(",", Joined("select ProductNo,Number,UnitPrice from c_InItems where InBillNo=@p0 order by ProductNo,Number", no))
        ' Deleting the P2 line leaves 100 + 12 = 112, and the save keeps both P1 lines. Deleting
        ' the last line, after 9 is typed into its quantity, leaves 100 and saves P1 2 × 50. The
        ' last save drops the empty line and adds P2 at price 0.
        Assert.Equal({"确定要删除选择的［1］行记录吗？ 金额合计：112.00", "保存完成。 " & P1 & "|2|50," & P1 & "|3|4",
                      "确定要删除当前行吗？ 金额合计：100.00", "修改完成。 " & P1 & "|2|50", "修改完成。 " & P1 & "|2|50," & P2 & "|1|0"},
                     DeleteLinesAndSave(fm.dtgView, fm.删除行ToolStripMenuItem, fm.ToolAddRow, fm.ToolSave, P2, Function() fm.lbSum.Text, saved))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheBillButNotAnAuditedOne()
        Dim fm As InItem.InBill = Open()
        Dim no As String = Saved(fm)
        ' The queued Yes confirms the delete question.
        Answer(DialogResult.Yes)
        fm.废除当前单据ToolStripMenuItem.PerformClick()
        Assert.Null(Head(no))
        Assert.Equal(0, Items(no).Rows.Count)
        ' After the delete, the form clears its number and its total.
        Assert.Equal("", fm.mskNO.Text.Trim)
        Assert.Equal("金额合计：0.00", fm.lbSum.Text)
        ' The emptied form takes a new bill.
        Dim no2 As String = Saved(fm)
        Assert.NotNull(Head(no2))
        fm.审核ToolStripMenuItem.PerformClick()
        Answer(DialogResult.Yes)
        fm.废除当前单据ToolStripMenuItem.PerformClick()
        ' An audited bill is refused deletion even with Yes queued, and its head stays in the
        ' table.
        Assert.Equal("要删除的入库单［" & no2 & "］已审核，不能被删除。", Messages.Last)
        Assert.NotNull(Head(no2))
    End Sub

    <Fact>
    Public Sub GoToAnotherBillAndRefresh()
        ' The bill is saved on one form and then opened by number on another through FindDan.
        Dim no As String = Saved(Open())
        Dim fm As InItem.InBill = Open()
        OnForm(Of Meclass.FindDan)(Sub(f)
                                       f.txtNo.Text = no
                                       f.btnOK.PerformClick()
                                   End Sub)
        fm.ToolGoto.PerformClick()
        Assert.Equal(no, fm.mskNO.Text.Trim)
        ' Both of the saved lines are loaded.
        Assert.Equal(2, fm.dtgView.Rows.Count)
        Assert.Equal("供应商" & Prov, fm.txtProvideName.Text)
        Assert.Contains("24.50", fm.lbSum.Text)
        ' The note is changed in the table behind the form, and Refresh reloads it.
        Sql("update c_InBill set Note='changed' where No=@p0", no)
        fm.ToolRefresh.PerformClick()
        Assert.Equal("changed", fm.txtNote.Text)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub PrintAndPreview()
        Dim fm As InItem.InBill = Open()
        Dim no As String = Saved(fm)
        ' Print writes a file into Print under the base directory; counting first shows exactly
        ' one file was added.
        Dim folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Print")
        Dim before As Integer = If(IO.Directory.Exists(folder), IO.Directory.GetFiles(folder).Length, 0)
        fm.ToolPrint.PerformButtonClick()
        ' The newest ReportInBill_ file is the one just printed.
        Dim printed As String = IO.File.ReadAllText(IO.Directory.GetFiles(folder, "ReportInBill_*").OrderBy(Function(f) IO.File.GetLastWriteTime(f)).Last)
        Assert.Equal(before + 1, IO.Directory.GetFiles(folder).Length)
        Assert.Contains("TotalJe = 24.50", printed)
        ' The printed file has the bill number followed by a tab and 总部.
        Assert.Contains(no & vbTab & "总部", printed)
        fm.打印预览ToolStripMenuItem.PerformClick()
        Pump()
        ' Preview opens exactly one ReportView.
        Assert.Single(Application.OpenForms.OfType(Of Meclass.ReportView))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub InTypeCurrencyAndColumnDialogs()
        ' Currency US at rate 7, inserted only if missing.
        If Sql("select No from b_MoneySort where No='US'").Rows.Count = 0 Then Sql("insert into b_MoneySort (No,MoneySortName,Sign,ExchangeRate,IsCurrent) values ('US','美元','$',7,0)")
        Dim fm As InItem.InBill = Open()
        Dim sort As String = Unique("S")
        ' These handlers click directly inside the OnForm action rather than through Later.
        OnForm(Of Meclass.InSort)(Sub(f)
                                      f.txtNo.Text = sort
                                      f.txtName.Text = "退货入库"
                                      f.btnAdd.PerformClick()
                                      f.btnClose.PerformClick()
                                  End Sub)
        fm.入库类型设置ToolStripMenuItem.PerformClick()
        fm.cmbInSortNo.SelectedValue = sort
        Assert.Equal("退货入库", fm.cmbInSortNo.Text)

        OnForm(Of Meclass.MoneyExchangeRate)(Sub(f)
                                                 ' Setting the rate on the bound DataTable row stands
                                                 ' in for an edit in the grid.
                                                 DirectCast(f.dtgView.DataSource, DataTable).Select("编号='US'")(0)("汇率") = 7.25
                                                 f.btnOK.PerformClick()
                                             End Sub)
        fm.币别汇率设置ToolStripMenuItem.PerformClick()
        fm.cmbMoneySortNo.SelectedValue = "US"
        ' The non-base currency shows its rate of 7.25, while the base 01 has rate 1 with the box
        ' hidden.
        Assert.Equal("7.25", fm.txtRate.Text)
        Assert.True(fm.txtRate.Visible)
        fm.cmbMoneySortNo.SelectedValue = "01"
        Assert.Equal("1", fm.txtRate.Text)
        Assert.False(fm.txtRate.Visible)

        ' This menu item opens ColumnsManager; the test checks only that it opens.
        fm.ToolStripMenuItem1.PerformClick()
        Pump()
        Assert.Single(Application.OpenForms.OfType(Of ColumnsManager.ColumnsManager))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub LeatherColumnsShowTheProductsPropertiesWhenSwitchedOn()
        ' P1's leather properties only show while the system setting is 1; Finally sets it back to
        ' 0.
        Sql("insert into b_ProductLeatherProperty (ProductNo,Specification,Color) values (@p0,'1.2mm','黑')", P1)
        Sql("update b_SystemSet set SetValue=1 where SetName='ShowLeatherProperty'")
        Try
            Dim fm As InItem.InBill = NewBill(Open(), P1, "1", "1")
            ' The specification and colour come from P1's property row.
            Assert.Equal("1.2mm|黑", fm.dtgView.Rows(0).Cells("规格").Value & "|" & fm.dtgView.Rows(0).Cells("颜色").Value)
        Finally
            Sql("update b_SystemSet set SetValue=0 where SetName='ShowLeatherProperty'")
        End Try
    End Sub

    <Fact>
    Public Sub HelpShowsTheFormsSection()
        ' Help shows only this form's section of the help file.
        Open().ToolHelp.PerformClick()
        Assert.StartsWith("入库单记录产品入库", Messages.Single)
        Assert.Contains("指定到入库单：按单号打开一张入库单。", Messages.Single)
        Assert.DoesNotContain("出库单", Messages.Single)
        ' A title that no section fits shows the whole file.
        Mc.Help("其它窗口")
        ' A title with no matching section gets the whole file, including other forms' sections.
        Assert.Contains("[出库单]", Messages.Last)
        Assert.Contains("[生产定单]", Messages.Last)
    End Sub

    <Fact>
    Public Sub NumberIsGeneratedForTheChosenDepartment()
        ' Department 03 is inserted only if missing.
        If Sql("select BmNo from b_bm where BmNo='03'").Rows.Count = 0 Then Sql("insert into b_bm (BmNo,BmName) values ('03',N'仓库')")
        Dim fm As InItem.InBill = Open()
        fm.cmbBmNo.SelectedValue = "03"
        Raise(fm.mskNO, "OnDoubleClick")
        ' The generated number uses the chosen department's prefix, so no error is flagged.
        Assert.StartsWith("03", fm.mskNO.Text)
        Assert.Equal("", fm.ErrPro.GetError(fm.mskNO))
    End Sub
End Class
