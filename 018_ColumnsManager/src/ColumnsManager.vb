''' <summary>
''' Sets which columns of a grid show, their widths and the frozen column, applies them to the grid
''' and saves them through its ColumnsManagerClass into Erp.config.
''' </summary>
Public Class ColumnsManager
    Inherits Form

    Friend WithEvents dtgSet As New DataGridView
    Friend WithEvents cmbFrozen As New ComboBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button
    Private Mylogin As Meclass.Share.Login
    ''' <summary>
    ''' Gets the frozen column and saves the settings after the changes have been put on the grid.
    ''' </summary>
    Private ColumnsCls As ColumnsManagerClass
    ''' <summary>
    ''' The grid being set up; its columns are changed directly when OK is pressed.
    ''' </summary>
    Private dtgValue As DataGridView
    Private Mycls As Meclass.MeClass

    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef ColumnsManagerObj As ColumnsManagerClass, ByRef DataGridViewObj As DataGridView, ByRef meClassObj As Meclass.MeClass)
        Mylogin = LoginInformation
        ColumnsCls = ColumnsManagerObj
        dtgValue = DataGridViewObj
        Mycls = meClassObj
        Text = "表样样式设置"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(360, 360)
        dtgSet.SetBounds(12, 12, 336, 270)
        dtgSet.AllowUserToAddRows = False
        dtgSet.AllowUserToDeleteRows = False
        dtgSet.RowHeadersVisible = False
        ' The hidden column keeps each column's Name, which btnOK_Click uses to find the column in
        ' dtgValue again.
        dtgSet.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ColumnName", .Visible = False})
        dtgSet.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ColumnText", .HeaderText = "列名", .ReadOnly = True, .Width = 150})
        dtgSet.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "ColumnVisible", .HeaderText = "显示", .Width = 60})
        dtgSet.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ColumnWidth", .HeaderText = "宽度", .Width = 80})
        Controls.Add(New Label With {.Text = "冻结到列：", .Location = New Point(12, 295), .AutoSize = True})
        cmbFrozen.DropDownStyle = ComboBoxStyle.DropDownList
        cmbFrozen.SetBounds(90, 292, 258, 21)
        ' Item 0 means no freezing, so combo item i stands for row i-1 of dtgSet and for the
        ' column added at that place in the loop below.
        cmbFrozen.Items.Add("（不冻结）")
        btnOK.Text = "确定"
        btnOK.SetBounds(192, 325, 75, 25)
        btnCancel.Text = "取消"
        btnCancel.SetBounds(273, 325, 75, 25)
        Controls.AddRange(New Control() {dtgSet, cmbFrozen, btnOK, btnCancel})
        CancelButton = btnCancel

        ' The last frozen column is the one the columns are frozen up to, as SaveSet saves it.
        Dim FrozenIndex As Integer = 0
        For Each dtgColumnItem As DataGridViewColumn In dtgValue.Columns
            ' Rows follow the order of the Columns collection, one row for each column of the
            ' grid.
            dtgSet.Rows.Add(dtgColumnItem.Name, dtgColumnItem.HeaderText, dtgColumnItem.Visible, dtgColumnItem.Width)
            cmbFrozen.Items.Add(dtgColumnItem.HeaderText)
            ' With columns A, B and C where A and B are frozen, the items are (none), A, B, C, and
            ' FrozenIndex ends at 2, so B is selected.
            If dtgColumnItem.Frozen Then FrozenIndex = cmbFrozen.Items.Count - 1
        Next
        ' With no frozen column FrozenIndex stays 0 and 不冻结 is selected.
        cmbFrozen.SelectedIndex = FrozenIndex
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            dtgSet.EndEdit()
            For Each SetRow As DataGridViewRow In dtgSet.Rows
                Dim ColumnWidth As Object = SetRow.Cells("ColumnWidth").Value
                ' OrElse keeps CInt from running on a value that is not numeric; a blank or 4 is
                ' refused, and every row passes this check before any column is changed.
                If Not IsNumeric(ColumnWidth) OrElse CInt(ColumnWidth) < 5 Then
                    MsgBox("列［" & SetRow.Cells("ColumnText").Value.ToString.Trim & "］的宽度要是不小于5的数字。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Sub
                End If
            Next
            For Each SetRow As DataGridViewRow In dtgSet.Rows
                ' The column is found by its Name, not by its header text.
                Dim dtgColumnItem As DataGridViewColumn = dtgValue.Columns(SetRow.Cells("ColumnName").Value.ToString)
                dtgColumnItem.Visible = CBool(SetRow.Cells("ColumnVisible").Value)
                dtgColumnItem.Width = CInt(SetRow.Cells("ColumnWidth").Value)
            Next
            If cmbFrozen.SelectedIndex > 0 Then
                ' SelectedIndex 2 maps to row 1, whose column name goes to SetFrozen.
                ColumnsCls.SetFrozen(dtgSet.Rows(cmbFrozen.SelectedIndex - 1).Cells("ColumnName").Value.ToString)
            Else
                ' Unfreezes every column of the grid directly.
                For Each dtgColumnItem As DataGridViewColumn In dtgValue.Columns
                    dtgColumnItem.Frozen = False
                Next
            End If
            ColumnsCls.SaveSet()
            ' The dialog closes only when every step has succeeded; on an error it stays open.
            Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class
