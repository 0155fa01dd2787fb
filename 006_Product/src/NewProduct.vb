Imports System.Data.SqlClient

''' <summary>
''' Adds a product under the category node it is opened on. EditProduct reuses this layout: its
''' node is the product itself, and it overrides Save.
''' </summary>
Public Class NewProduct
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared with EditProduct through Protected. Save uses UserNo for the rights check and
    ''' UserName for the SQL log.
    ''' </summary>
    Protected mylogin As Meclass.Share.Login
    Protected myCls As Meclass.MeClass
    ''' <summary>
    ''' The caller's connection. Load and Save open it when it is closed, and neither ever closes
    ''' it.
    ''' </summary>
    Protected objcnn As SqlConnection
    Protected cnnTxt As String
    Protected myNode As TreeNode
    ''' <summary>
    ''' One adapter serves the whole form. Load sets its SelectCommand for the unit list, and Save
    ''' sets its InsertCommand.
    ''' </summary>
    Protected objadp As New SqlDataAdapter

    Friend WithEvents txtNO As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents cmbLuiName As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDwNo As System.Windows.Forms.ComboBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label

    ''' <summary>
    ''' Builds only the controls. The four-argument constructor chains here first, so the controls
    ''' exist before its fields are set.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <param name="Node">the category node the new product goes under</param>
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal Node As TreeNode, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        Me.New()
        mylogin = LoginInformation
        myCls = meClassObj
        objcnn = c
        ' Kept so that Load and Save can reopen objcnn if it has been closed.
        cnnTxt = myCls.SqlCnnTxt
        myNode = Node
    End Sub

    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtNO = New System.Windows.Forms.TextBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.cmbLuiName = New System.Windows.Forms.ComboBox
        Me.cmbDwNo = New System.Windows.Forms.ComboBox
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Size = New System.Drawing.Size(70, 20)
        Me.Label1.Text = "产品类别："
        Me.cmbLuiName.Location = New System.Drawing.Point(85, 12)
        Me.cmbLuiName.Size = New System.Drawing.Size(295, 20)
        Me.cmbLuiName.Enabled = False
        Me.Label2.Location = New System.Drawing.Point(12, 42)
        Me.Label2.Size = New System.Drawing.Size(70, 20)
        Me.Label2.Text = "产品编号："
        Me.txtNO.Location = New System.Drawing.Point(85, 39)
        Me.txtNO.Size = New System.Drawing.Size(295, 21)
        Me.txtNO.MaxLength = 50
        Me.Label3.Location = New System.Drawing.Point(12, 69)
        Me.Label3.Size = New System.Drawing.Size(70, 20)
        Me.Label3.Text = "产品名称："
        Me.txtName.Location = New System.Drawing.Point(85, 66)
        Me.txtName.Size = New System.Drawing.Size(295, 21)
        Me.txtName.MaxLength = 100
        Me.Label4.Location = New System.Drawing.Point(12, 96)
        Me.Label4.Size = New System.Drawing.Size(70, 20)
        Me.Label4.Text = "单位："
        Me.cmbDwNo.Location = New System.Drawing.Point(85, 93)
        Me.cmbDwNo.Size = New System.Drawing.Size(150, 20)
        Me.cmbDwNo.DropDownStyle = ComboBoxStyle.DropDownList
        Me.btnSave.Location = New System.Drawing.Point(224, 130)
        Me.btnSave.Size = New System.Drawing.Size(75, 25)
        Me.btnSave.Text = "保存(&S)"
        Me.btnCancel.Location = New System.Drawing.Point(305, 130)
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.Text = "取消(&C)"
        Me.btnCancel.DialogResult = DialogResult.Cancel
        Me.AcceptButton = Me.btnSave
        Me.CancelButton = Me.btnCancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(395, 170)
        Me.Controls.AddRange(New Control() {Me.Label1, Me.cmbLuiName, Me.Label2, Me.txtNO, Me.Label3, Me.txtName, Me.Label4, Me.cmbDwNo, Me.btnSave, Me.btnCancel})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Name = "NewProduct"
        Me.Text = "新增产品"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>
    ''' Binds the unit list and shows the category. It runs before the Load handler of a derived
    ''' form, which may then set the unit and replace the category text.
    ''' </summary>
    Private Sub NewProduct_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Only a Closed connection is reopened. A connection in any other state is used as it
            ' is.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim dt As New DataTable
            objadp.SelectCommand = New SqlCommand("select dwNO,dwName from b_dw order by dwNO", objcnn)
            objadp.Fill(dt)
            ' Display and value members are set before DataSource, so the binding is built once
            ' with both. With DropDownList style, the first unit is selected whenever the table
            ' has rows.
            Me.cmbDwNo.DisplayMember = "dwName"
            Me.cmbDwNo.ValueMember = "dwNO"
            Me.cmbDwNo.DataSource = dt
            Me.cmbLuiName.Items.Clear()
            ' The combo is disabled and holds only the category's path. With ProductManager's "\"
            ' separator it reads like "产品类别\Food\Fruit".
            Me.cmbLuiName.Items.Add(myNode.FullPath.Trim)
            Me.cmbLuiName.Text = myNode.FullPath.Trim
        Catch ex As Exception
            ' Errors are shown and logged, and the form stays open.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Save()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Inserts the product under myNode's category and adds its node there. It needs the
    ''' NewProduct right, a number not yet used, a name and a unit.
    ''' </summary>
    Public Overridable Sub Save()
        Try
            ' The rights check runs before any input is read, so a user without the right gets
            ' only this message.
            If Not ShareImpower.Impower.isCanCreateProduct(mylogin.UserNo, myCls, objcnn) Then
                MsgBox("您没有新增产品的权限。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            Dim SNo As String = Me.txtNO.Text.ToString.Trim
            Dim SName As String = Me.txtName.Text.ToString.Trim
            ' Both values are trimmed, so a box holding only spaces counts as empty.
            If SNo = String.Empty Or SName = String.Empty Then
                MsgBox("产品编号和产品名称都不能为空。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' SelectedValue is Nothing when b_dw has no rows or no unit is chosen.
            If Me.cmbDwNo.SelectedValue Is Nothing Then
                MsgBox("请选择单位。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' A non-empty RowGuid means the number is already taken. Focus returns to the number
            ' box so it can be changed.
            If Share.GetProductRowGuid(SNo, myCls, objcnn) <> String.Empty Then
                MsgBox("产品编号［" & SNo & "］已经存在。", MsgBoxStyle.Exclamation, "提示窗口")
                Me.txtNO.Focus()
                Exit Sub
            End If
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim sql As String = "insert into b_Product (No,ProductName,DwNo,ClassNo,RowGuid) values (@No,@ProductName,@DwNo,@ClassNo,newid())"
            objadp.InsertCommand = New SqlCommand(sql, objcnn)
            objadp.InsertCommand.Parameters.AddWithValue("@No", SNo)
            objadp.InsertCommand.Parameters.AddWithValue("@ProductName", SName)
            objadp.InsertCommand.Parameters.AddWithValue("@DwNo", Me.cmbDwNo.SelectedValue.ToString.Trim)
            ' The category node's Name is its ClassNo code, as FillTree and ProductClass set it.
            objadp.InsertCommand.Parameters.AddWithValue("@ClassNo", myNode.Name.Trim)
            objadp.InsertCommand.ExecuteNonQuery()
            myCls.WriteSqlLog(mylogin.UserName, Date.Now, "新增产品［" & SName & "］")
            ' Key is the number and text the name, as FillTree builds them. Find and edit then
            ' work on the new node without a refresh, and the ProductTag below lets the menu treat
            ' it as a product.
            Dim newNode As TreeNode = myNode.Nodes.Add(SNo, SName)
            newNode.Tag = ProductManager.ProductTag
            newNode.ToolTipText = "产品编号：" & SNo & "   单位：" & Me.cmbDwNo.Text.ToString.Trim
            myNode.Expand()
            ' The form closes only after a successful insert. Any failure leaves it open for
            ' correction.
            Me.Close()
        Catch ex As Exception
            myCls.MsgboxShow("保存时发生意外，可能是产品编号或产品名称有重复。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
