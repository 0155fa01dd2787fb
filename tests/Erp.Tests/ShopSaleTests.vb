''' <summary>The shop-sale form ShopSale.ShopSale and its DefaultSet dialog, driven through their controls.</summary>
Public Class ShopSaleTests
    Inherits ErpTest

    ''' <summary>
    ''' These fields are Shared, so every test in the class uses the same products and client. While
    ''' P1 is Nothing, the rows have not yet been seeded.
    ''' </summary>
    Private Shared P1, P2, Client1 As String

    ''' <summary>Out type and receipt way SS, the user's employee, a client with rebate 0.9, two products with 100 in stock.</summary>
    Private Shared Sub Data()
        ' Seeding runs once per class, and later calls reuse the stored numbers.
        If P1 IsNot Nothing Then Exit Sub
        ' Out type SS and receipt way SS are created together, and only when the out type is
        ' missing, so reruns do not insert duplicates.
        If Sql("select OutSortNo from b_OutSort where OutSortNo='SS'").Rows.Count = 0 Then
            Sql("insert into b_OutSort (OutSortNo,OutSortName) values ('SS','门店销售')")
            Sql("insert into b_ReceivableSet (No,ReceivableName) values ('SS','刷卡')")
        End If
        ' The employee admin is added if absent so the employee combo has a value to select.
        If Sql("select No from b_Employee where No='admin'").Rows.Count = 0 Then Sql("insert into b_Employee (No,Name,BmNo) values ('admin','管理员','01')")
        P1 = Unique("P") : P2 = Unique("P") : Client1 = Unique("C")
        ' The two products carry different unit numbers, 01 and 02; the picker test later reads
        ' P2's unit name back from the grid.
        Sql("insert into b_Product (No,ProductName,DwNo) values (@p0,'门店一','01'),(@p1,'门店二','02')", P1, P2)
        Sql("insert into b_Client (ClientNo,ClientName,LinkMan,Rebate) values (@p0,'散客','李四',0.9)", Client1)
        Dim inNo As String = Unique("IN")
        ' This audited in-bill is dated yesterday with 100 of each product, so today's sales have
        ' stock to draw on.
        Sql("insert into c_InBill (No,BmNo,Date,Auditing,AuditingDate,AuditingUserNo) values (@p0,'01',@p1,'已审核',@p1,'admin')", inNo, Date.Today.AddDays(-1))
        Sql("insert into c_InItems (InBillNo,ProductNo,Number,UnitPrice) values (@p0,@p1,100,1),(@p0,@p2,100,1)", inNo, P1, P2)
    End Sub



    ''' <summary>
    ''' Every call returns a new form over the shared data, shown and pumped so its load-time setup
    ''' has run before a test sets controls.
    ''' </summary>
    Private Shared Function Open() As ShopSale.ShopSale
        Data()
        Dim f As New ShopSale.ShopSale(Admin, Mc, Cnn)
        f.Show()
        Pump()
        Return f
    End Function

    ''' <summary>A new sale: the client typed, type and receipt SS, a generated number, lines of (product, number, price).</summary>
    Private Shared Function Fill(ByVal f As ShopSale.ShopSale, ByVal ParamArray lines() As String) As String
        ' Losing focus on the client box runs the lookup that fills the client name and link man
        ' from b_Client.
        f.mskClientNo.Text = Client1
        Raise(f.mskClientNo, "OnLostFocus")
        f.cmbOutSortNo.SelectedValue = "SS"
        f.cmbReceivableNo.SelectedValue = "SS"
        f.cmbEmployeeNo.SelectedValue = "admin"
        ' Double-clicking the number box generates a new bill number, which is read back as the
        ' result.
        Raise(f.mskNO, "OnDoubleClick")
        ' lines is read in triples of product, number and price. A call with no lines adds no
        ' rows, which the empty-save test relies on.
        For i As Integer = 0 To lines.Length - 1 Step 3
            f.ToolAddRow.PerformClick()
            ' The row just added is always the last row of the grid.
            Dim r As Integer = f.dtgView.Rows.Count - 1
            TypeCell(f.dtgView, r, "产品编号", lines(i))
            TypeCell(f.dtgView, r, "数量", lines(i + 1))
            TypeCell(f.dtgView, r, "单价", lines(i + 2))
        Next
        Return f.mskNO.Text.Trim
    End Function

    ''' <summary>A saved sale of 5 × 12 of P1 and 2 × 3.5 of P2 (67.00).</summary>
    Private Function Saved(ByVal f As ShopSale.ShopSale) As String
        ' The expected total is 5 × 12 + 2 × 3.5 = 60 + 7 = 67.
        Dim no As String = Fill(f, P1, "5", "12", P2, "2", "3.5")
        f.ToolSave.PerformClick()
        ' A first save must raise exactly this one message. Clearing the messages leaves the
        ' caller's checks to see only their own.
        Assert.Equal(New String() {"保存完成。"}, Messages.ToArray)
        Messages.Clear()
        Return no
    End Function

    Private Function Bill(ByVal no As String) As DataRow
        Dim t As DataTable = Sql("select * from c_OutBill where No=@p0", no)
        ' The result is Nothing when the bill was never saved or has been deleted, so tests can
        ' assert Null.
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
    End Function

    Private Function Number(ByVal no As String, ByVal product As String) As Double
        ' The sum counts every line of that product, should it appear on more than one line.
        Return CDbl(Sql("select sum(Number) from c_OutItems where OutBillNo=@p0 and ProductNo=@p1", no, product).Rows(0)(0))
    End Function

    <Fact>
    Public Sub SaleIsSavedThenChangedAndSavedAgain()
        ' Opened from the main window's menu, as the user opens it.
        Data()
        ' The form is opened through the main window's bill menu and then taken from its MDI
        ' children, the way a user reaches it.
        Dim main As New Erp.MainFm(Admin, Mc, Cnn)
        main.Show()
        main.BillMenu.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "门店销售").PerformClick()
        Pump()
        Dim f As ShopSale.ShopSale = main.MdiChildren.OfType(Of ShopSale.ShopSale).Single
        Dim no As String = Saved(f)
        Assert.Equal(New String() {"散客", "李四", "本销售金额合计：67.00", "67.00"}, New String() {f.txtClientName.Text, f.txtLinkMan.Text, f.lbSum.Text, f.txtRealSumPrice.Text})
        Assert.StartsWith("01", no)
        ' The header stores the typed client, SS as both type and receipt, admin as employee and
        ' user, the 67 total and an exchange rate of 1.
        Assert.Equal(New Object() {Client1, "SS", "SS", "admin", "admin", 67.0, 1.0}, New Object() {Bill(no)("ClientNo"), Bill(no)("OutSortNo"), Bill(no)("ReceivableNo"), Bill(no)("EmployeeNo"), Bill(no)("UserNo"), Bill(no)("RealSumPrice"), Bill(no)("ExchangeRate")})
        Assert.Equal(New Double() {5.0, 2.0}, New Double() {Number(no, P1), Number(no, P2)})

        ' A second save of the same form updates the bill.
        TypeCell(f.dtgView, 0, "数量", "6")
        ' Raising the first line from 5 to 6 gives a new total of 6 × 12 + 7 = 79.
        f.txtNote.Text = "改过"
        f.ToolSave.PerformClick()
        ' Saving an already saved bill reports an update rather than a new save.
        Assert.Equal(New String() {"修改完成。"}, Messages.ToArray)
        Assert.Equal(New Object() {"改过", 79.0}, New Object() {Bill(no)("Note"), Bill(no)("RealSumPrice")})
        Assert.Equal(6.0, Number(no, P1))
        ' The update leaves two lines, so the lines of the first save are not kept alongside the
        ' new ones.
        Assert.Equal(2, Sql("select * from c_OutItems where OutBillNo=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub ALineThatCannotBeSavedLeavesTheSavedSaleAsItWas()
        Dim f As ShopSale.ShopSale = Open()
        Dim no As String = Saved(f)
        TypeCell(f.dtgView, 0, "数量", "6")
        ' A note longer than the column holds makes the second line's insert fail.
        TypeCell(f.dtgView, 1, "备注", New String("长"c, 501))
        ' The second line's insert fails, so the whole update is abandoned and no update message
        ' appears.
        f.ToolSave.PerformClick()
        Assert.DoesNotContain("修改完成。", Messages)
        ' The first line's change from 5 to 6 is lost along with the failing line; both numbers
        ' stay as first saved.
        Assert.Equal(New Double() {5.0, 2.0}, New Double() {Number(no, P1), Number(no, P2)})
    End Sub

    <Fact>
    Public Sub RebateNoDiscountManualDiscountAndRebateRates()
        Dim f As ShopSale.ShopSale = Open()
        ' One line of 10 × 10 gives 100 before any discount.
        Fill(f, P1, "10", "10")
        Assert.Equal("100.00", f.txtRealSumPrice.Text)
        ' The automatic discount applies Client1's rebate of 0.9: 100 × 0.9 = 90.
        f.进行打打折ToolStripMenuItem.PerformClick()
        Assert.Equal("90.00", f.txtRealSumPrice.Text)
        ' This item restores the undiscounted 100 and leaves the amount read-only.
        f.ToolStripMenuItem1.PerformClick()
        Assert.Equal("100.00", f.txtRealSumPrice.Text)
        Assert.True(f.txtRealSumPrice.ReadOnly)
        ' The manual discount unlocks the received amount for typing.
        f.手动打折ToolStripMenuItem.PerformClick()
        Assert.False(f.txtRealSumPrice.ReadOnly)
        f.txtRealSumPrice.Text = "abc"
        ' Validation refuses text that is not a number, raising one message.
        Raise(f.txtRealSumPrice, "OnValidating", New System.ComponentModel.CancelEventArgs)
        Assert.Equal(New String() {"实收金额无效。"}, Messages.ToArray)
        f.txtRealSumPrice.Text = "85.5"
        ' Valid input is reformatted with two decimals, so 85.5 is shown as 85.50.
        Raise(f.txtRealSumPrice, "OnValidating", New System.ComponentModel.CancelEventArgs)
        Assert.Equal("85.50", f.txtRealSumPrice.Text)
        f.ToolSave.PerformClick()
        ' The manual amount, not the computed 100, is saved as the bill's received total.
        Assert.Equal(85.5, CDbl(Bill(f.mskNO.Text)("RealSumPrice")))

        ' The rebate dialog sets the client's rate that the automatic discount uses.
        OnForm(Of Client.Rebate)(Sub(m)
                                     ' These dialog actions are handed to OnForm before the menu
                                     ' click that opens the rebate dialog. They set Client1's rate
                                     ' to 0.8, then save and close.
                                     For Each r As DataGridViewRow In m.dtgView.Rows
                                         If r.Cells("客户编号").Value.ToString = Client1 Then r.Cells("折扣率").Value = 0.8
                                     Next
                                     m.btnSave.PerformClick()
                                     m.btnClose.PerformClick()
                                 End Sub)
        f.打折率设置ToolStripMenuItem.PerformClick()
        Try
            ' The new rate is stored on the client, and the automatic discount now gives 100 × 0.8
            ' = 80.
            Assert.Equal(0.8, CDbl(Sql("select Rebate from b_Client where ClientNo=@p0", Client1).Rows(0)(0)))
            f.进行打打折ToolStripMenuItem.PerformClick()
            Assert.Equal("80.00", f.txtRealSumPrice.Text)
        Finally
            ' The rate is put back to 0.9 because Client1 is shared with every other test that
            ' expects 0.9.
            Sql("update b_Client set Rebate=0.9 where ClientNo=@p0", Client1)
        End Try
    End Sub

    <Fact>
    Public Sub PickersAndTypedNumbersFillTheSale()
        Dim f As ShopSale.ShopSale = Open()
        ' The client picker is given its actions first. It searches for Client1 and confirms the
        ' found row.
        OnForm(Of Client.ClientManager)(Sub(m)
                                            m.txtFind.Text = Client1
                                            m.btnFind.PerformClick()
                                            m.btnOK.PerformClick()
                                        End Sub)
        f.Activate()
        ' Focus goes to the client box before ToolSelect, so the picked client fills the client
        ' number, name and link man.
        f.mskClientNo.Focus()
        f.ToolSelect.PerformClick()
        Assert.Equal(New String() {Client1, "散客", "李四"}, New String() {f.mskClientNo.Text, f.txtClientName.Text, f.txtLinkMan.Text})

        f.新增行ToolStripMenuItem.PerformClick()
        f.dtgView.Focus()
        ' A cell of the new row is made current before the product picker runs. Picking P2 with a
        ' count of 3 then fills that row's number, name, unit and quantity.
        f.dtgView.CurrentCell = f.dtgView.Rows(0).Cells("单价")
        OnForm(Of Product.ProductManager)(Sub(m)
                                              m.txtFind.Text = P2
                                              m.btnFind.PerformClick()
                                              m.numCount.Value = 3
                                              m.btnOK.PerformClick()
                                          End Sub)
        f.选择ToolStripMenuItem.PerformClick()
        Dim r As DataGridViewRow = f.dtgView.Rows(0)
        Assert.Equal(New Object() {P2, "门店二", "件", 3.0}, New Object() {r.Cells("产品编号").Value, r.Cells("产品名称").Value, r.Cells("单位").Value, r.Cells("数量").Value})

        ' A typed product number is looked up; a negative quantity shows red.
        f.ToolAddRow.PerformClick()
        ' A product number typed in the grid is looked up to fill the name. A negative quantity
        ' turns the whole row's text red.
        TypeCell(f.dtgView, 1, "产品编号", P1)
        TypeCell(f.dtgView, 1, "数量", "-1")
        Assert.Equal(New Object() {"门店一", Color.Red}, New Object() {f.dtgView.Rows(1).Cells("产品名称").Value, f.dtgView.Rows(1).DefaultCellStyle.ForeColor})
        ' The confirmation is answered Yes, so the red P1 row is removed and only the P2 row is
        ' left.
        Answer(DialogResult.Yes)
        f.删除行ToolStripMenuItem1.PerformClick()
        Assert.Equal(P2, f.dtgView.Rows.Cast(Of DataGridViewRow).Single.Cells("产品编号").Value)
    End Sub

    <Fact>
    Public Sub LeatherColumnsShowWhenSwitchedOn()
        Data()
        ' Any leftover property row of P1 is removed first so reruns do not insert a duplicate.
        Sql("delete from b_ProductLeatherProperty where ProductNo=@p0", P1)
        Sql("insert into b_ProductLeatherProperty (ProductNo,Specification,Color) values (@p0,'0.9mm','黑')", P1)
        ' The setting is switched off again in Finally, because other tests expect the leather
        ' columns to be absent.
        Sql("update b_SystemSet set SetValue=1 where SetName='ShowLeatherProperty'")
        Try
            Dim f As ShopSale.ShopSale = Open()
            Fill(f, P1, "1", "1")
            Assert.Equal(New Object() {"0.9mm", "黑"}, New Object() {f.dtgView.Rows(0).Cells("规格").Value, f.dtgView.Rows(0).Cells("颜色").Value})
        Finally
            Sql("update b_SystemSet set SetValue=0 where SetName='ShowLeatherProperty'")
        End Try
        ' With the setting off, a newly opened form has no specification column at all.
        Assert.False(Open().dtgView.Columns.Contains("规格"))
    End Sub

    <Fact>
    Public Sub EmptyOrWrongFieldsAreRefused()
        Dim f As ShopSale.ShopSale = Open()
        ' A sale without lines is refused with a single message.
        Fill(f)
        f.ToolSave.PerformClick()
        Assert.Equal(New String() {"没有要保存的行项目。"}, Messages.ToArray)

        ' A wrong client, a number of another department and an unknown product: nothing is saved.
        Fill(f, "NOSUCH", "1", "1")
        ' Focus loss on an unknown client marks the box with an error and clears the client name.
        f.mskClientNo.Text = "NOSUCH"
        Raise(f.mskClientNo, "OnLostFocus")
        Assert.Equal(New String() {"此客户编号无效。", ""}, New String() {f.ErrPro.GetError(f.mskClientNo), f.txtClientName.Text})
        ' A number whose first two digits differ from the user's department 01 is flagged as soon
        ' as it is typed.
        f.mskNO.Text = "9900000001"
        Assert.Equal("单号的前两位必需为：01", f.ErrPro.GetError(f.mskNO))
        ' Saving re-checks the client and each line and marks every wrong field, so no bill with
        ' that number reaches c_OutBill.
        f.ToolSave.PerformClick()
        Assert.Equal("无效的客户编号。", f.ErrPro.GetError(f.mskClientNo))
        Assert.Equal("此行的产品编号无效，在产品库中不存在。", f.dtgView.Rows(0).Cells("产品名称").ErrorText)
        Assert.Equal(0, Sql("select No from c_OutBill where No='9900000001'").Rows.Count)

        ' A row with no quantity is refused too; a blank row is dropped.
        TypeCell(f.dtgView, 0, "产品编号", P1)
        ' A quantity of 0 counts as not entered. The blank row added next is dropped on save,
        ' leaving one row.
        TypeCell(f.dtgView, 0, "数量", "0")
        f.ToolAddRow.PerformClick()
        f.mskClientNo.Text = Client1
        ' A fresh valid number and client are set, so the refusal now rests on the zero quantity
        ' alone.
        Raise(f.mskNO, "OnDoubleClick")
        f.ToolSave.PerformClick()
        Assert.Equal(1, f.dtgView.Rows.Count)
        Assert.Equal("数量没有输入。", f.dtgView.Rows(0).Cells("数量").ErrorText)
        Assert.Null(Bill(f.mskNO.Text))
    End Sub

    <Fact>
    Public Sub AuditUnauditMarkProcessedAndUndo()
        Dim f As ShopSale.ShopSale = Open()
        Dim no As String = Saved(f)
        ' Audit stores the status and user, shows the pic, disables saving and auditing, and
        ' enables undoing the audit.
        f.审核ToolStripMenuItem.PerformClick()
        Assert.Equal(New String() {"审核成功。此单据不能再修改。"}, Messages.ToArray)
        Assert.Equal(New Object() {"已审核", "admin"}, New Object() {Bill(no)("Auditing"), Bill(no)("AuditingUserNo")})
        Assert.True(f.pic.Visible)
        Assert.Equal(New Boolean() {False, False, True}, New Boolean() {f.ToolSave.Enabled, f.审核ToolStripMenuItem.Enabled, f.反审核ToolStripMenuItem.Enabled})

        ' The processed mark is written both to the bill and to txtComp, and undoing it clears
        ' both.
        f.设置已处理ToolStripMenuItem1.PerformClick()
        Assert.StartsWith("已处理［admin", Bill(no)("Complete").ToString)
        Assert.Equal("已处理［admin］", f.txtComp.Text)
        f.反处理ToolStripMenuItem2.PerformClick()
        Assert.Equal(New String() {"", ""}, New String() {Bill(no)("Complete").ToString, f.txtComp.Text})

        ' Undoing the audit clears the audit date, hides the pic and enables saving again.
        f.反审核ToolStripMenuItem.PerformClick()
        Assert.True(IsDBNull(Bill(no)("AuditingDate")))
        Assert.False(f.pic.Visible)
        Assert.True(f.ToolSave.Enabled)
    End Sub

    <Fact>
    Public Sub RedReversalOfAnAuditedSaleOpensTheOutBill()
        Dim f As ShopSale.ShopSale = Open()
        Dim no As String = Saved(f)
        ' A red reversal needs an audited sale, so before the audit only the refusal message
        ' appears.
        f.生成ToolStripMenuItem1.PerformClick()
        Assert.Equal(New String() {"当前的单据没有被审核，不能自动生成红字冲帐。"}, Messages.ToArray)
        f.审核ToolStripMenuItem.PerformClick()
        Messages.Clear()
        ' After the audit, the reversal creates a new out bill and opens it in its own form.
        f.生成ToolStripMenuItem1.PerformClick()
        Pump()
        Assert.Equal(New String() {"自动生成完成，请核对并审核。"}, Messages.ToArray)
        Dim red As OutItem.OutBill = Application.OpenForms.OfType(Of OutItem.OutBill).Single
        Dim redNo As String = red.mskNO.Text
        Assert.NotEqual(no, redNo)
        ' The reversal copies the client, is dated today, notes the original number and negates
        ' the total: 67 becomes -67.
        Assert.Equal(New Object() {"红字冲帐。对应出库单为：" & no, -67.0, Client1, Date.Today}, New Object() {Bill(redNo)("Note"), Bill(redNo)("RealSumPrice"), Bill(redNo)("ClientNo"), CDate(Bill(redNo)("Date")).Date})
        ' Each line's quantity is negated too: 5 and 2 become -5 and -2.
        Assert.Equal(New Double() {-5.0, -2.0}, New Double() {Number(redNo, P1), Number(redNo, P2)})
        Assert.Equal(-2.0, CDbl(red.dtgView.Rows(1).Cells("数量").Value))
        ' The log names the new bill, not the reversed one.
        Assert.Equal(1, Sql("select * from b_SqlLog where LogText=@p0", "新增红字冲帐出库单［" & redNo & "］的条目。").Rows.Count)
    End Sub

    <Fact>
    Public Sub DeletedLinesLeaveTheGridTheTotalAndTheSavedSale()
        Dim f As ShopSale.ShopSale = Open()
        ' Three lines give 6 × 12 + 1 × 8 + 2 × 3 = 72 + 8 + 6 = 86.
        Dim no As String = Fill(f, P1, "6", "12", P2, "1", "8", P1, "2", "3")
        ' saved renders the stored lines as product|number ordered by number, followed by the
        ' header's received total.
        Dim saved = Function() String.Join(",", Joined("select ProductNo,Number from c_OutItems where OutBillNo=@p0 order by Number", no)) & " " & Bill(no)("RealSumPrice")
        ' The expected strings pair each confirmation with the shown total, and each save message
        ' with the stored lines and total. Dropping P2's 1 × 8 leaves 78, and dropping P1's 2 × 3
        ' then leaves 72.
        Assert.Equal({"确定要删除选择的［1］行记录吗？ 本销售金额合计：78.00 78.00", "保存完成。 " & P1 & "|2," & P1 & "|6 78",
                      "确定要删除当前行吗？ 本销售金额合计：72.00 72.00", "修改完成。 " & P1 & "|6 72", "修改完成。 " & P2 & "|1," & P1 & "|6 72"},
                     DeleteLinesAndSave(f.dtgView, f.删除行ToolStripMenuItem, f.ToolAddRow, f.ToolSave, P2, Function() f.lbSum.Text & " " & f.txtRealSumPrice.Text, saved))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSaleAndTheFormStartsAnew()
        Dim f As ShopSale.ShopSale = Open()
        Dim no As String = Saved(f)
        ' Declining the confirmation keeps the bill in place.
        Answer(DialogResult.No)
        f.废除当前单据ToolStripMenuItem.PerformClick()
        Assert.NotNull(Bill(no))
        ' After a cell is clicked, answering Yes deletes the header and its lines and clears the
        ' grid, number and totals.
        ClickCell(f.dtgView, 0, 0)
        Answer(DialogResult.Yes)
        f.废除当前单据ToolStripMenuItem.PerformClick()
        Assert.Null(Bill(no))
        Assert.Equal(0, Sql("select * from c_OutItems where OutBillNo=@p0", no).Rows.Count)
        Assert.Equal(New Object() {0, "", "本销售金额合计：0.00", "0.00"}, New Object() {f.dtgView.Rows.Count, f.mskNO.Text, f.lbSum.Text, f.txtRealSumPrice.Text})
        ' The next sale typed in the same form is a new one.
        Messages.Clear()
        ' A sale typed into the same form afterwards is saved as a new bill, not as an update of
        ' the deleted one.
        Assert.NotNull(Bill(Saved(f)))
    End Sub

    <Fact>
    Public Sub GotoAnotherSaleAndRefresh()
        ' The sale is saved in one form and loaded into a second form through the find dialog.
        Dim no As String = Saved(Open())
        Dim f As ShopSale.ShopSale = Open()
        OnForm(Of Meclass.FindDan)(Sub(m)
                                       m.txtNo.Text = no
                                       m.btnOK.PerformClick()
                                   End Sub)
        f.ToolGoto.PerformClick()
        Assert.Equal(New String() {no, "散客", "67.00", "本销售金额合计：67.00"}, New String() {f.mskNO.Text, f.txtClientName.Text, f.txtRealSumPrice.Text, f.lbSum.Text})
        Assert.Equal(2, f.dtgView.Rows.Count)
        ' After the stored note is changed directly, refresh shows the change, so it reloads from
        ' the database.
        Sql("update c_OutBill set Note='改天取货' where No=@p0", no)
        f.刷新ToolStripMenuItem.PerformClick()
        Assert.Equal("改天取货", f.txtNote.Text)
        OnForm(Of Meclass.FindDan)(Sub(m)
                                       ' An unknown number leaves a refusal message and keeps the
                                       ' sale already shown.
                                       m.txtNo.Text = "X" & no
                                       m.btnOK.PerformClick()
                                   End Sub)
        f.指定到入库单ToolStripMenuItem.PerformClick()
        Assert.Equal("无权查看此出库单［X" & no & "］。或没有此出库单号。", Messages.Last)
        Assert.Equal(no, f.mskNO.Text)
    End Sub

    <Fact>
    Public Sub PrintAndPreview()
        Dim f As ShopSale.ShopSale = Open()
        Dim no As String = Saved(f)
        ' Printing writes a file into the Print folder beside the test binaries. The count taken
        ' first tells the new file apart.
        Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Print")
        Dim before As Integer = If(IO.Directory.Exists(dir), IO.Directory.GetFiles(dir).Length, 0)
        f.ToolPrint.PerformButtonClick()
        Assert.Equal(before + 1, IO.Directory.GetFiles(dir).Length)
        ' The newest file by write time is the one just printed. It must name the report and the
        ' bill number.
        Dim printed As String = IO.File.ReadAllText(IO.Directory.GetFiles(dir).OrderBy(Function(p) IO.File.GetLastWriteTime(p)).Last)
        Assert.Contains("ReportOutBill", printed)
        Assert.Contains(no, printed)
        Dim shown As String = Nothing
        OnForm(Of Meclass.ReportView)(Sub(m)
                                          shown = m.CrystalReportViewer1.Controls(0).Text
                                          m.Close()
                                      End Sub)
        f.打印预览ToolStripMenuItem.PerformClick()
        ' The loop polls up to 40 times at 50 ms each, about 2 s, for the handler to capture the
        ' viewer's text.
        For i As Integer = 1 To 40
            If shown IsNot Nothing Then Exit For
            Threading.Thread.Sleep(50) : Pump()
        Next
        ' The preview shows P2's product name and raises no message.
        Assert.Contains("门店二", shown)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub DefaultValuesStartEachNewSale()
        Data()
        ' Defaults are stored per user under a key made from the trimmed user number. The old
        ' value is read first and written back in Finally.
        Dim key As String = Admin.UserNo.Trim & "门店销售默认值"
        Dim before As String = Meclass.Config.ConifgManager.ReadAppSettingsSection(Meclass.Config.ConifgManager.OpenConfigFile("Erp.config"), key)
        Try
            Dim f As ShopSale.ShopSale = Open()
            ' An unknown client is refused and nothing is kept.
            OnForm(Of ShopSale.DefaultSet)(Sub(m)
                                               ' OK with an unknown client is refused, and the
                                               ' error text is copied into Messages for the check
                                               ' below. A valid client with SS type and receipt is
                                               ' then accepted.
                                               m.mskClientNo.Text = "NOSUCH"
                                               m.btnOK.PerformClick()
                                               Messages.Add(m.ErrPro.GetError(m.mskClientNo))
                                               m.mskClientNo.Text = Client1
                                               m.cmbOutSortNo.SelectedValue = "SS"
                                               m.cmbReceivableNo.SelectedValue = "SS"
                                               m.btnOK.PerformClick()
                                           End Sub)
            f.默认值设置ToolStripMenuItem1.PerformClick()
            Assert.Equal(New String() {"此客户编号无效。"}, Messages.ToArray)
            ' A form opened afterwards starts with the stored client, its looked-up name, and SS
            ' as type and receipt.
            Dim g As ShopSale.ShopSale = Open()
            Assert.Equal(New Object() {Client1, "散客", "SS", "SS"}, New Object() {g.mskClientNo.Text, g.txtClientName.Text, g.cmbOutSortNo.SelectedValue, g.cmbReceivableNo.SelectedValue})
        Finally
            Meclass.Config.ConifgManager.WriteAppSettingsSection(Meclass.Config.ConifgManager.OpenConfigFile("Erp.config"), key, before)
        End Try
    End Sub

    <Fact>
    Public Sub CurrencyRateAndColumnLayout()
        Dim f As ShopSale.ShopSale = Open()
        ' With the starting currency, the rate box is hidden and holds 1.
        Assert.Equal(New Object() {False, "1"}, New Object() {f.txtRate.Visible, f.txtRate.Text})
        Dim usd As String = Unique("M")
        Sql("insert into b_MoneySort (No,MoneySortName,Sign,ExchangeRate,IsCurrent) values (@p0,'USD','$',6.5,0)", usd)
        OnForm(Of Meclass.MoneyExchangeRate)(Sub(m) m.btnCancel.PerformClick())
        f.汇率设置ToolStripMenuItem.PerformClick()
        ' Choosing a currency whose rate is 6.5 shows the rate box with that value. The 7 typed
        ' later is what gets saved.
        f.cmbMoneySortNo.SelectedValue = usd
        Assert.True(f.txtRate.Visible)
        Assert.Equal(6.5, CDbl(f.txtRate.Text))
        Dim no As String = Fill(f, P1, "1", "1")
        f.txtRate.Text = "7"
        f.ToolSave.PerformClick()
        Assert.Equal(New Object() {usd, 7.0}, New Object() {Bill(no)("MoneySortNo"), Bill(no)("ExchangeRate")})

        OnForm(Of ColumnsManager.ColumnsManager)(Sub(m)
                                                     ' The third row of the column settings is expected
                                                     ' to be the unit column, and the new width is waited
                                                     ' for with the same 2 s poll.
                                                     m.dtgSet.Rows(2).Cells("ColumnWidth").Value = 66
                                                     m.btnOK.PerformClick()
                                                 End Sub)
        f.ToolStripMenuItem2.PerformClick()
        For i As Integer = 1 To 40
            If f.dtgView.Columns("单位").Width = 66 Then Exit For
            Threading.Thread.Sleep(50) : Pump()
        Next
        Assert.Equal(66, f.dtgView.Columns("单位").Width)
        ' A newly opened form also gets width 66, so the layout is stored rather than applied only
        ' to the open form.
        Assert.Equal(66, Open().dtgView.Columns("单位").Width)
    End Sub
End Class
