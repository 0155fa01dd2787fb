Imports System.Reflection

''' <summary>The quote form QuoteBill and the rules of Quote.Share.Quote (024_Quote).</summary>
Public Class QuoteBillTests
    Inherits ErpTest

    ''' <summary>
    ''' Fixed numbers for the client and the two products the tests rely on; the constructor creates
    ''' them when they are absent.
    ''' </summary>
    Private Const Client As String = "QK001", P1 As String = "QP001", P2 As String = "QP002"

    ''' <summary>The quote type, payment, quoter, products and client a quote needs.</summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so this runs before every test. Ensure
        ' inserts only when the key is missing, so rows left by earlier tests or runs stay as they
        ' are.
        Ensure("b_Bjsort", "SortNo", "QT1", "insert into b_Bjsort (SortNo,SortName) values (@p0,'常规报价')")
        Ensure("b_ReceivableSet", "No", "QR1", "insert into b_ReceivableSet (No,ReceivableName) values (@p0,'现金')")
        Ensure("b_Employee", "No", "admin", "insert into b_Employee (No,Name,BmNo) values (@p0,'管理员','01')")
        Ensure("b_bm", "BmNo", "02", "insert into b_bm (BmNo,BmName) values (@p0,'销售部')")
        Ensure("b_ProductClass", "ClassNo", "QC", "insert into b_ProductClass (ClassNo,ClassName) values (@p0,'报价类')")
        Ensure("b_Product", "No", P1, "insert into b_Product (No,ProductName,DwNo,ClassNo) values (@p0,'钢板','01','QC')")
        Ensure("b_Product", "No", P2, "insert into b_Product (No,ProductName,DwNo,ClassNo) values (@p0,'螺丝','02','QC')")
        Ensure("b_Client", "ClientNo", Client, "insert into b_Client (ClientNo,ClientName,LinkMan,Tel1) values (@p0,'报价客户','张三','123')")
    End Sub

    Private Shared Sub Ensure(ByVal table As String, ByVal key As String, ByVal value As String, ByVal insert As String)
        ' The table and key names are joined into the SQL text; only the value is a parameter. The
        ' insert receives that same value as @p0.
        If Sql("select * from " & table & " where " & key & "=@p0", value).Rows.Count = 0 Then Sql(insert, value)
    End Sub

    Private Function Open(Optional ByVal no As String = Nothing, Optional ByVal lg As Meclass.Share.Login = Nothing) As Quote.QuoteBill
        ' Given a number, this opens an existing quote; given none, a blank new form. The login
        ' defaults to Admin.
        Dim fm As Quote.QuoteBill = If(no Is Nothing, New Quote.QuoteBill(If(lg, Admin), Mc, Cnn), New Quote.QuoteBill(If(lg, Admin), no, Mc, Cnn))
        fm.Show()
        Pump()
        Return fm
    End Function

    ''' <summary>Raises the control's event as the user's action would (OnLostFocus, OnDoubleClick …).</summary>
    Private Shared Sub Raise(ByVal c As Object, ByVal method As String)
        ' Looks up the non-public instance On… method that takes one EventArgs and calls it with
        ' EventArgs.Empty, so the control's handlers run as if the user had acted. If the name is
        ' not found, GetMethod returns Nothing and the call fails.
        c.GetType.GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(EventArgs)}, Nothing).Invoke(c, {EventArgs.Empty})
        Pump()
    End Sub

    ''' <summary>Types text into a grid cell and leaves the cell.</summary>
    Private Shared Sub Type(ByVal fm As Quote.QuoteBill, ByVal row As Integer, ByVal col As String, ByVal text As String)
        ' Makes the target cell current, begins editing with the text selected, and replaces the
        ' editor's text.
        fm.dtgView.CurrentCell = fm.dtgView.Rows(row).Cells(col)
        fm.dtgView.BeginEdit(True)
        fm.dtgView.EditingControl.Text = text
        ' Moving to the unit column ends the edit, which commits the text and runs the form's
        ' handling for leaving the cell. Typing into the unit column itself would not leave the
        ' cell.
        fm.dtgView.CurrentCell = fm.dtgView.Rows(row).Cells("单位")
        Pump()
    End Sub

    ''' <summary>Lets the form and the dialogs it opens run until done holds (at most a few seconds).</summary>
    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        ' Runs up to 100 rounds of pumping and a 30 ms sleep, about three seconds. If the
        ' condition never holds it returns quietly, and the caller's asserts then fail.
        For i As Integer = 1 To 100
            Pump()
            If done() Then Exit Sub
            Threading.Thread.Sleep(30)
        Next
    End Sub

    ''' <summary>Fills a valid new quote of one row on the form; its number.</summary>
    Private Shared Function FillQuote(ByVal fm As Quote.QuoteBill) As String
        ' A double-click makes the form generate the next number. The client number is checked
        ' when the field is left, and the note is filled because one is required. One row of P1 ×
        ' 2 at 3 gives a total of 6.
        Raise(fm.mskNO, "OnDoubleClick")
        fm.mskClientNo.Text = Client
        Raise(fm.mskClientNo, "OnLostFocus")
        fm.txtNote.Text = "报价"
        fm.ToolAddRow.PerformClick()
        Type(fm, 0, "产品编号", P1)
        Type(fm, 0, "数量", "2")
        Type(fm, 0, "单价", "3")
        Return fm.mskNO.Text
    End Function

    ''' <summary>The next number of department 01, as the form makes it.</summary>
    Private Shared Function NextNo() As String
        ' GetNO takes the highest department 01 number and gives the next one, 10 characters long.
        ' If the result does not start with 01, its first two characters are replaced, so the
        ' department prefix is kept.
        Dim no As String = Mc.GetNO("select max(No) as no from c_QuoteBill where QuoteBmNo='01'", 10)
        Return If(no.StartsWith("01"), no, "01" & no.Substring(2))
    End Function

    ''' <summary>A quote of two rows, made in the database.</summary>
    Private Shared Function MakeBill(Optional ByVal bm As String = "01", Optional ByVal user As String = "admin", Optional ByVal day As String = "2030-05-01") As String
        ' Department 01 quotes follow the form's numbering. Other departments get their code plus
        ' eight characters of a unique value, 10 characters in all. Every bill has deal percent 50
        ' and rows 2 × 10.5 and 3 × 4, a total of 33.
        Dim no As String = If(bm = "01", NextNo(), bm & Unique("").Substring(2, 8))
        Sql("insert into c_QuoteBill (No,ClientNo,Date,Note,BJSortNo,QuoteBmNo,QuoteEmployeeNo,UserNo,BJPercent,ReceivableNo,MoneySortNo,ExchangeRate) " &
            "values (@p0,@p1,@p2,'备注','QT1',@p3,'admin',@p4,50,'QR1','01',1)", no, Client, CDate(day), bm, user)
        Sql("insert into c_QuoteItems (QuoteBillNo,ProductNo,Number,UnitPrice,Note) values (@p0,@p1,2,10.5,'a')", no, P1)
        Sql("insert into c_QuoteItems (QuoteBillNo,ProductNo,Number,UnitPrice,Note) values (@p0,@p1,3,4,'b')", no, P2)
        Return no
    End Function

    Private Shared Function Bill(ByVal no As String) As DataRow
        Dim t As DataTable = Sql("select * from c_QuoteBill where No=@p0", no)
        ' Returns Nothing when no quote has the number, so deletion or a refused save can be
        ' asserted with Assert.Null.
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
    End Function

    Private Shared Function Items(ByVal no As String) As DataTable
        ' Rows are ordered by product number, so P1's row comes before P2's.
        Return Sql("select ProductNo,Number,UnitPrice,Note from c_QuoteItems where QuoteBillNo=@p0 order by ProductNo", no)
    End Function


    <Fact>
    Public Sub NewQuoteWithRowsAndClientIsSavedThenEditedAndSavedAgain()
        Dim fm As Quote.QuoteBill = Open()
        Assert.Equal("01", fm.cmbQuoteBmNo.SelectedValue)
        Assert.Equal("admin", fm.cmbQuoteEmployeeNo.SelectedValue)
        Raise(fm.mskNO, "OnDoubleClick")
        Dim no As String = fm.mskNO.Text
        ' The number made by the double-click must match what NextNo computes from the database.
        Assert.Equal(NextNo(), no)
        fm.mskClientNo.Text = Client
        Raise(fm.mskClientNo, "OnLostFocus")
        Assert.Equal("报价客户", fm.txtClientName.Text)
        Assert.Equal("张三", fm.txtLinkMan.Text)
        fm.cmbBjSortNo.SelectedValue = "QT1"
        fm.cmbReceivableNo.SelectedValue = "QR1"
        fm.txtNote.Text = "首次报价"
        fm.ToolAddRow.PerformClick()
        ' Adds two empty rows, one with the toolbar button and one with the grid menu item.
        fm.新增行ToolStripMenuItem.PerformClick()
        Type(fm, 0, "产品编号", P1)
        ' Typing a product number fills in its name and category from the product table.
        Assert.Equal("钢板", fm.dtgView.Rows(0).Cells("产品名称").Value)
        Assert.Equal("报价类", fm.dtgView.Rows(0).Cells("类别名称").Value)
        Type(fm, 0, "数量", "2")
        Type(fm, 0, "单价", "10.5")
        Type(fm, 1, "产品编号", P2)
        Type(fm, 1, "数量", "3")
        Type(fm, 1, "单价", "4")
        ' 2 × 10.5 + 3 × 4 = 21 + 12 = 33.00.
        Assert.Equal("金额合计：33.00", fm.lbSum.Text)
        fm.ToolSave.PerformClick()
        ' The first save inserts the quote, so its message is the only one so far.
        Assert.Equal({"保存完成。"}, Messages)
        Dim b As DataRow = Bill(no)
        Assert.Equal(Client, b("ClientNo"))
        Assert.Equal("QT1", b("BJSortNo"))
        Assert.Equal("01", b("QuoteBmNo"))
        Assert.Equal("admin", b("QuoteEmployeeNo"))
        Assert.Equal("QR1", b("ReceivableNo"))
        Assert.Equal(1.0, CDbl(b("ExchangeRate")))
        Dim t As DataTable = Items(no)
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal(10.5, CDbl(t.Rows(0)("UnitPrice")))
        Assert.Equal(3.0, CDbl(t.Rows(1)("Number")))

        ' Edited: one row more quantity, the second row deleted, a new note.
        Type(fm, 0, "数量", "5")
        ' Selecting row 2 and answering Yes to the confirmation removes it. The menu save then
        ' updates the existing quote, leaving one bill row and one item row with quantity 5.
        fm.dtgView.CurrentCell = fm.dtgView.Rows(1).Cells("产品编号")
        Answer(DialogResult.Yes)
        fm.删除行ToolStripMenuItem.PerformClick()
        fm.txtNote.Text = "修改报价"
        fm.保存ToolStripMenuItem.PerformClick()
        Assert.Equal("修改完成。", Messages.Last)
        Assert.Equal("修改报价", Bill(no)("Note"))
        t = Items(no)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(5.0, CDbl(t.Rows(0)("Number")))
        Assert.Single(Sql("select * from c_QuoteBill where No=@p0", no).Rows)
    End Sub

    <Fact>
    Public Sub ClientAndProductPickersFillTheHeaderAndTheRow()
        Dim fm As Quote.QuoteBill = Open()
        ' The client picker is set up to search for the client number and confirm.
        OnForm(Of Global.Client.ClientManager)(Sub(f)
                                                   f.txtFind.Text = Client
                                                   f.btnFind.PerformClick()
                                                   f.btnOK.PerformClick()
                                               End Sub)
        ' Focus decides what ToolSelect picks: with the client field focused it opens the client
        ' picker, and later, with the product cell focused, the product picker.
        fm.mskClientNo.Focus()
        fm.ToolSelect.PerformClick()
        Assert.Equal(Client, fm.mskClientNo.Text)
        Assert.Equal("报价客户", fm.txtClientName.Text)
        Assert.Equal("张三", fm.txtLinkMan.Text)

        fm.ToolAddRow.PerformClick()
        fm.dtgView.Focus()
        fm.dtgView.CurrentCell = fm.dtgView.Rows(0).Cells("产品编号")
        OnForm(Of Product.ProductManager)(Sub(f)
                                              f.txtFind.Text = P2
                                              f.btnFind.PerformClick()
                                              f.numCount.Value = 4
                                              f.btnOK.PerformClick()
                                          End Sub)
        fm.选择ToolStripMenuItem.PerformClick()
        Pump()
        Dim r As DataGridViewRow = fm.dtgView.Rows(0)
        ' The picked product fills in number, name, unit, category and the count of 4. The current
        ' cell then moves to the quantity column.
        Assert.Equal({P2, "螺丝", "件", "报价类", "4"}, {"产品编号", "产品名称", "单位", "类别名称", "数量"}.Select(Function(c) r.Cells(c).Value.ToString))
        Assert.Equal("数量", fm.dtgView.CurrentCell.OwningColumn.Name)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub EmptyOrWrongFieldsAreRefused()
        Dim fm As Quote.QuoteBill = Open()
        fm.mskClientNo.Text = "NOSUCH"
        Raise(fm.mskClientNo, "OnLostFocus")
        ' The client is checked when the field is left. An unknown number sets an error and leaves
        ' the name empty.
        Assert.Equal("此客户编号无效。", fm.ErrPro.GetError(fm.mskClientNo))
        Assert.Equal("", fm.txtClientName.Text)
        fm.mskNO.Text = "0200000001"
        ' A number whose first two characters are not the selected department 01 is marked as soon
        ' as it is set.
        Assert.StartsWith("单号的前两位必需为部门编号：01", fm.ErrPro.GetError(fm.mskNO))

        ' A row whose product does not exist, no note, an unknown client: nothing is saved.
        fm.ToolAddRow.PerformClick()
        Type(fm, 0, "产品编号", "NOSUCH")
        ' Save checks every field and marks each fault: client, note, the row's product and its
        ' missing quantity. No quote is written.
        fm.ToolSave.PerformClick()
        Assert.Equal("无效的客户编号。", fm.ErrPro.GetError(fm.mskClientNo))
        Assert.Equal("请输入备注。", fm.ErrPro.GetError(fm.txtNote))
        Assert.Equal("此行的产品编号无效，在产品库中不存在。", fm.dtgView.Rows(0).Cells("产品名称").ErrorText)
        Assert.Equal("数量没有输入。", fm.dtgView.Rows(0).Cells("数量").ErrorText)
        Assert.Empty(Sql("select No from c_QuoteBill where No='0200000001'").Rows)

        ' With the header right, blank rows are dropped and a quote without rows is refused.
        Dim no As String = FillQuote(fm)
        ' After FillQuote, the only row is deleted and a blank row is added. Save drops the blank
        ' row, finds no rows left, and refuses.
        fm.dtgView.CurrentCell = fm.dtgView.Rows(0).Cells("产品编号")
        Answer(DialogResult.Yes)
        fm.删除行ToolStripMenuItem1.PerformClick()
        fm.ToolAddRow.PerformClick()
        fm.ToolSave.PerformClick()
        Assert.Equal(0, fm.dtgView.Rows.Count)
        Assert.Equal("没有要保存的行项目。", Messages.Last)
        ' The refused save wrote no quote under the generated number.
        Assert.Null(Bill(no))
    End Sub

    <Fact>
    Public Sub ReminderAndDealPercentAreSaved()
        Dim fm As Quote.QuoteBill = Open()
        Dim no As String = FillQuote(fm)
        ' A new quote starts with a deal percent of 80.
        Assert.Equal("预计成交指数80% ", fm.lbPercent.Text)
        Assert.False(fm.dtpRemindDateTime.Enabled)
        ' The reminder time can be edited only while the reminder box is checked.
        fm.chkRemind.Checked = True
        Assert.True(fm.dtpRemindDateTime.Enabled)
        fm.dtpRemindDateTime.Value = New Date(2031, 3, 4, 9, 30, 0)
        fm.barPercent.Value = 60
        ' Setting Value alone does not update the label; raising OnScroll does, as a user's drag
        ' would.
        Raise(fm.barPercent, "OnScroll")
        Assert.Equal("预计成交指数60% ", fm.lbPercent.Text)
        fm.ToolSave.PerformClick()
        Assert.Equal(New Date(2031, 3, 4, 9, 30, 0), CDate(Bill(no)("RemindDateTime")))
        Assert.Equal(60, CInt(Bill(no)("BJPercent")))

        ' Unchecking the reminder makes the next save store a null reminder time. Two messages
        ' result in all: the insert, then the update.
        fm.chkRemind.Checked = False
        Assert.False(fm.dtpRemindDateTime.Enabled)
        fm.ToolSave.PerformClick()
        Assert.Equal({"保存完成。", "修改完成。"}, Messages)
        Assert.True(IsDBNull(Bill(no)("RemindDateTime")))
    End Sub

    <Fact>
    Public Sub AuditAndUnauditMarkProcessedAndUndo()
        ' An unaudited quote made in the database, with a total of 33.
        Dim no As String = MakeBill()
        Dim fm As Quote.QuoteBill = Open(no)
        Assert.Equal(no, fm.mskNO.Text)
        Assert.Equal("报价客户", fm.txtClientName.Text)
        Assert.Equal("金额合计：33.00", fm.lbSum.Text)
        Assert.False(fm.pic.Visible)
        ' Only an audited quote can be marked processed.
        fm.设置已处理ToolStripMenuItem1.PerformClick()
        ' The refusal names the quote, and Complete stays null.
        Assert.Equal("未审核的报价单［" & no & "］不能设置为已处理状态。", Messages.Last)
        Assert.True(IsDBNull(Bill(no)("Complete")))

        ' Auditing records the auditing user, shows the stamp picture, disables saving and makes
        ' the grid read-only.
        fm.审核ToolStripMenuItem.PerformClick()
        Assert.Equal("审核成功。此单据不能再修改。", Messages.Last)
        Assert.Equal("已审核", Bill(no)("Auditing"))
        Assert.Equal("admin", Bill(no)("AuditingUserNo"))
        Assert.True(fm.pic.Visible)
        Assert.False(fm.ToolSave.Enabled)
        Assert.True(fm.dtgView.Columns("数量").ReadOnly)

        ' Marking processed stores the user and a timestamp, starting with the current year, in
        ' Complete. Undoing it stores an empty string, not null.
        fm.设置已处理ToolStripMenuItem1.PerformClick()
        Assert.Equal("已处理［admin］", fm.txtComp.Text)
        Assert.StartsWith("已处理［admin｜" & Date.Now.Year, Bill(no)("Complete").ToString)
        fm.反处理ToolStripMenuItem2.PerformClick()
        Assert.Equal("", fm.txtComp.Text)
        Assert.Equal("", Bill(no)("Complete"))

        ' Undoing the audit clears the audit date and opens the form for editing again.
        fm.反审核ToolStripMenuItem.PerformClick()
        Assert.Equal("反审核成功。", Messages.Last)
        Assert.True(IsDBNull(Bill(no)("AuditingDate")))
        Assert.False(fm.pic.Visible)
        Assert.True(fm.ToolSave.Enabled)
        Assert.False(fm.dtgView.Columns("数量").ReadOnly)
    End Sub

    <Fact>
    Public Sub DeletedLinesLeaveTheGridTheTotalAndTheSavedQuote()
        Dim fm As Quote.QuoteBill = Open()
        Dim no As String = FillQuote(fm)
        fm.ToolAddRow.PerformClick()
        fm.ToolAddRow.PerformClick()
        Type(fm, 1, "产品编号", P2) : Type(fm, 1, "数量", "1") : Type(fm, 1, "单价", "8")
        Type(fm, 2, "产品编号", P1) : Type(fm, 2, "数量", "4") : Type(fm, 2, "单价", "5")
        ' Reads back each saved state as product|quantity pairs, ordered by quantity.
        Dim saved = Function() String.Join(",", Joined("select ProductNo,Number from c_QuoteItems where QuoteBillNo=@p0 order by Number", no))
        ' FillQuote's row is 2 × 3 = 6, and the added rows are 1 × 8 = 8 and 4 × 5 = 20, 34 in
        ' all. Deleting the P2 row leaves 26, and deleting the current row after saving leaves 6.
        ' The final save holds P2 × 1 beside P1 × 2.
        Assert.Equal({"确定要删除选择的［1］行记录吗？ 金额合计：26.00", "保存完成。 " & P1 & "|2," & P1 & "|4",
                      "确定要删除当前行吗？ 金额合计：6.00", "修改完成。 " & P1 & "|2", "修改完成。 " & P2 & "|1," & P1 & "|2"},
                     DeleteLinesAndSave(fm.dtgView, fm.删除行ToolStripMenuItem, fm.ToolAddRow, fm.ToolSave, P2, Function() fm.lbSum.Text, saved))
    End Sub

    <Fact>
    Public Sub DeleteClearsTheFormAndTheNextSaveIsANewQuote()
        Dim no As String = MakeBill()
        Dim fm As Quote.QuoteBill = Open(no)
        ' The grid gets a click before the delete, and Yes is queued for the confirmation.
        ClickCell(fm.dtgView, 0, 0)
        Answer(DialogResult.Yes)
        fm.废除当前单据ToolStripMenuItem.PerformClick()
        ' Deleting removes the bill and its items and clears the form. FillQuote then generates a
        ' fresh number, and the save is an insert.
        Assert.Null(Bill(no))
        Assert.Empty(Items(no).Rows)
        Assert.Equal("", fm.mskNO.Text)
        Assert.Equal(0, fm.dtgView.Rows.Count)
        Assert.Equal("金额合计：0.00", fm.lbSum.Text)

        Dim no2 As String = FillQuote(fm)
        fm.ToolSave.PerformClick()
        Assert.Equal("保存完成。", Messages.Last)
        Assert.Single(Items(no2).Rows)
    End Sub

    <Fact>
    Public Sub GoToAnotherQuoteAndRefresh()
        ' Two separate quotes are made; the form opens on the first, and the find dialog moves it
        ' to the second.
        Dim a As String = MakeBill(), b As String = MakeBill()
        Dim fm As Quote.QuoteBill = Open(a)
        OnForm(Of Meclass.FindDan)(Sub(f)
                                       f.txtNo.Text = b
                                       f.btnOK.PerformClick()
                                   End Sub)
        fm.ToolGoto.PerformClick()
        Assert.Equal(b, fm.mskNO.Text)
        ' The note is changed outside the form, so Refresh must reload it from the database.
        Sql("update c_QuoteBill set Note='改过' where No=@p0", b)
        fm.ToolRefresh.PerformClick()
        Assert.Equal("改过", fm.txtNote.Text)

        OnForm(Of Meclass.FindDan)(Sub(f)
                                       ' A number with no quote is refused with a message, and the
                                       ' form stays on the quote it was showing.
                                       f.txtNo.Text = "0199999999"
                                       f.btnOK.PerformClick()
                                   End Sub)
        fm.指定到报价单ToolStripMenuItem.PerformClick()
        Assert.Equal("无权查看此报价单［0199999999］。或没有此报价单号。", Messages.Last)
        Assert.Equal(b, fm.mskNO.Text)
    End Sub

    <Fact>
    Public Sub PrintAndPreview()
        Dim no As String = MakeBill()
        Dim fm As Quote.QuoteBill = Open(no)
        Dim dir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Print")
        ' The start time is one second early, so a file written in the current second still
        ' counts. Single fails unless exactly one quote report has been written since.
        Dim started As Date = Date.Now.AddSeconds(-1)
        fm.ToolPrint.PerformButtonClick()
        Assert.Empty(Messages)
        Dim printed As String = IO.File.ReadAllText(IO.Directory.GetFiles(dir, "*ReportQuoteBill*").Where(Function(f) IO.File.GetLastWriteTime(f) >= started).Single)
        Assert.Contains(no & vbTab & Client & vbTab & "报价客户", printed)
        ' The total is 2 × 10.5 + 3 × 4 = 33.00, printed with the amount in words.
        Assert.Contains("UpperJe = 总计　人民币大写叁拾叁元整   ￥33.00", printed)
        Assert.Contains("钢板", printed)

        fm.打印预览ToolStripMenuItem.PerformClick()
        ' Preview opens exactly one report view.
        Dim view As Meclass.ReportView = Application.OpenForms.OfType(Of Meclass.ReportView).Single
        Pump()
        Assert.Contains("螺丝", view.CrystalReportViewer1.Controls(0).Text)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub QuoteTypeCurrencyAndColumnDialogsRefreshTheForm()
        Dim fm As Quote.QuoteBill = Open()
        Dim sort As String = Unique("S")
        ' Adds a quote type through its dialog. The menu item must reload the type list so the new
        ' type can be selected.
        OnForm(Of Meclass.BjSort)(Sub(f)
                                      f.txtNo.Text = sort
                                      f.txtName.Text = "加急报价"
                                      f.btnAdd.PerformClick()
                                      f.btnClose.PerformClick()
                                  End Sub)
        fm.ToolStripMenuItem1.PerformClick()
        fm.cmbBjSortNo.SelectedValue = sort
        Assert.Equal("加急报价", fm.cmbBjSortNo.Text)

        Dim m As String = Unique("M")
        ' A currency row at rate 7, which the rate dialog changes to 6.5. The Finally removes the
        ' row even when an assert fails.
        Sql("insert into b_MoneySort (No,MoneySortName,Sign,ExchangeRate,IsCurrent) values (@p0,'美元','$',7,0)", m)
        Try
            OnForm(Of Meclass.MoneyExchangeRate)(Sub(f)
                                                     For Each r As DataGridViewRow In f.dtgView.Rows
                                                         If r.Cells("编号").Value.ToString = m Then r.Cells("汇率").Value = 6.5
                                                     Next
                                                     f.btnOK.PerformClick()
                                                 End Sub)
            fm.汇率设置ToolStripMenuItem.PerformClick()
            fm.cmbMoneySortNo.SelectedValue = m
            ' A foreign currency shows its rate; currency 01 shows 1 and hides the rate field.
            Assert.Equal("6.5", fm.txtRate.Text)
            Assert.True(fm.txtRate.Visible)
            fm.cmbMoneySortNo.SelectedValue = "01"
            Assert.Equal("1", fm.txtRate.Text)
            Assert.False(fm.txtRate.Visible)
        Finally
            Sql("delete from b_MoneySort where No=@p0", m)
        End Try

        Dim done As Boolean = False
        ' done is set only after the dialog's OK, and WaitFor pumps until then.
        OnForm(Of ColumnsManager.ColumnsManager)(Sub(f)
                                                     For Each r As DataGridViewRow In f.dtgSet.Rows
                                                         If r.Cells("ColumnName").Value.ToString = "类别编号" Then r.Cells("ColumnVisible").Value = False
                                                     Next
                                                     f.btnOK.PerformClick()
                                                     done = True
                                                 End Sub)
        Try
            fm.表格样式设置ToolStripMenuItem.PerformClick()
            WaitFor(Function() done)
            ' The hidden column takes effect on the open form as soon as the dialog is confirmed.
            Assert.False(fm.dtgView.Columns("类别编号").Visible)
            ' The next quote form opens with the saved layout.
            Assert.False(Open().dtgView.Columns("类别编号").Visible)
        Finally
            ' Runs even when an assert fails, writing an empty value under the admin's quote-form
            ' layout key.
            Dim cfg As Configuration.Configuration = Meclass.Config.ConifgManager.OpenConfigFile("Erp.config")
            Meclass.Config.ConifgManager.WriteAppSettingsSection(cfg, "admin新建报价单", "")
        End Try
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub RightsRefuseByOwnerAndDepartment()
        ' A department 01 user whose only right is to list their own quotes. own, mate and other
        ' differ in owner and department.
        Dim u As Meclass.Share.Login = User("01", "ListMyselfBjBill")
        Dim own As String = MakeBill(user:=u.UserNo), mate As String = MakeBill(), other As String = MakeBill("02")
        Dim ex As New Exception
        ' Without a delete right, each refusal names its case: the user's own quote, a colleague's
        ' quote in the same department, or another department's quote.
        Assert.False(Quote.Share.Quote.IsCanDeleteBill(u, own, ex, Mc, Cnn))
        Assert.Equal("无权删除自己的报价单［" & own & "］。", ex.Message)
        Assert.False(Quote.Share.Quote.IsCanDeleteBill(u, mate, ex, Mc, Cnn))
        Assert.Equal("无权删除本部门中其他人员的报价单［" & mate & "］。", ex.Message)
        Assert.False(Quote.Share.Quote.IsCanDeleteBill(u, other, ex, Mc, Cnn))
        Assert.Equal("无权删除其他部门的报价单［" & other & "］。", ex.Message)
        Assert.False(Quote.Share.Quote.IsCanUpdateBill(u, own, ex, Mc, Cnn))
        Assert.False(Quote.Share.Quote.IsCanAuditingBill(u, mate, ex, Mc, Cnn))
        Assert.False(Quote.Share.Quote.IsCanPrintBill(u, other, ex, Mc, Cnn))
        Assert.False(Quote.Share.Quote.IsCanDisposeBill(u, Mc))
        ' Even Admin gets False for a number that does not exist, with a not-found message.
        Assert.False(Quote.Share.Quote.IsCanDeleteBill(Admin, "0100000000", ex, Mc, Cnn))
        Assert.Equal("［0100000000］不存在。", ex.Message)

        ' The form refuses the same: a user who may not delete keeps the bill.
        Dim fm As Quote.QuoteBill = Open(own, u)
        ' Yes is answered to the confirmation, so the refusal comes from the rights check.
        Answer(DialogResult.Yes)
        fm.废除当前单据ToolStripMenuItem.PerformClick()
        Assert.StartsWith("无权删除自己的报价单", Messages.Last)
        Assert.NotNull(Bill(own))

        ' With the delete-own, audit-department and dispose rights, the same checks pass.
        Dim w As Meclass.Share.Login = User("01", "DeleteMyselfBjBill", "AuditingMyBMBjBill", "DisposeBjBill")
        Assert.True(Quote.Share.Quote.IsCanDeleteBill(w, MakeBill(user:=w.UserNo), ex, Mc, Cnn))
        Assert.True(Quote.Share.Quote.IsCanAuditingBill(w, mate, ex, Mc, Cnn))
        Assert.True(Quote.Share.Quote.IsCanDisposeBill(w, Mc))
    End Sub

    <Fact>
    Public Sub ListFilterShowsOnlyPermittedQuotes()
        Dim u As Meclass.Share.Login = User("01", "ListMyselfBjBill")
        Dim own As String = MakeBill(user:=u.UserNo), mate As String = MakeBill(), other As String = MakeBill("02")
        ' Wraps a list query with the rights filter for a login and returns the listed numbers.
        ' Each check keeps only the three bills made here, since other quotes remain in the table.
        Dim listed As Func(Of Meclass.Share.Login, List(Of String)) =
            Function(lg) Sql(Quote.Share.Quote.SqlAddListImpowerWhere(lg, "select 报价单号 from BjList")).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToList
        Assert.Equal({own}, listed(u).Where(Function(n) n = own OrElse n = mate OrElse n = other))
        ' A department 01 user with department rights sees own and mate. A department 02 user with
        ' rights to other departments sees both department 01 bills but not the department 02 one,
        ' and Admin sees all three.
        Assert.Equal({own, mate}, listed(User("01", "ListMyBMBjBill")).Where(Function(n) n = own OrElse n = mate OrElse n = other).OrderBy(Function(n) n))
        Assert.Equal({own, mate}, listed(User("02", "ListOtherBMBjBill")).Where(Function(n) n = own OrElse n = mate OrElse n = other).OrderBy(Function(n) n))
        Assert.Equal(3, listed(Admin).Where(Function(n) n = own OrElse n = mate OrElse n = other).Count)
        ' The form shows no quote the list would hide.
        Dim fm As Quote.QuoteBill = Open(mate, u)
        ' Opening a hidden quote by number gives the same refusal and leaves the form blank.
        Assert.Equal("无权查看此报价单［" & mate & "］。或没有此报价单号。", Messages.Last)
        Assert.Equal("", fm.mskNO.Text)
    End Sub

    <Fact>
    Public Sub AuditedQuoteRefusesDeleteAndEdit()
        Dim no As String = MakeBill()
        ' A second audit of an audited quote is refused, and so is deleting it. The bill and both
        ' of its rows stay.
        Assert.True(Quote.Share.Quote.AuditingBill(Admin, no, True, True, Mc, Cnn))
        Assert.False(Quote.Share.Quote.AuditingBill(Admin, no, True, True, Mc, Cnn))
        Assert.Equal("要审核的报价单［" & no & "］已经审核。", Messages.Last)
        Assert.False(Quote.Share.Quote.DeleteBill(Admin, no, True, True, Mc, Cnn))
        Assert.Equal("要删除的报价单［" & no & "］已审核，不能被删除。", Messages.Last)
        Assert.NotNull(Bill(no))
        Assert.Equal(2, Items(no).Rows.Count)
        ' A form that showed it before the audit cannot save over it.
        Dim fm As Quote.QuoteBill = Open(no)
        ' The form is unaudited and refreshed while open, so its save is enabled. The audit made
        ' outside the form must still stop that save, and the stored note stays unchanged.
        Assert.True(Quote.Share.Quote.CancelAuditingBill(Admin, no, True, Mc, Cnn))
        fm.ToolRefresh.PerformClick()
        Assert.True(Quote.Share.Quote.AuditingBill(Admin, no, True, True, Mc, Cnn))
        fm.txtNote.Text = "不该保存"
        fm.ToolSave.PerformClick()
        Assert.Equal("此单据已审核，不能修改已审核的单据。", Messages.Last)
        Assert.Equal("备注", Bill(no)("Note"))
    End Sub

    <Fact>
    Public Sub AuditInACostedPeriodNeedsConsent()
        ' Before the first costing every day up to 2000-01-01 counts as costed.
        Dim no As String = MakeBill(day:="1999-06-01")
        ' No is queued for the consent prompt; declining leaves the quote unaudited.
        Answer(DialogResult.No)
        Assert.False(Quote.Share.Quote.AuditingBill(Admin, no, True, True, Mc, Cnn))
        Assert.Contains("在已核算过的期间内", Messages.Last)
        Assert.True(IsDBNull(Bill(no)("AuditingDate")))
        ' A quote dated in an uncosted period is audited without a prompt, so the earlier prompt
        ' stays the only message.
        Dim later As String = MakeBill()
        Assert.True(Quote.Share.Quote.AuditingBill(Admin, later, True, True, Mc, Cnn))
        Assert.Empty(Messages.Skip(1))
    End Sub
End Class
