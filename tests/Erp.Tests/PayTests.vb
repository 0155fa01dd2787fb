Imports Pay.DataBaseOp
Imports Pay.share

''' <summary>Payroll: base pay and deductions, the month's count, the pay rules and the combos.</summary>
Public Class PayTests
    Inherits ErpTest

    ''' <summary>
    ''' Inserts an employee whose number also serves as name, job and skill step. Job and skill-step
    ''' pay rows can then be keyed by that same number. The department is always '01'.
    ''' </summary>
    Private Function NewEmployee(ByVal hired As Date) As String
        Dim no As String = Unique("E")
        Sql("insert into b_Employee (No,Name,BmNo,JobNo,SkillStep,HireDate) values (@p0,@p0,'01',@p0,@p0,@p1)", no, hired)
        Return no
    End Function

    ''' <summary>
    ''' Saves one base pay item for the employee through EmployeeBasePay with MonthAll set. The test
    ''' fails at once if Save returns False.
    ''' </summary>
    Private Sub SetBasePay(ByVal emp As String, ByVal payNo As String, ByVal money As Double)
        Dim o As New EmployeeBasePay(Admin, Mc, Cnn)
        o.EmployeeNo = emp
        o.PayNo = payNo
        o.Pay = money
        o.MonthAll = True
        Assert.True(o.Save())
    End Sub

    <Fact>
    Public Sub MonthsPayIsCountedAndSavedOnce()
        Dim emp As String = NewEmployee(#1/1/2020#)
        SetBasePay(emp, "P1", 3000)
        Assert.Equal(3000.0, CoutPay.GetEmployeeBasePay(emp, "P1", Admin, Mc, Cnn))
        Dim count As New CountPay(Admin, Mc, Cnn)
        Assert.True(count.CountPayAndSave(#3/5/2026#, emp, "P1"))
        ' The base pay changes between the two counts in the same month. The second count must
        ' replace the first result, not add to it, so the list then holds 3200 in exactly one row
        ' for this employee.
        SetBasePay(emp, "P1", 3200)
        Assert.True(New CountPay(Admin, Mc, Cnn).CountPayAndSave(#3/20/2026#, emp, "P1"))
        ' The lookup works by month. A date on the first finds amounts counted on other days of
        ' that month, and a date in the following month finds nothing and gives 0.
        Assert.Equal(3200.0, CoutPay.GetPayFromPaylist(#3/1/2026#, emp, "P1", Admin, Mc, Cnn))
        Assert.Equal(1, Sql("select Pay from f_PayList where EmployeeNo=@p0", emp).Rows.Count)
        Assert.Equal(0.0, CoutPay.GetPayFromPaylist(#4/1/2026#, emp, "P1", Admin, Mc, Cnn))
        ' An employee without that pay item gets nothing saved.
        Assert.False(New CountPay(Admin, Mc, Cnn).CountPayAndSave(#3/5/2026#, emp, "P9"))
    End Sub

    <Fact>
    Public Sub BasePayLessDeductions()
        Dim emp As String = NewEmployee(#1/1/2020#)
        SetBasePay(emp, "P1", 3000)
        Dim d As New EmployeeBasePayDeduction(Admin, Mc, Cnn)
        d.EmployeeNo = emp
        d.DeductionNo = "D1"
        d.Pay = 250
        d.MonthAll = True
        Assert.True(d.Save())
        Assert.Equal(250.0, CoutPay.GetEmployeeDeductionBasePay(emp, "D1", Admin, Mc, Cnn))
        Assert.True(New CountPay(Admin, Mc, Cnn).CountPayAndSave(#5/1/2026#, emp, "P1"))
        Assert.True(New CountDeductionPay(Admin, Mc, Cnn).CountDeductionPayAndSave(#5/1/2026#, emp, "D1"))
        ' Net pay is the month's counted base pay less its counted deduction: 3000 − 250 = 2750.
        ' The amounts are saved on the first and read back with the last day of the same month.
        Dim net As Double = CoutPay.GetPayFromPaylist(#5/31/2026#, emp, "P1", Admin, Mc, Cnn) - CoutPay.GetDeductionPayFromDeductionlist(#5/31/2026#, emp, "D1", Admin, Mc, Cnn)
        Assert.Equal(2750.0, net)
    End Sub

    <Fact>
    Public Sub JobServiceAndSkillStepPay()
        ' The hire date is 548 days before the server's date, about a year and a half. The
        ' service-length count must round this down to 1.
        Dim emp As String = NewEmployee(Mc.GetCurrentServerDateTime.AddDays(-548))
        ' The service-year key comes from the clock ticks and is at least 1000, so the
        ' length-of-service row added here is unlikely to share its key with another row.
        Dim years As Integer = CInt(Date.Now.Ticks Mod 1000000) + 1000
        Sql("insert into f_JobPay (JobNo,Pay) values (@p0,800)", emp)
        Sql("insert into f_SkillStepPay (SkillStep,Pay) values (@p0,300)", emp)
        Sql("insert into f_LengthOfServicePay (Years,Pay) values (@p0,50)", years)
        Assert.Equal(800.0, CoutPay.GetJobPay(emp, Admin, Mc, Cnn))
        Assert.Equal(300.0, CoutPay.GetSkillStepPay(emp, Admin, Mc, Cnn))
        Assert.Equal(50.0, CoutPay.GetLengthOfServicePay(years, Admin, Mc, Cnn))
        ' An unknown number gives 0 rather than an error, both for job pay and for length of
        ' service.
        Assert.Equal(0.0, CoutPay.GetJobPay("none", Admin, Mc, Cnn))
        ' A year and a half of service counts as one whole year.
        Assert.Equal(1, CoutPay.GetLengthOfService(emp, Admin, Mc, Cnn))
        Assert.Equal(0, CoutPay.GetLengthOfService("none", Admin, Mc, Cnn))
    End Sub

    <Fact>
    Public Sub DeductionItemSaveInsertsThenUpdates()
        Dim no As String = Unique("D")
        Dim item As New DeductionItem(Admin, Mc, Cnn)
        item.DeductionNo = no
        item.DeductionName = "社保"
        Assert.True(item.Save())
        item.DeductionName = "医保"
        ' The second Save on the same number must update the existing row, as the read-back with
        ' the second name shows.
        Assert.True(item.Save())
        Dim back As New DeductionItem(Admin, Mc, Cnn)
        Assert.True(back.Read(no))
        Assert.Equal("医保", back.DeductionName)
        Assert.True(back.Delete(no))
        ' After Delete, a fresh object can no longer Read the number.
        Assert.False(New DeductionItem(Admin, Mc, Cnn).Read(no))
    End Sub

    <Fact>
    Public Sub CombosListPayItemsAndAboutReadsConfig()
        Dim no As String = Unique("P")
        Sql("insert into f_PayItem (PayNo,PayName) values (@p0,'岗位工资')", no)
        Dim cmb As New ComboBox
        Dim tb As New DataTable
        ' SetCmbPayItem fills the table and binds the combo. The row inserted above must appear
        ' with its number and name columns, and the number column becomes the value member.
        Setcmb.SetCmbPayItem(cmb, tb, Admin, Mc, Cnn)
        Assert.Contains(tb.Rows.Cast(Of DataRow), Function(r) r("工资项目编号").ToString = no AndAlso r("工资项目名称").ToString = "岗位工资")
        Assert.Equal("工资项目编号", cmb.ValueMember)
        ' The about info and the developer key read from Erp.config must both return the same
        ' expected name.
        Assert.Equal("garrorix", Pay.AboutInf.GetDeveloper())
        Assert.Equal("garrorix", Meclass.Config.ConifgManager.ReadAppSettingsSection(Meclass.Config.ConifgManager.OpenConfigFile("Erp.config"), "developer"))
    End Sub
End Class
