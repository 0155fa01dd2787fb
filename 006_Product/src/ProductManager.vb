Imports System.Data.SqlClient

''' <summary>
''' The product list: a tree of the categories (by the code levels of b_longset) with their
''' products. Its menu adds and edits categories and products. Shown with ShowDialog it is the
''' product picker of the bills: the chosen product, with the quantity, comes back in the
''' ProductSet it was given.
''' </summary>
Public Class ProductManager
    Inherits System.Windows.Forms.Form

    ''' <summary>The Tag of a product node; category nodes and ROOT carry none.</summary>
    Friend Const ProductTag As String = "Product"

    Private myLogin As Meclass.Share.Login
    Private mycls As Meclass.MeClass
    Private objcnn As SqlConnection
    ''' <summary>
    ''' The caller's ProductSet. Only SelectProduct writes to it, and only in picker use.
    ''' </summary>
    Private mySet As ProductSet

    Friend WithEvents tvProduct As System.Windows.Forms.TreeView
    Friend WithEvents TreeMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents 新增类别ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 新增产品ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 修改ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 刷新ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lbFind As System.Windows.Forms.Label
    Friend WithEvents txtFind As System.Windows.Forms.TextBox
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents lbCount As System.Windows.Forms.Label
    Friend WithEvents numCount As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button

    ''' <summary>
    ''' The connection is not opened here; FillTree opens it if it is closed.
    ''' </summary>
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal ProductInformation As ProductSet, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        InitializeComponent()
        myLogin = LoginInformation
        mySet = ProductInformation
        mycls = meClassObj
        objcnn = c
    End Sub

    Private Sub InitializeComponent()
        Me.tvProduct = New System.Windows.Forms.TreeView
        Me.TreeMenu = New System.Windows.Forms.ContextMenuStrip
        Me.新增类别ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("新增类别(&C)")
        Me.新增产品ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("新增产品(&P)")
        Me.修改ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("修改(&E)")
        Me.刷新ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("刷新(&R)")
        Me.lbFind = New System.Windows.Forms.Label
        Me.txtFind = New System.Windows.Forms.TextBox
        Me.btnFind = New System.Windows.Forms.Button
        Me.lbCount = New System.Windows.Forms.Label
        Me.numCount = New System.Windows.Forms.NumericUpDown
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.TreeMenu.Items.AddRange(New ToolStripItem() {Me.新增类别ToolStripMenuItem, Me.新增产品ToolStripMenuItem, Me.修改ToolStripMenuItem, New ToolStripSeparator, Me.刷新ToolStripMenuItem})
        Me.lbFind.Location = New System.Drawing.Point(12, 15)
        Me.lbFind.Size = New System.Drawing.Size(60, 20)
        Me.lbFind.Text = "编号/名称："
        Me.txtFind.Location = New System.Drawing.Point(75, 12)
        Me.txtFind.Size = New System.Drawing.Size(220, 21)
        Me.btnFind.Location = New System.Drawing.Point(305, 10)
        Me.btnFind.Size = New System.Drawing.Size(75, 25)
        Me.btnFind.Text = "查找(&F)"
        Me.tvProduct.Location = New System.Drawing.Point(12, 42)
        Me.tvProduct.Size = New System.Drawing.Size(368, 360)
        Me.tvProduct.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.tvProduct.ContextMenuStrip = Me.TreeMenu
        Me.tvProduct.HideSelection = False
        Me.tvProduct.ShowNodeToolTips = True
        Me.tvProduct.PathSeparator = "\"
        Me.lbCount.Location = New System.Drawing.Point(12, 415)
        Me.lbCount.Size = New System.Drawing.Size(40, 20)
        Me.lbCount.Text = "数量："
        Me.lbCount.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.numCount.Location = New System.Drawing.Point(55, 412)
        Me.numCount.Size = New System.Drawing.Size(100, 21)
        Me.numCount.Maximum = 999999999
        Me.numCount.DecimalPlaces = 2
        Me.numCount.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.btnOK.Location = New System.Drawing.Point(224, 410)
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.Text = "确定(&O)"
        Me.btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnClose.Location = New System.Drawing.Point(305, 410)
        Me.btnClose.Size = New System.Drawing.Size(75, 25)
        Me.btnClose.Text = "关闭(&X)"
        Me.btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.AcceptButton = Me.btnFind
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(392, 445)
        Me.Controls.AddRange(New Control() {Me.lbFind, Me.txtFind, Me.btnFind, Me.tvProduct, Me.lbCount, Me.numCount, Me.btnOK, Me.btnClose})
        Me.Name = "ProductManager"
        Me.Text = "产品管理"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub ProductManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The quantity and the OK button only matter to a bill that waits for the choice.
        Me.lbCount.Visible = Me.Modal
        Me.numCount.Visible = Me.Modal
        Me.btnOK.Visible = Me.Modal
        FillTree()
    End Sub

    ''' <summary>
    ''' Builds the tree: ROOT, the categories under the category whose code is their prefix one level
    ''' up, and each product under its category. A category or product whose parent is missing
    ''' hangs under ROOT.
    ''' </summary>
    Private Sub FillTree()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            Dim levelLong As New List(Of Integer)
            ' levelLong(i-1) is the full code length of level i, e.g. {2, 5, 8} for segments of 2,
            ' 3 and 3.
            For i As Integer = 1 To Share.LevelCount(mycls, objcnn)
                levelLong.Add(Share.LevelFullLong(i, mycls, objcnn))
            Next
            Dim adp As New SqlDataAdapter
            Dim classTable As New DataTable
            ' Ordering by ClassNo puts a code before every longer code that begins with it, so
            ' each parent node exists before its children arrive.
            adp.SelectCommand = New SqlCommand("select ClassNo,ClassName from b_ProductClass order by ClassNo", objcnn)
            adp.Fill(classTable)
            Dim productTable As New DataTable
            ' The outer join keeps products with an unknown unit; their dwName is DBNull and shows
            ' as an empty string.
            adp.SelectCommand = New SqlCommand("select b_Product.No,b_Product.ProductName,b_Product.ClassNo,b_dw.dwName from b_Product left outer join b_dw on b_Product.DwNo=b_dw.dwNO order by b_Product.No", objcnn)
            adp.Fill(productTable)

            ' EndUpdate is in Finally, so the tree repaints even when loading fails.
            tvProduct.BeginUpdate()
            tvProduct.Nodes.Clear()
            ' The key "ROOT" is what ProductClass checks to start a level-1 code.
            Dim root As TreeNode = tvProduct.Nodes.Add("ROOT", "产品类别")
            Dim classNodes As New Dictionary(Of String, TreeNode)
            For Each dr As DataRow In classTable.Rows
                Dim no As String = dr("ClassNo").ToString.Trim
                Dim parent As TreeNode = root
                ' For "01001" the length 5 gives lvl 1, and its parent is the prefix of
                ' levelLong(0)=2, "01". A length not in the list gives -1, and level 0 gives 0;
                ' both stay under ROOT.
                Dim lvl As Integer = levelLong.IndexOf(no.Length)
                If lvl > 0 AndAlso classNodes.ContainsKey(no.Substring(0, levelLong(lvl - 1))) Then
                    parent = classNodes(no.Substring(0, levelLong(lvl - 1)))
                End If
                Dim nd As TreeNode = parent.Nodes.Add(no, dr("ClassName").ToString.Trim)
                nd.ToolTipText = "类别编号：" & no
                ' The indexer replaces an entry on a repeated code instead of throwing.
                classNodes(no) = nd
            Next
            For Each dr As DataRow In productTable.Rows
                Dim no As String = dr("No").ToString.Trim
                Dim parent As TreeNode = root
                ' Products attach to the category node whose code equals their ClassNo.
                If classNodes.ContainsKey(dr("ClassNo").ToString.Trim) Then parent = classNodes(dr("ClassNo").ToString.Trim)
                Dim nd As TreeNode = parent.Nodes.Add(no, dr("ProductName").ToString.Trim)
                nd.Tag = ProductTag
                nd.ToolTipText = "产品编号：" & no & "   单位：" & dr("dwName").ToString.Trim
            Next
            root.Expand()
            tvProduct.SelectedNode = root
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        Finally
            tvProduct.EndUpdate()
        End Try
    End Sub

    Private Shared Function IsProductNode(ByVal node As TreeNode) As Boolean
        ' Calling Equals on the constant lets a node with no Tag compare False without an error.
        Return node IsNot Nothing AndAlso ProductTag.Equals(node.Tag)
    End Function

    Private Sub tvProduct_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvProduct.NodeMouseClick
        ' A right click chooses the node the menu then works on.
        If e.Button = MouseButtons.Right Then tvProduct.SelectedNode = e.Node
    End Sub

    Private Sub TreeMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TreeMenu.Opening
        Dim node As TreeNode = tvProduct.SelectedNode
        ' FillTree puts only ROOT at the top level, so a node without a parent is ROOT.
        Dim isRoot As Boolean = node IsNot Nothing AndAlso node.Parent Is Nothing
        ' Categories go under ROOT or under a category, products go only under a category, and
        ' anything except ROOT can be edited.
        Me.新增类别ToolStripMenuItem.Enabled = node IsNot Nothing AndAlso Not IsProductNode(node)
        Me.新增产品ToolStripMenuItem.Enabled = node IsNot Nothing AndAlso Not IsProductNode(node) AndAlso Not isRoot
        Me.修改ToolStripMenuItem.Enabled = node IsNot Nothing AndAlso Not isRoot
    End Sub

    Private Sub 新增类别ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 新增类别ToolStripMenuItem.Click
        Dim node As TreeNode = tvProduct.SelectedNode
        ' The Opening rules are checked again here in the handler.
        If node Is Nothing OrElse IsProductNode(node) Then Exit Sub
        OpenForm(New ProductClass(myLogin, node, mycls, objcnn))
    End Sub

    Private Sub 新增产品ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 新增产品ToolStripMenuItem.Click
        Dim node As TreeNode = tvProduct.SelectedNode
        If node Is Nothing OrElse IsProductNode(node) OrElse node.Parent Is Nothing Then Exit Sub
        OpenForm(New NewProduct(myLogin, node, mycls, objcnn))
    End Sub

    Private Sub 修改ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 修改ToolStripMenuItem.Click
        EditNode(tvProduct.SelectedNode)
    End Sub

    ''' <summary>Opens the edit form of a product or a category, for a user with the EditProduct right.</summary>
    Private Sub EditNode(ByVal node As TreeNode)
        ' ROOT cannot be edited.
        If node Is Nothing OrElse node.Parent Is Nothing Then Exit Sub
        If Not ShareImpower.Impower.isCanEditProduct(myLogin.UserNo, mycls, objcnn) Then
            MsgBox("您没有修改产品的权限。", MsgBoxStyle.Exclamation, "提示窗口")
            Exit Sub
        End If
        If IsProductNode(node) Then
            OpenForm(New EditProduct(myLogin, node, mycls, objcnn))
        Else
            OpenForm(New EditProductClass(myLogin, node, mycls, objcnn))
        End If
    End Sub

    Private Sub OpenForm(ByVal fm As Form)
        Try
            fm.StartPosition = FormStartPosition.CenterParent
            ' ShowDialog does not dispose the form when it closes, so it is disposed here. The
            ' child forms change the tree nodes directly, so no refill is needed.
            fm.ShowDialog(Me)
            fm.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub 刷新ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles 刷新ToolStripMenuItem.Click
        ' Rebuilds from the database; expansion is lost and ROOT is selected again.
        FillTree()
    End Sub

    ''' <summary>Selects the next node after the current one whose number or name holds the text.</summary>
    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFind.Click
        ' Both sides are upper-cased, so the search ignores case.
        Dim key As String = Me.txtFind.Text.Trim.ToUpper
        If key = String.Empty Then Exit Sub
        Dim all As New List(Of TreeNode)
        AddNodes(tvProduct.Nodes, all)
        ' IndexOf gives -1 when nothing is selected, so the search starts at 0. With 10 nodes and
        ' index 8 selected, the order is 9, 0, 1 … 8, so the selected node is checked last.
        Dim start As Integer = all.IndexOf(tvProduct.SelectedNode) + 1
        For i As Integer = 0 To all.Count - 1
            Dim nd As TreeNode = all((start + i) Mod all.Count)
            ' ROOT is skipped, and both the number (Name) and the name (Text) are searched.
            If nd.Parent IsNot Nothing AndAlso (nd.Name.ToUpper.Contains(key) OrElse nd.Text.ToUpper.Contains(key)) Then
                tvProduct.SelectedNode = nd
                nd.EnsureVisible()
                tvProduct.Focus()
                Exit Sub
            End If
        Next
        ' This is also reached when the tree is empty and the loop does not run.
        MsgBox("没有找到编号或名称含有［" & Me.txtFind.Text.Trim & "］的产品或类别。", MsgBoxStyle.Information, "提示窗口")
    End Sub

    ''' <summary>
    ''' Pre-order depth-first, the same top-to-bottom order the tree shows.
    ''' </summary>
    Private Shared Sub AddNodes(ByVal nodes As TreeNodeCollection, ByVal all As List(Of TreeNode))
        For Each nd As TreeNode In nodes
            all.Add(nd)
            AddNodes(nd.Nodes, all)
        Next
    End Sub

    Private Sub tvProduct_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvProduct.NodeMouseDoubleClick
        ' Double-clicking a category only keeps the tree's own expand and collapse behaviour.
        If Not IsProductNode(e.Node) Then Exit Sub
        If Me.Modal Then
            SelectProduct(e.Node)
        Else
            EditNode(e.Node)
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If IsProductNode(tvProduct.SelectedNode) Then
            SelectProduct(tvProduct.SelectedNode)
        Else
            MsgBox("请选择一个产品。", MsgBoxStyle.Exclamation, "提示窗口")
        End If
    End Sub

    ''' <summary>Loads the product into the caller's ProductSet with the quantity, and closes.</summary>
    Private Sub SelectProduct(ByVal node As TreeNode)
        ' ProductNo is set before Refresh, and Count after it.
        mySet.ProductNo = node.Name.Trim
        mySet.Refresh()
        ' numCount allows two decimals, from 0 up to 999999999.
        mySet.Count = CDbl(Me.numCount.Value)
        ' The caller's ShowDialog returns OK only through this path. Closing any other way leaves
        ' the ProductSet untouched.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
