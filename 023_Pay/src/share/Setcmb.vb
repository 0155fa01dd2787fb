' Fills combo boxes with choices for payroll forms: distinct skill steps from the employee table,
' and the pay and deduction item lists from their reader classes. Each routine binds a table as
' DataSource, then names the value and display columns. Errors are shown and logged and are not
' passed on to the caller.
Namespace share
Public Class SetCmb
    Public Shared Sub SetCmbSkillStep(ByRef cmb As ComboBox, ByRef tb As DataTable, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = meClassObj.SqlCnnTxt
                c.Open()
            End If
            Dim sda As New SqlClient.SqlDataAdapter
            Dim strSql As String = " select DISTINCT Skillstep from b_employee"
            sda.SelectCommand = New SqlClient.SqlCommand(strSql, c)
            ' Fill appends to whatever rows tb already holds, so a table reused between calls
            ' gains duplicate steps; the caller keeps tb and sees the loaded rows.
            sda.Fill(tb)
            cmb.DataSource = tb
            cmb.DisplayMember = "Skillstep"
            cmb.ValueMember = "Skillstep"
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Public Shared Sub SetCmbPayItem(ByRef cmb As ComboBox, ByRef tb As DataTable, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Try
            Dim o As New DataBaseOp.PayItem(LoginInformation, meClassObj, c)
            ' tb is ByRef, so the caller's variable is replaced by the table ReadAll returns
            ' rather than filled in place.
            tb = o.ReadAll
            cmb.DataSource = tb
            cmb.ValueMember = "工资项目编号"
            cmb.DisplayMember = "工资项目名称"
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Public Shared Sub SetCmbDeductionPayItem(ByRef cmb As ComboBox, ByRef tb As DataTable, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Try
            ' Same binding as SetCmbPayItem, using the deduction item number and name columns.
            Dim o As New DataBaseOp.DeductionItem(LoginInformation, meClassObj, c)
            tb = o.ReadAll
            cmb.DataSource = tb
            cmb.ValueMember = "扣除项目编号"
            cmb.DisplayMember = "扣除项目名称"
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
End Namespace
