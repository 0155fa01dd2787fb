''' <summary>Print and preview of a bill, through the report stand-in.</summary>
Public Class PrintTests
    Inherits ErpTest

    ''' <summary>
    ''' Makes a sale order with two item rows, 3 × 2.5 and 1 × 100, for a total of 7.5 + 100 =
    ''' 107.50. A company row is added only when none exists, because the printout's company name is
    ''' read from it.
    ''' </summary>
    Private Function SaleOrderWithRows() As String
        If Sql("select LtdName from b_Ltd").Rows.Count = 0 Then Sql("insert into b_Ltd (LtdName,Address,Tel,Fax) values ('测试公司','地址','1','2')")
        Dim no As String = Unique("S")
        Dim product As String = Unique("P")
        Sql("insert into b_Product (No,ProductName) values (@p0,'螺丝')", product)
        Sql("insert into c_SaleOrderBill (No,BmNo,UserNo,Date,MoneySortNo,ExchangeRate) values (@p0,'01','admin',getdate(),'01',1)", no)
        Sql("insert into c_SaleOrderItems (SaleOrderNo,ProductNo,Number,UnitPrice) values (@p0,@p1,3,2.5)", no, product)
        Sql("insert into c_SaleOrderItems (SaleOrderNo,ProductNo,Number,UnitPrice) values (@p0,@p1,1,100)", no, product)
        Return no
    End Function

    <Fact>
    Public Sub PrintingABillWritesItsRowsAndParameters()
        Dim no As String = SaleOrderWithRows()
        Dim folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Print")
        ' Counts the files before printing, using 0 when the folder does not exist yet, so the
        ' test can tell that exactly one new file was written.
        Dim before As Integer = If(IO.Directory.Exists(folder), IO.Directory.GetFiles(folder).Length, 0)
        SaleOrder.Share.SaleOrder.PrintBill(Admin, no, False, Mc, Cnn)
        Assert.Empty(Messages)
        ' The newest file by write time is taken as the one just printed.
        Dim file As String = IO.Directory.GetFiles(folder).OrderBy(Function(f) IO.File.GetLastWriteTime(f)).Last
        Assert.Equal(before + 1, IO.Directory.GetFiles(folder).Length)
        Dim text As String = IO.File.ReadAllText(file)
        Assert.Contains("CompanyName = " & Mc.GetLtdName, text)
        Assert.Contains("UpperJe = 人民币大写壹佰零柒元伍角整", text)
        ' Lines are split on both CRLF and LF. Each of the two item rows begins with the order
        ' number and a tab, so exactly 2 lines match.
        Assert.Equal(2, text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None).Count(Function(l) l.StartsWith(no & vbTab)))
    End Sub

    <Fact>
    Public Sub PreviewOpensReportView()
        Dim no As String = SaleOrderWithRows()
        SaleOrder.Share.SaleOrder.PrintBill(Admin, no, True, Mc, Cnn)
        ' Preview opens a window. Messages are pumped so it exists before it is looked up as the
        ' last open report view.
        Pump()
        Dim view As Meclass.ReportView = Application.OpenForms.OfType(Of Meclass.ReportView).Last
        Dim shown As String = view.CrystalReportViewer1.Controls.OfType(Of TextBox).First.Text
        Assert.Contains("TotalJE = 总计：￥107.50", shown)
    End Sub
End Class
