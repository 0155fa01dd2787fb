Imports Manufacture.Share

''' <summary>The production library: orders, work bills, requisitions and work-number costs.</summary>
Public Class ManufactureShareTests
    Inherits ErpTest

    Private ReadOnly P As String = Unique("P")
    ' The orders' department: department 01 keeps the numbers the form gives out.
    Private ReadOnly Bm As String = Unique("B")

    Public Sub New()
        ' The product every order line, requisition line and cost row in this class uses; unit
        ' '01' is the only other value given.
        Sql("insert into b_Product (No,ProductName,DwNo) values (@p0,N'钢板','01')", P)
        Sql("insert into b_bm (BmNo,BmName) values (@p0,@p0)", Bm)
    End Sub


    ''' <summary>
    ''' Inserts a header and one line of 2 pieces at 50, so every order this builds totals 2 × 50 =
    ''' 100, the figure OrderPrints expects. Currency '01' at rate 1 keeps that total unconverted,
    ''' and the default date keeps the order out of any costed period unless a caller passes an
    ''' earlier one.
    ''' </summary>
    Private Function Order(ByVal userNo As String, ByVal bm As String, Optional ByVal d As String = "2030-01-10") As String
        Dim no As String = Unique("MO")
        ' @p3 is bound to both Date and DeliveryDate, so an order is due on the day it is dated.
        Sql("insert into d_ManufactureOrderBill (No,BmNo,UserNo,Date,DeliveryDate,MoneySortNo,ExchangeRate) values (@p0,@p1,@p2,@p3,@p3,'01',1)", no, bm, userNo, CDate(d))
        Sql("insert into d_ManufactureOrderItems (ManufactureOrderNO,ProductNo,Number,UnitPrice) values (@p0,@p1,2,50)", no, P)
        Return no
    End Function

    ''' <summary>A requisition of n pieces of P from department 01, on a work number.</summary>
    Private Function Used(ByVal n As Double, ByVal workNo As String, ByVal cost As Double, Optional ByVal audited As Boolean = False) As String
        ' The audited flag stamps AuditingDate directly instead of calling AuditingBill, so such
        ' rows skip the stock check and count as audited in the work-number sums at once.
        Dim no As String = Unique("U")
        ' Only the literal getdate() or null is spliced into the text; the number, date and work
        ' number stay bound parameters.
        Sql("insert into d_ManufactureUsedProduct (No,Date,SenderBmNo,UserNo,WorkNo,AuditingDate) values (@p0,@p1,'01','admin',@p2," & If(audited, "getdate()", "null") & ")", no, CDate("2030-01-10"), workNo)
        ' CurrentTotalCost, not Number, is the column the work-number cost sums add up.
        Sql("insert into d_ManufactureUsedItems (UsedNo,ProductNo,Number,CurrentTotalCost) values (@p0,@p1,@p2,@p3)", no, P, n, cost)
        Return no
    End Function

    ''' <summary>
    ''' Runs a print action and returns the text of the one file it wrote to the Print folder, found
    ''' by comparing file names before and after.
    ''' </summary>
    Private Function Printed(ByVal action As Action) As String
        Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Print")
        ' GetFiles throws on a missing folder, so the folder is made first; CreateDirectory does
        ' nothing when it exists.
        IO.Directory.CreateDirectory(dir)
        Dim before As New HashSet(Of String)(IO.Directory.GetFiles(dir))
        action()
        ' Single throws unless exactly one new file appeared, so each action passed in must print
        ' once and only once.
        Return IO.File.ReadAllText(IO.Directory.GetFiles(dir).Single(Function(f) Not before.Contains(f)))
    End Function

    ''' <summary>
    ''' The order of calls matters: delete is refused while audited, so the order is audited, marked
    ''' and unmarked processed, and unaudited before delete can succeed.
    ''' </summary>
    <Fact>
    Public Sub OrderIsAuditedMarkedUnauditedAndDeleted()
        Dim no As String = Order("admin", Bm)
        Assert.True(ManufactureOrder.AuditingBill(Admin, no, True, True, Mc, Cnn))
        Assert.True(ManufactureOrder.IsAuditingBill(no, Mc, Cnn))
        ' An audited order refuses delete.
        Assert.False(ManufactureOrder.DeleteBill(Admin, no, True, True, Mc, Cnn))
        Assert.Equal("要删除的生产定单［" & no & "］已审核，不能被删除。", Messages.Last)
        Assert.True(ManufactureOrder.DisposalBill(Admin, no, True, True, Mc, Cnn))
        ' Marking processed writes a stamp into Complete that begins with the user number; the
        ' rest of the stamp is left unchecked apart from its first character.
        Assert.StartsWith("已处理［admin｜2", Sql("select Complete from d_ManufactureOrderBill where No=@p0", no).Rows(0)(0).ToString)
        Assert.True(ManufactureOrder.CancelDisposalBill(Admin, no, True, Mc, Cnn))
        Assert.True(ManufactureOrder.CancelAuditingBill(Admin, no, True, Mc, Cnn))
        Assert.True(ManufactureOrder.DeleteBill(Admin, no, True, True, Mc, Cnn))
        ' The union over header and items returns no rows only if delete removed both the bill and
        ' its lines.
        Assert.Equal(0, Sql("select No from d_ManufactureOrderBill where No=@p0 union all select ManufactureOrderNO from d_ManufactureOrderItems where ManufactureOrderNO=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub OrderRightsFollowOwnerAndDepartment()
        Dim other As String = Unique("B")
        Sql("insert into b_bm (BmNo,BmName) values (@p0,@p0)", other)
        ' This user holds only the rights to delete their own orders and to audit orders of their
        ' department, and belongs to Bm, not to other.
        Dim u As Meclass.Share.Login = User(Bm, "DeleteMyselfManufactureOrderBill", "AuditingMyBMManufactureOrderBill")
        Dim ex As New Exception
        ' Own order in own department: the only case here where delete is allowed.
        Assert.True(ManufactureOrder.IsCanDeleteBill(u, Order(u.UserNo, Bm), ex, Mc, Cnn))
        Dim mine As String = Order(u.UserNo, other)
        ' The order is the user's own but in another department, and the department rule is the
        ' one reported.
        Assert.False(ManufactureOrder.IsCanDeleteBill(u, mine, ex, Mc, Cnn))
        Assert.Equal("无权删除其他部门的生产定单［" & mine & "］。", ex.Message)
        ' Admin's order in the user's department is refused for belonging to another person, and
        ' the count after shows the row is still there.
        Dim admins As String = Order("admin", Bm)
        Assert.False(ManufactureOrder.DeleteBill(u, admins, True, True, Mc, Cnn))
        Assert.Equal("无权删除本部门中其他人员的生产定单［" & admins & "］。", Messages.Last)
        Assert.Equal(1, Sql("select No from d_ManufactureOrderBill where No=@p0", admins).Rows.Count)
        Assert.True(ManufactureOrder.IsCanAuditingBill(u, admins, ex, Mc, Cnn))
        Assert.False(ManufactureOrder.AuditingBill(u, mine, True, True, Mc, Cnn))
        Assert.Equal("无权审核自己的生产定单［" & mine & "］。", Messages.Last)
        ' Without print or disposal rights both are refused; disposal reports a generic no-right
        ' message.
        Assert.False(ManufactureOrder.IsCanPrintBill(u, admins, ex, Mc, Cnn))
        Assert.False(ManufactureOrder.DisposalBill(u, admins, True, True, Mc, Cnn))
        Assert.Equal("您没有权限处理单据［" & admins & "］。", Messages.Last)
    End Sub

    <Fact>
    Public Sub ListFiltersKeepTheRowsTheUserMaySee()
        Dim u As Meclass.Share.Login = User(Bm, "ListMyselfManufactureOrderBill", "ListMyselfUsedBill")
        Dim mine As String = Order(u.UserNo, Bm)
        Dim admins As String = Order("admin", Bm)
        ' SqlAddListImpowerWhere returns the given text with a rights condition added; the
        ' parameters @p0 and @p1 still bind, and for this user only the own order comes back.
        Dim q As String = ManufactureOrder.SqlAddListImpowerWhere(u, "select 生产定单号 from ManufactureOrderList where 生产定单号 in (@p0,@p1)")
        Dim seen As DataTable = Sql(q, mine, admins)
        Assert.Equal(New Object() {mine}, seen.Rows.Cast(Of DataRow).Select(Function(r) r(0)).ToArray)
        Assert.Equal(2, Sql(ManufactureOrder.SqlAddListImpowerWhere(Admin, "select 生产定单号 from ManufactureOrderList where 生产定单号 in (@p0,@p1)"), mine, admins).Rows.Count)
        ' The requisition belongs to admin in department 01, so the list-own-requisitions right
        ' shows it to no one else, while Admin sees it.
        Dim usedNo As String = Used(1, "", 0)
        Assert.Equal(0, Sql(ShareManufactureUsed.SqlAddListImpowerWhere(u, "select 领料单号 from ManufactureUsedList where 领料单号=@p0"), usedNo).Rows.Count)
        Assert.Equal(1, Sql(ShareManufactureUsed.SqlAddListImpowerWhere(Admin, "select 领料单号 from ManufactureUsedList where 领料单号=@p0"), usedNo).Rows.Count)
    End Sub

    <Fact>
    Public Sub AuditInACostedPeriodAsksAndIsRefused()
        Dim no As String = Order("admin", Bm, "2001-01-10")
        ' A cost row for P at the end of January 2001 makes the order's period, dated 2001-01-10,
        ' one already costed.
        Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values (@p0,@p1,0,0)", CDate("2001-01-31"), P)
        Try
            ' Answer presets No for the question audit asks, so the audit is declined and the
            ' order stays unaudited.
            Answer(DialogResult.No)
            Assert.False(ManufactureOrder.AuditingBill(Admin, no, True, True, Mc, Cnn))
            Assert.Contains("已核算过的期间内", Messages.Last)
            Assert.False(ManufactureOrder.IsAuditingBill(no, Mc, Cnn))
        Finally
            ' Runs even when an assert fails, so the cost row for P does not outlive the test.
            Sql("delete from b_CostList where ProductNo=@p0", P)
        End Try
    End Sub

    <Fact>
    Public Sub OrderPrints()
        Dim no As String = Order("admin", Bm)
        Dim text As String = Printed(Sub() ManufactureOrder.PrintBill(Admin, no, False, Mc, Cnn))
        ' 2 pieces × 50 from Order gives the printed total of 100.00.
        Assert.Contains("TotalJE = 总计：￥100.00", text)
        Assert.Contains("钢板", text)
    End Sub

    <Fact>
    Public Sub WorkBillIsMarkedPrintedAndDeleted()
        Dim w As String = Unique("W")
        ' A work bill for 3 pieces of P by admin; it has no lines, only the product and count.
        Sql("insert into d_ManufactureWorkBill (WorkNo,Date,ProductNo,Number,UserNo) values (@p0,@p1,@p2,3,'admin')", w, Date.Now, P)
        Assert.True(ManufactureWorkBill.DisposalBill(Admin, w, True, Mc, Cnn))
        Assert.StartsWith("已处理［admin｜", Sql("select Complete from d_ManufactureWorkBill where WorkNo=@p0", w).Rows(0)(0).ToString)
        Assert.True(ManufactureWorkBill.CancelDisposalBill(Admin, w, True, Mc, Cnn))
        ' Cancelling leaves Complete as an empty string, not null.
        Assert.Equal("", Sql("select Complete from d_ManufactureWorkBill where WorkNo=@p0", w).Rows(0)(0))
        Dim text As String = Printed(Sub() ManufactureWorkBill.PrintBill(Admin, w, False, Mc, Cnn))
        Assert.Contains(w, text)
        Assert.Contains("钢板", text)
        ' Without the right nothing is deleted.
        Dim u As Meclass.Share.Login = User("01")
        Assert.False(ManufactureWorkBill.IsCanCreateBill(u, Mc))
        Assert.False(ManufactureWorkBill.DeleteBill(u, w, True, Mc, Cnn))
        Assert.Equal("您没有删除工作单的权限。", Messages.Last)
        Assert.True(ManufactureWorkBill.DeleteBill(Admin, w, True, Mc, Cnn))
        Assert.Equal(0, Sql("select WorkNo from d_ManufactureWorkBill where WorkNo=@p0", w).Rows.Count)
    End Sub

    <Fact>
    Public Sub RequisitionAuditChecksTheStock()
        ' 5 pieces are asked for while P has no stock, so audit is refused and the message shows
        ' the stock as 0.00.
        Dim no As String = Used(5, "", 0)
        Assert.False(ShareManufactureUsed.AuditingBill(Admin, no, True, True, Mc, Cnn))
        Assert.Contains("产品[" & P & "]的库存数为[0.00]", Messages.Last)
        Assert.False(ShareManufactureUsed.IsAuditingBill(no, Mc, Cnn))
        Dim inNo As String = Unique("I")
        ' An audited inbound bill dated the day before the requisition brings P to 5, exactly the
        ' amount requested, and the same audit then succeeds.
        Sql("insert into c_InBill (No,BmNo,UserNo,Date,AuditingDate) values (@p0,'01','admin',@p1,@p1)", inNo, CDate("2030-01-09"))
        Sql("insert into c_InItems (InBillNo,ProductNo,Number,UnitPrice) values (@p0,@p1,5,10)", inNo, P)
        Assert.True(ShareManufactureUsed.AuditingBill(Admin, no, True, True, Mc, Cnn))
        Assert.Equal("已审核", Sql("select Auditing from d_ManufactureUsedProduct where No=@p0", no).Rows(0)(0))
        Assert.False(ShareManufactureUsed.DeleteBill(Admin, no, True, True, Mc, Cnn))
        Assert.True(ShareManufactureUsed.DisposalBill(Admin, no, True, True, Mc, Cnn))
        Assert.True(ShareManufactureUsed.CancelDisposalBill(Admin, no, True, Mc, Cnn))
        Assert.Contains("钢板", Printed(Sub() ShareManufactureUsed.PrintBill(Admin, no, False, Mc, Cnn)))
        Assert.True(ShareManufactureUsed.CancelAuditingBill(Admin, no, True, Mc, Cnn))
        Assert.True(ShareManufactureUsed.DeleteBill(Admin, no, True, True, Mc, Cnn))
        Assert.Equal(0, Sql("select UsedNo from d_ManufactureUsedItems where UsedNo=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub RequisitionRightsFollowOwnerAndDepartment()
        ' Made by admin in department 01.
        Dim no As String = Used(1, "", 0)
        ' The user shares department 01 but holds only the right to delete their own requisitions.
        Dim u As Meclass.Share.Login = User("01", "DeleteMyselfUsedBill")
        Assert.False(ShareManufactureUsed.DeleteBill(u, no, True, True, Mc, Cnn))
        Assert.Equal("无权删除本部门中其他人员的领料单［" & no & "］。", Messages.Last)
        Assert.False(ShareManufactureUsed.AuditingBill(u, no, True, True, Mc, Cnn))
        Assert.Equal("无权审核本部门中其他人员的领料单［" & no & "］。", Messages.Last)
        Assert.False(ShareManufactureUsed.DisposalBill(u, no, True, True, Mc, Cnn))
        ' The failed audit and disposal leave the row in place and still unaudited.
        Assert.Equal(1, Sql("select No from d_ManufactureUsedProduct where No=@p0 and AuditingDate is null", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub WorkNumberCostsSumAuditedAndUnauditedRequisitions()
        Dim w As String = Unique("W")
        Sql("insert into d_ManufactureWorkBill (WorkNo,Date,ProductNo,Number) values (@p0,@p1,@p2,1)", w, Date.Now, P)
        ' Audited costs 30 + 20.5 = 50.5 form the summed cost; the 3-piece unaudited requisition
        ' at 7 is summed apart, and piece counts take no part.
        Used(1, w, 30, True)
        Used(2, w, 20.5, True)
        Used(3, w, 7, False)
        Assert.True(Manufacture.Share.Share.IsOkWorkNo(w, Mc, Cnn))
        Assert.False(Manufacture.Share.Share.IsOkWorkNo("X" & w, Mc, Cnn))
        Assert.Equal(P, Manufacture.Share.Share.GetProductNoFromWorkNo(w, Mc, Cnn))
        Assert.Equal(50.5, Manufacture.Share.Share.GetSumCostFromWorkNo(w, Mc, Cnn))
        Assert.Equal(7.0, Manufacture.Share.Share.GetSumNoAudtingCostFromWorkNo(w, Mc, Cnn))
        Assert.Equal(0.0, Manufacture.Share.Share.GetSumCostFromWorkNo("X" & w, Mc, Cnn))
    End Sub
End Class
