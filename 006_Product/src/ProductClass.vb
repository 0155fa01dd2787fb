Imports System.Data.SqlClient

''' <summary>
''' Adds a category under the node it is opened on (the ROOT node for a top-level category). The
''' code is the parent's code followed by the next level's segment, as b_longset sets the lengths.
''' EditProductClass reuses this layout with the edited node in parentNode and overrides Save.
''' </summary>
Public Class ProductClass
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared with EditProductClass through Protected.
    ''' </summary>
    Protected mylogin As Meclass.Share.Login
    Protected mycls As Meclass.MeClass
    Protected objcnn As SqlConnection
    Protected cnnTxt As String
    Protected parentNode As TreeNode
    ''' <summary>
    ''' thislong is the parent code's length (0 under ROOT), nextlong is the full code length of the
    ''' level being added, and keyName is the parent code every new code must start with.
    ''' </summary>
    Protected thislong As Integer
    Protected nextlong As Integer
    Protected keyName As String = ""
    Protected objadp As New SqlDataAdapter

    Friend WithEvents lb As System.Windows.Forms.Label
    Friend WithEvents mskNo As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents cmbClass As System.Windows.Forms.ComboBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ErrPro As System.Windows.Forms.ErrorProvider
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <param name="node">the parent category node, or the ROOT node</param>
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal node As TreeNode, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        Me.New()
        mylogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        cnnTxt = mycls.SqlCnnTxt
        parentNode = node
        ' Under ROOT the new code is the level-1 segment alone; under a category it extends the
        ' parent's code to the next level's full length, e.g. "01" with lengths 2, 3 gives "01XXX".
        If node.Name.Trim.ToUpper = "ROOT" Then
            thislong = 0
            nextlong = Share.LevelFullLong(1, mycls, objcnn)
            keyName = ""
            ' For example, a level-1 length of 2 shows "XX".
            lb.Text = New String("X"c, nextlong)
        Else
            keyName = node.Name.Trim
            thislong = keyName.Length
            ' Share.Level gives the parent's level. When no deeper level exists, nextlong does not
            ' exceed thislong, and Save refuses with its last-level message.
            nextlong = Share.LevelFullLong(Share.Level(keyName, mycls, objcnn) + 1, mycls, objcnn)
            lb.Text = keyName.PadRight(nextlong, "X"c)
            ' Prefills the parent's code and puts the caret after it, so the user types only the
            ' new segment.
            mskNo.Text = keyName
            mskNo.SelectionStart = mskNo.Text.Length
        End If
        ' Limits typing to the full code length, e.g. 5 characters. A nextlong of 0 leaves the
        ' box's default limit.
        If nextlong > 0 Then mskNo.MaxLength = nextlong
    End Sub

    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lb = New System.Windows.Forms.Label
        Me.mskNo = New System.Windows.Forms.MaskedTextBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.cmbClass = New System.Windows.Forms.ComboBox
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.ErrPro = New System.Windows.Forms.ErrorProvider
        Me.SuspendLayout()
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Size = New System.Drawing.Size(70, 20)
        Me.Label1.Text = "上级类别："
        Me.cmbClass.Location = New System.Drawing.Point(85, 12)
        Me.cmbClass.Size = New System.Drawing.Size(295, 20)
        Me.cmbClass.Enabled = False
        Me.Label2.Location = New System.Drawing.Point(12, 42)
        Me.Label2.Size = New System.Drawing.Size(70, 20)
        Me.Label2.Text = "类别编号："
        Me.mskNo.Location = New System.Drawing.Point(85, 39)
        Me.mskNo.Size = New System.Drawing.Size(150, 21)
        Me.lb.Location = New System.Drawing.Point(245, 42)
        Me.lb.Size = New System.Drawing.Size(135, 20)
        Me.Label3.Location = New System.Drawing.Point(12, 69)
        Me.Label3.Size = New System.Drawing.Size(70, 20)
        Me.Label3.Text = "类别名称："
        Me.txtName.Location = New System.Drawing.Point(85, 66)
        Me.txtName.Size = New System.Drawing.Size(295, 21)
        Me.txtName.MaxLength = 100
        Me.btnSave.Location = New System.Drawing.Point(224, 105)
        Me.btnSave.Size = New System.Drawing.Size(75, 25)
        Me.btnSave.Text = "保存(&S)"
        Me.btnCancel.Location = New System.Drawing.Point(305, 105)
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.Text = "取消(&C)"
        Me.btnCancel.DialogResult = DialogResult.Cancel
        Me.AcceptButton = Me.btnSave
        Me.CancelButton = Me.btnCancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(395, 145)
        Me.Controls.AddRange(New Control() {Me.Label1, Me.cmbClass, Me.Label2, Me.mskNo, Me.lb, Me.Label3, Me.txtName, Me.btnSave, Me.btnCancel})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Name = "ProductClass"
        Me.Text = "新增类别"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>Shows the parent's path; the derived edit form's Load then replaces it.</summary>
    Private Sub ProductClassBase_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The disabled combo only displays the path.
        Me.cmbClass.Items.Clear()
        Me.cmbClass.Items.Add(parentNode.FullPath.Trim)
        Me.cmbClass.Text = parentNode.FullPath.Trim
    End Sub

    ''' <summary>
    ''' Checks the code in mskNo: it must begin with the parent's code and be as long as the next
    ''' level's full length. Returns True when it is wrong, and marks the box.
    ''' </summary>
    Public Overridable Function maknoValidated() As Boolean
        Dim no As String = Me.mskNo.Text.ToString.Trim
        ' With keyName "01", thislong 2 and nextlong 5: "01002" passes, "0100" fails on length,
        ' and "02002" fails on prefix. Under ROOT keyName is "", so StartsWith is always True and
        ' only the length counts.
        Dim mak As Boolean = nextlong <= thislong OrElse no.Length <> nextlong OrElse Not no.StartsWith(keyName)
        If mak Then
            ErrPro.SetError(mskNo, "类别编号应为" & nextlong.ToString & "位，格式：" & lb.Text)
        Else
            ' An empty message clears the error icon.
            ErrPro.SetError(mskNo, "")
        End If
        Return mak
    End Function

    Private Sub mskNo_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskNo.Validated
        ' The result is ignored here; only the icon changes when focus leaves the box.
        maknoValidated()
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Save()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Inserts the category and adds its node under parentNode. It needs the NewProduct right, a
    ''' level below the parent, a well-formed code not yet used, and a name.
    ''' </summary>
    Public Overridable Sub Save()
        Try
            If Not ShareImpower.Impower.isCanCreateProduct(mylogin.UserNo, mycls, objcnn) Then
                MsgBox("您没有新增产品类别的权限。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' This is tested before the code check, so at the last level the user sees this
            ' message instead of a format message.
            If nextlong <= thislong Then
                MsgBox("已经是最末一级类别，不能再增加下级类别。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            Dim SNo As String = Me.mskNo.Text.ToString.Trim
            Dim SName As String = Me.txtName.Text.ToString.Trim
            ' Save runs the check again instead of relying on the icon left by the Validated
            ' handler.
            If maknoValidated() Then
                MsgBox("类别编号应为" & nextlong.ToString & "位，格式：" & lb.Text, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            If SName = String.Empty Then
                MsgBox("类别名称不能为空。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' A non-empty RowGuid means the code is already used.
            If Share.GetProductClassRowGuid(SNo, mycls, objcnn) <> String.Empty Then
                MsgBox("类别编号［" & SNo & "］已经存在。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnnTxt
                objcnn.Open()
            End If
            ' No parent column is stored. The parent is known only by the code prefix, which
            ' FillTree uses to rebuild the tree.
            Dim sql As String = "insert into b_ProductClass (ClassNo,ClassName,RowGuid) values (@ClassNo,@ClassName,newid())"
            objadp.InsertCommand = New SqlCommand(sql, objcnn)
            objadp.InsertCommand.Parameters.AddWithValue("@ClassNo", SNo)
            objadp.InsertCommand.Parameters.AddWithValue("@ClassName", SName)
            objadp.InsertCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(mylogin.UserName, Date.Now, "新增产品类别［" & SName & "］。")
            ' The node's Name is the code, so later categories and products under it take their
            ' prefix or ClassNo from it.
            Dim newNode As TreeNode = parentNode.Nodes.Add(SNo, SName)
            newNode.ToolTipText = "类别编号：" & SNo
            parentNode.Expand()
            Me.Close()
        Catch ex As Exception
            mycls.MsgboxShow("保存数据时发生意外，可能是类别编号或类别名称有重复。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
