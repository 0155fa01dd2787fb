''' <summary>The core: rights, bill numbers and amounts in capitals.</summary>
Public Class MeclassTests
    Inherits ErpTest

    <Fact>
    Public Sub ImpowerHoldsOnlyTheUsersRights()
        ' The new user of department 01 holds the single right NewInBill, so Impower is true for
        ' it and false for NewOutBill.
        Dim no As String = Unique("u")
        Sql("insert into b_users (UserNo,UserName,Password,BmNo) values (@p0,@p0,'x','01')", no)
        Sql("insert into b_UserImpower (UserNo,ImpowerName) values (@p0,'NewInBill')", no)
        Dim lg As New Meclass.Share.Login(no, Mc, Cnn)
        Assert.True(lg.Impower("NewInBill"))
        Assert.False(lg.Impower("NewOutBill"))
        Assert.True(Admin.Impower("DeleteMyselfOutBill"))
        ' ReadImpower takes a user number: admin holds EditProduct and the new user does not.
        Assert.True(Mc.ReadImpower("admin", "EditProduct"))
        Assert.False(Mc.ReadImpower(no, "EditProduct"))
    End Sub

    <Fact>
    Public Sub GetNOCountsUpTheDepartmentsLastNumber()
        Dim bm As String = Unique("B")
        Dim sqlMax As String = "select max(No) as no from c_InBill where bmno='" & bm & "'"
        ' With no bill yet, the next number is 1 padded to 8 digits. After a bill ending in
        ' 000019, the two-character prefix is kept and the count goes to 000020.
        Assert.Equal("00000001", Mc.GetNO(sqlMax, 8))
        Sql("insert into c_InBill (No,BmNo,Date) values (@p0,@p1,getdate())", bm.Substring(0, 2) & "000019", bm)
        Assert.Equal(bm.Substring(0, 2) & "000020", Mc.GetNO(sqlMax, 8))
    End Sub

    <Fact>
    Public Sub MoneyConverWritesCapitals()
        Assert.Equal("壹仟贰佰叁拾肆元伍角整", Meclass.MoneyConver.Conver(1234.5))
        ' A zero digit between places is read as one 零, as in 100.07 and 10005. A negative amount
        ' is led by 负.
        Assert.Equal("壹佰元零柒分", Meclass.MoneyConver.Conver(100.07))
        Assert.Equal("壹万零伍元整", Meclass.MoneyConver.Conver(10005))
        Assert.Equal("壹亿零壹元整", Meclass.MoneyConver.Conver(100000001))
        Assert.Equal("零元整", Meclass.MoneyConver.Conver(0))
        Assert.Equal("负叁拾元零伍分", Meclass.MoneyConver.Conver(-30.05))
    End Sub
End Class
