''' <summary>
''' The pickers of the bills (clients, suppliers): a find box over a list of rows. The list is
''' filled by the query of the derived form, with @Key the text typed; the chosen row's number goes
''' to Pick. Closing without a choice picks nothing.
''' </summary>
Public Class FindRowForm
    Inherits Form

    ''' <summary>
    ''' Shared with derived forms. FillView opens the connection itself when it is found closed.
    ''' </summary>
    Protected mycls As MeClass
    Protected objcnn As SqlConnection
    Private SqlText, KeyColumn, NoneText As String

    Friend WithEvents lbFind As Label
    Friend WithEvents txtFind As TextBox
    Friend WithEvents btnFind As Button
    Friend WithEvents dtgView As DataGridView
    Friend WithEvents btnOK As Button
    Friend WithEvents btnClose As Button

    Protected Sub New(ByRef meClassObj As MeClass, ByRef c As SqlConnection, ByVal Title As String, ByVal FindSql As String, ByVal NoColumn As String, ByVal NothingChosen As String)
        InitializeComponent()
        mycls = meClassObj
        objcnn = c
        Text = Title
        SqlText = FindSql
        KeyColumn = NoColumn
        NoneText = NothingChosen
    End Sub

    ''' <summary>Takes the number of the chosen row.</summary>
    Protected Overridable Sub Pick(ByVal No As String)
    End Sub

    Private Sub InitializeComponent()
        Me.lbFind = New Label
        Me.txtFind = New TextBox
        Me.btnFind = New Button
        Me.dtgView = New DataGridView
        Me.btnOK = New Button
        Me.btnClose = New Button
        Me.SuspendLayout()
        Me.lbFind.Location = New Point(12, 15)
        Me.lbFind.Size = New Size(70, 20)
        Me.lbFind.Text = "编号/名称："
        Me.txtFind.Location = New Point(85, 12)
        Me.txtFind.Size = New Size(300, 21)
        Me.btnFind.Location = New Point(395, 10)
        Me.btnFind.Size = New Size(75, 25)
        Me.btnFind.Text = "查找(&F)"
        Me.dtgView.Location = New Point(12, 42)
        Me.dtgView.Size = New Size(560, 320)
        Me.dtgView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.dtgView.ReadOnly = True
        Me.dtgView.AllowUserToAddRows = False
        Me.dtgView.AllowUserToDeleteRows = False
        Me.dtgView.MultiSelect = False
        Me.dtgView.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dtgView.RowHeadersVisible = False
        Me.btnOK.Location = New Point(416, 372)
        Me.btnOK.Size = New Size(75, 25)
        Me.btnOK.Text = "确定(&O)"
        Me.btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnClose.Location = New Point(497, 372)
        Me.btnClose.Size = New Size(75, 25)
        Me.btnClose.Text = "关闭(&X)"
        Me.btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnClose.DialogResult = DialogResult.Cancel
        Me.AcceptButton = Me.btnFind
        Me.CancelButton = Me.btnClose
        Me.AutoScaleDimensions = New SizeF(6.0!, 12.0!)
        Me.ClientSize = New Size(584, 407)
        Me.Controls.AddRange(New Control() {Me.lbFind, Me.txtFind, Me.btnFind, Me.dtgView, Me.btnOK, Me.btnClose})
                Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub FindRowForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The first fill runs with an empty find text. That gives the pattern %%, which matches
        ' every row.
        FillView()
    End Sub

    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFind.Click
        FillView()
    End Sub

    ''' <summary>Lists the rows whose number or name contains the text of txtFind.</summary>
    Private Sub FillView()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            Dim adp As New SqlDataAdapter(SqlText, objcnn)
            ' The typed text is wrapped for a contains match, so "ab" becomes "%ab%". A typed % or
            ' _ keeps its LIKE meaning.
            adp.SelectCommand.Parameters.AddWithValue("@Key", "%" & Me.txtFind.Text.Trim & "%")
            Dim dt As New DataTable
            adp.Fill(dt)
            Me.dtgView.DataSource = dt
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub dtgView_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dtgView.CellDoubleClick
        ' Double-clicks on the header give RowIndex -1 and are ignored.
        If e.RowIndex >= 0 Then SelectRow()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        SelectRow()
    End Sub

    ''' <summary>Hands the number of the current row to Pick, and closes.</summary>
    Private Sub SelectRow()
        ' With no current row, for example an empty list, nothing is picked and the form stays
        ' open.
        If Me.dtgView.CurrentRow Is Nothing Then
            MsgBox(NoneText, MsgBoxStyle.Exclamation, "提示窗口")
            Exit Sub
        End If
        ' KeyColumn must name a column of the query's result, or Cells throws. A DBNull value is
        ' passed on as an empty string.
        Pick(Me.dtgView.CurrentRow.Cells(KeyColumn).Value.ToString)
        ' OK is set before Close so the caller can tell a choice from a plain close, which leaves
        ' Cancel.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
