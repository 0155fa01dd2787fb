''' <summary>
''' The dialogs the bill forms open (FindDan, MoneyExchangeRate, InSort, BjSort, ColumnsManager):
''' each one's save, through the in-bill or quote form that opens it.
''' </summary>
Public Class DialogTests
    Inherits ErpTest

    ''' <summary>
    ''' Opens an in-bill form after adding any missing lookup rows it needs: in-sort 01, payable 01
    ''' and employee admin. Without these, the form's combos and the bill's keys would have nothing
    ''' to point to. Pump lets the form finish loading before the caller reads its controls.
    ''' </summary>
    Private Function OpenInBill(Optional ByVal no As String = Nothing) As InItem.InBill
        If Sql("select InSortNo from b_InSort where InSortNo='01'").Rows.Count = 0 Then Sql("insert into b_InSort (InSortNo,InSortName) values ('01',N'采购入库')")
        If Sql("select No from b_PayableSet where No='01'").Rows.Count = 0 Then Sql("insert into b_PayableSet (No,PayableName) values ('01',N'现金')")
        If Sql("select No from b_Employee where No='admin'").Rows.Count = 0 Then Sql("insert into b_Employee (No,Name,BmNo) values ('admin',N'管理员','01')")
        ' With no left as Nothing a blank bill opens; otherwise the form loads the saved bill with
        ' that number.
        Dim fm As InItem.InBill = If(no Is Nothing, New InItem.InBill(Admin, Mc, Cnn), New InItem.InBill(Admin, no, Mc, Cnn))
        fm.Show()
        Pump()
        Return fm
    End Function

    <Fact>
    Public Sub GotoCancelledKeepsTheBillAsEdited()
        ' Unique gives ten digits led by "00", and swapping those two for "01" gives a number led
        ' by department 01. For example, 0012345678 becomes 0112345678.
        Dim no As String = "01" & Unique("").Substring(2)
        ' The head is inserted directly, with note 原备注 and rate 1, so the form has a saved bill to
        ' load with no lines.
        Sql("insert into c_InBill (No,BmNo,EmployeeNo,UserNo,Date,Note,InSortNo,PayableNo,MoneySortNo,ExchangeRate) values (@p0,'01','admin','admin',@p1,N'原备注','01','01','01',1)", no, Date.Today)
        Dim fm As InItem.InBill = OpenInBill(no)
        Assert.Equal("原备注", fm.txtNote.Text.Trim)
        ' An edit that is left unsaved, which cancelling the goto must not discard or save.
        fm.txtNote.Text = "未保存的修改"
        Dim shown As String = Nothing
        ' The handler records the number FindDan was filled with and then cancels. It runs once
        ' the base class's timer sees the dialog.
        OnForm(Of Meclass.FindDan)(Sub(f)
                                       shown = f.txtNo.Text
                                       f.btnCancel.PerformClick()
                                   End Sub)
        fm.ToolGoto.PerformClick()
        ' FindDan was opened with the current bill's number.
        Assert.Equal(no, shown)
        Assert.Equal("未保存的修改", fm.txtNote.Text)
        ' Cancelling showed no message box: nothing was saved and no discard question was asked.
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub MoneyExchangeRateSavesRatesAndTheBaseCurrency()
        Dim fm As InItem.InBill = OpenInBill()
        ' The current base currency, read before the test moves the base flag, so that Finally can
        ' restore it.
        Dim oldBase As String = Meclass.Share.MoneySort.CurrentMoneySortNo(Mc, Cnn)
        Dim usd As String = Unique("M")
        ' A second currency at rate 7 that is not base, with a unique number so repeated runs
        ' don't clash.
        Sql("insert into b_MoneySort (No,MoneySortName,Sign,ExchangeRate,IsCurrent) values (@p0,N'美元','$',7,0)", usd)
        Try
            ' Two base currencies are refused and nothing is saved.
            OnForm(Of Meclass.MoneyExchangeRate)(Sub(f) Later(f, Sub()
                                                                     ' The new currency is marked base while the old one
                                                                     ' stays base, which leaves two. OK is refused with
                                                                     ' one message and the dialog stays open, so Cancel
                                                                     ' must close it.
                                                                     SetCell(f.dtgView, usd, "汇率", 6.8)
                                                                     SetCell(f.dtgView, usd, "本位币", True)
                                                                     f.btnOK.PerformClick()
                                                                     f.btnCancel.PerformClick()
                                                                 End Sub))
            ' The menu item opens the dialog, and the handler queued by OnForm runs from the
            ' dialog's own loop.
            fm.币别汇率设置ToolStripMenuItem.PerformClick()
            Assert.Equal(New String() {"请指定一种而且只能指定一种本位币。"}, Messages.ToArray)
            ' The rate is still 7: the refused save wrote nothing, not even the rate edited in the
            ' same session.
            Assert.Equal("7", Meclass.Share.MoneySort.GetExchangeRateFromMoneyNo(usd, Mc, Cnn))

            OnForm(Of Meclass.MoneyExchangeRate)(Sub(f) Later(f, Sub()
                                                                     SetCell(f.dtgView, usd, "汇率", 6.8)
                                                                     ' Clearing the old base before setting the new one
                                                                     ' leaves exactly one base currency, which the save
                                                                     ' accepts.
                                                                     SetCell(f.dtgView, oldBase, "本位币", False)
                                                                     SetCell(f.dtgView, usd, "本位币", True)
                                                                     f.btnOK.PerformClick()
                                                                 End Sub))
            fm.币别汇率设置ToolStripMenuItem.PerformClick()
            ' The single message is the save's confirmation.
            Assert.Single(Messages)
            Assert.Equal("6.8", Meclass.Share.MoneySort.GetExchangeRateFromMoneyNo(usd, Mc, Cnn))
            ' The form takes the new base currency: its rate is hidden, the old one's shown.
            fm.cmbMoneySortNo.SelectedValue = oldBase
            ' The old currency is no longer base, so selecting it shows its rate box; the new base
            ' hides it.
            Assert.True(fm.txtRate.Visible)
            fm.cmbMoneySortNo.SelectedValue = usd
            Assert.False(fm.txtRate.Visible)
        Finally
            ' Runs even when an assertion fails: the old base flag is put back and the added
            ' currency removed, since other tests read the base currency.
            Sql("update b_MoneySort set IsCurrent=1 where No=@p0", oldBase)
            Sql("delete from b_MoneySort where No=@p0", usd)
        End Try
    End Sub

    <Fact>
    Public Sub InSortAddsEditsAndDeletesTheInBillsTypes()
        Dim fm As InItem.InBill = OpenInBill()
        Dim no As String = Unique("I")
        ' Each Session call is one modal InSort session opened from the bill's menu. The given
        ' clicks run once the dialog is up, and then Close ends the session.
        Dim Session = Sub(clicks As Action(Of Meclass.InSort))
                          OnForm(Of Meclass.InSort)(Sub(f) Later(f, Sub()
                                                                        clicks(f)
                                                                        f.btnClose.PerformClick()
                                                                    End Sub))
                          fm.入库类型设置ToolStripMenuItem.PerformClick()
                      End Sub

        ' The first add stores the type. The second add with the same number is refused, giving
        ' the one message checked below.
        Session(Sub(f)
                    f.txtNo.Text = no
                    f.txtName.Text = "委外加工入库"
                    f.btnAdd.PerformClick()
                    ' The same number again is refused by the key.
                    f.btnAdd.PerformClick()
                End Sub)
        ' After the dialog closes, the bill's combo lists the new type with its name.
        Assert.Equal("委外加工入库", Listed(fm.cmbInSortNo, no))
        Assert.Single(Messages)

        ' The answer for the delete confirmation in the next session: No keeps the row.
        Answer(DialogResult.No)
        Session(Sub(f)
                    f.txtNo.Text = no
                    f.txtName.Text = "外协入库"
                    ' Edit renames the row, and the delete after it is declined by the queued No.
                    f.btnEdit.PerformClick()
                    f.btnDelete.PerformClick()
                End Sub)
        ' The new name is listed, so the edit saved and the delete removed nothing.
        Assert.Equal("外协入库", Listed(fm.cmbInSortNo, no))

        ' Yes this time, so the delete goes through.
        Answer(DialogResult.Yes)
        Session(Sub(f)
                    f.txtNo.Text = no
                    f.btnDelete.PerformClick()
                End Sub)
        Assert.Null(Listed(fm.cmbInSortNo, no))
        ' The type is gone from both the bill's combo and the table.
        Assert.Equal(0, Sql("select InSortNo from b_InSort where InSortNo=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub BjSortAddsTheQuotesTypes()
        ' The quote form is opened the same way as the in-bill; its ToolStripMenuItem1 opens
        ' BjSort.
        Dim fm As New Quote.QuoteBill(Admin, Mc, Cnn)
        fm.Show()
        Pump()
        Dim no As String = Unique("Q")
        OnForm(Of Meclass.BjSort)(Sub(f) Later(f, Sub()
                                                      f.txtNo.Text = no
                                                      f.txtName.Text = "外贸报价"
                                                      f.btnAdd.PerformClick()
                                                      f.btnClose.PerformClick()
                                                  End Sub))
        ' Once BjSort closes, the quote form's combo lists the added type.
        fm.ToolStripMenuItem1.PerformClick()
        Assert.Equal("外贸报价", Listed(fm.cmbBjSortNo, no))
    End Sub

    <Fact>
    Public Sub ColumnsManagerSavesShownColumnsWidthsAndFrozenColumn()
        ' The config key is the user number joined with the form's title. Its value is read here
        ' and written back in Finally, so the layout saved by this test does not carry into later
        ' runs.
        Dim key As String = "admin" & "新建产品入库单"
        Dim before As String = Meclass.Config.ConifgManager.ReadAppSettingsSection(Meclass.Config.ConifgManager.OpenConfigFile("Erp.config"), key)
        Try
            Dim fm As InItem.InBill = OpenInBill()
            OnForm(Of ColumnsManager.ColumnsManager)(Sub(f) Later(f, Sub()
                                                                         For Each r As DataGridViewRow In f.dtgSet.Rows
                                                                             ' In the dialog's settings grid, 类别名称 is hidden and
                                                                             ' the width of 数量 is set to 66.
                                                                             If r.Cells("ColumnName").Value = "类别名称" Then r.Cells("ColumnVisible").Value = False
                                                                             If r.Cells("ColumnName").Value = "数量" Then r.Cells("ColumnWidth").Value = 66
                                                                         Next
                                                                         ' The frozen combo's index is one more than the
                                                                         ' column's index in the bill grid, which picks 产品名称
                                                                         ' as the frozen column.
                                                                         f.cmbFrozen.SelectedIndex = fm.dtgView.Columns("产品名称").Index + 1
                                                                         f.btnOK.PerformClick()
                                                                     End Sub))
            fm.表样样式设置ToolStripMenuItem.PerformClick()
            ' The dialog may still be open after OK. This waits up to 40 × 50 ms, pumping each
            ' time, until no ColumnsManager form remains.
            For i As Integer = 1 To 40
                If Not Application.OpenForms.OfType(Of ColumnsManager.ColumnsManager).Any Then Exit For
                Threading.Thread.Sleep(50) : Pump()
            Next
            ' Checks both the open form, which takes the layout at once, and a newly opened one,
            ' which reads it back from Erp.config.
            For Each g As DataGridView In {fm.dtgView, OpenInBill().dtgView}
                Assert.False(g.Columns("类别名称").Visible)
                Assert.True(g.Columns("单位").Visible)
                Assert.Equal(66, g.Columns("数量").Width)
                Assert.True(g.Columns("产品名称").Frozen)
                ' 单位 stays visible and is not frozen.
                Assert.False(g.Columns("单位").Frozen)
            Next
            Assert.Empty(Messages)
        Finally
            ' Writes back whatever the key held before the test.
            Meclass.Config.ConifgManager.WriteAppSettingsSection(Meclass.Config.ConifgManager.OpenConfigFile("Erp.config"), key, before)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the clicks once the handler has returned: Mono fires no timer tick while one runs, so
    ''' a message box they show is only answered from the dialog's own message loop.
    ''' </summary>
    Private Shared Sub Later(ByVal f As Form, ByVal clicks As MethodInvoker)
        ' Posts the clicks to the form's message queue and returns at once. They run when the
        ' dialog's own loop next dispatches, after the caller has returned.
        f.BeginInvoke(clicks)
    End Sub

    ''' <summary>Sets a cell of the row whose 编号 is no, as the user's edit does.</summary>
    Private Shared Sub SetCell(ByVal grid As DataGridView, ByVal no As String, ByVal column As String, ByVal value As Object)
        For Each row As DataGridViewRow In grid.Rows
            ' Matches on the trimmed 编号 text. Every matching row gets the value, and no row
            ' changes when none matches.
            If row.Cells("编号").Value.ToString.Trim = no Then row.Cells(column).Value = value
        Next
    End Sub

    ''' <summary>The text a combo lists for the value no; Nothing when it lists no such value.</summary>
    Private Shared Function Listed(ByVal cmb As ComboBox, ByVal no As String) As String
        For Each item As DataRowView In cmb.Items
            ' Compares the trimmed ValueMember field of each bound row with no, and returns the
            ' text the combo shows for that item.
            If item(cmb.ValueMember).ToString.Trim = no Then Return cmb.GetItemText(item).Trim
        Next
        Return Nothing
    End Function
End Class
