''' <summary>
''' The libraries 001–012 without a form of their own: the receivable and payable ledgers, purchase
''' requisitions, employee rights, the daily cash count, BOMs, the transfer-list filter, the stock
''' count and the costing run.
''' </summary>
Public Class LibraryTests
    Inherits ErpTest


    ''' <summary>
    ''' Creates a b_bm row whose number and name are both the value Unique gives for D, so bills can
    ''' be set apart from department 01's.
    ''' </summary>
    Private Shared Function Department() As String
        Dim bm As String = Unique("D")
        Sql("insert into b_bm (BmNo,BmName) values (@p0,@p0)", bm)
        Return bm
    End Function

    ''' <summary>A bill of one product row: kind in, out, used (production use) or to (transfer from bm to toBm).</summary>
    Private Shared Function Bill(ByVal kind As String, ByVal bm As String, ByVal day As Date, ByVal product As String, ByVal number As Double, _
                                 Optional ByVal price As Double = 0, Optional ByVal audited As Boolean = True, Optional ByVal toBm As String = "") As String
        ' Each kind maps to its header table, department column, item table and item key column. A
        ' kind missing from the dictionary makes the indexer throw KeyNotFoundException.
        Dim t() As String = New Dictionary(Of String, String()) From {{"in", {"c_InBill", "BmNo", "c_InItems", "InBillNo"}}, _
            {"out", {"c_OutBill", "BmNo", "c_OutItems", "OutBillNo"}}, {"used", {"d_ManufactureUsedProduct", "SenderBmNo", "d_ManufactureUsedItems", "UsedNo"}}, _
            {"to", {"c_ToBill", "SenderBmNo", "c_ToItems", "ToBillNo"}}}(kind)
        Dim no As String = Unique("N")
        ' The header is always by admin. An audited bill gets an AuditingDate equal to its date,
        ' otherwise DBNull. CObj gives both branches of If the type Object.
        Sql("insert into " & t(0) & " (No," & t(1) & ",UserNo,Date,AuditingDate) values (@p0,@p1,'admin',@p2,@p3)", no, bm, day, If(audited, CObj(day), DBNull.Value))
        Sql("insert into " & t(2) & " (" & t(3) & ",ProductNo,Number) values (@p0,@p1,@p2)", no, product, number)
        ' Only in-bills carry a unit price, and price defaults to 0.
        If kind = "in" Then Sql("update c_InItems set UnitPrice=@p1 where InBillNo=@p0", no, price)
        ' In and out bills get exchange rate 1; used and transfer bills are left without one.
        If kind = "in" Or kind = "out" Then Sql("update " & t(0) & " set ExchangeRate=1 where No=@p0", no)
        ' For a transfer, bm is the sender and toBm the receiver: Bill("to", other, d, p, 3,
        ' toBm:=bm) moves 3 of p from other into bm.
        If kind = "to" Then Sql("update c_ToBill set ReceiveBmNo=@p1 where No=@p0", no, toBm)
        Return no
    End Function

    Private Shared Function NewProduct() As String
        Dim p As String = Unique("P")
        Sql("insert into b_Product (No,ProductName,DwNo) values (@p0,@p0,'01')", p)
        Return p
    End Function

    <Fact>
    Public Sub LedgerEntriesAreDeletedOnlyWithTheRight()
        ' Holds a ledger right but not a delete right.
        Dim clerk As Meclass.Share.Login = User("01", "NewReceiveList")
        Dim r As String = Guid.NewGuid.ToString, p As String = Guid.NewGuid.ToString
        Sql("insert into e_ReceivableReturnItems (RowGuid,OutBillNo,Date,UserNo,Money,ExchangeRate) values (@p0,'O1',getdate(),'admin',5,1)", r)
        Sql("insert into e_PayableReturnItems (RowGuid,InBillNo,Date,UserNo,Money,ExchangeRate) values (@p0,'I1',getdate(),'admin',5,1)", p)
        Assert.False(AccountReceivable.Share.ReceiveList.DeleteRowGuid(clerk, r, Mc, "O1", Cnn))
        Assert.False(AccountPayable.Share.PayableList.DeleteRowGuid(clerk, p, Mc, "I1", Cnn))
        ' Both ledgers refuse with the same message.
        Assert.Equal({"您没有权限做删除操作。", "您没有权限做删除操作。"}, Messages.ToArray)
        ' The refused delete left the row in place.
        Assert.Equal(1, Sql("select Money from e_ReceivableReturnItems where RowGuid=@p0", r).Rows.Count)
        Assert.True(AccountReceivable.Share.ReceiveList.DeleteRowGuid(Admin, r, Mc, "O1", Cnn))
        Assert.True(AccountPayable.Share.PayableList.DeleteRowGuid(Admin, p, Mc, "I1", Cnn))
        Assert.Equal(0, Sql("select Money from e_ReceivableReturnItems where RowGuid=@p0", r).Rows.Count)
        Assert.Equal(0, Sql("select Money from e_PayableReturnItems where RowGuid=@p0", p).Rows.Count)
    End Sub

    <Fact>
    Public Sub EachRightCheckAsksItsOwnKey()
        ' Pairs each right key with the check that should read it.
        Dim checks As New List(Of KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))) From {
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("NewReceiveList", Function(l) AccountReceivable.Share.ReceiveList.IsCanNewReceiveList(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("ToExcelReceiveList", Function(l) AccountReceivable.Share.ReceiveList.IsCanToExcelReceiveList(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("ListPayableList", Function(l) AccountPayable.Share.PayableList.IsCanListPayableList(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("PrintPayableList", Function(l) AccountPayable.Share.PayableList.IsCanPrintPayableList(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("NewEmployee", Function(l) Employee.Share.Impower.isCanCreateEmployee(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("DimissionEmployee", Function(l) Employee.Share.Impower.isCanDimissionSetEmployee(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("EditEmployee", Function(l) Employee.Share.Impower.isCanEditEmployee(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("CreateBom", Function(l) Bom.Share.IsCanCreateBomNO(l, Mc)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("PrintBom", Function(l) Bom.Share.IsCanPrintBomNO(l, Mc)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("DisposeBuyApplicationBill", Function(l) BuyApplication.Share.IsCanDisposal(l, Mc)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("StorageCount", Function(l) Storage.Share.Share.isCanSaveAndDeleteStorage(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("Costing", Function(l) ProductCost.Share.Impower.isCanCosting(l, Mc, Cnn)),
            New KeyValuePair(Of String, Func(Of Meclass.Share.Login, Boolean))("CostList", Function(l) ProductCost.Share.Impower.isCanListView(l, Mc, Cnn))}
        ' The user holds every second key; each check must answer for its own key alone.
        Dim held() As String = checks.Where(Function(c, i) i Mod 2 = 0).Select(Function(c) c.Key).ToArray
        ' Of the 13 checks, the user holds the 7 keys at even positions, starting with
        ' NewReceiveList and ListPayableList.
        Dim lg As Meclass.Share.Login = User("01", held)
        For Each c In checks
            ' Passes only when a check answers True exactly for a held key. Held and unheld keys
            ' alternate, so a check that reads a neighbouring key fails here.
            Assert.True(held.Contains(c.Key) = c.Value(lg), c.Key)
            ' Admin passes every check.
            Assert.True(c.Value(Admin), c.Key)
        Next
    End Sub

    Private Function Requisition(ByVal bm As String, ByVal employee As String, ByVal day As Date) As String
        Dim no As String = Unique("Q")
        ' EmployeeNo and UserNo are both set to employee, which makes the bill that user's own for
        ' the rights checks.
        Sql("insert into c_BuyApplicationBill (No,BmNo,EmployeeNo,UserNo,Date) values (@p0,@p1,@p2,@p2,@p3)", no, bm, employee, day)
        ' One item: 2 of P at 3.5.
        Sql("insert into c_BuyApplicationItems (BuyApplicationNo,ProductNo,Number,UnitPrice) values (@p0,'P',2,3.5)", no)
        Return no
    End Function

    <Fact>
    Public Sub RequisitionIsAuditedProcessedAndDeleted()
        Dim no As String = Requisition("01", "admin", Date.Today)
        ' An unaudited requisition cannot be marked processed.
        Assert.False(BuyApplication.Share.Disposal(Admin, no, True, True, Cnn))
        Assert.Contains("不能设置为已处理状态", Messages.Last)
        Assert.True(BuyApplication.Share.AuditingBuyApplicationBill(Admin, no, True, True, Cnn))
        Assert.True(BuyApplication.Share.IsAuditingBuyApplicationBill(no, Cnn))
        Assert.Equal("已审核", Sql("select Auditing from c_BuyApplicationBill where No=@p0", no).Rows(0)(0).ToString.Trim)
        ' A second audit is refused.
        Assert.False(BuyApplication.Share.AuditingBuyApplicationBill(Admin, no, True, True, Cnn))
        ' An audited requisition cannot be deleted; it must be unaudited first, as the end of the
        ' test does.
        Assert.False(BuyApplication.Share.DeleteBuyApplicationBill(Admin, no, True, True, Cnn))
        Assert.Contains("已审核，不能被删除", Messages.Last)
        Assert.True(BuyApplication.Share.Disposal(Admin, no, True, True, Cnn))
        ' The processed mark begins with the user and today's date in yyyy-MM-dd form.
        Assert.StartsWith("已处理［admin｜" & Date.Today.ToString("yyyy-MM-dd"), Sql("select CompleteBuy from c_BuyApplicationBill where No=@p0", no).Rows(0)(0).ToString)
        Assert.True(BuyApplication.Share.CancelDisposal(Admin, no, True, Cnn))
        ' Cancelling processing leaves CompleteBuy blank.
        Assert.Equal("", Sql("select CompleteBuy from c_BuyApplicationBill where No=@p0", no).Rows(0)(0).ToString.Trim)
        Assert.True(BuyApplication.Share.CancelAuditingBuyapplicationBill(Admin, no, True, Cnn))
        Assert.False(BuyApplication.Share.IsAuditingBuyApplicationBill(no, Cnn))
        ' Once unaudited, the bill can be deleted, and the delete removes both header and items.
        Assert.True(BuyApplication.Share.DeleteBuyApplicationBill(Admin, no, True, True, Cnn))
        Assert.Equal(0, Sql("select No from c_BuyApplicationBill where No=@p0", no).Rows.Count)
        Assert.Equal(0, Sql("select Number from c_BuyApplicationItems where BuyApplicationNo=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub RequisitionRightsPerOwnBillOwnDepartmentAndOtherDepartment()
        Dim other As String = Department()
        ' Has delete rights for own and same-department bills but none for another department's.
        Dim deleter As Meclass.Share.Login = User("01", "DeleteMyselfBuyApplicationBill", "DeleteMyBMBuyApplicationBill")
        ' Holds only the other-department audit right.
        Dim auditor As Meclass.Share.Login = User("01", "AuditingOtherBMBuyApplicationBill")
        Dim ex As New Exception
        ' own is the deleter's. mate is Admin's in department 01, so it is a colleague's bill to
        ' both users.
        Dim own As String = Requisition("01", deleter.UserNo, Date.Today), mate As String = Requisition("01", "admin", Date.Today)
        Dim far As String = Requisition(other, "admin", Date.Today)
        Assert.True(BuyApplication.Share.IsCanDeleteBuyApplicationBill(deleter, own, ex, Cnn))
        Assert.True(BuyApplication.Share.IsCanDeleteBuyApplicationBill(deleter, mate, ex, Cnn))
        ' Refused because the bill belongs to another department; the row survives.
        Assert.False(BuyApplication.Share.DeleteBuyApplicationBill(deleter, far, True, True, Cnn))
        Assert.Equal("无权删除其他部门的采购申请单［" & far & "］。", Messages.Last)
        Assert.Equal(1, Sql("select No from c_BuyApplicationBill where No=@p0", far).Rows.Count)
        ' own now names a bill of the auditor's own, to test the own-bill audit refusal.
        own = Requisition("01", auditor.UserNo, Date.Today)
        Assert.False(BuyApplication.Share.IsCanAuditingBuyApplicationBill(auditor, own, ex, Cnn))
        Assert.Equal("无权审核自己的采购申请单［" & own & "］。", ex.Message)
        Assert.False(BuyApplication.Share.IsCanAuditingBuyApplicationBill(auditor, mate, ex, Cnn))
        Assert.Equal("无权审核本部门中其他人员的采购申请单［" & mate & "］。", ex.Message)
        ' The one right the auditor holds lets it audit the other department's bill.
        Assert.True(BuyApplication.Share.AuditingBuyApplicationBill(auditor, far, True, True, Cnn))
        ' An unknown number is refused as not existing, even for Admin.
        Assert.False(BuyApplication.Share.IsCanDeleteBuyApplicationBill(Admin, "none", ex, Cnn))
        Assert.Equal("［none］不存在。", ex.Message)
    End Sub

    <Fact>
    Public Sub AuditInACostedPeriodDropsThePeriodsOnlyWhenAskedAndAllowed()
        Dim no As String = Requisition("01", "admin", #3/5/2002#)
        ' Holds audit rights for own and department bills but, as the refusal below shows, no
        ' costing right.
        Dim auditor As Meclass.Share.Login = User("01", "AuditingMyselfBuyApplicationBill", "AuditingMyBMBuyApplicationBill")
        Try
            ' A costing dated 3/10 covers the bill of 3/5, so IsInCostCountDate reports that date
            ' as costed.
            Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values (@p0,'P',1,1)", #3/10/2002#)
            Assert.True(ProductCost.Share.Cost.IsInCostCountDate(#3/5/2002#, Mc, Cnn))
            Answer(DialogResult.No)
            ' Declining the question refuses the audit.
            Assert.False(BuyApplication.Share.AuditingBuyApplicationBill(Admin, no, True, True, Cnn))
            Assert.Contains("已核算过的期间内", Messages.Last)
            Answer(DialogResult.Yes)
            ' Agreeing is not enough without the costing right, because dropping the periods is a
            ' costing action.
            Assert.False(BuyApplication.Share.AuditingBuyApplicationBill(auditor, no, True, True, Cnn))
            Assert.Equal("您没有成本核算的权限。所以不能做此删除操作。", Messages.Last)
            Answer(DialogResult.Yes)
            Assert.True(BuyApplication.Share.AuditingBuyApplicationBill(Admin, no, True, True, Cnn))
            ' Agreeing with the right deletes the costing rows dated on or after the bill, here
            ' the 3/10 one.
            Assert.Equal(0, Sql("select Date from b_CostList where Date>=@p0", #3/5/2002#).Rows.Count)
            Assert.False(ProductCost.Share.Cost.IsInCostCountDate(#3/5/2002#, Mc, Cnn))
            ' A costing later on the same day, at 6 PM, still covers the bill for the unaudit.
            Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values (@p0,'P',1,1)", #3/5/2002 6:00:00 PM#)
            Answer(DialogResult.No)
            Assert.False(BuyApplication.Share.CancelAuditingBuyapplicationBill(Admin, no, True, Cnn))
            Assert.True(BuyApplication.Share.IsAuditingBuyApplicationBill(no, Cnn))
            Answer(DialogResult.Yes)
            Assert.True(BuyApplication.Share.CancelAuditingBuyapplicationBill(Admin, no, True, Cnn))
            Assert.False(BuyApplication.Share.IsAuditingBuyApplicationBill(no, Cnn))
        Finally
            ' Clears every costing row this test could leave, even after a failed assertion.
            Sql("delete from b_CostList where Date>=@p0", #3/1/2002#)
        End Try
    End Sub

    <Fact>
    Public Sub ListFiltersKeepOnlyTheBillsTheUserMaySee()
        Dim other As String = Department()
        ' Holds own and department list rights for requisitions and transfers, but none for other
        ' departments.
        Dim mine As Meclass.Share.Login = User("01", "ListMyselfBuyApplicationBill", "ListMyBMBuyApplicationBill", "ListMyselfToBill", "ListMyBMToBill")
        ' Holds only the other-department list rights.
        Dim far As Meclass.Share.Login = User("01", "ListOtherBMBuyApplicationBill", "ListOtherBMToBill")
        Dim bills As New List(Of String)
        ' Each pair gives a department and a user. A requisition and then a transfer are added for
        ' each, so requisitions sit at even indexes and transfers at odd ones.
        For Each b As String() In New String()() {New String() {"01", mine.UserNo}, New String() {"01", far.UserNo}, New String() {other, "admin"}}
            bills.Add(Requisition(b(0), b(1), Date.Today))
            bills.Add(Bill("to", b(0), Date.Today, "P", 1))
            ' Bill always writes admin as UserNo, so the transfer's user is set here.
            Sql("update c_ToBill set UserNo=@p1 where No=@p0", bills.Last, b(1))
        Next
        ' The outer where keeps only the six bills made above, so the filter's effect can be read
        ' off their indexes.
        Dim req As String = "select No from (select c_BuyApplicationBill.No, b_users.UserName as 申请人, b_bm.BmName as 申请部门 from c_BuyApplicationBill left outer join b_users on c_BuyApplicationBill.EmployeeNo=b_users.UserNo left outer join b_bm on c_BuyApplicationBill.BmNo=b_bm.BmNo) as t where No in (@p0,@p1,@p2,@p3,@p4,@p5)"
        Dim tos As String = "select No from (select c_ToBill.No, b_users.UserName as 操作员, b_bm.BmName as 发货部门 from c_ToBill left outer join b_users on c_ToBill.UserNo=b_users.UserNo left outer join b_bm on c_ToBill.SenderBmNo=b_bm.BmNo) as t where No in (@p0,@p1,@p2,@p3,@p4,@p5)"
        ' Runs a filtered query with all six numbers as parameters, then maps each returned No,
        ' trimmed, back to its index in bills, sorted.
        Dim seen = Function(q As String) Sql(q, bills.Cast(Of Object).ToArray).Rows.Cast(Of DataRow).Select(Function(r) bills.IndexOf(r(0).ToString.Trim)).OrderBy(Function(i) i).ToArray
        ' Rows: 0/1 the user's own, 2/3 a colleague's, 4/5 another department's (requisition/transfer).
        Assert.Equal({0, 2}, seen(BuyApplication.Share.SqlAddListImpowerWhere(mine, req)))
        ' Transfers follow the same rule as requisitions: the user's own and a colleague's, not
        ' the other department's.
        Assert.Equal({1, 3}, seen(ToItemList.Share.SqlAddListImpowerWhere(mine, tos)))
        ' The other-department right alone hides the user's own bills and shows only the other
        ' department's.
        Assert.Equal({4}, seen(BuyApplication.Share.SqlAddListImpowerWhere(far, req)))
        Assert.Equal({5}, seen(ToItemList.Share.SqlAddListImpowerWhere(far, tos)))
        ' Admin sees all three requisitions; no transfer index appears because this query reads
        ' only requisitions.
        Assert.Equal({0, 2, 4}, seen(BuyApplication.Share.SqlAddListImpowerWhere(Admin, req)))
    End Sub

    <Fact>
    Public Sub CashCountOfOneUsersDayIsSavedOnce()
        ' The count is taken for u on a day three days back.
        Dim u As String = User("01").UserNo, day As Date = Date.Today.AddDays(-3)
        Dim credit As String = Unique("R"), cash As String = Unique("R"), owed As String = Unique("Y")
        ' credit is a receivable way of the owing sort; cash is one of the cash sort.
        Sql("insert into b_ReceivableSet (No,ReceivableName,SortName) values (@p0,@p0,'纳入未收款管理方式'),(@p1,@p1,'现金')", credit, cash)
        ' The first start's 现金 way (01) is paid on the spot; the one made here is left owing.
        Sql("insert into b_PayableSet (No,PayableName,SortName) values (@p0,@p0,'纳入应付款管理方式')", owed)
        ' Each row gives the receivable way, RealSumPrice, exchange rate and audited flag: 800
        ' cash at 1, 100 on credit at 2, and 999 cash left unaudited.
        For Each s As Object() In New Object()() {New Object() {cash, 800, 1, True}, New Object() {credit, 100, 2, True}, New Object() {cash, 999, 1, False}}
            Dim no As String = Bill("out", "01", day, "P", 1, audited:=s(3))
            Sql("update c_OutBill set UserNo=@p1,ReceivableNo=@p2,RealSumPrice=@p3,ExchangeRate=@p4 where No=@p0", no, u, s(0), s(1), s(2))
        Next
        For Each s As String In {"01", owed}
            ' Two in-bills of 3 at 100 each: one paid through way 01, one left owing.
            Sql("update c_InBill set UserNo=@p1,PayableNo=@p2 where No=@p0", Bill("in", "01", day, "P", 3, 100), u, s)
        Next
        ' A payable return of 50 on the day.
        Sql("insert into e_PayableReturnItems (InBillNo,Date,UserNo,Money,ExchangeRate) values ('I',@p0,@p1,50,1)", day, u)
        ' A receivable return at 15:00 still falls on the day.
        Sql("insert into e_ReceivableReturnItems (OutBillNo,Date,UserNo,Money,ExchangeRate) values ('O',@p0,@p1,150,1)", day.AddHours(15), u)
        Dim count As New CashAccount.Share.CashAccountCount(Admin, day, u, Mc, Cnn)
        count.Start()
        ' Sales 1000 = 800×1 + 100×2, with the unaudited 999 left out. Receivable 200 = 100×2.
        ' Cash paid 350 = 3×100 through way 01 plus the 50 return, with the owed in-bill excluded.
        ' Cash gathered 150. Current count 1000 − 200 − 350 + 150 = 600.
        Assert.Equal({1000.0, 200, 350, 150, 600}, {count.GetSaleSum, count.GetAccountReceivable, count.GetCashPayment, count.GetCashGathering, count.CurrentCount})
        Assert.True(count.SaveData())
        ' Saving again for the same user and day keeps one row rather than adding a second.
        Assert.True(count.SaveData())
        Dim rows As DataTable = Sql("select SaleSum,AccountReceivable,CashPayment,CashGathering,CountDate from c_cashlist where UserNo=@p0", u)
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal({1000.0, 200, 350, 150}, rows.Rows(0).ItemArray.Take(4).Select(Function(v) CDbl(v)).ToArray)
        ' The row's CountDate is the counted day.
        Assert.Equal(day, CDate(rows.Rows(0)(4)))
        ' DeleteData removes the saved row for that user and day.
        Assert.True(CashAccount.Share.CashAccountCount.DeleteData(day, u, Mc, Cnn))
        Assert.Equal(0, Sql("select UserNo from c_cashlist where UserNo=@p0", u).Rows.Count)
    End Sub

    <Fact>
    Public Sub BomIsDeletedOnlyWithTheRight()
        ' A fresh product number doubles as the BOM number.
        Dim bomNo As String = NewProduct()
        Sql("insert into d_BomManufacture (No) values (@p0)", bomNo)
        Sql("insert into d_BomList (BomNo,ProductNo,Number) values (@p0,'M1',2),(@p0,'M2',3)", bomNo)
        ' The rights to create and update BOMs do not include deleting them.
        Assert.False(Bom.Share.DeleteBomNo(bomNo, User("01", "CreateBom", "UpdateBom"), True, Mc, Cnn))
        Assert.Equal("您无权删除产品BOM结构。", Messages.Last)
        Assert.Equal(2, Sql("select Number from d_BomList where BomNo=@p0", bomNo).Rows.Count)
        Assert.True(Bom.Share.DeleteBomNo(bomNo, Admin, True, Mc, Cnn))
        Assert.Equal(0, Sql("select Number from d_BomList where BomNo=@p0", bomNo).Rows.Count)
        ' Admin's delete removes both the component rows and the header.
        Assert.Equal(0, Sql("select No from d_BomManufacture where No=@p0", bomNo).Rows.Count)
    End Sub

    <Fact>
    Public Sub StorageCountOverInOutTransferAndProductionUse()
        Dim bm As String = Department(), other As String = Department(), p As String = NewProduct()
        ' Bills are dated before, and the count ends at point, yesterday, so the count is over and
        ' can be saved as a stock point.
        Dim before As Date = Date.Today.AddDays(-2), point As Date = Date.Today.AddDays(-1)
        Bill("in", bm, before, p, 100)
        Bill("out", bm, before, p, 15)
        ' Unaudited, so no count includes it.
        Bill("out", bm, before, p, 50, audited:=False)
        Bill("used", bm, before, p, 5)
        ' A transfer from other into bm, which counts as transfer-in for bm.
        Bill("to", other, before, p, 3, toBm:=bm)
        Bill("to", bm, before, p, 8, toBm:=other)
        ' Another department's stock, which only the all-department count below sees.
        Bill("in", other, before, p, 1000)
        ' Counts bm from 2000-01-01 to point.
        Dim first As New Storage.Share.StorageCount(Admin, bm, #1/1/2000#, point, Mc, Cnn)
        first.Start()
        ' Current = last 0 + in 100 − out 15 − used 5 + transfer-in 3 − transfer-out 8 = 75. The
        ' unaudited 50 and the other department's 1000 are not counted.
        Assert.Equal({0.0, 100, 15, 5, 3, 8, 75}, {first.LastNumber(p), first.InNumber(p), first.OutNumber(p), first.ManufactureUsedNumber(p), first.ToInNumber(p), first.ToOutNumber(p), first.CurrentNumber(p)})
        ' Holds CostList but not the right to save a stock point.
        Dim clerk As New Storage.Share.StorageCount(User(bm, "CostList"), bm, #1/1/2000#, point, Mc, Cnn)
        clerk.Start()
        Assert.False(clerk.SaveCurrentStorage())
        Assert.Equal("您没有权限保存库存点。", Messages.Last)
        Assert.True(first.SaveCurrentStorage())
        ' The saved stock point holds 75 for bm and p.
        Assert.Equal(75.0, CDbl(Sql("select Storage from b_StorageOfBm where BmNo=@p0 and ProductNo=@p1", bm, p).Rows(0)(0)))
        Assert.Equal(point, CDate(Storage.Share.Share.GetLastStorageTable(bm, Mc, Cnn).Rows(0)("库存点时间")))
        ' The next count starts from the stock point and adds today's bills.
        Bill("in", bm, Date.Today, p, 10)
        ' Without dates, the count starts at the latest stock point, so LastDate is point.
        Dim later As New Storage.Share.StorageCount(Admin, bm, Mc, Cnn)
        Assert.Equal(point, later.LastDate)
        later.Start()
        later.FillFullClassName()
        ' 75 from the stock point plus today's 10 in gives 85.
        Assert.Equal({75.0, 10, 85}, {later.LastNumber(p), later.InNumber(p), later.CurrentNumber(p)})
        ' A count that reaches today cannot be saved as a stock point.
        Assert.False(later.SaveCurrentStorage())
        Assert.Contains("不能将当天的库存情况保存到库存点", Messages.Last)
        Assert.Equal(85.0, New Storage.Share.StorageCountForBmInProductNo(bm, p, Date.Today, Admin, Mc, Cnn).StorageNumber())
        ' At point, the per-product count gives the saved 75.
        Assert.Equal(75.0, New Storage.Share.StorageCountForBmInProductNo(bm, p, point, Admin, Mc, Cnn).StorageNumber())
        ' ALL sums every department: bm's 85 plus other's 1000 + 8 − 3 = 1005, giving 1090.
        Assert.Equal(1090.0, New Storage.Share.StorageCountForBmInProductNo("ALL", p, Date.Today, Admin, Mc, Cnn).StorageNumber())
        ' Deleting the point leaves bm with no stock point.
        Assert.True(later.DeleteStorageOnThisDate(point, bm))
        Assert.Equal(0, Storage.Share.Share.GetLastStorageTable(bm, Mc, Cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub StockLimitsAreComparedWithTheCompanysStock()
        Dim p As String = NewProduct()
        ' Stock is 80 − 10 − 5 = 65.
        Bill("in", "01", Date.Today, p, 80)
        Bill("out", "01", Date.Today, p, 10)
        Bill("used", "01", Date.Today, p, 5)
        Sql("insert into b_ProductProperty (ProductNo,StorageUpper,StorageLow) values (@p0,50,10)", p)
        Assert.Equal(50.0, Storage.Share.Share.StorageUpper(p, Mc, Cnn))
        Assert.Equal(10.0, Storage.Share.Share.StorageLow(p, Mc, Cnn))
        ' A product with no limits row gives −1.
        Assert.Equal(-1.0, Storage.Share.Share.StorageUpper("none", Mc, Cnn))
        Dim row As DataRow = Storage.Share.Share.GetStorageUpperLowTable(Mc, Cnn).Select("产品编号='" & p & "'")(0)
        ' 65 is over the upper limit of 50 by 15.
        Assert.Equal({65.0, 15.0}, {CDbl(row("总仓库存数量")), CDbl(row("超出库存上限数量"))})
        ' 65 is above the lower limit of 10, so the below-limit column is null.
        Assert.True(IsDBNull(row("底于库存下限数量")))
    End Sub

    <Fact>
    Public Sub CostingRunValuesTheStockAndTheIssuedItems()
        Dim p As String = NewProduct()
        ' Only the audited in-bill, 10 at 5, is costed; the unaudited 10 at 7 is left out.
        Bill("in", "01", Date.Today, p, 10, 5)
        Bill("in", "01", Date.Today, p, 10, 7, audited:=False)
        Dim outNo As String = Bill("out", "01", Date.Today, p, 4)
        Dim quote As String = Unique("J")
        Sql("insert into c_QuoteBill (No,Date) values (@p0,@p1)", quote, Date.Today)
        ' A quote line of 2 units, which the run values like an issue.
        Sql("insert into c_QuoteItems (QuoteBillNo,ProductNo,Number) values (@p0,@p1,2)", quote, p)
        Try
            Dim mode As ProductCost.Share.CostingMode = ProductCost.Share.Cost.GetCurrentCostMode(Mc, Cnn)
            ' The test expects all-area averaging to be the configured mode.
            Assert.Equal(ProductCost.Share.CostingMode.AllAreaAverage, mode)
            Dim run As New ProductCost.Cost(Admin, mode, Mc, Cnn)
            ' The run reports progress to these controls, and the label's final text marks
            ' completion.
            Dim lb As New Label, bar As New ProgressBar
            run.Start(lb, bar)
            Assert.Equal("成本核算完成。", lb.Text)
            Dim cost As DataTable = Sql("select SumNumber,SumPrice from b_CostList where ProductNo=@p0", p)
            ' 10 in − 4 out leaves 6, valued at 6 × 5 = 30.
            Assert.Equal({6.0, 30.0}, {CDbl(cost.Rows(0)(0)), CDbl(cost.Rows(0)(1))})
            ' The issued 4 cost 4 × 5 = 20.
            Assert.Equal(20.0, CDbl(Sql("select CurrentTotalCost from c_OutItems where OutBillNo=@p0", outNo).Rows(0)(0)))
            ' The quoted 2 cost 2 × 5 = 10.
            Assert.Equal(10.0, CDbl(Sql("select CurrentTotalCost from c_QuoteItems where QuoteBillNo=@p0", quote).Rows(0)(0)))
            Assert.Equal(5.0, ProductCost.Share.Cost.GetProductCost(p, Mc, Cnn))
            ' Today now lies in a costed period.
            Assert.True(ProductCost.Share.Cost.IsInCostCountDate(Date.Today, Mc, Cnn))
            ' A second run on the same day replaces the day's rows.
            Sql("update b_CostList set SumNumber=0 where ProductNo=@p0", p)
            Call New ProductCost.Cost(Admin, mode, Mc, Cnn).Start(New Label, New ProgressBar)
            Assert.Equal(6.0, Sql("select SumNumber from b_CostList where ProductNo=@p0", p).Rows.Cast(Of DataRow).Sum(Function(r) CDbl(r(0))))
            Assert.Equal(1, Sql("select SumNumber from b_CostList where ProductNo=@p0", p).Rows.Count)
        Finally
            ' Removes today's costing rows even if an assertion fails.
            Sql("delete from b_CostList where Date>=@p0", Date.Today)
        End Try
    End Sub
End Class
