''' <summary>The dialogs the bill forms open: each one's save, as its caller opens it.</summary>
Public Class DialogTests
    Inherits ErpTest

    <Fact>
    Public Sub FindDanHandsBackTheTypedNumberAndNothingOnCancel()
        Dim t As New TextBox With {.Text = "0100001"}
        Dim shown As String = Nothing
        OnForm(Of Meclass.FindDan)(Sub(f)
                                       shown = f.txtNo.Text
                                       f.txtNo.Text = " 0100007 "
                                       f.btnOK.PerformClick()
                                   End Sub)
        Dim fm As New Meclass.FindDan(t)
        fm.ShowDialog()
        Assert.Equal("0100001", shown)
        Assert.Equal("0100007", t.Text)

        OnForm(Of Meclass.FindDan)(Sub(f) f.btnCancel.PerformClick())
        Dim fm2 As New Meclass.FindDan(t, "指定到报价单", "报价单号：")
        fm2.ShowDialog()
        Assert.Equal("", t.Text)
    End Sub

    <Fact>
    Public Sub MoneyExchangeRateSavesRatesAndTheBaseCurrency()
        Dim oldBase As String = Meclass.Share.MoneySort.CurrentMoneySortNo(Mc, Cnn)
        Dim no As String = Unique("M")
        Sql("insert into b_MoneySort (No,MoneySortName,Sign,ExchangeRate,IsCurrent) values (@p0,'美元','$',7,0)", no)
        Try
            ' Two base currencies are refused and nothing is saved.
            OnForm(Of Meclass.MoneyExchangeRate)(Sub(f)
                                                     SetCell(f.dtgView, no, "本位币", True)
                                                     f.btnOK.PerformClick()
                                                     f.btnCancel.PerformClick()
                                                 End Sub)
            Call New Meclass.MoneyExchangeRate(Admin, Mc, Cnn).ShowDialog()
            Assert.Single(Messages)
            Assert.Equal(oldBase, Meclass.Share.MoneySort.CurrentMoneySortNo(Mc, Cnn))

            OnForm(Of Meclass.MoneyExchangeRate)(Sub(f)
                                                     SetCell(f.dtgView, no, "汇率", 6.5)
                                                     SetCell(f.dtgView, no, "本位币", True)
                                                     SetCell(f.dtgView, oldBase, "本位币", False)
                                                     f.btnOK.PerformClick()
                                                 End Sub)
            Call New Meclass.MoneyExchangeRate(Admin, Mc, Cnn).ShowDialog()
            Assert.Single(Messages)
            Assert.Equal(no, Meclass.Share.MoneySort.CurrentMoneySortNo(Mc, Cnn))
            Assert.Equal(6.5, CDbl(Meclass.Share.MoneySort.GetExchangeRateFromMoneyNo(no, Mc, Cnn)))
        Finally
            Sql("update b_MoneySort set IsCurrent=1 where No=@p0", oldBase)
            Sql("delete from b_MoneySort where No=@p0", no)
        End Try
    End Sub

    <Fact>
    Public Sub InSortAddsEditsAndDeletesTypes()
        Dim no As String = Unique("I")
        OnForm(Of Meclass.InSort)(Sub(f)
                                      f.txtNo.Text = no
                                      f.txtName.Text = "委外加工入库"
                                      f.btnAdd.PerformClick()
                                      ' The same number again is refused by the key.
                                      f.btnAdd.PerformClick()
                                      f.btnClose.PerformClick()
                                  End Sub)
        Call New Meclass.InSort(Admin, Mc, Cnn).ShowDialog()
        Assert.Equal("委外加工入库", Sql("select InSortName from b_InSort where InSortNo=@p0", no).Rows(0)(0).ToString.Trim)
        Assert.Single(Messages)

        OnForm(Of Meclass.InSort)(Sub(f)
                                      f.txtNo.Text = no
                                      f.txtName.Text = "外协入库"
                                      f.btnEdit.PerformClick()
                                      f.btnDelete.PerformClick()
                                      f.btnClose.PerformClick()
                                  End Sub)
        Answer(DialogResult.No)
        Call New Meclass.InSort(Admin, Mc, Cnn).ShowDialog()
        Assert.Equal("外协入库", Sql("select InSortName from b_InSort where InSortNo=@p0", no).Rows(0)(0).ToString.Trim)

        OnForm(Of Meclass.InSort)(Sub(f)
                                      f.txtNo.Text = no
                                      f.btnDelete.PerformClick()
                                      f.btnClose.PerformClick()
                                  End Sub)
        Answer(DialogResult.Yes)
        Call New Meclass.InSort(Admin, Mc, Cnn).ShowDialog()
        Assert.Equal(0, Sql("select InSortName from b_InSort where InSortNo=@p0", no).Rows.Count)
    End Sub

    <Fact>
    Public Sub BjSortAddsQuoteTypes()
        Dim no As String = Unique("Q")
        OnForm(Of Meclass.BjSort)(Sub(f)
                                      f.txtNo.Text = no
                                      f.txtName.Text = "外贸报价"
                                      f.btnAdd.PerformClick()
                                      f.btnClose.PerformClick()
                                  End Sub)
        Call New Meclass.BjSort(Admin, Mc, Cnn).ShowDialog()
        Assert.Equal("外贸报价", Sql("select SortName from b_Bjsort where SortNo=@p0", no).Rows(0)(0).ToString.Trim)
    End Sub

    <Fact>
    Public Sub ColumnsManagerSavesVisibleColumnsWidthsAndFrozenColumn()
        Dim title As String = Unique("表")
        Dim grid As DataGridView = NewGrid()
        Dim colM As New ColumnsManager.ColumnsManagerClass(Admin, title, grid, Mc)
        colM.SetColumnFm()
        Dim fm As ColumnsManager.ColumnsManager = Application.OpenForms.OfType(Of ColumnsManager.ColumnsManager).Last
        fm.dtgSet.Rows(1).Cells("ColumnVisible").Value = False
        fm.dtgSet.Rows(2).Cells("ColumnWidth").Value = 150
        fm.cmbFrozen.SelectedIndex = 1
        fm.btnOK.PerformClick()
        Pump()
        Assert.False(fm.Visible)
        Assert.False(grid.Columns("名称").Visible)
        Assert.Equal(150, grid.Columns("数量").Width)
        Assert.True(grid.Columns("编号").Frozen)
        Dim saved As String = Meclass.Config.ConifgManager.ReadAppSettingsSection(Meclass.Config.ConifgManager.OpenConfigFile("Erp.config"), "admin" & title)
        Assert.Equal("编号=100;数量=150;Frozen=编号;", saved)

        ' The next form that opens with this title shows the saved layout.
        Dim grid2 As DataGridView = NewGrid()
        Call New ColumnsManager.ColumnsManagerClass(Admin, title, grid2, Mc).ReadSet()
        Assert.False(grid2.Columns("名称").Visible)
        Assert.Equal(150, grid2.Columns("数量").Width)
        Assert.True(grid2.Columns("编号").Frozen)
    End Sub

    Private Shared Function NewGrid() As DataGridView
        Dim host As New Form
        Dim grid As New DataGridView
        host.Controls.Add(grid)
        For Each name As String In {"编号", "名称", "数量"}
            grid.Columns.Add(name, name)
            grid.Columns(name).Width = 100
        Next
        host.Show()
        Return grid
    End Function

    ''' <summary>Sets a cell of the row whose 编号 is no, as the user's edit does.</summary>
    Private Shared Sub SetCell(ByVal grid As DataGridView, ByVal no As String, ByVal column As String, ByVal value As Object)
        For Each row As DataGridViewRow In grid.Rows
            If row.Cells("编号").Value.ToString.Trim = no Then row.Cells(column).Value = value
        Next
    End Sub
End Class
