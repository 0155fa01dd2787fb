''' <summary>
''' The Share libraries without a form of their own: sale orders (016), transfers (020),
''' purchase orders (021), expenses (019), price lookups (015) and product-count rights (017).
''' </summary>
Public Class ShareLibraryTests
    Inherits ErpTest

    ''' <summary>A user of department 01 holding only the given rights.</summary>
    Public Shared Function UserWith(ByVal ParamArray rights() As String) As Meclass.Share.Login
        Return Env.User("01", rights)
    End Function

    ''' <summary>
    ''' Seeds a header-only bill with a fresh number from Unique in any bill table. bmColumn names
    ''' that table's department column, for example BmNo for sale orders or SenderBmNo for
    ''' transfers. Each test adds its own lines afterwards.
    ''' </summary>
    Private Function NewBill(ByVal table As String, ByVal bmColumn As String, ByVal bm As String, ByVal user As String, ByVal day As Date) As String
        Dim no As String = Unique("S")
        Sql("insert into " & table & " (No," & bmColumn & ",UserNo,Date) values (@p0,@p1,@p2,@p3)", no, bm, user, day)
        Return no
    End Function

    <Fact>
    Public Sub SaleOrderAuditDisposeDelete()
        ' The order goes forward through audit and processed, then back through both undo steps in
        ' reverse order. Each forbidden step is checked on the way.
        Dim no As String = NewBill("c_SaleOrderBill", "BmNo", "01", "admin", Date.Today)
        Sql("insert into c_SaleOrderItems (SaleOrderNo,ProductNo,Number,UnitPrice) values (@p0,'P',1,2)", no)
        ' Marking an order processed before it is audited is refused.
        Assert.False(SaleOrder.Share.SaleOrder.DisposalBill(Admin, no, True, True, Mc, Cnn))
        Assert.True(SaleOrder.Share.SaleOrder.AuditingBill(Admin, no, True, True, Mc, Cnn))
        Assert.True(SaleOrder.Share.SaleOrder.IsAuditingBill(no, Mc, Cnn))
        ' An audited order cannot be deleted.
        Assert.False(SaleOrder.Share.SaleOrder.DeleteBill(Admin, no, True, True, Mc, Cnn))
        Assert.True(SaleOrder.Share.SaleOrder.DisposalBill(Admin, no, True, True, Mc, Cnn))
        ' The Complete column keeps a processed marker followed by the user number of whoever set
        ' it.
        Assert.StartsWith("已处理［admin", Sql("select Complete from c_SaleOrderBill where No=@p0", no).Rows(0)(0).ToString)
        ' The processed mark is undone before the audit, the reverse of how they were set, and
        ' only then is delete tried again.
        Assert.True(SaleOrder.Share.SaleOrder.CancelDisposalBill(Admin, no, True, Mc, Cnn))
        Assert.True(SaleOrder.Share.SaleOrder.CancelAuditingBill(Admin, no, True, Mc, Cnn))
        Assert.True(SaleOrder.Share.SaleOrder.DeleteBill(Admin, no, True, True, Mc, Cnn))
        ' Adding the two counts checks in one assertion that delete removed the lines as well as
        ' the header.
        Assert.Equal(0, Sql("select SaleOrderNo from c_SaleOrderItems where SaleOrderNo=@p0", no).Rows.Count + Sql("select No from c_SaleOrderBill where No=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub RightsForOwnDepartmentAndOtherBills()
        ' lg holds only DeleteMyBMSaleOrderBill. The three bills differ only in owner and
        ' department, so each refusal reason can be told apart.
        Dim lg As Meclass.Share.Login = UserWith("DeleteMyBMSaleOrderBill")
        Dim own As String = NewBill("c_SaleOrderBill", "BmNo", "01", lg.UserNo, Date.Today)
        Dim colleague As String = NewBill("c_SaleOrderBill", "BmNo", "01", "admin", Date.Today)
        Dim other As String = NewBill("c_SaleOrderBill", "BmNo", "02", "admin", Date.Today)
        Dim ex As Exception = Nothing
        ' On refusal, ex is filled with the reason, which the next line checks.
        Assert.False(SaleOrder.Share.SaleOrder.IsCanDeleteBill(lg, own, ex, Mc, Cnn))
        Assert.Contains("自己", ex.Message)
        ' A colleague's bill in the same department 01 passes under the same right.
        Assert.True(SaleOrder.Share.SaleOrder.IsCanDeleteBill(lg, colleague, ex, Mc, Cnn))
        ' A bill of department 02 is refused with a different reason than the user's own bill.
        Assert.False(SaleOrder.Share.SaleOrder.IsCanDeleteBill(lg, other, ex, Mc, Cnn))
        Assert.Contains("其他部门", ex.Message)
        ' An unknown bill number is refused with a False result rather than an exception.
        Assert.False(SaleOrder.Share.SaleOrder.IsCanDeleteBill(lg, "none", ex, Mc, Cnn))
        ' The same rules guard the transfer bill's audit.
        Dim tb As String = NewBill("c_ToBill", "SenderBmNo", "01", "admin", Date.Today)
        ' The admin-owned transfer of department 01 is refused under AuditingMyselfToBill and
        ' allowed under AuditingMyBMToBill.
        Assert.False(ToItem.Share.IsCanAuditingToBill(UserWith("AuditingMyselfToBill"), tb, ex, Mc, Cnn))
        Assert.True(ToItem.Share.IsCanAuditingToBill(UserWith("AuditingMyBMToBill"), tb, ex, Mc, Cnn))
        ' lg holds none of the product-count rights, while Admin passes.
        Assert.False(ProductCount.Share.IsCanProductCount(lg, Mc, Cnn))
        Assert.True(ProductCount.Share.IsCanProductCount(Admin, Mc, Cnn))
    End Sub

    <Fact>
    Public Sub AuditInACostedPeriodAsksToDropThePeriods()
        ' A cost row dated after the order's date marks that period as costed. The Finally block
        ' removes it so later tests see no costed period.
        Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values (@p0,'P',1,1)", #1/10/2001#)
        Try
            Dim no As String = NewBill("c_BuyOrderBill", "BmNo", "01", "admin", #12/1/2000#)
            ' Audit asks whether to drop the costed periods, and answering No leaves the audit
            ' refused.
            Answer(DialogResult.No)
            Assert.False(BuyOrder.Share.AuditingBuyOrderBill(Admin, no, True, True, Cnn))
            Answer(DialogResult.Yes)
            ' Answering Yes lets the audit through and removes the cost rows from the bill date
            ' onward, as the next assertion checks.
            Assert.True(BuyOrder.Share.AuditingBuyOrderBill(Admin, no, True, True, Cnn))
            Assert.Equal(0, Sql("select Date from b_CostList where Date>=@p0", #12/1/2000#).Rows.Count)
            ' Once the order is processed, it can no longer be deleted.
            Assert.True(BuyOrder.Share.Disposal(Admin, no, True, True, Cnn))
            Assert.False(BuyOrder.Share.DeleteBuyOrderBill(Admin, no, True, True, Cnn))
        Finally
            ' This cleanup also covers the case where the audit failed before it removed the rows.
            Sql("delete from b_CostList where Date>=@p0", #12/1/2000#)
        End Try
    End Sub

    <Fact>
    Public Sub TransferAuditChecksTheSendersStock()
        ' A fresh product number keeps the stock count limited to this test's own in-bill.
        Dim product As String = Unique("P")
        ' This in-bill is dated yesterday and marked audited, so the sending department has 5
        ' units before today's transfers.
        Dim inNo As String = NewBill("c_InBill", "BmNo", "01", "admin", Date.Today.AddDays(-1))
        Sql("insert into c_InItems (InBillNo,ProductNo,Number,UnitPrice) values (@p0,@p1,5,2)", inNo, product)
        Sql("update c_InBill set Auditing='已审核',AuditingDate=getdate() where No=@p0", inNo)
        Dim tooMany As String = NewBill("c_ToBill", "SenderBmNo", "01", "admin", Date.Today)
        Sql("insert into c_ToItems (ToBillNo,ProductNo,Number) values (@p0,@p1,8)", tooMany, product)
        ' Sending 8 of the 5 in stock is refused. The message quotes the stock with two decimals.
        Assert.False(ToItem.Share.AuditingToBill(Admin, tooMany, True, True, Mc, Cnn))
        Assert.Contains("库存数为[5.00]", Messages.Last)
        Dim enough As String = NewBill("c_ToBill", "SenderBmNo", "01", "admin", Date.Today)
        Sql("insert into c_ToItems (ToBillNo,ProductNo,Number) values (@p0,@p1,5)", enough, product)
        ' Sending exactly the stock, 5 of 5, passes.
        Assert.True(ToItem.Share.AuditingToBill(Admin, enough, True, True, Mc, Cnn))
        Assert.True(ToItem.Share.DisposalBill(Admin, enough, True, True, Mc, Cnn))
        ' The processed transfer cannot be deleted, while the never-audited transfer can be.
        Assert.False(ToItem.Share.DeleteToBill(Admin, enough, False, False, Mc, Cnn))
        Assert.True(ToItem.Share.DeleteToBill(Admin, tooMany, False, False, Mc, Cnn))
    End Sub

    <Fact>
    Public Sub ExpensesAuditDeleteAndDailyTotals()
        ' A unique department keeps the daily totals limited to this test's two expenses.
        Dim bm As String = Unique("B")
        Dim a As String = Unique("G"), b As String = Unique("G")
        ' Both expenses fall on the same day, at 10:00 and 15:00, so the daily sums must match on
        ' the date alone.
        Sql("insert into g_ExpenditureList (BillNo,Date,BmNo,Money) values (@p0,@p1,@p2,100)", a, #3/2/2026 10:00:00 AM#, bm)
        Sql("insert into g_ExpenditureList (BillNo,Date,BmNo,Money) values (@p0,@p1,@p2,40)", b, #3/2/2026 3:00:00 PM#, bm)
        Assert.True(Expenditure.Share.AuditDan(a, Admin, Mc, Cnn))
        Assert.True(Expenditure.Share.isAuditDan(a, Mc, Cnn))
        ' All expenses for the day total 100 + 40 = 140. Only a was audited, so the audited total
        ' is 100.
        Assert.Equal(140.0, Expenditure.Share.GetSumAllJe(#3/2/2026#, bm, Admin, Mc, Cnn))
        Assert.Equal(100.0, Expenditure.Share.GetSumAuditJe(#3/2/2026#, bm, Admin, Mc, Cnn))
        ' A day with no rows gives 0.
        Assert.Equal(0.0, Expenditure.Share.GetSumAllJe(#3/3/2026#, bm, Admin, Mc, Cnn))
        ' An audited expense cannot be deleted until its audit is cancelled.
        Assert.False(Expenditure.Share.DeleteDan(a, Admin, Mc, Cnn))
        Assert.True(Expenditure.Share.CancelAuditDan(a, Admin, Mc, Cnn))
        Assert.True(Expenditure.Share.DeleteDan(a, Admin, Mc, Cnn))
        ' After a is deleted, only b's 40 remains.
        Assert.Equal(40.0, Expenditure.Share.GetSumAllJe(#3/2/2026#, bm, Admin, Mc, Cnn))
    End Sub

    <Fact>
    Public Sub CostAndInPriceLookups()
        Dim product As String = Unique("P")
        Sql("insert into b_Product (No,ProductName) values (@p0,@p0)", product)
        ' Two cost periods are seeded. The later one, 1999-02-01, has SumPrice 12 over SumNumber
        ' 4.
        Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values ('1999-01-01',@p0,4,10)", product)
        Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values ('1999-02-01',@p0,4,12)", product)
        Dim cost As New SpriceManager.Share.Data.CostSprice(Admin, Mc, Cnn)
        ' The last cost is the later period's unit cost: 12 / 4 = 3.
        Assert.Equal(3.0, cost.GetCostlastOne(product))
        Assert.Equal(2, cost.GetCostTable(product).Rows.Count)
        ' The cost rows are removed so the in-price lookup below depends only on the in-bill.
        Sql("delete from b_CostList where ProductNo=@p0", product)
        Dim inNo As String = NewBill("c_InBill", "BmNo", "01", "admin", Date.Today)
        ' Exchange rate 2 is expected to scale the unit price: 7.5 × 2 = 15.
        Sql("update c_InBill set ExchangeRate=2,Auditing='已审核' where No=@p0", inNo)
        Sql("insert into c_InItems (InBillNo,ProductNo,Number,UnitPrice) values (@p0,@p1,1,7.5)", inNo, product)
        Dim price As New SpriceManager.Share.Data.InSprice(Admin, Mc, Cnn)
        Assert.Equal(15.0, price.GetInlastOne(product))
        ' A product with no in-bill lines gives 0.
        Assert.Equal(0.0, price.GetInlastOne("none"))
    End Sub
End Class
