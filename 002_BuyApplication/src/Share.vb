' Runs the lifecycle actions on purchase application bills kept in c_buyapplicationbill and its
' item table c_buyapplicationItems: deleting, auditing and cancelling an audit, marking and
' unmarking as disposed, permission checks, a list filter builder and printing. Each public action
' runs its guards before it touches data. The guards are the audited state from
' IsAuditingBuyApplicationBill and the per-bill permission from the IsCan… functions, which
' compare the bill's owner and department with the Login.Impower flags. A failed guard makes the
' action return False and, if the caller asks, show a message. All methods work on the caller's
' SqlConnection, open it with the MeClass connection string when it is closed, and none of them
' closes it. Successful writes are logged through MeClass.WriteSqlLog, and failures are shown in a
' message box, written with ErrWriteToFile and turned into False, except in GetBillDate, which
' rethrows.
Imports System.Data.SqlClient
Imports meclass.Share
''' <summary>
''' Holds only Shared functions and no fields, so all state passes through the Login, the bill
''' number and the shared connection given on each call.
''' </summary>
Public Class Share
    '删除采购申请单
    Public Shared Function DeleteBuyApplicationBill(ByVal LoginInformation As Login, ByVal BuyApplicationNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoDeleteImpower As Boolean, ByRef c As SqlConnection) As Boolean
        ' Every exit path below assigns the result again, so this initial True never reaches the
        ' caller.
        DeleteBuyApplicationBill = True
        Dim sql As String
        Dim tr As SqlTransaction = Nothing
        Dim SqlConnString As String
        ' cn refers to the same SqlConnection object as the caller's c, so opening it here leaves
        ' the caller's connection open after return.
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        ' MeClass is built on the same connection and supplies the connection string, the SQL log
        ' and the error file writer used below.
        Dim meclassObj As New meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try
            '检测是否已审核
            If IsAuditingBuyApplicationBill(BuyApplicationNo, c) Then
                DeleteBuyApplicationBill = False
                If ShowIsAuditing = True Then
                    MsgBox("要删除的采购申请单［" & BuyApplicationNo.Trim & "］已审核，不能被删除。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            '写删除采购申请单实体中体中的条目
            Dim ex As New Exception
            If IsCanDeleteBuyApplicationBill(LoginInformation, BuyApplicationNo, ex, c) = False Then '检查是否有删除权限
                DeleteBuyApplicationBill = False
                If ShowNoDeleteImpower = True Then
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            ' The checks above may already have opened the shared connection, so it is opened here
            ' only if it is still closed.
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            'sql语句
            tr = cn.BeginTransaction()
            sql = "delete from c_buyapplicationItems where BuyApplicationNo=@No"
            ' The command must carry tr, because SqlClient refuses to run a command without the
            ' transaction on a connection that has a pending local transaction.
            da.DeleteCommand = New SqlClient.SqlCommand(sql, cn, tr)
            ' The same trimmed number keys both deletes. Matching zero rows raises no error here,
            ' but a missing bill has already been refused by the permission check.
            da.DeleteCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.DeleteCommand.ExecuteNonQuery()

            '写删除采购申请单主体中的记录
            'Sql语句
            sql = "delete from c_buyapplicationbill where no=@No"
            da.DeleteCommand = New SqlClient.SqlCommand(sql, cn, tr)
            da.DeleteCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.DeleteCommand.ExecuteNonQuery()
            tr.Commit()
            ' Both log entries are written only after the two deletes have been committed together.
            meclassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除采购申请单［" & BuyApplicationNo & "］的条目。")
            meclassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除采购申请单［" & BuyApplicationNo & "］。")

            DeleteBuyApplicationBill = True

        Catch ex As Exception
            ' Any failure, including one during logging after the commit, makes the result False.
            DeleteBuyApplicationBill = False
            ' tr is Nothing when the failure came before BeginTransaction. A committed or
            ' rolled-back SqlTransaction has no Connection, so Rollback is skipped once the
            ' transaction has completed.
            If tr IsNot Nothing AndAlso tr.Connection IsNot Nothing Then
                tr.Rollback()
            End If
            meclassObj.MsgboxShow("删除数据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
    End Function
    '是否审核？
    Public Shared Function IsAuditingBuyApplicationBill(ByVal BuyApplicationNo As String, ByRef c As SqlConnection) As Boolean
        ' Returns True when a row exists for the trimmed number with a non-null AuditingDate. Only
        ' AuditingDate counts, and the Auditing text column is ignored.
        IsAuditingBuyApplicationBill = True
        '检测是否已审核
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meclassObj As New meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Dim dt As New DataTable
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            Dim sql As String
            ' A bill that does not exist yields zero rows and is therefore reported as not
            ' audited.
            sql = "select * from c_buyapplicationbill where not(AuditingDate is null) and no=@No"
            da.SelectCommand = New SqlClient.SqlCommand(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                IsAuditingBuyApplicationBill = True
            Else
                IsAuditingBuyApplicationBill = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' A failed query reports the bill as audited. Delete and Audit therefore stop, while
            ' Disposal, which requires an audited bill, goes ahead.
            IsAuditingBuyApplicationBill = True
        End Try

    End Function
    '审核采购申请单
    Public Shared Function AuditingBuyApplicationBill(ByVal LoginInformation As Login, ByVal BuyApplicationNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoAuditingImpower As Boolean, ByRef c As SqlConnection) As Boolean
        ' The order of steps is: refuse if already audited, check permission, apply the
        ' cost-period policy, then write the audit stamp.
        AuditingBuyApplicationBill = False
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meclassObj As New meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try
            '检测是否已审核
            If Share.IsAuditingBuyApplicationBill(BuyApplicationNo, c) Then
                AuditingBuyApplicationBill = False
                If ShowIsAuditing = True Then
                    MsgBox("要审核的采购申请单［" & BuyApplicationNo.Trim & "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            '检查权限
            Dim ex As New Exception
            If IsCanAuditingBuyApplicationBill(LoginInformation, BuyApplicationNo, ex, c) = False Then
                AuditingBuyApplicationBill = False
                If ShowNoAuditingImpower = True Then
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            '打开链接
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            '检查审核期间安全策略
            If (meclassObj.GetSystemSet("AuditingAndPeriod")) Then
                ' GetBillDate throws when the bill or its date is missing, and the outer Catch
                ' below turns that into False.
                Dim TheBillDate As Date = GetBillDate(BuyApplicationNo.Trim, meclassObj, cn)
                If ProductCost.Share.Cost.IsInCostCountDate(TheBillDate, meclassObj, cn) Then
                    If MessageBox.Show("当前单据［" & BuyApplicationNo.Trim & "］的日期在已核算过的期间内，启用审核与核算期间安全策略时不充许在已核算过的期间内新增审核单据。除非拆消相关已核算期间。" _
                                       & vbCr & "确认要删除相关核算期间吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                        If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(LoginInformation, TheBillDate, meclassObj, cn) = False Then
                            AuditingBuyApplicationBill = False
                            Exit Function
                        End If
                    Else : AuditingBuyApplicationBill = False
                        Exit Function
                    End If
                End If
            End If
            Dim sql As String
            ' AuditingDate comes from getdate(), the database server's clock, and this column is
            ' what IsAuditingBuyApplicationBill tests. The update runs outside any transaction
            ' with the cost-period removal above, so if it fails, periods already removed stay
            ' removed.
            sql = "Update c_buyapplicationbill set Auditing='已审核',AuditingDate=getdate(),AuditingUserNo=@UserNo where no=@No"
            da.UpdateCommand = New SqlClient.SqlCommand(sql, cn)
            da.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim)
            da.UpdateCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            meclassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "审核采购申请单［" & BuyApplicationNo.Trim & "］。")
            AuditingBuyApplicationBill = True
        Catch ex As Exception
            AuditingBuyApplicationBill = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function
    '反审核采购申请单
    Public Shared Function CancelAuditingBuyapplicationBill(ByVal loginInformation As Login, ByVal BuyapplicationNo As String, ByVal ShowNoAuditingImpower As Boolean, ByRef c As SqlConnection) As Boolean
        ' Uses the same audit permission as AuditingBuyApplicationBill. It does not check that the
        ' bill is audited first, so running it on an unaudited bill still succeeds and rewrites
        ' the same empty values.
        CancelAuditingBuyapplicationBill = False
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meclassObj As New Meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try
            ' The connection is opened here before the permission check, and the check reuses it.
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            '检查权限
            Dim ex As New Exception
            If IsCanAuditingBuyApplicationBill(loginInformation, BuyapplicationNo, ex, c) = False Then
                CancelAuditingBuyapplicationBill = False
                If ShowNoAuditingImpower = True Then
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            '检查审核与核算期间安全策略
            If meclassObj.GetSystemSet("AuditingAndPeriod") Then
                Dim TheBillDate As Date
                TheBillDate = GetBillDate(BuyapplicationNo.Trim, meclassObj, cn)
                If ProductCost.Share.Cost.IsInCostCountDate(TheBillDate, meclassObj, cn) Then
                    If MessageBox.Show("当前单据［" & BuyapplicationNo.Trim & "］已经核算过，启用审核与核算期间安全策略时不充许反审核已核算过的单据。除非拆消相关已核算期间。" _
                                       & vbCr & "确认要删除相关核算期间吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                        If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(loginInformation, TheBillDate, meclassObj, cn) = False Then
                            CancelAuditingBuyapplicationBill = False
                            Exit Function
                        End If
                    Else : CancelAuditingBuyapplicationBill = False
                        Exit Function
                    End If
                End If
            End If


            Dim sql As String
            ' Clearing AuditingDate to NULL makes IsAuditingBuyApplicationBill return False
            ' afterwards, so the bill can be deleted or audited again.
            sql = "Update c_buyapplicationbill set Auditing='',AuditingDate=Null,AuditingUserNo='' where no=@No"
            da.UpdateCommand = New SqlClient.SqlCommand(sql, cn)
            da.UpdateCommand.Parameters.AddWithValue("@No", BuyapplicationNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            meclassObj.WriteSqlLog(loginInformation.UserName, Date.Now, "反审核采购申请单［" & BuyapplicationNo.Trim & "］。")

            CancelAuditingBuyapplicationBill = True
        Catch ex As Exception
            CancelAuditingBuyapplicationBill = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' When the bill is missing, its date is null, or the query fails, the error is shown, logged
    ''' and thrown to the caller, so IsInCostCountDate never gets a default date.
    ''' </summary>
    Private Shared Function GetBillDate(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Date
        ' Uses the connection string from the caller's MeClass when the connection is closed.
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim da As New SqlDataAdapter

        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = myMeClass.SqlCnnTxt
                c.Open()
            End If
            Dim Sql As String
            Sql = "select date from c_buyapplicationbill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlClient.SqlCommand(Sql, c)
            da.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' Only the first matching row is used, and its date column is converted to Date on
                ' assignment.
                GetBillDate = dt.Rows(0)("date")
            Else
                Throw New Exception("［" & BillNoString.Trim & "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' A bare Throw keeps the original stack trace for the caller, which has already had
            ' the message shown once here.
            Throw
        End Try

    End Function
    '处理安采购申请单
    Public Shared Function Disposal(ByVal LoginInformation As Login, ByVal BuyApplicationNo As String, ByVal ShowIsNotAuditing As Boolean, ByVal ShowNoImpower As Boolean, ByRef c As SqlConnection) As Boolean
        ' Permission is checked first, from the login flags alone, and the bill's audited state
        ' second. Only audited bills can be marked as disposed.
        Disposal = True
        Dim sql As String
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meclassObj As New meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try '检查权限
            ' IsCanDisposal reads a single permission flag and never looks at the bill's owner or
            ' department.
            If Share.IsCanDisposal(LoginInformation, meclassObj) = False Then
                Disposal = False
                If ShowNoImpower = True Then
                    MsgBox("您没有权限处理。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            '检测是否已审核
            If IsAuditingBuyApplicationBill(BuyApplicationNo, c) = False Then
                Disposal = False
                If ShowIsNotAuditing = True Then
                    MsgBox("未审核的采购申请单［" & BuyApplicationNo.Trim & "］不能设置为已处理状态。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            ' The stamp is built on the server from the user name and getdate() in style 20
            ' ('yyyy-mm-dd hh:mi:ss'). Converting to nchar without a length pads to 30 characters,
            ' and rtrim removes that padding before the closing bracket. Running this again
            ' overwrites the earlier stamp.
            sql = "Update c_buyapplicationbill set CompleteBuy='已处理［' + @UserName + '｜' + rtrim(Convert(nchar,getdate() ,20)) + '］' where no=@No"
            da.UpdateCommand = New SqlClient.SqlCommand(sql, cn)
            da.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
            da.UpdateCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            meclassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "处理采购申请单［" & BuyApplicationNo.Trim & "］。")
            Disposal = True
        Catch ex As Exception
            Disposal = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function
    '反处理采购申请单
    Public Shared Function CancelDisposal(ByVal loginInformation As Login, ByVal BuyapplicationNo As String, ByVal ShowNoImpower As Boolean, ByRef c As SqlConnection) As Boolean
        ' Checks only the dispose permission. It neither requires the bill to exist nor checks its
        ' audited state, and it clears CompleteBuy back to an empty string.
        CancelDisposal = True
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meclassObj As New Meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try '检查权限
            If Share.IsCanDisposal(loginInformation, meclassObj) = False Then
                CancelDisposal = False
                If ShowNoImpower = True Then
                    MsgBox("您没有权限处理。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            Dim sql As String
            sql = "Update c_buyapplicationbill set CompleteBuy='' where no=@No"
            da.UpdateCommand = New SqlClient.SqlCommand(sql, cn)
            da.UpdateCommand.Parameters.AddWithValue("@No", BuyapplicationNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            meclassObj.WriteSqlLog(loginInformation.UserName, Date.Now, "反处理采购申请单［" & BuyapplicationNo.Trim & "］。")
            CancelDisposal = True
        Catch ex As Exception
            CancelDisposal = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' 列表过虑权限
    ''' </summary>
    ''' <param name="LoginInformation"></param>
    ''' <param name="sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SqlAddListImpowerWhere(ByVal LoginInformation As Login, ByVal sql As String) As String
        ' Appends conditions to the end of the caller's SQL text. The statement must therefore end
        ' in its FROM or WHERE part, with no ORDER BY or GROUP BY after it, and must expose
        ' columns named 申请人 and 申请部门.
        SqlAddListImpowerWhere = sql
        ' Without ListMyselfBuyApplicationBill, rows whose applicant is the current user are
        ' hidden. Doubling single quotes keeps a name containing a quote inside the string
        ' literal.
        If LoginInformation.Impower("ListMyselfBuyApplicationBill") = False Then
            ' The test matches WHERE anywhere in the text, including inside a subquery or a name,
            ' and in that case " and " is appended.
            If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") = True Then
                SqlAddListImpowerWhere += " and 申请人<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            Else
                SqlAddListImpowerWhere += " where 申请人<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            End If
        End If
        ' Without ListMyBMBuyApplicationBill, rows from the user's department that belong to other
        ' applicants are hidden, while the user's own rows are kept.
        If LoginInformation.Impower("ListMyBMBuyApplicationBill") = False Then
            If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") = True Then
                SqlAddListImpowerWhere += " and ( not (申请部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 申请人<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            Else
                SqlAddListImpowerWhere += " where ( not (申请部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 申请人<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            End If
        End If
        ' Without ListOtherBMBuyApplicationBill, only rows of the user's department remain. Take a
        ' user who lacks all three flags: applicant<>me AND NOT(dept=mine AND applicant<>me) AND
        ' dept=mine. This reduces to dept=mine, applicant<>me and applicant=me at the same time,
        ' so no row can be listed.
        If LoginInformation.Impower("ListOtherBMBuyApplicationBill") = False Then
            If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") = True Then
                SqlAddListImpowerWhere += " and 申请部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            Else
                SqlAddListImpowerWhere += " where 申请部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            End If
        End If

    End Function
    '是否能处理
    Public Shared Function IsCanDisposal(ByVal LoginInformation As Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        Dim myMeClass As Meclass.MeClass = meClassObj
        Try
            ' Returns the DisposeBuyApplicationBill flag directly. If reading it throws, the Catch
            ' reports the error and the result is False.
            Return LoginInformation.Impower("DisposeBuyApplicationBill")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            IsCanDisposal = False
        End Try
    End Function
    '是否能删除
    Public Shared Function IsCanDeleteBuyApplicationBill(ByVal LoginInformation As Login, ByVal BuyApplicationNo As String, _
                                        ByRef Exception As Exception, ByRef c As SqlConnection) As Boolean
        ' The bill is refused by the first rule that applies. An empty If branch means the flag
        ' grants the right, and control falls through to the next rule. First, without
        ' DeleteMyself the user's own bill (EmployeeNo equal to the login's UserNo) is refused.
        ' Second, without DeleteMyBM a bill in the user's department owned by someone else is
        ' refused. Third, without DeleteOtherBM any bill whose BmNO differs from the user's is
        ' refused. This last rule also catches the user's own bill when it was recorded under
        ' another department.
        IsCanDeleteBuyApplicationBill = True
        Dim sql As String
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim myds As New DataSet
        Dim meclassObj As New meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            ' Only the owner and department are read. Where several rows share the number, the
            ' first row decides.
            sql = "select No,BmNO,EmployeeNo from  c_BuyApplicationBill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlClient.SqlCommand(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                If LoginInformation.Impower("DeleteMyselfBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("EmployeeNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanDeleteBuyApplicationBill = False
                    Exception = New Exception("无权删除自己的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
                If LoginInformation.Impower("DeleteMyBMBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And _
                    dt.Rows(0)("EmployeeNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                    IsCanDeleteBuyApplicationBill = False
                    Exception = New Exception("无权删除本部门中其他人员的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
                If LoginInformation.Impower("DeleteOtherBMBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                    IsCanDeleteBuyApplicationBill = False
                    Exception = New Exception("无权删除其他部门的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
            Else
                ' A missing bill is refused with a reason rather than an error, which keeps
                ' delete, audit and print from acting on an unknown number.
                IsCanDeleteBuyApplicationBill = False
                Exception = New Exception("［" & BuyApplicationNo.Trim & "］不存在。")
            End If
            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' Query failures are returned as the reason itself, and the message has already been
            ' shown once here.
            Exception = ex
            IsCanDeleteBuyApplicationBill = False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same three ordered owner and department rules as IsCanDeleteBuyApplicationBill,
    ''' using the AuditingMyself, AuditingMyBM and AuditingOtherBM flags. Both auditing and
    ''' cancelling an audit call it, so the two actions share one set of rights.
    ''' </summary>
    Public Shared Function IsCanAuditingBuyApplicationBill(ByVal LoginInformation As Login, ByVal BuyApplicationNo As String, _
                                        ByRef Exception As Exception, ByRef c As SqlConnection) As Boolean
        IsCanAuditingBuyApplicationBill = True
        Dim sql As String
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim myds As New DataSet
        Dim meclassObj As New meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            sql = "select No,BmNO,EmployeeNo from  c_BuyApplicationBill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlClient.SqlCommand(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                If LoginInformation.Impower("AuditingMyselfBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("EmployeeNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanAuditingBuyApplicationBill = False
                    Exception = New Exception("无权审核自己的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
                If LoginInformation.Impower("AuditingMyBMBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And _
                    dt.Rows(0)("EmployeeNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                    IsCanAuditingBuyApplicationBill = False
                    Exception = New Exception("无权审核本部门中其他人员的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
                If LoginInformation.Impower("AuditingOtherBMBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                    IsCanAuditingBuyApplicationBill = False
                    Exception = New Exception("无权审核其他部门的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
            Else
                IsCanAuditingBuyApplicationBill = False
                Exception = New Exception("［" & BuyApplicationNo.Trim & "］不存在。")
            End If
            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanAuditingBuyApplicationBill = False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same three ordered owner and department rules, using the Update flags. A missing
    ''' bill or a query failure yields False with the reason passed back in Exception.
    ''' </summary>
    Public Shared Function IsCanUpdateBuyApplicationBill(ByVal LoginInformation As Login, ByVal BuyApplicationNo As String, _
                                        ByRef Exception As Exception, ByRef c As SqlConnection) As Boolean
        IsCanUpdateBuyApplicationBill = True
        Dim sql As String
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim myds As New DataSet
        Dim meclassObj As New meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            sql = "select No,BmNO,EmployeeNo from  c_BuyApplicationBill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlClient.SqlCommand(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                If LoginInformation.Impower("UpdateMyselfBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("EmployeeNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanUpdateBuyApplicationBill = False
                    Exception = New Exception("无权修改自己的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
                If LoginInformation.Impower("UpdateMyBMBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And _
                    dt.Rows(0)("EmployeeNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                    IsCanUpdateBuyApplicationBill = False
                    Exception = New Exception("无权修改本部门中其他人员的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
                If LoginInformation.Impower("UpdateOtherBMBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                    IsCanUpdateBuyApplicationBill = False
                    Exception = New Exception("无权修改其他部门的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
            Else
                IsCanUpdateBuyApplicationBill = False
                Exception = New Exception("［" & BuyApplicationNo.Trim & "］不存在。")
            End If
            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanUpdateBuyApplicationBill = False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same three ordered owner and department rules, using the Print flags.
    ''' PrintBayApplicationBill relies on it before reading the bill.
    ''' </summary>
    Public Shared Function IsCanPrintBuyApplicationBill(ByVal LoginInformation As Login, ByVal BuyApplicationNo As String, _
                                    ByRef Exception As Exception, ByRef c As SqlConnection) As Boolean
        IsCanPrintBuyApplicationBill = True
        Dim sql As String
        Dim SqlConnString As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim myds As New DataSet
        Dim meclassObj As New meclass.MeClass(cn)
        SqlConnString = meclassObj.SqlCnnTxt
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            sql = "select No,BmNO,EmployeeNo from  c_BuyApplicationBill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlClient.SqlCommand(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyApplicationNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                If LoginInformation.Impower("PrintMyselfBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("EmployeeNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanPrintBuyApplicationBill = False
                    Exception = New Exception("无权打印自己的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
                If LoginInformation.Impower("PrintMyBMBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And _
                    dt.Rows(0)("EmployeeNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                    IsCanPrintBuyApplicationBill = False
                    Exception = New Exception("无权打印本部门中其他人员的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
                If LoginInformation.Impower("PrintOtherBMBuyApplicationBill") = True Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                    IsCanPrintBuyApplicationBill = False
                    Exception = New Exception("无权打印其他部门的采购申请单［" & BuyApplicationNo.Trim & "］。")
                    Exit Function
                End If
            Else
                IsCanPrintBuyApplicationBill = False
                Exception = New Exception("［" & BuyApplicationNo.Trim & "］不存在。")
            End If
            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanPrintBuyApplicationBill = False
        End Try

    End Function
#Region "打印单据"
    '打印单据
    Public Shared Sub PrintBayApplicationBill(ByRef LoginInformation As Login, ByVal PrintBillNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As meclass.MeClass, ByRef c As SqlConnection)
        ' The steps are: open the connection, check print permission, load one row per item line,
        ' fill category names, sum the amount, then preview or print through Crystal Reports.
        ' Failures are shown and logged, and nothing is returned.
        Dim cn As SqlConnection = c
        Dim meClass1 As meclass.MeClass = meClassObj
        Dim BillNo As String = PrintBillNo.Trim
        Dim LoginInformation1 As Login = LoginInformation
        Dim SqlConnString As String = meClass1.SqlCnnTxt
        Dim da As New SqlClient.SqlDataAdapter
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = SqlConnString
                cn.Open()
            End If
            Dim ex As New Exception
            ' A refusal shows the reason from the permission check, including the not-found case,
            ' and prints nothing.
            If Share.IsCanPrintBuyApplicationBill(LoginInformation1, BillNo, ex, cn) = False Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' The right outer joins keep the item table as the preserved side. The query therefore
            ' returns one row per item line of the bill, with header, department, employee and
            ' auditor fields repeated on each row. Item rows without a matching product or unit
            ' are still kept. 类别名称 starts as an empty placeholder, and the loop below fills it in.
            Dim sql As String
            'Sql语句
            sql = "SELECT dbo.c_BuyApplicationBill.No AS 单号, dbo.b_bm.BmName AS 申请部门, dbo.b_Employee.Name AS 申请人, dbo.c_BuyApplicationBill.Date AS 日期, " _
                       & " dbo.c_BuyApplicationBill.Note AS 本单备注, dbo.c_BuyApplicationItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, " _
                       & " dbo.b_dw.dwName AS 单位, dbo.b_Product.ClassNo AS 类别编号,'' as 类别名称, dbo.c_BuyApplicationItems.Number AS 数量, " _
                       & " dbo.c_BuyApplicationItems.UnitPrice AS 单价, dbo.c_BuyApplicationItems.Note AS 行备注, dbo.c_BuyApplicationBill.TimeLimit AS 有效期, " _
                       & " dbo.c_BuyApplicationBill.Auditing AS 审核状态, dbo.c_BuyApplicationBill.AuditingDate AS 审核日期, dbo.b_users.UserName AS 审核用户, " _
                       & " dbo.c_BuyApplicationBill.CompleteBuy AS 处理情况" _
                       & " FROM dbo.b_Employee RIGHT OUTER JOIN" _
                       & " dbo.c_BuyApplicationBill LEFT OUTER JOIN" _
                       & " dbo.b_users ON dbo.c_BuyApplicationBill.AuditingUserNo = dbo.b_users.UserNo ON " _
                       & " dbo.b_Employee.No = dbo.c_BuyApplicationBill.EmployeeNo LEFT OUTER JOIN" _
                       & " dbo.b_bm ON dbo.c_BuyApplicationBill.BmNo = dbo.b_bm.BmNo RIGHT OUTER JOIN" _
                       & " dbo.c_BuyApplicationItems ON" _
                       & " dbo.c_BuyApplicationBill.No = dbo.c_BuyApplicationItems.BuyApplicationNo LEFT OUTER JOIN" _
                       & " dbo.b_dw RIGHT OUTER JOIN" _
                       & " dbo.b_Product ON dbo.b_dw.dwNO = dbo.b_Product.DwNo ON dbo.c_BuyApplicationItems.ProductNo = dbo.b_Product.No" _
                       & " WHERE (dbo.c_BuyApplicationBill.No = @No)"

            da.SelectCommand = New SqlClient.SqlCommand(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BillNo.ToString.Trim)
            Dim dt As New DataTable
            da.Fill(dt)
            ' A bill with no item lines returns zero rows here as well, so it gets the same
            ' not-found message as a missing bill.
            If dt.Rows.Count > 0 Then
                ' Sums quantity times unit price and skips rows where either value is null. For
                ' example, rows of 3 × 10.5 and 2 × null give 31.5.
                Dim TotalJe As Double = 0
                For Each rw As DataRow In dt.Rows
                    If rw.Item("数量") IsNot DBNull.Value AndAlso rw.Item("单价") IsNot DBNull.Value Then
                        TotalJe += rw.Item("数量") * rw.Item("单价")
                    End If
                    ' Each row gets its full category name from Product.Share.GetFullClassName
                    ' with "\" as the separator, which means one lookup per item row.
                    rw("类别名称") = Product.Share.GetFullClassName(rw("类别编号").ToString.Trim, "\", meClass1, cn)
                Next
                ' Marks the filled-in rows as unchanged before the table becomes the report's data
                ' source.
                dt.AcceptChanges()
                Dim rptd As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                ' The report layout is loaded from the Report folder under the application's
                ' startup path, so a missing file ends in the Catch below.
                rptd.Load(Application.StartupPath & "\Report\ReportBuyApplicationBill.rpt")
                ' Printer settings are applied under the key ReportBuyApplicationBill before data
                ' is bound.
                meClass1.PrinterSet(rptd, "ReportBuyApplicationBill")
                rptd.SetDataSource(dt)
                ' In preview the report document stays open for the viewer window. Only the
                ' direct-print branch closes and disposes it after printing.
                If PrintToView Then
                    Dim r As New meclass.ReportView(rptd, False)
                    r.WindowState = FormWindowState.Maximized
                    ' The TotalJe parameter joins the amount in words from MoneyConver.Conver with
                    ' the figure formatted as "#,##0.00". For example, 1234.5 appears as 1,234.50.
                    rptd.SetParameterValue("TotalJe", "大写：" & meclass.MoneyConver.Conver(TotalJe) & "     小写：" & TotalJe.ToString("#,##0.00"))
                    r.Show()
                Else
                    rptd.SetParameterValue("TotalJe", "大写：" & meclass.MoneyConver.Conver(TotalJe) & "     小写：" & TotalJe.ToString("#,##0.00"))
                    ' Prints one collated copy, with the page range 0 to 100 passed to Crystal
                    ' Reports.
                    rptd.PrintToPrinter(1, True, 0, 100)
                    rptd.Close()
                    rptd.Dispose()
                End If
            Else
                ' Reached when the bill exists but the query returns no item rows.
                MsgBox("没有找到相关单据[" & BillNo.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass1.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region
End Class
