''' <summary>The rules OutItem.Share's jobs rest on: rights, the list filter, the costing period.</summary>
Public Class OutItemShareTests
    Inherits ErpTest

    ''' <summary>A user of department 02 holding only the given rights.</summary>
    Private Function User(ByVal ParamArray rights() As String) As Meclass.Share.Login
        Return Env.User("02", rights)
    End Function

    ''' <summary>An unaudited bill of today with one unit of P1.</summary>
    Private Function NewBill(Optional ByVal lg As Meclass.Share.Login = Nothing) As String
        OutBillTests.Data()
        ' With no login given, the bill is admin's.
        lg = If(lg, Admin())
        ' Numbered as the form numbers them: the department's next number, led by its code.
        Dim no As String = Mc.GetNO("select max(No) as no from c_OutBill where bmno='" & lg.BmNo & "'", Mc.GetLongSet("OutNo"))
        no = lg.BmNo & no.Substring(2)
        ' RealSumPrice 10 matches the single line of 1 × 10, and the bill is left unaudited.
        Sql("insert into c_OutBill (No,BmNo,EmployeeNo,UserNo,Date,ClientNo,OutSortNo,ReceivableNo,MoneySortNo,RealSumPrice,ExchangeRate) values (@p0,@p1,'admin',@p2,@p3,@p4,'OB','OB','01',10,1)", no, lg.BmNo, lg.UserNo, Date.Today, OutBillTests.Client1)
        Sql("insert into c_OutItems (OutBillNo,ProductNo,Number,UnitPrice) values (@p0,@p1,1,10)", no, OutBillTests.P1)
        Return no
    End Function

    Private Function Exists(ByVal no As String) As Boolean
        Return Sql("select No from c_OutBill where No=@p0", no).Rows.Count > 0
    End Function

    <Fact>
    Public Sub RightsDecideWhoDeletesAuditsUpdatesPrintsAndHandles()
        Dim admins As String = NewBill()
        Dim u As Meclass.Share.Login = User()
        ' The IsCan functions give their refusal text through ex, which is reused for each call.
        Dim ex As New Exception
        ' u belongs to department 02 and holds no rights, so every action on admin's bill is
        ' refused, and the three messages come in call order.
        Assert.False(OutItem.Share.DeleteOutBill(u, admins, True, True, Mc, Cnn))
        Assert.False(OutItem.Share.AuditingOutBill(u, admins, True, True, Mc, Cnn))
        Assert.False(OutItem.Share.DisposalBill(u, admins, True, True, Mc, Cnn))
        Assert.Equal(New String() {"无权删除其他部门的出库单［" & admins & "］。", "无权审核其他部门的出库单［" & admins & "］。", "您没有权限处理单据［" & admins & "］。"}, Messages.ToArray)
        Assert.False(OutItem.Share.IsCanUpdateOutBill(u, admins, ex, Mc, Cnn))
        Assert.Equal("无权修改其他部门的出库单［" & admins & "］。", ex.Message)
        Assert.False(OutItem.Share.IsCanPrintOutBill(u, admins, ex, Mc, Cnn))
        ' An unknown number is refused with a not-exists text, even for admin.
        Assert.False(OutItem.Share.IsCanDeleteOutBill(Admin, "NOSUCH", ex, Mc, Cnn))
        Assert.Equal("［NOSUCH］不存在。", ex.Message)
        Assert.True(Exists(admins))

        ' One's own bills need the Myself rights; a colleague's, the MyBM rights.
        Dim own As String = NewBill(u)
        ' Without any rights, u cannot delete even its own bill.
        Assert.False(OutItem.Share.IsCanDeleteOutBill(u, own, ex, Mc, Cnn))
        Assert.Equal("无权删除自己的出库单［" & own & "］。", ex.Message)
        ' u2 holds the Myself rights, but own belongs to u, a colleague in the same department, so
        ' auditing it needs the MyBM rights.
        Dim u2 As Meclass.Share.Login = User("DeleteMyselfOutBill", "AuditingMyselfOutBill")
        Assert.False(OutItem.Share.IsCanAuditingOutBill(u2, own, ex, Mc, Cnn))
        Assert.Equal("无权审核本部门中其他人员的出库单［" & own & "］。", ex.Message)
        Dim own2 As String = NewBill(u2)
        Messages.Clear()
        ' u2 deletes its own bill outright, with no message.
        Assert.True(OutItem.Share.DeleteOutBill(u2, own2, True, True, Mc, Cnn))
        Assert.False(Exists(own2))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub ListFilterShowsOnlyWhatTheRightsAllow()
        Dim admins As String = NewBill()
        Dim sqlText As String = "select 出库单号 from OutList where 出库单号 in (@p0,@p1)"
        ' For admin the filter returns the query unchanged.
        Assert.Equal(sqlText, OutItem.Share.SqlAddListImpowerWhere(Admin, sqlText))
        Dim u As Meclass.Share.Login = User()
        Dim mine As String = NewBill(u)
        Dim colleague As String = NewBill(User())
        ' seen adds @p2 so all three bills are asked for, and it sorts the numbers found.
        Dim seen = Function(lg As Meclass.Share.Login) String.Join(",", Sql(OutItem.Share.SqlAddListImpowerWhere(lg, sqlText.Replace("@p1)", "@p1,@p2)")), admins, mine, colleague).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).OrderBy(Function(x) x))
        ' Without list rights, u sees none of the bills, not even its own.
        Assert.Equal("", seen(u))
        Dim own As Meclass.Share.Login = User("ListMyselfOutBill")
        Dim ownBill As String = NewBill(own)
        Assert.Equal(ownBill, String.Join(",", Sql(OutItem.Share.SqlAddListImpowerWhere(own, sqlText), ownBill, admins).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)))
        ' ListMyBMOutBill shows the two bills of department 02. ListOtherBMOutBill shows only
        ' bills of other departments, here admin's.
        Assert.Equal(String.Join(",", New String() {colleague, mine}.OrderBy(Function(x) x)), seen(User("ListMyBMOutBill")))
        Assert.Equal(admins, seen(User("ListOtherBMOutBill")))
    End Sub

    <Fact>
    Public Sub CostingPeriodGuardsAuditAndUnaudit()
        Dim no As String = NewBill()
        ' A costing row dated today makes the audit ask whether to delete that period. Answering
        ' No refuses the audit and leaves AuditingDate empty.
        Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values (@p0,@p1,0,0)", Date.Today, OutBillTests.P1)
        Try
            Answer(DialogResult.No)
            Assert.False(OutItem.Share.AuditingOutBill(Admin, no, True, True, Mc, Cnn))
            Assert.True(IsDBNull(Sql("select AuditingDate from c_OutBill where No=@p0", no).Rows(0)(0)))
            ' Agreeing deletes the costing of that period, then audits.
            Answer(DialogResult.Yes)
            ' Answering Yes deletes all costing from today on, then audits the bill.
            Assert.True(OutItem.Share.AuditingOutBill(Admin, no, True, True, Mc, Cnn))
            Assert.Equal(0, Sql("select * from b_CostList where Date>=@p0", Date.Today).Rows.Count)

            Sql("insert into b_CostList (Date,ProductNo,SumNumber,SumPrice) values (@p0,@p1,0,0)", Date.Today, OutBillTests.P1)
            Answer(DialogResult.No)
            ' Unauditing asks the same question, and No keeps the audit. By now the question has
            ' been asked three times.
            Assert.False(OutItem.Share.CancelAuditingOutBill(Admin, no, True, Mc, Cnn))
            Assert.False(IsDBNull(Sql("select AuditingDate from c_OutBill where No=@p0", no).Rows(0)(0)))
            Assert.Equal(3, Messages.Where(Function(m) m.Contains("确认要删除相关核算期间吗")).Count)
        Finally
            ' Costing rows from today on are removed even when an assertion fails.
            Sql("delete from b_CostList where Date>=@p0", Date.Today)
        End Try
    End Sub
End Class
