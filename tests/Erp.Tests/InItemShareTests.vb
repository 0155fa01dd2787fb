''' <summary>The rules InItem.Share's jobs rest on: rights, the list filter, the costing period.</summary>
Public Class InItemShareTests
    Inherits ErpTest

    ''' <summary>A user of department 02 holding only the given rights.</summary>
    Private Function User(ByVal ParamArray rights() As String) As Meclass.Share.Login
        ' Every user made here is in department 02; the tests treat Admin's bills as another
        ' department's.
        Return Env.User("02", rights)
    End Function

    ''' <summary>An unaudited bill of the user's department, numbered as the form numbers them.</summary>
    Private Function NewBill(Optional ByVal lg As Meclass.Share.Login = Nothing, Optional ByVal day As Date = Nothing) As String
        ' With no login given, the bill is Admin's.
        lg = If(lg, Admin())
        Dim no As String = Mc.GetNO("select max(No) as no from c_InBill where bmno='" & lg.BmNo & "'", Mc.GetLongSet("InNo"))
        ' The first two characters of the number from GetNO are replaced by the department number,
        ' so each bill number starts with its BmNo.
        no = lg.BmNo & no.Substring(2)
        ' EmployeeNo and UserNo both take @p2, which makes the bill the login's own. An omitted
        ' day equals the default Date and falls back to today.
        Sql("insert into c_InBill (No,BmNo,EmployeeNo,UserNo,Date,MoneySortNo,ExchangeRate) values (@p0,@p1,@p2,@p2,@p3,'01',1)", no, lg.BmNo, lg.UserNo, If(day = Nothing, Date.Today, day))
        ' One item row gives the delete test something to check for.
        Sql("insert into c_InItems (InBillNo,ProductNo,Number,UnitPrice) values (@p0,'X',1,10)", no)
        Return no
    End Function

    Private Function Exists(ByVal no As String) As Boolean
        Return Sql("select No from c_InBill where No=@p0", no).Rows.Count > 0
    End Function

    <Fact>
    Public Sub RightsDecideWhoDeletesAuditsUpdatesPrintsAndHandles()
        Dim admins As String = NewBill()
        Dim u As Meclass.Share.Login = User()
        ' The IsCan methods hand back their refusal reason through ex.
        Dim ex As New Exception
        ' The action methods report refusals through Messages instead, in call order.
        Assert.False(InItem.Share.DeleteInBill(u, admins, True, True, Cnn))
        Assert.False(InItem.Share.AuditingInBill(u, admins, True, True, Mc, Cnn))
        Assert.False(InItem.Share.CancelAuditingInBill(u, admins, True, Mc, Cnn))
        Assert.False(InItem.Share.DisposalBill(u, admins, True, True, Mc, Cnn))
        Assert.False(InItem.Share.CancelDisposalBill(u, admins, True, Mc, Cnn))
        ' PrintBill returns nothing, so its refusal shows only as the sixth message.
        InItem.Share.PrintBill(u, admins, False, Mc, Cnn)
        ' Audit and cancel-audit share one text. Handle and unhandle use generic no-right texts.
        Assert.Equal(New String() {"无权删除其他部门的入库单［" & admins & "］。", "无权审核其他部门的入库单［" & admins & "］。", "无权审核其他部门的入库单［" & admins & "］。",
                                   "您没有权限处理［" & admins & "］。", "您没有权限反处理［" & admins & "］。", "无权打印其他部门的入库单［" & admins & "］。"}, Messages.ToArray)
        Assert.False(InItem.Share.IsCanUpdateInBill(u, admins, ex, Mc, Cnn))
        Assert.Equal("无权修改其他部门的入库单［" & admins & "］。", ex.Message)
        ' An unknown number is refused as missing, even for Admin.
        Assert.False(InItem.Share.IsCanDeleteInBill(Admin, "NOSUCH", ex, Mc, Cnn))
        Assert.Equal("［NOSUCH］不存在。", ex.Message)
        Assert.True(Exists(admins))

        ' One's own bills need the Myself rights; a colleague's, the MyBM rights.
        Dim own As String = NewBill(u)
        ' Without rights, even one's own bill is refused, and under the own-bill message.
        Assert.False(InItem.Share.IsCanDeleteInBill(u, own, ex, Mc, Cnn))
        Assert.Equal("无权删除自己的入库单［" & own & "］。", ex.Message)
        Dim u2 As Meclass.Share.Login = User("DeleteMyselfInBill", "AuditingMyselfInBill", "PrintMyselfInBill")
        ' u made own, so to u2 it is a colleague's bill, which the Myself audit right does not
        ' cover.
        Assert.False(InItem.Share.IsCanAuditingInBill(u2, own, ex, Mc, Cnn))
        Assert.Equal("无权审核本部门中其他人员的入库单［" & own & "］。", ex.Message)
        Dim own2 As String = NewBill(u2)
        Assert.True(InItem.Share.IsCanPrintInBill(u2, own2, ex, Mc, Cnn))
        ' Cleared so the check below sees only what the delete reports.
        Messages.Clear()
        Assert.True(InItem.Share.DeleteInBill(u2, own2, True, True, Cnn))
        Assert.False(Exists(own2))
        ' Deleting the header also removed its item row.
        Assert.Equal(0, Sql("select * from c_InItems where InBillNo=@p0", own2).Rows.Count)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub ListFilterShowsOnlyWhatTheRightsAllow()
        Dim admins As String = NewBill()
        Dim sqlText As String = "select 入库单号 from InList where 入库单号 in (@p0,@p1,@p2)"
        ' For Admin the query comes back unchanged.
        Assert.Equal(sqlText, InItem.Share.SqlAddListImpowerWhere(Admin, sqlText))
        Dim u As Meclass.Share.Login = User()
        Dim mine As String = NewBill(u)
        Dim colleague As String = NewBill(User())
        ' Runs the filtered query with the three bills as parameters and returns the numbers that
        ' pass, sorted and comma-joined.
        Dim seen = Function(lg As Meclass.Share.Login) String.Join(",", Sql(InItem.Share.SqlAddListImpowerWhere(lg, sqlText), admins, mine, colleague).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).OrderBy(Function(x) x))
        Assert.Equal("", seen(u))
        Dim own As Meclass.Share.Login = User("ListMyselfInBill")
        Dim ownBill As String = NewBill(own)
        ' Of ownBill, Admin's bill and u's bill, only the user's own bill passes.
        Assert.Equal(ownBill, String.Join(",", Sql(InItem.Share.SqlAddListImpowerWhere(own, sqlText), ownBill, admins, mine).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)))
        ' A fresh user with the MyBM right sees both department-02 bills made by others, but not
        ' Admin's.
        Assert.Equal(String.Join(",", New String() {colleague, mine}.OrderBy(Function(x) x)), seen(User("ListMyBMInBill")))
        Assert.Equal(admins, seen(User("ListOtherBMInBill")))
    End Sub

    <Fact>
    Public Sub CostingPeriodGuardsAuditAndUnaudit()
        ' A day no other bill or costing uses, so deleting its costing touches nothing else.
        Dim day As Date = Date.Today.AddYears(3)
        Dim no As String = NewBill(Nothing, day)
        ' A costing row on the bill's day puts the bill in a costed period, so auditing first asks
        ' to drop that costing.
        Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values (@p0,'X',0,0)", day)
        Try
            ' Answer sets the reply that the next confirmation gets.
            Answer(DialogResult.No)
            Assert.False(InItem.Share.AuditingInBill(Admin, no, True, True, Mc, Cnn))
            Assert.True(IsDBNull(Sql("select AuditingDate from c_InBill where No=@p0", no).Rows(0)(0)))
            ' Agreeing deletes the costing of that period, then audits.
            Answer(DialogResult.Yes)
            Assert.True(InItem.Share.AuditingInBill(Admin, no, True, True, Mc, Cnn))
            ' Every costing row from that day on is gone.
            Assert.Equal(0, Sql("select * from b_CostList where Date>=@p0", day).Rows.Count)

            ' Restored so the unaudit meets the same question.
            Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values (@p0,'X',0,0)", day)
            Answer(DialogResult.No)
            Assert.False(InItem.Share.CancelAuditingInBill(Admin, no, True, Mc, Cnn))
            Assert.False(IsDBNull(Sql("select AuditingDate from c_InBill where No=@p0", no).Rows(0)(0)))
            ' The question came three times: two audits and one unaudit.
            Assert.Equal(3, Messages.Where(Function(m) m.Contains("确认要删除相关核算期间吗")).Count)
        Finally
            ' Runs even after a failed assertion, so no costing row from this day on outlives the
            ' test.
            Sql("delete from b_CostList where Date>=@p0", day)
        End Try
    End Sub
End Class
