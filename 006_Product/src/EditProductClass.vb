' Lets the user rename an existing product category shown as a tree node, reusing the ProductClass
' form. The constructor stores the login, shared helper object, connection and node, and works out
' the code lengths for the number mask. Load locks the number and parent so only the name can
' change. Save updates the database row found by RowGuid, logs the change, then copies the new
' values onto the node.
Imports Meclass
Imports System.Windows
Imports System.Data.SqlClient

Public Class EditProductClass
    Inherits Product.ProductClass
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal node As System.Windows.Forms.TreeNode, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        mylogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        cnnTxt = mycls.SqlCnnTxt
        parentNode = node
        ' A ROOT node uses the level-1 code length for both the current and the next level; any
        ' other node uses its own name length as the current length and the full length of the
        ' next level down as the next one.
        If node.Name.Trim.ToUpper = "ROOT" Then
            thislong = Share.LevelFullLong(1, mycls, objcnn)
            nextlong = Share.LevelFullLong(1, mycls, objcnn)
            lb.Text = "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX".Substring(0, Share.LevelFullLong(1, mycls, objcnn))
            keyName = ""
        Else
            keyName = node.Name.Trim
            thislong = node.Name.Trim.Length
            nextlong = Share.LevelFullLong(Share.Level(node.Name, mycls, objcnn) + 1, mycls, objcnn)
            ' The label shows the next-level code pattern: a node named "01" with a next-level
            ' length of 4 gives "01XX".
            lb.Text = node.Name.PadRight(nextlong, "X"c)
            mskNo.Text = node.Name
            mskNo.SelectionStart = mskNo.Text.Length
        End If
    End Sub
    ''' <summary>
    ''' This override always returns False.
    ''' </summary>
    Public Overrides Function maknoValidated() As Boolean
        Dim mak As Boolean = False
        Return mak
    End Function

    Private Sub ProductClass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "类别修改"
        Me.mskNo.Enabled = False
        Me.cmbClass.Enabled = False
        ' This replaces the mask text set in the constructor with the node's own number, which
        ' Save writes back unchanged.
        Me.mskNo.Text = parentNode.Name.Trim
        txtName.Text = parentNode.Text.Trim
        Me.cmbClass.Items.Clear()
        Me.cmbClass.Items.Add(parentNode.Parent.FullPath.Trim)
        Me.cmbClass.Text = parentNode.Parent.FullPath.Trim
        Me.txtName.Focus()
    End Sub

    Public Overrides Sub Save()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            Dim sql As String = "Update b_productClass set ClassNo=@ClassNo,ClassName=@ClassName where RowGuid=@RowGuid"
            objadp.UpdateCommand = New SqlCommand(sql, objcnn)
            objadp.UpdateCommand.Parameters.AddWithValue("@ClassNo", Me.mskNo.Text.ToString.Trim)
            objadp.UpdateCommand.Parameters.AddWithValue("@ClassName", Me.txtName.Text.ToString.Trim)
            ' The RowGuid is looked up by the node's current Name, which still holds the old
            ' number because the node is updated only after the database update succeeds.
            objadp.UpdateCommand.Parameters.AddWithValue("@RowGuid", Share.GetProductClassRowGuid(parentNode.Name.Trim, mycls, objcnn))
            objadp.UpdateCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(mylogin.UserName, Date.Now, "修改产品类别［" & Me.txtName.Text.ToString.Trim & "］。")
            Dim newNode As New System.Windows.Forms.TreeNode
            parentNode.Text = Me.txtName.Text.ToString.Trim
            parentNode.Name = Me.mskNo.Text.ToString.Trim
            parentNode.ToolTipText = "类别编号：" & Me.mskNo.Text.ToString.Trim
            parentNode.Expand()
            Me.Close()
        Catch ex As Exception
            mycls.MsgboxShow("保存数据时发生意外，可能是类别编号或类别名称有重复。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
