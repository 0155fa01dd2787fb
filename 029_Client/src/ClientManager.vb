''' <summary>
''' The client picker of the bills: lists the clients whose number or name holds the text typed,
''' and puts the chosen one into the ClientSet it was given. Closing without a choice leaves the
''' ClientSet empty.
''' </summary>
Public Class ClientManager
    Inherits System.Windows.Forms.Form

    Private myLogin As Meclass.Share.Login
    Private mycls As Meclass.MeClass
    Private objcnn As SqlConnection
    Private mySet As Share.ClientSet

    Friend WithEvents lbFind As System.Windows.Forms.Label
    Friend WithEvents txtFind As System.Windows.Forms.TextBox
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents dtgView As System.Windows.Forms.DataGridView
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button

    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal ClientInformation As Share.ClientSet, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        InitializeComponent()
        myLogin = LoginInformation
        mySet = ClientInformation
        mycls = meClassObj
        objcnn = c
    End Sub

    Private Sub InitializeComponent()
        Me.lbFind = New System.Windows.Forms.Label
        Me.txtFind = New System.Windows.Forms.TextBox
        Me.btnFind = New System.Windows.Forms.Button
        Me.dtgView = New System.Windows.Forms.DataGridView
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.lbFind.Location = New System.Drawing.Point(12, 15)
        Me.lbFind.Size = New System.Drawing.Size(70, 20)
        Me.lbFind.Text = "编号/名称："
        Me.txtFind.Location = New System.Drawing.Point(85, 12)
        Me.txtFind.Size = New System.Drawing.Size(300, 21)
        Me.btnFind.Location = New System.Drawing.Point(395, 10)
        Me.btnFind.Size = New System.Drawing.Size(75, 25)
        Me.btnFind.Text = "查找(&F)"
        Me.dtgView.Location = New System.Drawing.Point(12, 42)
        Me.dtgView.Size = New System.Drawing.Size(560, 320)
        Me.dtgView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.dtgView.ReadOnly = True
        Me.dtgView.AllowUserToAddRows = False
        Me.dtgView.AllowUserToDeleteRows = False
        Me.dtgView.MultiSelect = False
        Me.dtgView.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dtgView.RowHeadersVisible = False
        Me.btnOK.Location = New System.Drawing.Point(416, 372)
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.Text = "确定(&O)"
        Me.btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnClose.Location = New System.Drawing.Point(497, 372)
        Me.btnClose.Size = New System.Drawing.Size(75, 25)
        Me.btnClose.Text = "关闭(&X)"
        Me.btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnClose.DialogResult = DialogResult.Cancel
        Me.AcceptButton = Me.btnFind
        Me.CancelButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(584, 407)
        Me.Controls.AddRange(New Control() {Me.lbFind, Me.txtFind, Me.btnFind, Me.dtgView, Me.btnOK, Me.btnClose})
        Me.Name = "ClientManager"
        Me.Text = "选择客户"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub ClientManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FillView()
    End Sub

    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFind.Click
        FillView()
    End Sub

    ''' <summary>Lists the clients whose number or name contains the text of txtFind.</summary>
    Private Sub FillView()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            Dim adp As New SqlDataAdapter("select ClientNo as 客户编号,ClientName as 客户名称,LinkMan as 联系人,Tel1 as 电话,Fax1 as 传真,Address as 地址 " & _
                                          "from b_Client where ClientNo like @Key or ClientName like @Key order by ClientNo", objcnn)
            adp.SelectCommand.Parameters.AddWithValue("@Key", "%" & Me.txtFind.Text.Trim & "%")
            Dim dt As New DataTable
            adp.Fill(dt)
            Me.dtgView.DataSource = dt
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub dtgView_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dtgView.CellDoubleClick
        If e.RowIndex >= 0 Then SelectClient()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        SelectClient()
    End Sub

    ''' <summary>Reads the client of the current row into the caller's ClientSet, and closes.</summary>
    Private Sub SelectClient()
        If Me.dtgView.CurrentRow Is Nothing Then
            MsgBox("请选择一个客户。", MsgBoxStyle.Exclamation, "提示窗口")
            Exit Sub
        End If
        mySet.Read(Me.dtgView.CurrentRow.Cells("客户编号").Value.ToString)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
