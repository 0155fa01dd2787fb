' Edits an existing product shown as a tree node, reusing the NewProduct form. Load fills the
' fields from the node and its parent and locks the number. Save updates the row matched by
' rowguid, logs the change, then writes the new values back onto the node.
Imports Meclass
Imports System.Data.SqlClient
Imports System.Windows
Public Class EditProduct
    Inherits Product.NewProduct
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal Node As System.Windows.Forms.TreeNode, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        InitializeComponent()
        mylogin = LoginInformation
        myCls = meClassObj
        objcnn = c
        cnnTxt = myCls.SqlCnnTxt
        myNode = Node
    End Sub
    Private Sub NewBase_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "产品修改"
        Me.txtNO.Text = myNode.Name.Trim
        ' The number is locked, so the rowguid lookup in Save still finds the row by the node's
        ' Name.
        Me.txtNO.Enabled = False
        Me.txtName.Text = myNode.Text.Trim
        Me.cmbLuiName.Items.Clear()
        ' The category list holds only the parent's path, so the product cannot be moved; Save
        ' takes ClassNo from the parent node's Name.
        Me.cmbLuiName.Items.Add(myNode.Parent.FullPath.Trim)
        Me.cmbLuiName.Text = myNode.Parent.FullPath.Trim
        Me.cmbDwNo.SelectedValue = Share.GetUnitNo(Me.txtNO.Text.Trim, myCls, objcnn)
    End Sub

    Public Overrides Sub Save()
        Try
            ' The shared connection is reopened with the stored connection string if it was
            ' closed.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim sql As String = "Update b_Product set no=@no,ProductName=@ProductName,DwNo=@DwNo,ClassNo=@ClassNo where rowguid=@rowguid"
            objadp.UpdateCommand = New SqlCommand(sql, objcnn)
            objadp.UpdateCommand.Parameters.AddWithValue("@no", Me.txtNO.Text.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@ProductName", Me.txtName.Text.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@DwNo", Me.cmbDwNo.SelectedValue.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@ClassNo", myNode.Parent.Name.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@rowguid", Share.GetProductRowGuid(myNode.Name.ToString.Trim, myCls, objcnn))
            objadp.UpdateCommand.ExecuteNonQuery()
            myCls.WriteSqlLog(mylogin.UserName, Date.Now, "修改产品［" & Me.txtName.Text.ToString.Trim & "］")
            Dim SNo As String = Me.txtNO.Text.ToString.Trim
            Dim SName As String = Me.txtName.Text.ToString.Trim
            ' The node is changed only after the update and log succeed, so a failure leaves the
            ' tree as it was.
            myNode.Name = SNo
            myNode.Text = SName
            myNode.ToolTipText = "产品编号：" & SNo & "   单位：" & Me.cmbDwNo.Text.ToString.Trim
            Me.Close()
        Catch ex As Exception
            myCls.MsgboxShow("保存时发生意外，可能是产品编号或产品名称有重复。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
