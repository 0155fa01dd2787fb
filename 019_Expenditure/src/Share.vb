' Checks, deletes, approves and un-approves expense bills in g_ExpenditureList by bill number, and
' totals expense amounts per day and department from ExpenditureListView. Every method takes the
' same SqlConnection by reference, opens it with m.SqlCnnTxt only when it is closed, and leaves it
' open for the next call. DeleteDan and AuditDan check the user's Impower right first, then call
' isAuditDan, so an approved bill is neither deleted nor approved again. CancelAuditDan checks
' only the right. Errors are caught and shown through m.MsgboxShow rather than thrown, so callers
' learn the outcome only from the return value.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Windows.Forms
Imports Meclass.Share
Public Class Share
    ''' <summary>
    ''' 单据有没有被审核过
    ''' </summary>
    Public Shared Function isAuditDan(ByVal DanNo As String, ByRef m As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim sReturn As Boolean = False
        Try
            ' The connection is shared with the caller, so it is opened only when closed, and an
            ' already open connection keeps its current connection string.
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = m.SqlCnnTxt
                c.Open()
            End If
            Dim SqlTxt As String
            SqlTxt = "select Astatus from g_ExpenditureList where BillNo=@BillNo"
            Dim sda As New SqlDataAdapter
            sda.SelectCommand = New SqlCommand(SqlTxt, c)
            ' The bill number is trimmed here and in each bill query of this class, so ' B001 '
            ' and 'B001' match the same row.
            sda.SelectCommand.Parameters.AddWithValue("@BillNo", DanNo.Trim)
            Dim dt As New DataTable
            sda.Fill(dt)
            ' No matching bill leaves the result False, so callers treat a missing bill as not
            ' approved; an error below returns True, so callers do not change the bill.
            If dt.Rows.Count > 0 Then
                ' Only the first matching row is read. A Null status becomes an empty string
                ' through ToString, so it counts as not approved, as does any text other than the
                ' approved value.
                If dt.Rows(0).Item("Astatus").ToString.Trim = "已审核" Then
                    sReturn = True
                Else
                    sReturn = False
                End If
            End If

        Catch ex As Exception
            m.MsgboxShow(ex.Message, ex.StackTrace, "提示窗口", MessageBoxIcon.Hand, True)
            sReturn = True
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' 删除费用支出单
    ''' </summary>
    Public Shared Function DeleteDan(ByVal DanNo As String, ByRef LoginInformation As Meclass.Share.Login, ByRef m As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        ' The result is True only when the delete removed at least one row; every early exit
        ' leaves False.
        DeleteDan = False

        Try
            If LoginInformation.Impower("DeleteExpenditureItem") = False Then
                MsgBox("您没有删除支出费用单据的权限，请与管理员联系。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                Exit Function
            End If

            ' Because isAuditDan returns True on a query error, an error shows the error box and
            ' then this already-approved message, and the bill is not deleted.
            If isAuditDan(DanNo.Trim, m, c) = True Then
                MsgBox("要删除的记录是已审核过的单据，不能被删除。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                DeleteDan = False
                Exit Function
            End If

            If c.State = ConnectionState.Closed Then
                c.ConnectionString = m.SqlCnnTxt
                c.Open()
            End If


            Dim sda As New SqlDataAdapter
            Dim SqlTxt As String

            SqlTxt = "delete from g_ExpenditureList where BillNo=@BillNo"
            sda.DeleteCommand = New SqlCommand(SqlTxt, c)
            sda.DeleteCommand.Parameters.AddWithValue("@BillNo", DanNo.Trim)
            If sda.DeleteCommand.ExecuteNonQuery > 0 Then
                DeleteDan = True
                ' The log is written only after a row was actually deleted, using the login user
                ' name and the client clock. A bill that no longer exists gives False with no
                ' message and no log.
                m.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除费用支出单据[" & DanNo.Trim & "]。")
            End If
        Catch ex As Exception
            m.MsgboxShow(ex.Message, ex.StackTrace, "提示窗口", MessageBoxIcon.Hand, True)
        End Try
    End Function
    ''' <summary>
    ''' 审核费用单
    ''' </summary>
    Public Shared Function AuditDan(ByVal DanNo As String, ByRef LoginInformation As Meclass.Share.Login, ByRef m As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        AuditDan = False
        Try
            If LoginInformation.Impower("AuditExpenditureItem") = False Then
                MsgBox("您没有审核支出费用单据的权限，请与管理员联系。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                Exit Function
            End If

            ' A bill number with no row passes this check, updates zero rows and so returns False
            ' without a message.
            If isAuditDan(DanNo.Trim, m, c) = True Then
                MsgBox("要审核的单据[" & DanNo.Trim & "]是已审核过的单据。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                AuditDan = False
                Exit Function
            End If

            If c.State = ConnectionState.Closed Then
                c.ConnectionString = m.SqlCnnTxt
                c.Open()
            End If


            Dim sda As New SqlDataAdapter
            Dim SqlTxt As String

            ' Approval stamps the login's user number and the server time from getdate(), not the
            ' client clock. Unlike DeleteDan, it writes no log entry.
            SqlTxt = "update g_ExpenditureList set AuserNo=@AuserNo,Adate=getdate(),Astatus='已审核' where BillNo=@BillNo"
            sda.UpdateCommand = New SqlCommand(SqlTxt, c)
            sda.UpdateCommand.Parameters.AddWithValue("@AuserNo", LoginInformation.UserNo.Trim)
            sda.UpdateCommand.Parameters.AddWithValue("@BillNo", DanNo.Trim)
            If sda.UpdateCommand.ExecuteNonQuery > 0 Then
                AuditDan = True
            End If
        Catch ex As Exception
            m.MsgboxShow(ex.Message, ex.StackTrace, "提示窗口", MessageBoxIcon.Hand, True)
        End Try
    End Function
    ''' <summary>
    ''' 取消审核单据
    ''' </summary>
    Public Shared Function CancelAuditDan(ByVal DanNo As String, ByRef LoginInformation As Meclass.Share.Login, ByRef m As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        CancelAuditDan = False
        Try
            ' Cancelling needs the same AuditExpenditureItem right as approving. There is no
            ' isAuditDan check, so an unapproved bill is also updated and the call returns True.
            If LoginInformation.Impower("AuditExpenditureItem") = False Then
                MsgBox("您没有审核支出费用单据的权限，请与管理员联系。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示窗口")
                Exit Function
            End If

            If c.State = ConnectionState.Closed Then
                c.ConnectionString = m.SqlCnnTxt
                c.Open()
            End If

            Dim sda As New SqlDataAdapter
            Dim SqlTxt As String

            ' Clearing Astatus to Null makes isAuditDan report the bill as not approved, so it can
            ' then be deleted or approved again.
            SqlTxt = "update g_ExpenditureList set AuserNo=Null,Adate=Null,Astatus=Null where BillNo=@BillNo"
            sda.UpdateCommand = New SqlCommand(SqlTxt, c)
            sda.UpdateCommand.Parameters.AddWithValue("@BillNo", DanNo.Trim)
            If sda.UpdateCommand.ExecuteNonQuery > 0 Then
                CancelAuditDan = True
            End If
        Catch ex As Exception
            m.MsgboxShow(ex.Message, ex.StackTrace, "提示窗口", MessageBoxIcon.Hand, True)
        End Try
    End Function
    ''' <summary>
    ''' 获取实发金额总合
    ''' </summary>
    Public Shared Function GetSumAllJe(ByVal dt As Date, ByVal BmNo As String, ByRef LoginInformation As Meclass.Share.Login, ByRef m As Meclass.MeClass, ByRef c As SqlConnection) As Double
        ' If an exception is caught, the function ends without a Return, so VB returns the Double
        ' default 0, the same value as a day with no expenses.
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = m.SqlCnnTxt
                c.Open()
            End If

            Dim sda As New SqlDataAdapter
            Dim SqlTxt As String
            ' The date is sent as yyyy-MM-dd text and compared with dbo.GetDateYYYYMMDD applied to
            ' the 日期 column. The department number goes in as a parameter.
            SqlTxt = "select sum(费用金额) as jeSum from dbo.ExpenditureListView where dbo.GetDateYYYYMMDD(日期)='" & dt.ToString("yyyy-MM-dd") & "' and 部门编号=@BmNo"
            Dim dtSum As New DataTable
            sda.SelectCommand = New SqlCommand(SqlTxt, c)
            sda.SelectCommand.Parameters.AddWithValue("@BmNo", BmNo.Trim)
            sda.Fill(dtSum)
            ' SUM without GROUP BY always yields one row, and its value is Null when nothing
            ' matches. For example, rows of 120.5 and 79.5 give 200, and no rows give 0.
            If dtSum.Rows(0).Item("jeSum") Is DBNull.Value Then
                Return 0
            Else
                Return CDbl(dtSum.Rows(0).Item("jeSum"))
            End If
        Catch ex As Exception
            m.MsgboxShow(ex.Message, ex.StackTrace, "提示窗口", MessageBoxIcon.Hand, True)
        End Try
    End Function
    ''' <summary>
    ''' 获取已审核金额总合
    ''' </summary>
    Public Shared Function GetSumAuditJe(ByVal dt As Date, ByVal BmNo As String, ByRef LoginInformation As Meclass.Share.Login, ByRef m As Meclass.MeClass, ByRef c As SqlConnection) As Double
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = m.SqlCnnTxt
                c.Open()
            End If
            Dim sda As New SqlDataAdapter
            Dim SqlTxt As String
            ' This is the same query as GetSumAllJe plus the 审核状态 filter. For example, if only the
            ' 120.5 row is approved, this returns 120.5 while GetSumAllJe returns 200.
            SqlTxt = "select sum(费用金额) as jeSum from dbo.ExpenditureListView where dbo.GetDateYYYYMMDD(日期)='" & dt.ToString("yyyy-MM-dd") & "' and 审核状态='已审核'  and 部门编号=@BmNo"
            Dim dtSum As New DataTable
            sda.SelectCommand = New SqlCommand(SqlTxt, c)
            sda.SelectCommand.Parameters.AddWithValue("@BmNo", BmNo.Trim)
            sda.Fill(dtSum)
            If dtSum.Rows(0).Item("jeSum") Is DBNull.Value Then
                Return 0
            Else
                Return CDbl(dtSum.Rows(0).Item("jeSum"))
            End If
        Catch ex As Exception
            m.MsgboxShow(ex.Message, ex.StackTrace, "提示窗口", MessageBoxIcon.Hand, True)
        End Try
    End Function
End Class
