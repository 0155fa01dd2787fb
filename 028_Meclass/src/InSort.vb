''' <summary>Adds, edits and deletes the in-bill types of b_InSort.</summary>
Public Class InSort
    Inherits SortSetForm

    Public Sub New(ByRef LoginInformation As Share.Login, ByRef mc As MeClass, ByRef c As SqlConnection)
        ' Sets up the shared editor for b_InSort: the window title, the label used in messages,
        ' the table, and its number and name columns.
        MyBase.New(LoginInformation, mc, c, "入库类型设置", "入库类型", "b_InSort", "InSortNo", "InSortName")
    End Sub
End Class

''' <summary>
''' The editor of a type table with a number and a name column, shared by InSort and BjSort. A type
''' is added under a new number; an existing one keeps its number and changes its name.
''' </summary>
Public MustInherit Class SortSetForm
    Inherits Form

    Friend WithEvents dtgView As New DataGridView
    Friend WithEvents txtNo As New TextBox
    Friend WithEvents txtName As New TextBox
    Friend WithEvents btnAdd As New Button
    Friend WithEvents btnEdit As New Button
    Friend WithEvents btnDelete As New Button
    Friend WithEvents btnClose As New Button
    Private MyLogin As Share.Login
    Private mycls As MeClass
    Private objcnn As SqlConnection
    Private SortText, TableName, NoColumn, NameColumn As String

    Protected Sub New(ByVal LoginInformation As Share.Login, ByVal mc As MeClass, ByVal c As SqlConnection, _
                      ByVal Title As String, ByVal SortTitle As String, ByVal Table As String, ByVal NoCol As String, ByVal NameCol As String)
        MyLogin = LoginInformation
        mycls = mc
        objcnn = c
        SortText = SortTitle
        TableName = Table
        NoColumn = NoCol
        NameColumn = NameCol
        Text = Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(420, 300)
        ' The grid is display-only and selects one whole row at a time. All changes go through the
        ' two boxes and the buttons.
        dtgView.SetBounds(12, 12, 300, 276)
        dtgView.AllowUserToAddRows = False
        dtgView.AllowUserToDeleteRows = False
        dtgView.ReadOnly = True
        dtgView.MultiSelect = False
        dtgView.RowHeadersVisible = False
        dtgView.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Controls.Add(New Label With {.Text = "编号：", .Location = New Point(320, 15), .AutoSize = True})
        txtNo.SetBounds(320, 33, 88, 21)
        Controls.Add(New Label With {.Text = "名称：", .Location = New Point(320, 63), .AutoSize = True})
        txtName.SetBounds(320, 81, 88, 21)
        btnAdd.Text = "新增"
        btnAdd.SetBounds(320, 120, 88, 25)
        btnEdit.Text = "修改"
        btnEdit.SetBounds(320, 152, 88, 25)
        btnDelete.Text = "删除"
        btnDelete.SetBounds(320, 184, 88, 25)
        btnClose.Text = "关闭"
        btnClose.SetBounds(320, 263, 88, 25)
        btnClose.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {dtgView, txtNo, txtName, btnAdd, btnEdit, btnDelete, btnClose})
        ' Escape closes the form through btnClose, which returns Cancel.
        CancelButton = btnClose
    End Sub

    Private Sub SortSetForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Loading fills the list. Any selection change raised while binding is undone by ReadSort
        ' restoring the boxes.
        Call ReadSort()
    End Sub

    ''' <summary>Reloads the list; the number and name being edited stay in their boxes.</summary>
    Private Sub ReadSort()
        Try
            Dim dt As New DataTable
            ' The boxes are saved before binding. Setting DataSource can move the current row, and
            ' SelectionChanged would then overwrite the boxes with that row's values.
            Dim EditNo As String = txtNo.Text
            Dim EditName As String = txtName.Text
            ' Uses a connection of its own built from SqlCnnTxt, so the shared connection is left
            ' untouched. Fill opens and closes this one itself.
            Using cn As New SqlConnection(mycls.SqlCnnTxt)
                ' The aliases 编号 and 名称 are the names SelectionChanged reads. For b_InSort the
                ' text becomes: select InSortNo as 编号,InSortName as 名称 from b_InSort order by
                ' InSortNo.
                Dim adp As New SqlDataAdapter("select " & NoColumn & " as 编号," & NameColumn & " as 名称 from " & TableName & " order by " & NoColumn, cn)
                adp.Fill(dt)
            End Using
            dtgView.DataSource = dt
            txtNo.Text = EditNo
            txtName.Text = EditName
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub dtgView_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dtgView.SelectionChanged
        ' Skips the event when nothing is bound yet or no row is current. Values are trimmed
        ' before they reach the boxes.
        If dtgView.CurrentRow Is Nothing OrElse Not dtgView.Columns.Contains("编号") Then Exit Sub
        txtNo.Text = dtgView.CurrentRow.Cells("编号").Value.ToString.Trim
        txtName.Text = dtgView.CurrentRow.Cells("名称").Value.ToString.Trim
    End Sub

    ''' <summary>Runs the statement with @No and @Name; the number of rows it changed.</summary>
    Private Function Execute(ByVal sql As String) As Integer
        ' Each call opens and disposes its own connection. Both parameters are always added from
        ' the trimmed boxes, even when a statement uses only @No.
        Using cn As New SqlConnection(mycls.SqlCnnTxt)
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@No", txtNo.Text.Trim)
            cmd.Parameters.AddWithValue("@Name", txtName.Text.Trim)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Number and name must both be non-blank after trimming. The first blank one is reported with
    ''' the type label in the message.
    ''' </summary>
    Private Function CheckInput() As Boolean
        If txtNo.Text.Trim = String.Empty Then
            MsgBox("请输入" & SortText & "编号。", MsgBoxStyle.Exclamation, "提示窗口")
            Return False
        End If
        If txtName.Text.Trim = String.Empty Then
            MsgBox("请输入" & SortText & "名称。", MsgBoxStyle.Exclamation, "提示窗口")
            Return False
        End If
        Return True
    End Function

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        Try
            If Not CheckInput() Then Exit Sub
            ' Any database error from the insert, such as a key constraint, is caught below and
            ' shown, and no log row is written.
            Execute("insert into " & TableName & " (" & NoColumn & "," & NameColumn & ") values (@No,@Name)")
            ' The log entry is written only after the statement has succeeded, and the list is
            ' then reloaded.
            mycls.WriteSqlLog(MyLogin.UserName, Date.Now, "新增" & SortText & "［" & txtNo.Text.Trim & "］。")
            Call ReadSort()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
        Try
            If Not CheckInput() Then Exit Sub
            ' Only the name changes, matched by number. Zero rows changed means no type has that
            ' number, so the user is told and nothing is logged.
            If Execute("update " & TableName & " set " & NameColumn & "=@Name where " & NoColumn & "=@No") = 0 Then
                MsgBox("没有编号为［" & txtNo.Text.Trim & "］的" & SortText & "。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            mycls.WriteSqlLog(MyLogin.UserName, Date.Now, "修改" & SortText & "［" & txtNo.Text.Trim & "］。")
            Call ReadSort()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        Try
            ' A blank number does nothing. The confirmation dialog defaults to No.
            If txtNo.Text.Trim = String.Empty Then Exit Sub
            If MessageBox.Show("确定要删除" & SortText & "［" & txtNo.Text.Trim & "］吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                ' The row count is not checked here, so deleting an unknown number still logs and
                ' clears the boxes.
                Execute("delete from " & TableName & " where " & NoColumn & "=@No")
                mycls.WriteSqlLog(MyLogin.UserName, Date.Now, "删除" & SortText & "［" & txtNo.Text.Trim & "］。")
                ' The boxes are cleared before ReadSort so the reload cannot restore the deleted
                ' type's values.
                txtNo.Clear()
                txtName.Clear()
                Call ReadSort()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
End Class
