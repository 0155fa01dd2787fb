''' <summary>Clients, suppliers and leather attributes: the lookups, the pickers and the rebate rates.</summary>
Public Class ClientProvideTests
    Inherits ErpTest

    ''' <summary>
    ''' Inserts a client under the number Unique gives for the prefix "C" and returns that number;
    ''' the contact, phone and address columns get fixed values that the tests below compare
    ''' against.
    ''' </summary>
    Private Function MakeClient(ByVal name As String) As String
        Dim no As String = Unique("C")
        Sql("insert into b_Client (ClientNo,ClientName,LinkMan,Tel1,Fax1,Address,RowGuid) values (@p0,@p1,'王经理','0571-1','0571-2','杭州路1号',newid())", no, name)
        Return no
    End Function

    ''' <summary>
    ''' Same pattern for a supplier in b_Provide, with the prefix "S" and a fixed contact that the
    ''' supplier test checks.
    ''' </summary>
    Private Function MakeProvide(ByVal name As String) As String
        Dim no As String = Unique("S")
        Sql("insert into b_Provide (No,Name,LinkMan,Tel1,Fax1,RowGuid) values (@p0,@p1,'李先生','021-1','021-2',newid())", no, name)
        Return no
    End Function

    <Fact>
    Public Sub ClientSetReadsTheClientOfANumber()
        ' The set is built straight from a number; a number with "X" appended is expected to find
        ' no row, so isOK must be False for it.
        Dim no As String = MakeClient("东方皮具")
        Dim cs As New Client.Share.ClientSet(no, Mc, Cnn)
        Assert.True(cs.isOK)
        Assert.Equal(no, cs.ClientNo)
        Assert.Equal("东方皮具", cs.ClientName)
        Assert.Equal("王经理", cs.LinkManName)
        Assert.Equal("杭州路1号", cs.Address)
        Assert.False(New Client.Share.ClientSet(no & "X", Mc, Cnn).isOK)
    End Sub

    <Fact>
    Public Sub ClientManagerPutsTheFoundClientIntoTheSet()
        Dim name As String = Unique("客户")
        Dim no As String = MakeClient(name)
        ' A second client with a different name is added, so the search must narrow the grid to
        ' exactly one row.
        MakeClient(Unique("别家"))
        Dim cs As New Client.Share.ClientSet(Mc, Cnn)
        Dim rows As Integer = 0
        ' The handler is registered before ShowDialog, which blocks until the form closes; the
        ' grid's row count is captured inside the handler, and the assertions run only after the
        ' dialog returns.
        OnForm(Of Client.ClientManager)(Sub(f)
                                            f.txtFind.Text = name
                                            f.btnFind.PerformClick()
                                            rows = f.dtgView.Rows.Count
                                            f.btnOK.PerformClick()
                                        End Sub)
        Dim cm As New Client.ClientManager(Admin, cs, Mc, Cnn)
        cm.ShowDialog()
        Assert.Equal(1, rows)
        Assert.True(cs.isOK)
        Assert.Equal(no, cs.ClientNo)
        Assert.Equal(name, cs.ClientName)

        ' Closing without a choice leaves the set empty, which the bills read as "no change".
        Dim empty As New Client.Share.ClientSet(Mc, Cnn)
        OnForm(Of Client.ClientManager)(Sub(f) f.btnClose.PerformClick())
        Call New Client.ClientManager(Admin, empty, Mc, Cnn).ShowDialog()
        Assert.Null(empty.ClientNo)
    End Sub

    <Fact>
    Public Sub RebateFormSetsTheRateTheBillsMultiplyBy()
        Dim no As String = MakeClient("折扣客户")
        ' A new client is expected to start at a rate of 1.0, and an unknown number must also give
        ' 1.0.
        Assert.Equal(1.0, Client.Share.GetRebateFromClientNo(no, Mc, Cnn))
        Dim fm As New Client.Rebate(Admin)
        fm.Show()
        Pump()
        Dim row As DataGridViewRow = fm.dtgView.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("客户编号").Value.ToString = no)
        ' A rate above 1 must be refused with a message, leaving the stored rate at 1.0; only the
        ' later 0.85 is saved and read back.
        row.Cells("折扣率").Value = 1.5
        fm.btnSave.PerformClick()
        Assert.Contains("不大于1", Messages.Last)
        Assert.Equal(1.0, Client.Share.GetRebateFromClientNo(no, Mc, Cnn))
        row.Cells("折扣率").Value = 0.85
        fm.btnSave.PerformClick()
        Assert.Equal(0.85, Client.Share.GetRebateFromClientNo(no, Mc, Cnn))
        Assert.Equal(1.0, Client.Share.GetRebateFromClientNo(no & "X", Mc, Cnn))
    End Sub

    <Fact>
    Public Sub ProvideSetAndProvideManagerFindTheSupplier()
        Dim name As String = Unique("供应商")
        Dim no As String = MakeProvide(name)
        Dim ps As New Provide.Share.ProvideSet(no, Mc, Cnn)
        Assert.True(ps.isOk)
        Assert.Equal(name, ps.ProvideName)
        Assert.Equal("李先生", ps.LinkMan)
        Assert.False(New Provide.Share.ProvideSet(no & "X", Mc, Cnn).isOk)

        Dim chosen As New Provide.Share.ProvideSet(Mc, Cnn)
        ' This time the supplier is searched by its number rather than by its name, and OK copies
        ' the found row into the set that was passed in.
        OnForm(Of Provide.ProvideManager)(Sub(f)
                                              f.txtFind.Text = no
                                              f.btnFind.PerformClick()
                                              f.btnOK.PerformClick()
                                          End Sub)
        Call New Provide.ProvideManager(Admin, chosen, Mc, Cnn).ShowDialog()
        Assert.Equal(no, chosen.ProvideNo)
        Assert.Equal(name, chosen.ProvideName)
        Assert.Equal("李先生", chosen.LinkMan)
    End Sub

    <Fact>
    Public Sub PropertyLeatherReadsTheSevenAttributes()
        Dim no As String = Unique("L")
        Sql("insert into b_ProductLeatherProperty (ProductNo,Specification,HuaWen,ColorNo,Color,Light,BeiSi,FaceDispose,RowGuid) values (@p0,'1.2mm','荔枝纹','C07','棕','亮光','牛皮','压花',newid())", no)
        Dim lt As New leather.PropertyLeather(Admin, Mc, Cnn)
        ' Read fills the seven attribute properties from the b_ProductLeatherProperty row of that
        ' product number; they are compared in the same order as the inserted columns.
        lt.Read(no)
        Assert.Equal(New String() {"1.2mm", "荔枝纹", "C07", "棕", "亮光", "牛皮", "压花"}, _
                     New String() {lt.Specification, lt.HuaWen, lt.ColorNo, lt.Color, lt.Light, lt.BeiSi, lt.FaceDispose})
        ' A product without attributes clears them, so a bill row never keeps another product's.
        lt.Read(no & "X")
        Assert.Equal("", lt.Specification)
        Assert.Equal("", lt.FaceDispose)
    End Sub
End Class
