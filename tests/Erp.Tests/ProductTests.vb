''' <summary>The product list: its tree, the picker, and adding and editing products and categories.</summary>
Public Class ProductTests
    Inherits ErpTest

    ''' <summary>A category code of prefix plus two characters that no row holds yet.</summary>
    Private Function FreeClassNo(ByVal prefix As String) As String
        ' Collects the existing codes, trimmed and upper-cased. It then tries the prefix plus each
        ' pair of the 36 digits and letters in order, 1296 candidates in all. An empty prefix
        ' gives a two-character top-level code, and a two-character prefix gives a four-character
        ' sub-code. It throws once every pair is taken.
        Dim used As New HashSet(Of String)
        For Each dr As DataRow In Sql("select ClassNo from b_ProductClass").Rows
            used.Add(dr(0).ToString.Trim.ToUpper)
        Next
        Dim chars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        For Each a As Char In chars
            For Each b As Char In chars
                If Not used.Contains(prefix & a & b) Then Return prefix & a & b
            Next
        Next
        Throw New InvalidOperationException("no free category code")
    End Function

    ''' <summary>A top-level category with a sub-category, made by SQL; returns the sub-category's code.</summary>
    Private Function MakeClasses() As String
        ' The sub-category code is the top code plus two more characters, so subNo.Substring(0, 2)
        ' is the parent's code throughout these tests. The names are 类 or 子类 followed by the code.
        Dim top As String = FreeClassNo("")
        Sql("insert into b_ProductClass (ClassNo,ClassName,RowGuid) values (@p0,@p1,newid())", top, "类" & top)
        Dim subNo As String = FreeClassNo(top)
        Sql("insert into b_ProductClass (ClassNo,ClassName,RowGuid) values (@p0,@p1,newid())", subNo, "子类" & subNo)
        Return subNo
    End Function

    Private Function OpenList(ByVal lg As Meclass.Share.Login) As Product.ProductManager
        ' Opens the product list modelessly with a fresh ProductSet. Messages are pumped so the
        ' tree is loaded before nodes are looked up.
        Dim pm As New Product.ProductManager(lg, New Product.ProductSet(Mc, Cnn), Mc, Cnn)
        pm.Show()
        Pump()
        Return pm
    End Function

    Private Function Node(ByVal pm As Product.ProductManager, ByVal key As String) As TreeNode
        ' Find searches every level by node name; here the names are product and category numbers,
        ' or ROOT for the top. Single fails on no match or on duplicates. The node is also
        ' selected, since the menu items act on the selected node.
        Dim found() As TreeNode = pm.tvProduct.Nodes.Find(key, True)
        Assert.Single(found)
        pm.tvProduct.SelectedNode = found(0)
        Return found(0)
    End Function

    <Fact>
    Public Sub PickerReturnsTheChosenProductFromTheClassTree()
        Dim subNo As String = MakeClasses()
        Dim no As String = Unique("P")
        Sql("insert into b_Product (No,ProductName,DwNo,ClassNo,RowGuid) values (@p0,'皮鞋','02',@p1,newid())", no, subNo)
        Dim ps As New Product.ProductSet(Mc, Cnn)
        Dim pm As New Product.ProductManager(Admin, ps, Mc, Cnn)
        Dim path As String = Nothing
        ' The handler is set up before ShowDialog, which does not return until the form closes. It
        ' first searches for text no product holds, which must give exactly one message. It then
        ' selects the product node, sets a count of 3 and confirms.
        OnForm(Of Product.ProductManager)(Sub(f)
                                              f.txtFind.Text = "无此产品"
                                              f.btnFind.PerformClick()
                                              Dim nd As TreeNode = f.tvProduct.Nodes.Find(no, True)(0)
                                              path = nd.FullPath
                                              f.tvProduct.SelectedNode = nd
                                              f.numCount.Value = 3
                                              f.btnOK.PerformClick()
                                          End Sub)
        pm.ShowDialog()
        Assert.Equal("没有找到编号或名称含有［无此产品］的产品或类别。", Messages.Single)
        ' The full path runs from the root's text through the top category and sub-category names
        ' to the product name, joined by backslashes.
        Assert.Equal("产品类别\类" & subNo.Substring(0, 2) & "\子类" & subNo & "\皮鞋", path)
        ' After OK, the ProductSet passed in carries the chosen product: its number, name, the
        ' unit name for DwNo '02', category number, full category path without the root, and the
        ' count.
        Assert.Equal(no, ps.ProductNo)
        Assert.Equal("皮鞋", ps.ProductName)
        Assert.Equal("件", ps.ProductDw)
        Assert.Equal(subNo, ps.ProductSortNo)
        Assert.Equal("类" & subNo.Substring(0, 2) & "\子类" & subNo, ps.ProductFullSortName)
        Assert.Equal(3.0, ps.Count)
    End Sub

    <Fact>
    Public Sub TreeMenuCreatesAClassAndAProduct()
        Dim pm As Product.ProductManager = OpenList(Admin)
        ' With the root selected, the new category is top-level, so a free two-character code is
        ' used.
        Node(pm, "ROOT")
        Dim code As String = FreeClassNo("")
        OnForm(Of Product.ProductClass)(Sub(f)
                                            f.mskNo.Text = code
                                            f.txtName.Text = "新类" & code
                                            f.btnSave.PerformClick()
                                        End Sub)
        ' Saving in the dialog must write the row and add a node directly under ROOT.
        pm.新增类别ToolStripMenuItem.PerformClick()
        Assert.Equal("新类" & code, Sql("select ClassName from b_ProductClass where ClassNo=@p0", code).Rows(0)(0))
        Dim classNode As TreeNode = Node(pm, code)
        Assert.Equal("ROOT", classNode.Parent.Name)

        Dim no As String = Unique("P")
        OnForm(Of Product.NewProduct)(Sub(f)
                                          ' The new-product dialog opens with the selected
                                          ' category already filled in.
                                          Assert.Equal("产品类别\新类" & code, f.cmbLuiName.Text)
                                          f.txtNO.Text = no
                                          f.txtName.Text = "新品" & no
                                          f.cmbDwNo.SelectedValue = "03"
                                          f.btnSave.PerformClick()
                                      End Sub)
        pm.新增产品ToolStripMenuItem.PerformClick()
        Dim row As DataRow = Sql("select ProductName,DwNo,ClassNo from b_Product where No=@p0", no).Rows(0)
        Assert.Equal("新品" & no, row("ProductName"))
        Assert.Equal("03", row("DwNo"))
        Assert.Equal(code, row("ClassNo"))
        ' The product node's parent is the very node object found before the add, so the category
        ' node is kept and the product is placed beneath it.
        Assert.Same(classNode, Node(pm, no).Parent)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub TreeMenuEditsAProductAndAClass()
        Dim subNo As String = MakeClasses()
        Dim no As String = Unique("P")
        Sql("insert into b_Product (No,ProductName,DwNo,ClassNo,RowGuid) values (@p0,'旧名','01',@p1,newid())", no, subNo)
        Dim pm As Product.ProductManager = OpenList(Admin)
        Dim nd As TreeNode = Node(pm, no)
        OnForm(Of Product.EditProduct)(Sub(f)
                                           ' The edit dialog opens with the product's stored unit
                                           ' selected and the number field disabled.
                                           Assert.Equal("01", f.cmbDwNo.SelectedValue)
                                           Assert.False(f.txtNO.Enabled)
                                           f.txtName.Text = "新名"
                                           f.cmbDwNo.SelectedValue = "05"
                                           f.btnSave.PerformClick()
                                       End Sub)
        pm.修改ToolStripMenuItem.PerformClick()
        Dim row As DataRow = Sql("select ProductName,DwNo,ClassNo from b_Product where No=@p0", no).Rows(0)
        Assert.Equal("新名", row("ProductName"))
        Assert.Equal("05", row("DwNo"))
        Assert.Equal(subNo, row("ClassNo"))
        ' The node held from before the edit now shows the new name, so the node was renamed, not
        ' replaced.
        Assert.Equal("新名", nd.Text)

        Dim classNode As TreeNode = Node(pm, subNo)
        ' With the sub-category node selected, the same edit menu item opens the category editor
        ' instead of the product editor.
        OnForm(Of Product.EditProductClass)(Sub(f)
                                                f.txtName.Text = "改名类"
                                                f.btnSave.PerformClick()
                                            End Sub)
        pm.修改ToolStripMenuItem.PerformClick()
        Assert.Equal("改名类", Sql("select ClassName from b_ProductClass where ClassNo=@p0", subNo).Rows(0)(0))
        Assert.Equal("改名类", classNode.Text)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub DuplicateNumbersAreRefused()
        Dim subNo As String = MakeClasses()
        Dim no As String = Unique("P")
        Sql("insert into b_Product (No,ProductName,DwNo,ClassNo,RowGuid) values (@p0,'原有','01',@p1,newid())", no, subNo)
        Dim pm As Product.ProductManager = OpenList(Admin)
        Node(pm, subNo)
        ' Adding a product with an existing number is refused. The handler closes the dialog
        ' itself after the refused save.
        OnForm(Of Product.NewProduct)(Sub(f)
                                          f.txtNO.Text = no
                                          f.txtName.Text = "重复"
                                          f.btnSave.PerformClick()
                                          f.Close()
                                      End Sub)
        pm.新增产品ToolStripMenuItem.PerformClick()
        Node(pm, "ROOT")
        OnForm(Of Product.ProductClass)(Sub(f)
                                            ' A top-level code equal to the existing parent
                                            ' category's code must be refused too.
                                            f.mskNo.Text = subNo.Substring(0, 2)
                                            f.txtName.Text = "重复类"
                                            f.btnSave.PerformClick()
                                            f.Close()
                                        End Sub)
        pm.新增类别ToolStripMenuItem.PerformClick()
        ' Each refusal gives one message saying the number already exists, and neither existing
        ' row's name changes.
        Assert.Equal(2, Messages.Count)
        Assert.All(Messages, Sub(m) Assert.Contains("已经存在", m))
        Assert.Equal("原有", Sql("select ProductName from b_Product where No=@p0", no).Rows(0)(0))
        Assert.Equal("类" & subNo.Substring(0, 2), Sql("select ClassName from b_ProductClass where ClassNo=@p0", subNo.Substring(0, 2)).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ClassCodeMustExtendTheParentByOneLevel()
        Dim subNo As String = MakeClasses()
        Dim pm As Product.ProductManager = OpenList(Admin)
        Node(pm, subNo.Substring(0, 2))
        OnForm(Of Product.ProductClass)(Sub(f)
                                            ' The label shows the parent code followed by XX, the
                                            ' shape of a valid child code. A code only one
                                            ' character longer than the parent is refused with a
                                            ' single message.
                                            Assert.Equal(subNo.Substring(0, 2) & "XX", f.lb.Text)
                                            f.mskNo.Text = subNo.Substring(0, 2) & "1"
                                            f.txtName.Text = "短码"
                                            f.btnSave.PerformClick()
                                            f.Close()
                                        End Sub)
        pm.新增类别ToolStripMenuItem.PerformClick()
        Assert.Single(Messages)
        ' Nothing is saved under the rejected name.
        Assert.Equal(0, Sql("select ClassNo from b_ProductClass where ClassName='短码'").Rows.Count)
    End Sub

    <Fact>
    Public Sub UserWithoutProductRightsCanNeitherAddNorEdit()
        Dim subNo As String = MakeClasses()
        Dim user As String = Unique("u")
        ' A new user who is granted no rights.
        Sql("insert into b_users (UserNo,UserName,Password,BmNo) values (@p0,@p0,'x','01')", user)
        Dim no As String = Unique("P")
        Sql("insert into b_Product (No,ProductName,DwNo,ClassNo,RowGuid) values (@p0,'不改','01',@p1,newid())", no, subNo)
        Dim pm As Product.ProductManager = OpenList(New Meclass.Share.Login(user, Mc, Cnn))
        Node(pm, subNo)
        OnForm(Of Product.NewProduct)(Sub(f)
                                          f.txtNO.Text = Unique("P")
                                          f.txtName.Text = "无权"
                                          f.btnSave.PerformClick()
                                          f.Close()
                                      End Sub)
        ' The edit is clicked with no dialog handler set up. Both refusals come back as messages
        ' in this order, and no product is added.
        pm.新增产品ToolStripMenuItem.PerformClick()
        Node(pm, no)
        pm.修改ToolStripMenuItem.PerformClick()
        Assert.Equal(New String() {"您没有新增产品的权限。", "您没有修改产品的权限。"}, Messages.ToArray)
        Assert.Equal(0, Sql("select No from b_Product where ProductName='无权'").Rows.Count)
    End Sub

    <Fact>
    Public Sub PackingInformationShowsTotalsOfTheQuantity()
        ' Per-unit packing data: net 2.5 kg, gross 3 kg, sides 1, 2 and 3 m, and 8 units per pack.
        Dim pack As New Product.PropertyManager.PackingProperty(Admin, Mc, Cnn)
        pack.ProductNo = "P1"
        pack.Suttle.Number = 2.5 : pack.Suttle.UnitName = "千克" : pack.Suttle.UnitNo = "04"
        pack.GrossWeight.Number = 3 : pack.GrossWeight.UnitName = "千克" : pack.GrossWeight.UnitNo = "04"
        pack.Cubage.Number = 0.5 : pack.Cubage.UnitName = "" : pack.Cubage.UnitNo = ""
        pack.L.Number = 1 : pack.L.UnitName = "米" : pack.L.UnitNo = "05"
        pack.W.Number = 2 : pack.W.UnitName = "米" : pack.W.UnitNo = "05"
        pack.H.Number = 3 : pack.H.UnitName = "米" : pack.H.UnitNo = "05"
        pack.CountOfPack.Number = 8 : pack.PackUnitNo = "03" : pack.PackUnitDwName = "箱"
        pack.Note = "轻放"
        Dim lines As New Dictionary(Of String, String)
        ' Reads each shown line as name → number plus unit, then closes the window.
        OnForm(Of Product.PropertyManager.ShowPackInformation)(Sub(f)
                                                                   For Each it As ListViewItem In f.lvInformation.Items
                                                                       lines(it.Text) = it.SubItems(1).Text & it.SubItems(2).Text
                                                                   Next
                                                                   f.Close()
                                                               End Sub)
        ' For a quantity of 40, each per-unit value is multiplied by 40: net 2.5 × 40 = 100, gross
        ' 3 × 40 = 120, and the sides become 40, 80 and 120. The pack count is 40 / 8 = 5, shown
        ' with the pack unit's name.
        Dim pc As New Product.PropertyManager.PackingCount(Admin, 40, pack, Mc, Cnn)
        pc.Show("纸箱")
        Assert.Equal("100千克", lines("净重"))
        Assert.Equal("120千克", lines("毛重"))
        Assert.Equal("5箱", lines("件数"))
        Assert.Equal("40米×80米×120米", lines("长×宽×高"))
        Assert.Equal("轻放", lines("备注"))
        Assert.Empty(Messages)
    End Sub
End Class
