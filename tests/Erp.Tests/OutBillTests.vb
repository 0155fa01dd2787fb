''' <summary>The out-bill form OutItem.OutBill, driven through its controls, and its red-bill costs.</summary>
Public Class OutBillTests
    Inherits ErpTest

    ''' <summary>
    ''' These are set once by Data and also read by OutItemShareTests, so every test in the process
    ''' shares these products and this client.
    ''' </summary>
    Friend Shared P1, P2, Client1 As String

    ''' <summary>Out type, receipt way, the user's employee, a client with rebate 0.9, two products with 100 in stock.</summary>
    Friend Shared Sub Data()
        ' After the first call P1 is set, so every later call returns here and the inserts run
        ' once.
        If P1 IsNot Nothing Then Exit Sub
        ' The out sort and the receivable way both use the number OB, and both are added only when
        ' the out sort is missing.
        If Sql("select OutSortNo from b_OutSort where OutSortNo='OB'").Rows.Count = 0 Then
            Sql("insert into b_OutSort (OutSortNo,OutSortName) values ('OB','销售出库')")
            Sql("insert into b_ReceivableSet (No,ReceivableName) values ('OB','现金')")
        End If
        ' The form picks the employee whose number is the user's.
        If Sql("select No from b_Employee where No='admin'").Rows.Count = 0 Then Sql("insert into b_Employee (No,Name,BmNo) values ('admin','管理员','01')")
        P1 = Unique("P") : P2 = Unique("P") : Client1 = Unique("C")
        Sql("insert into b_Product (No,ProductName,DwNo) values (@p0,'产品一','01'),(@p1,'产品二','02')", P1, P2)
        ' A client listed before it, so the rebate dialog does not start on its row (Rebate saves only rows left).
        Sql("insert into b_Client (ClientNo,ClientName,LinkMan,Rebate) values (@p0,'客户一','张三',0.9),(@p1,'客户零','',1)", Client1, Unique("0C"))
        ' An audited in-bill dated yesterday puts 100 of each product in stock at unit price 1.
        ' The audit tests ask for 1000 against this stock.
        Dim inNo As String = Unique("IN")
        Sql("insert into c_InBill (No,BmNo,Date,Auditing,AuditingDate,AuditingUserNo) values (@p0,'01',@p1,'已审核',@p1,'admin')", inNo, Date.Today.AddDays(-1))
        Sql("insert into c_InItems (InBillNo,ProductNo,Number,UnitPrice) values (@p0,@p1,100,1),(@p0,@p2,100,1)", inNo, P1, P2)
    End Sub



    Friend Shared Function Open(Optional ByVal no As String = Nothing) As OutItem.OutBill
        ' Data comes first, so the shared products and client exist before the form loads.
        Data()
        ' With a number the form opens that saved bill; without one it starts a new bill.
        Dim f As OutItem.OutBill = If(no Is Nothing, New OutItem.OutBill(Admin, Mc, Cnn), New OutItem.OutBill(Admin, no, Mc, Cnn))
        ' Show and Pump let the form's load handling run before the test reads or sets its
        ' controls.
        f.Show()
        Pump()
        Return f
    End Function

    ''' <summary>A new bill: the client typed, a generated number, lines of (product, number, price).</summary>
    Friend Shared Function Fill(ByVal f As OutItem.OutBill, ByVal ParamArray lines() As String) As String
        ' Typing the client number and raising OnLostFocus looks the client up, which fills the
        ' name and link man later checked as 客户一 and 张三.
        f.mskClientNo.Text = Client1
        Raise(f.mskClientNo, "OnLostFocus")
        f.cmbOutSortNo.SelectedValue = "OB"
        f.cmbReceivableNo.SelectedValue = "OB"
        f.cmbEmployeeNo.SelectedValue = "admin"
        ' Double-clicking the number field gives a generated bill number.
        ' EmptyOrWrongFieldsAreRefused raises it again to replace a typed number.
        Raise(f.mskNO, "OnDoubleClick")
        ' The lines come in threes, so their count must be a multiple of 3. A stray value makes
        ' lines(i + 1) or lines(i + 2) run past the array.
        For i As Integer = 0 To lines.Length - 1 Step 3
            f.ToolAddRow.PerformClick()
            ' ToolAddRow appends, so the new row is the last one.
            Dim r As Integer = f.dtgView.Rows.Count - 1
            TypeCell(f.dtgView, r, "产品编号", lines(i))
            TypeCell(f.dtgView, r, "数量", lines(i + 1))
            TypeCell(f.dtgView, r, "单价", lines(i + 2))
        Next
        ' The number is read before any save, and the tests find the saved bill under this same
        ' number.
        Return f.mskNO.Text.Trim
    End Function

    ''' <summary>A saved bill of 5 × 12 of P1 and 2 × 3.5 of P2 (67.00).</summary>
    Private Function Saved(ByVal f As OutItem.OutBill, Optional ByVal number As String = "5") As String
        ' The total is 5 × 12 + 2 × 3.5 = 60 + 7 = 67.00. With number 1000, the P1 line alone is
        ' 12000.
        Dim no As String = Fill(f, P1, number, "12", P2, "2", "3.5")
        f.ToolSave.PerformClick()
        Assert.Contains("保存完成。", Messages)
        ' The messages are cleared so that the caller's assertions see only what comes after the
        ' save.
        Messages.Clear()
        Return no
    End Function

    Private Function Bill(ByVal no As String) As DataRow
        Dim t As DataTable = Sql("select * from c_OutBill where No=@p0", no)
        ' This returns Nothing once the bill is gone, which the delete tests check with
        ' Assert.Null.
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
    End Function

    Private Function Number(ByVal no As String, ByVal product As String) As Double
        ' This sums over every line of the product. A product with no line gives a DBNull sum, and
        ' CDbl of that throws.
        Return CDbl(Sql("select sum(Number) from c_OutItems where OutBillNo=@p0 and ProductNo=@p1", no, product).Rows(0)(0))
    End Function

    <Fact>
    Public Sub NewBillIsSavedThenEditedAndSavedAgain()
        ' Opened from the main window's menu, as the user opens it.
        Data()
        ' The form is opened from MainFm's menu and then found as its only OutItem.OutBill MDI
        ' child; Single fails if there are none or several.
        Dim main As New Erp.MainFm(Admin, Mc, Cnn)
        main.Show()
        main.BillMenu.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "出库单").PerformClick()
        Pump()
        Dim f As OutItem.OutBill = main.MdiChildren.OfType(Of OutItem.OutBill).Single
        Dim no As String = Saved(f)
        Assert.Equal(New String() {"客户一", "张三", "本出库金额合计：67.00"}, New String() {f.txtClientName.Text, f.txtLinkMan.Text, f.lbSum.Text})
        ' The generated number starts with admin's department code, 01.
        Assert.StartsWith("01", no)
        Assert.Equal(New Object() {Client1, "OB", "OB", "admin", 67.0}, New Object() {Bill(no)("ClientNo"), Bill(no)("OutSortNo"), Bill(no)("ReceivableNo"), Bill(no)("EmployeeNo"), Bill(no)("RealSumPrice")})
        Assert.Equal(5.0, Number(no, P1))
        Assert.Equal(2.0, Number(no, P2))

        ' Raising row 0 from 5 to 6 makes the total 6 × 12 + 2 × 3.5 = 79. The second save reports
        ' only 修改完成, and the bill still has 2 lines, not 4.
        TypeCell(f.dtgView, 0, "数量", "6")
        f.txtNote.Text = "改过"
        f.ToolSave.PerformClick()
        Assert.Equal(New String() {"修改完成。"}, Messages.ToArray)
        Assert.Equal(New Object() {"改过", 79.0}, New Object() {Bill(no)("Note"), Bill(no)("RealSumPrice")})
        Assert.Equal(6.0, Number(no, P1))
        Assert.Equal(2, Sql("select * from c_OutItems where OutBillNo=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub DeletedLinesLeaveTheGridTheTotalAndTheSavedBill()
        Dim f As OutItem.OutBill = Open()
        ' The lines total 6 × 12 + 1 × 8 + 2 × 3 = 86. Dropping the P2 line leaves 78, and then
        ' dropping the 2 × 3 line leaves 72, as the expected texts show.
        Dim no As String = Fill(f, P1, "6", "12", P2, "1", "8", P1, "2", "3")
        Dim saved = Function() String.Join(",", Joined("select ProductNo,Number from c_OutItems where OutBillNo=@p0 order by Number", no)) & " " & Bill(no)("RealSumPrice")
        Assert.Equal({"确定要删除选择的［1］行记录吗？ 本出库金额合计：78.00 78.00", "保存完成。 " & P1 & "|2," & P1 & "|6 78",
                      "确定要删除当前行吗？ 本出库金额合计：72.00 72.00", "修改完成。 " & P1 & "|6 72", "修改完成。 " & P2 & "|1," & P1 & "|6 72"},
                     DeleteLinesAndSave(f.dtgView, f.删除行ToolStripMenuItem, f.ToolAddRow, f.ToolSave, P2, Function() f.lbSum.Text & " " & f.txtRealSumPrice.Text, saved))
    End Sub

    <Fact>
    Public Sub PickersAndTypedNumbersFillTheBill()
        Dim f As OutItem.OutBill = Open()
        ' A stale name is set first, to show that an unknown client number clears it and puts the
        ' error on the number field.
        f.txtClientName.Text = "旧"
        f.mskClientNo.Text = "NOSUCH"
        Raise(f.mskClientNo, "OnLostFocus")
        Assert.Equal("此客户编号无效。", f.ErrPro.GetError(f.mskClientNo))
        Assert.Equal("", f.txtClientName.Text)

        ' The client picker opens while a client field has the focus.
        OnForm(Of Client.ClientManager)(Sub(m)
                                            m.txtFind.Text = Client1
                                            m.btnFind.PerformClick()
                                            m.btnOK.PerformClick()
                                        End Sub)
        ' The link man field gets the focus so that ToolSelect opens the client picker. Picking
        ' fills the number, name and link man, and clears the error.
        f.Activate()
        f.txtLinkMan.Focus()
        f.ToolSelect.PerformClick()
        Assert.Equal(New String() {Client1, "客户一", "张三", ""}, New String() {f.mskClientNo.Text, f.txtClientName.Text, f.txtLinkMan.Text, f.ErrPro.GetError(f.mskClientNo)})

        ' The product picker fills the current row with the product and the count.
        f.ToolAddRow.PerformClick()
        ' The grid gets the focus with row 0 current, so the product picker writes into that row,
        ' taking numCount's 3 as the quantity.
        f.dtgView.Focus()
        f.dtgView.CurrentCell = f.dtgView.Rows(0).Cells("单价")
        OnForm(Of Product.ProductManager)(Sub(m)
                                              m.txtFind.Text = P2
                                              m.btnFind.PerformClick()
                                              m.numCount.Value = 3
                                              m.btnOK.PerformClick()
                                          End Sub)
        f.选择ToolStripMenuItem.PerformClick()
        Dim r As DataGridViewRow = f.dtgView.Rows(0)
        Assert.Equal(New Object() {P2, "产品二", "件", 3.0}, New Object() {r.Cells("产品编号").Value, r.Cells("产品名称").Value, r.Cells("单位").Value, r.Cells("数量").Value})

        ' A typed product number is looked up; an unknown one leaves the name empty and is flagged.
        f.ToolAddRow.PerformClick()
        ' Committing a typed product number looks up its name. A failed lookup sets the error text
        ' on the name cell.
        TypeCell(f.dtgView, 1, "产品编号", P1)
        Assert.Equal("产品一", f.dtgView.Rows(1).Cells("产品名称").Value)
        TypeCell(f.dtgView, 1, "产品编号", "NOSUCH")
        Assert.Equal("此行的产品编号无效，在产品库中不存在。", f.dtgView.Rows(1).Cells("产品名称").ErrorText)
        ' 删除行 takes the current row away, once confirmed.
        Answer(DialogResult.Yes)
        ' The Yes answer is given before the click, for the confirm dialog. The P1 row typed last
        ' is removed and P2's row stays.
        f.删除行ToolStripMenuItem.PerformClick()
        Assert.Equal(1, f.dtgView.Rows.Count)
        Assert.Equal(P2, f.dtgView.Rows(0).Cells("产品编号").Value)
    End Sub

    <Fact>
    Public Sub EmptyOrWrongFieldsAreRefused()
        Dim f As OutItem.OutBill = Open()
        ' With no lines, the save is refused even though the client is set and a number generated.
        Fill(f)
        f.ToolSave.PerformClick()
        Assert.Equal(New String() {"没有要保存的行项目。"}, Messages.ToArray)

        ' A wrong client, a number of another department and an unknown product: nothing is saved.
        Fill(f, "NOSUCH", "1", "1")
        ' Fill sets Client1, but the client number is overwritten with NOSUCH and the bill number
        ' with one starting 99, not 01. The prefix error shows as soon as the number is typed; the
        ' other errors show on save.
        f.mskClientNo.Text = "NOSUCH"
        f.mskNO.Text = "9900000001"
        Assert.Equal("单号的前两位必需为：01", f.ErrPro.GetError(f.mskNO))
        f.ToolSave.PerformClick()
        Assert.Equal("无效的客户编号。", f.ErrPro.GetError(f.mskClientNo))
        Assert.Equal("此行的产品编号无效，在产品库中不存在。", f.dtgView.Rows(0).Cells("产品名称").ErrorText)
        ' None of the errors lets a bill through: no bill carries the typed number.
        Assert.Equal(0, Sql("select No from c_OutBill where No='9900000001'").Rows.Count)

        ' A row with no quantity is refused too; a blank row is dropped.
        TypeCell(f.dtgView, 0, "产品编号", P1)
        ' Row 0 now has a valid product but quantity 0, and a blank row is added. The client and
        ' number are made valid again, so only the quantity stops the save.
        TypeCell(f.dtgView, 0, "数量", "0")
        f.ToolAddRow.PerformClick()
        f.mskClientNo.Text = Client1
        Raise(f.mskNO, "OnDoubleClick")
        f.ToolSave.PerformClick()
        ' The save drops the blank row, leaving one row, then refuses on the quantity.
        Assert.Equal(1, f.dtgView.Rows.Count)
        Assert.Equal("数量没有输入。", f.dtgView.Rows(0).Cells("数量").ErrorText)
        Assert.Null(Bill(f.mskNO.Text))
    End Sub

    <Fact>
    Public Sub DiscountsAndRebateRates()
        Dim f As OutItem.OutBill = Open()
        ' One line of 10 × 10 gives 100.00. The automatic discount applies Client1's rebate of 0.9
        ' for 90.00, and ToolStripMenuItem1 restores 100.00.
        Fill(f, P1, "10", "10")
        Assert.Equal("100.00", f.txtRealSumPrice.Text)
        f.进行打打折ToolStripMenuItem.PerformClick()
        Assert.Equal("90.00", f.txtRealSumPrice.Text)
        f.ToolStripMenuItem1.PerformClick()
        Assert.Equal("100.00", f.txtRealSumPrice.Text)
        ' The total stays read-only until the manual discount is chosen. Validating then writes
        ' the typed 85.5 with two decimals, and the save stores it.
        Assert.True(f.txtRealSumPrice.ReadOnly)
        f.手动打折ToolStripMenuItem.PerformClick()
        Assert.False(f.txtRealSumPrice.ReadOnly)
        f.txtRealSumPrice.Text = "85.5"
        Raise(f.txtRealSumPrice, "OnValidating", New System.ComponentModel.CancelEventArgs)
        Assert.Equal("85.50", f.txtRealSumPrice.Text)
        f.ToolSave.PerformClick()
        Assert.Equal(85.5, CDbl(Bill(f.mskNO.Text)("RealSumPrice")))

        ' The rebate dialog sets the client's rate that the automatic discount uses.
        OnForm(Of Client.Rebate)(Sub(m)
                                     ' This is set up before 打折率设置 opens the rebate dialog.
                                     ' Client1's rate becomes 0.8 and is saved.
                                     For Each r As DataGridViewRow In m.dtgView.Rows
                                         If r.Cells("客户编号").Value.ToString = Client1 Then r.Cells("折扣率").Value = 0.8
                                     Next
                                     m.btnSave.PerformClick()
                                     m.btnClose.PerformClick()
                                 End Sub)
        f.打折率设置ToolStripMenuItem.PerformClick()
        ' Client1 is shared by all tests, so its rate goes back to 0.9 even when an assertion
        ' fails.
        Try
            Assert.Equal(0.8, CDbl(Sql("select Rebate from b_Client where ClientNo=@p0", Client1).Rows(0)(0)))
            f.进行打打折ToolStripMenuItem.PerformClick()
            ' 100.00 × 0.8 = 80.00.
            Assert.Equal("80.00", f.txtRealSumPrice.Text)
        Finally
            Sql("update b_Client set Rebate=0.9 where ClientNo=@p0", Client1)
        End Try
    End Sub

    <Fact>
    Public Sub AuditChecksStockAndUnauditReopens()
        Dim f As OutItem.OutBill = Open()
        ' A request for 1000 of P1 is made against 100 in stock. The audit refuses, showing the
        ' amount as 1,000.00, leaves AuditingDate empty and keeps pic hidden.
        Dim no As String = Saved(f, "1000")
        f.审核ToolStripMenuItem.PerformClick()
        Assert.Contains("不够出库数量[1,000.00]", Messages.Single)
        Assert.True(IsDBNull(Bill(no)("AuditingDate")))
        Assert.False(f.pic.Visible)

        ' At quantity 1 the stock suffices, so the audit stores 已审核 and the user, shows pic and
        ' disables saving.
        TypeCell(f.dtgView, 0, "数量", "1")
        f.ToolSave.PerformClick()
        Messages.Clear()
        f.审核ToolStripMenuItem.PerformClick()
        Assert.Equal(New String() {"审核成功。此单据不能再修改。"}, Messages.ToArray)
        Assert.Equal(New Object() {"已审核", "admin"}, New Object() {Bill(no)("Auditing"), Bill(no)("AuditingUserNo")})
        Assert.True(f.pic.Visible)
        Assert.False(f.ToolSave.Enabled)
        ' An audited bill is neither changed nor deleted.
        Assert.False(OutItem.Share.DeleteOutBill(Admin, no, True, True, Mc, Cnn))
        ' Even admin, who holds DeleteMyselfOutBill, cannot delete an audited bill: DeleteOutBill
        ' returns False and the row stays.
        Assert.NotNull(Bill(no))

        ' Unauditing clears the date, hides pic and enables saving again.
        f.反审核ToolStripMenuItem.PerformClick()
        Assert.True(IsDBNull(Bill(no)("AuditingDate")))
        Assert.False(f.pic.Visible)
        Assert.True(f.ToolSave.Enabled)
    End Sub

    <Fact>
    Public Sub AuditChecksTheStockAgainstAllLinesOfAProduct()
        Dim f As OutItem.OutBill = Open()
        ' A product with 10 in stock, on two lines of 6.
        Dim p As String = Unique("P"), inNo As String = Unique("IN")
        Sql("insert into b_Product (No,ProductName,DwNo) values (@p0,'产品三','01')", p)
        Sql("insert into c_InBill (No,BmNo,Date,Auditing,AuditingDate,AuditingUserNo) values (@p0,'01',@p1,'已审核',@p1,'admin')", inNo, Date.Today.AddDays(-1))
        Sql("insert into c_InItems (InBillNo,ProductNo,Number,UnitPrice) values (@p0,@p1,10,1)", inNo, p)
        ' Each line of 6 fits the stock of 10 on its own, but the audit sums them to 12 and
        ' refuses.
        Dim no As String = Fill(f, p, "6", "1", p, "6", "1")
        f.ToolSave.PerformClick()
        Messages.Clear()
        f.审核ToolStripMenuItem.PerformClick()
        Assert.Contains("不够出库数量[12.00]", Messages.Single)
        Assert.True(IsDBNull(Bill(no)("AuditingDate")))
    End Sub

    <Fact>
    Public Sub MarkProcessedAndUndo()
        Dim f As OutItem.OutBill = Open()
        Dim no As String = Saved(f)
        ' Marking as handled needs an audited bill. After the audit, Complete holds the user and
        ' today's date, while txtComp shows only the user.
        f.设置已处理ToolStripMenuItem1.PerformClick()
        Assert.Equal("未审核的出库单［" & no & "］不能设置为已处理状态。", Messages.Single)
        f.审核ToolStripMenuItem.PerformClick()
        f.设置已处理ToolStripMenuItem1.PerformClick()
        Assert.StartsWith("已处理［admin｜" & Date.Today.ToString("yyyy-MM-dd"), Bill(no)("Complete").ToString)
        Assert.Equal("已处理［admin］", f.txtComp.Text)
        f.反处理ToolStripMenuItem2.PerformClick()
        ' Undoing writes an empty string into Complete, not DBNull.
        Assert.Equal("", Bill(no)("Complete"))
        Assert.Equal("", f.txtComp.Text)
    End Sub

    <Fact>
    Public Sub RedReversalWithItsCostsSetAndViewed()
        Dim f As OutItem.OutBill = Open()
        Dim no As String = Saved(f)
        f.审核ToolStripMenuItem.PerformClick()
        Messages.Clear()
        ' Generating opens a second OutBill form holding the reversal, found as the open form that
        ' is not f.
        f.生成ToolStripMenuItem1.PerformClick()
        Pump()
        Assert.Equal(New String() {"自动生成完成，请核对并审核。"}, Messages.ToArray)
        Dim red As OutItem.OutBill = Application.OpenForms.OfType(Of OutItem.OutBill).Single(Function(x) x IsNot f)
        Dim redNo As String = red.mskNO.Text
        ' Its note names the original bill, and the amounts are negated: −67 in all, −5 of P1, and
        ' −2 of P2 on row 1.
        Assert.Equal(New Object() {"红字冲帐。对应出库单为：" & no, -67.0}, New Object() {Bill(redNo)("Note"), Bill(redNo)("RealSumPrice")})
        Assert.Equal(-5.0, Number(redNo, P1))
        Assert.Equal(-2.0, CDbl(red.dtgView.Rows(1).Cells("数量").Value))

        ' Saving the red bill asks for the costs of its returned goods.
        Dim shown As String = Nothing
        ' This is set up before the red bill is saved, since that save brings up the cost dialog.
        ' Row 0 gets 8 and row 1 gets 2.5.
        OnForm(Of OutItem.RedBillCostSet)(Sub(m)
                                              m.dtgView.Rows(0).Cells("单位成本").Value = 8
                                              m.dtgView.Rows(1).Cells("单位成本").Value = 2.5
                                              m.btnSave.PerformClick()
                                          End Sub)
        red.ToolSave.PerformClick()
        ' The cost rows are waited for with up to 40 polls 50 ms apart, about 2 seconds, pumping
        ' messages in between.
        For i As Integer = 1 To 40
            If Sql("select * from c_RedOutBillCostList where OutBillNo=@p0", redNo).Rows.Count > 0 Then Exit For
            Threading.Thread.Sleep(50) : Pump()
        Next
        ' Ordering by UnitCost descending puts P1 at 8 before P2 at 2.5. The quantities are stored
        ' as positive 5 and 2.
        Dim costs As DataTable = Sql("select ProductNo,Number,UnitCost from c_RedOutBillCostList where OutBillNo=@p0 order by UnitCost desc", redNo)
        Assert.Equal(New Object() {P1, 5.0, 8.0}, costs.Rows(0).ItemArray)
        Assert.Equal(New Object() {P2, 2.0, 2.5}, costs.Rows(1).ItemArray)

        ' Viewed read-only; an ordinary bill has none.
        OnForm(Of OutItem.RedBillCostSet)(Sub(m)
                                              shown = m.dtgView.Rows.Count & "," & m.dtgView.ReadOnly.ToString & m.dtgView.Columns("单位成本").ReadOnly.ToString & m.btnSave.Enabled.ToString
                                              m.btnClose.PerformClick()
                                          End Sub)
        red.ToolStripMenuItem3.PerformClick()
        ' 2,FalseTrueFalse means 2 rows, the grid itself not read-only, its 单位成本 column read-only,
        ' and btnSave disabled.
        Assert.Equal("2,FalseTrueFalse", shown)
        Messages.Clear()
        ' On the original bill the same view is refused with a message.
        f.查看红字冲帐成本不能修改成本ToolStripMenuItem.PerformClick()
        Assert.Equal(New String() {"当前单据不是红字冲帐单据。"}, Messages.ToArray)

        ' A red bill that becomes ordinary again loses its costs.
        TypeCell(red.dtgView, 0, "数量", "5")
        TypeCell(red.dtgView, 1, "数量", "2")
        ' Positive quantities make the red bill ordinary again, and saving it deletes its cost
        ' rows.
        red.ToolSave.PerformClick()
        Assert.Equal(0, Sql("select * from c_RedOutBillCostList where OutBillNo=@p0", redNo).Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheBillAndTheFormStartsAnew()
        Dim f As OutItem.OutBill = Open()
        Dim no As String = Saved(f)
        ' A cost row is added to this ordinary bill, to show that deleting the bill removes such
        ' rows too.
        Sql("insert into c_RedOutBillCostList (OutBillNo,ProductNo,Number,UnitCost) values (@p0,@p1,1,1)", no, P1)
        ' Answering No keeps the bill.
        Answer(DialogResult.No)
        f.废除当前单据ToolStripMenuItem.PerformClick()
        Assert.NotNull(Bill(no))
        ClickCell(f.dtgView, 0, 0)
        Answer(DialogResult.Yes)
        f.废除当前单据ToolStripMenuItem.PerformClick()
        ' Answering Yes deletes the bill with its lines and cost rows, and empties the grid and
        ' both totals.
        Assert.Null(Bill(no))
        Assert.Equal(0, Sql("select * from c_OutItems where OutBillNo=@p0", no).Rows.Count + Sql("select * from c_RedOutBillCostList where OutBillNo=@p0", no).Rows.Count)
        Assert.Equal(New String() {"本出库金额合计：0.00", "0.00"}, New String() {f.lbSum.Text, f.txtRealSumPrice.Text})
        Assert.Equal(0, f.dtgView.Rows.Count)
        ' The next bill typed in the same form is a new one.
        Dim no2 As String = Saved(f)
        ' The emptied form takes a new bill and saves it.
        Assert.NotNull(Bill(no2))
    End Sub

    <Fact>
    Public Sub GotoAnotherBillAndRefresh()
        ' The bill is saved in one form and then reached from another through the FindDan dialog,
        ' which the ToolGoto click brings up.
        Dim no As String = Saved(Open())
        Dim f As OutItem.OutBill = Open()
        OnForm(Of Meclass.FindDan)(Sub(m)
                                       m.txtNo.Text = no
                                       m.btnOK.PerformClick()
                                   End Sub)
        f.ToolGoto.PerformClick()
        Assert.Equal(New String() {no, "客户一", "67.00"}, New String() {f.mskNO.Text, f.txtClientName.Text, f.txtRealSumPrice.Text})
        Assert.Equal(2, f.dtgView.Rows.Count)
        ' The note is changed directly in the database, and ToolRefresh reloads it.
        Sql("update c_OutBill set Note='电话改期' where No=@p0", no)
        f.ToolRefresh.PerformClick()
        Assert.Equal("电话改期", f.txtNote.Text)
        ' Opened with its number, as the shop sale opens a red bill.
        Assert.Equal("电话改期", Open(no).txtNote.Text)
        ' A number with X in front is not found: the message names it, and the form stays on the
        ' earlier bill.
        OnForm(Of Meclass.FindDan)(Sub(m)
                                       m.txtNo.Text = "X" & no
                                       m.btnOK.PerformClick()
                                   End Sub)
        f.指定到入库单ToolStripMenuItem.PerformClick()
        Assert.Equal("无权查看此出库单［X" & no & "］。或没有此出库单号。", Messages.Last)
        Assert.Equal(no, f.mskNO.Text)
    End Sub

    <Fact>
    Public Sub PrintAndPreview()
        Dim f As OutItem.OutBill = Open()
        Dim no As String = Saved(f)
        ' Printing writes one file into Print under the base directory. The newest file by write
        ' time is the one just made.
        Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Print")
        Dim before As Integer = If(IO.Directory.Exists(dir), IO.Directory.GetFiles(dir).Length, 0)
        f.ToolPrint.PerformButtonClick()
        Assert.Equal(before + 1, IO.Directory.GetFiles(dir).Length)
        Dim printed As String = IO.File.ReadAllText(IO.Directory.GetFiles(dir).OrderBy(Function(p) IO.File.GetLastWriteTime(p)).Last)
        Assert.Contains("ReportOutBill", printed)
        ' The amount 67 is written in capitals as MoneyConver gives it, led by 人民币大写.
        Assert.Contains("UpperJe = 人民币大写陆拾柒元整", printed)
        Assert.Contains(no, printed)
        Dim shown As String = Nothing
        ' The preview handler keeps the text of the viewer's first control and then closes. The
        ' loop below waits up to about 2 seconds for it.
        OnForm(Of Meclass.ReportView)(Sub(m)
                                          shown = m.CrystalReportViewer1.Controls(0).Text
                                          m.Close()
                                      End Sub)
        f.打印预览ToolStripMenuItem.PerformClick()
        For i As Integer = 1 To 40
            If shown IsNot Nothing Then Exit For
            Threading.Thread.Sleep(50) : Pump()
        Next
        Assert.Contains("产品二", shown)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub CurrencyRateAndColumnLayout()
        Dim f As OutItem.OutBill = Open()
        ' The rate box is hidden when the form opens. Choosing the inserted non-current currency,
        ' with rate 6.5, shows it.
        Assert.False(f.txtRate.Visible)
        Dim usd As String = Unique("M")
        Sql("insert into b_MoneySort (No,MoneySortName,Sign,ExchangeRate,IsCurrent) values (@p0,'USD','$',6.5,0)", usd)
        ' The exchange-rate dialog opened by 汇率设置 is cancelled at once.
        OnForm(Of Meclass.MoneyExchangeRate)(Sub(m) m.btnCancel.PerformClick())
        f.汇率设置ToolStripMenuItem.PerformClick()
        f.cmbMoneySortNo.SelectedValue = usd
        Assert.True(f.txtRate.Visible)
        Assert.Equal(6.5, CDbl(f.txtRate.Text))
        Dim no As String = Fill(f, P1, "1", "1")
        ' A typed rate of 7 replaces 6.5, and the bill stores it along with the currency number.
        f.txtRate.Text = "7"
        f.ToolSave.PerformClick()
        Assert.Equal(New Object() {usd, 7.0}, New Object() {Bill(no)("MoneySortNo"), Bill(no)("ExchangeRate")})

        OnForm(Of ColumnsManager.ColumnsManager)(Sub(m)
                                                     ' Row 2 of the settings is the 单位 column. Its width
                                                     ' of 77 reaches the grid after a wait and is kept,
                                                     ' so a newly opened form has it too.
                                                     m.dtgSet.Rows(2).Cells("ColumnWidth").Value = 77
                                                     m.btnOK.PerformClick()
                                                 End Sub)
        f.表格样式设置ToolStripMenuItem.PerformClick()
        For i As Integer = 1 To 40
            If f.dtgView.Columns("单位").Width = 77 Then Exit For
            Threading.Thread.Sleep(50) : Pump()
        Next
        Assert.Equal(77, f.dtgView.Columns("单位").Width)
        Assert.Equal(77, Open().dtgView.Columns("单位").Width)
    End Sub

    <Fact>
    Public Sub LeatherColumnsShowWhenSwitchedOn()
        Data()
        ' P1's leather properties are replaced and ShowLeatherProperty is set to 1; the Finally
        ' sets it back to 0.
        Sql("delete from b_ProductLeatherProperty where ProductNo=@p0", P1)
        Sql("insert into b_ProductLeatherProperty (ProductNo,Specification,Color) values (@p0,'1.2mm','棕')", P1)
        Sql("update b_SystemSet set SetValue=1 where SetName='ShowLeatherProperty'")
        Try
            Dim f As OutItem.OutBill = Open()
            Dim no As String = Saved(f)
            ' A form reopened on the saved bill shows the properties on P1's row, with 贝斯 empty.
            Dim r As DataGridViewRow = Open(no).dtgView.Rows.Cast(Of DataGridViewRow).First(Function(x) x.Cells("产品编号").Value.ToString = P1)
            Assert.Equal(New Object() {"1.2mm", "棕", ""}, New Object() {r.Cells("规格").Value, r.Cells("颜色").Value, r.Cells("贝斯").Value})
        Finally
            Sql("update b_SystemSet set SetValue=0 where SetName='ShowLeatherProperty'")
        End Try
        ' With the setting off again, the 规格 column is absent.
        Assert.False(Open().dtgView.Columns.Contains("规格"))
    End Sub
End Class
