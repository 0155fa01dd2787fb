' Purchase order bills live in c_BuyOrderBill, with their item rows in c_BuyOrderItems, and these
' shared helpers delete, audit, un-audit, mark as handled, filter lists, check permissions and
' print them. Each public action runs in the same order: a state test such as
' IsAuditingBuyOrderBill, then a permission test from the IsCan group, which hands its refusal
' text back through a ByRef Exception, then opening the caller's connection if it is closed, then
' the SQL write and a WriteSqlLog entry. Every call shares the caller's SqlConnection, and no
' method here closes it. Most failures are shown in a message box, written with ErrWriteToFile and
' returned as False, not thrown; GetBillDate rethrows.
Imports System.Data.SqlClient
Imports Meclass
Imports Meclass.Share
''' <summary>
''' All members are Shared, so callers never create an instance. Most methods build a fresh
''' Meclass.MeClass from the passed connection, which supplies the connection string, logging and
''' system settings.
''' </summary>
Public Class Share
#Region "单据操作"

    ''' <summary>
    ''' Deletes one bill and its items, but only when the bill is unaudited and the user passes
    ''' IsCanDeleteBuyOrderBill. The two Show flags only decide whether a refusal message appears;
    ''' the result is False either way, and True only after the commit.
    ''' </summary>
    Public Shared Function DeleteBuyOrderBill( _
    ByVal LoginInformation As Meclass.Share.Login, _
    ByVal BuyOrderNo As String, _
    ByVal ShowIsAuditing As Boolean, _
    ByVal ShowNoDeleteImpower As Boolean, _
    ByRef c As SqlConnection _
    ) As Boolean
        Dim k As Boolean = True
        Dim sqlcnntxt As String
        ' cn is the caller's own connection object, not a copy, so opening it here leaves it open
        ' for the caller and for the helper calls below.
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim tran As SqlTransaction = Nothing
        Dim MeClassObj As New Meclass.MeClass(cn)
        ' The connection string is read once so it can be applied only if the shared connection
        ' turns out to be closed.
        sqlcnntxt = MeClassObj.SqlCnnTxt
        '判断是否已审核
        Try
            ' IsAuditingBuyOrderBill answers True when its own query fails, after showing its
            ' message. In that case deletion stops as for an audited bill.
            If IsAuditingBuyOrderBill(BuyOrderNo, c) Then
                k = False
                If ShowIsAuditing Then
                    MsgBox("要删除的采购定单［" & BuyOrderNo.Trim & "］已审核，不能被删除。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            '判断是否有权删除
            Dim ex As New Exception
            If Not IsCanDeleteBuyOrderBill(LoginInformation, BuyOrderNo, ex, c) Then
                k = False
                If ShowNoDeleteImpower Then
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            ' The state and permission helpers above may already have opened the connection; this
            ' only opens it when they did not.
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = sqlcnntxt
                cn.Open()
            End If
            ' Item rows are deleted before the header row they belong to, so no item ever points
            ' at a bill that is already gone. Both deletes run in one transaction.
            tran = cn.BeginTransaction()
            ' Items are matched on their BuyOrderNo column and the header on its NO column, both
            ' with the trimmed bill number, so stray spaces in the argument do not change which
            ' rows are hit.
            Dim sqlstr As String = " delete from c_BuyOrderItems where BuyOrderNo =@No"
            da.DeleteCommand = New SqlCommand(sqlstr, cn, tran)
            da.DeleteCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.DeleteCommand.ExecuteNonQuery()
            MeClassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除采购定单［" & BuyOrderNo.Trim & "］的条目。")
            sqlstr = " delete from c_BuyOrderBill where NO =@No"
            da.DeleteCommand = New SqlCommand(sqlstr, cn, tran)
            da.DeleteCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.DeleteCommand.ExecuteNonQuery()
            ' The commit comes before the second log entry, so the log records the header deletion
            ' only after both deletes have succeeded.
            tran.Commit()
            MeClassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除采购定单［" & BuyOrderNo.Trim & "］。")
            k = True
        Catch ex As Exception
            k = False
            ' tran is Nothing when the failure happened before BeginTransaction, and its
            ' Connection is Nothing once it has been committed. Rollback therefore runs only for a
            ' transaction that is still open.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            ' Unlike the other methods, the error goes through MsgboxShow with a caption and
            ' detail text; it is then written to the error file.
            MeClassObj.MsgboxShow("删除数据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return k
    End Function

    ''' <summary>
    ''' 判断指定的单据是否已审核
    ''' </summary>
    Public Shared Function IsAuditingBuyOrderBill(ByVal BuyOrderNo As String, _
    ByRef c As SqlConnection _
            ) As Boolean
        ' Returns False when the bill does not exist. Returns True after showing a message
        ' when the query fails, so callers treat the bill as audited.
        Dim k As Boolean = True
        ' The test result is True only for a bill found with a non-null AuditingDate, False for an
        ' unaudited or missing bill, and True again on any error.
        Dim sqlcnntxt As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim MeClassObj As New Meclass.MeClass(cn)
        sqlcnntxt = MeClassObj.SqlCnnTxt
        Dim dt As New DataTable
        ' Declaring ex here lets the bare Catch ex below reuse this variable for the caught
        ' exception.
        Dim ex As Exception
        Try
            ' Opening a closed connection here is why callers can pass an unopened connection into
            ' the state test.
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = sqlcnntxt
                cn.Open()
            End If
            ' Audit state is judged only by AuditingDate being filled; the text column Auditing is
            ' not read. Example: a bill whose AuditingDate was cleared by
            ' CancelAuditingBuyOrderBill returns no row, so the result is False.
            Dim sqlstr As String = " select NO from c_BuyOrderBill where not(AuditingDate is null) and no=@No"
            da.SelectCommand = New SqlCommand(sqlstr, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.Fill(dt)
            ' Any matching row counts. The select returns at most the rows sharing that bill
            ' number, so one row is enough to call the bill audited.
            If dt.Rows.Count > 0 Then
                k = True
            Else
                k = False
            End If
        Catch ex
            k = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return k
    End Function

    ''' <summary>
    ''' 审核单据
    ''' </summary>
    Public Shared Function AuditingBuyOrderBill( _
            ByVal LoginInformation As Meclass.Share.Login, _
            ByVal BuyOrderNo As String, _
            ByVal ShowIsAuditing As Boolean, _
            ByVal ShowNoAuditingImpower As Boolean, _
            ByRef c As SqlConnection _
    ) As Boolean
        ' k starts False here, while the delete and disposal methods start from True; every early
        ' exit below returns False either way.
        Dim k As Boolean = False
        Dim sqlcnntxt As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim MeClassObj As New Meclass.MeClass(cn)
        sqlcnntxt = MeClassObj.SqlCnnTxt
        '判断是否已审核
        Try
            ' Audit state is tested before permission, so an already-audited bill is refused with
            ' the "already audited" message even for a user who could not audit it anyway.
            If IsAuditingBuyOrderBill(BuyOrderNo, c) Then
                k = False
                If ShowIsAuditing Then
                    MsgBox("要审核的采购定单［" & BuyOrderNo.Trim & "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            '判断是否有权审核
            Dim ex As New Exception
            ' The audit right comes from IsCanAuditingBuyOrderBill, whose three checks cover the
            ' user's own bills, other people's bills in the same department and bills of other
            ' departments.
            If Not IsCanAuditingBuyOrderBill(LoginInformation, BuyOrderNo, ex, c) Then
                k = False
                If ShowNoAuditingImpower Then
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            ' The period check below needs an open connection for GetBillDate and the cost calls,
            ' so opening happens before it.
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = sqlcnntxt
                cn.Open()
            End If
            '*********************************************************************************************
            '审核时判断
            If MeClassObj.GetSystemSet("AuditingAndPeriod") Then
                '如果启用了审核与核算期间安全策略
                Dim d As Date = GetBillDate(BuyOrderNo.Trim, MeClassObj, cn)
                ' When the bill cannot be found, GetBillDate throws and the period test is not run.
                If ProductCost.Share.Cost.IsInCostCountDate(d, MeClassObj, cn) Then
                    '如果审核的采购定单属于已核算的期间
                    Dim i As Integer = MessageBox.Show("当前单据［" & BuyOrderNo.Trim & "］的日期在已核算过的期间内，启用审核与核算期间安全策略时不充许在已核算过的期间内" _
                                                        & "新增审核单据。除非拆消相关已核算期间。" & Chr(13) & _
                                                        "确认要删除相关核算期间吗？", _
                                                        "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                    ' Only Yes carries on. The dialog defaults to the second button, No.
                    ' DeleteCostAfterAndThisDate is asked to remove counted periods from the bill
                    ' date onward, and a False result stops the audit with False, as a No answer
                    ' does.
                    If i = Windows.Forms.DialogResult.Yes Then
                        Dim n As Boolean = ProductCost.Share.Cost.DeleteCostAfterAndThisDate(LoginInformation, d, MeClassObj, cn)
                        If Not n Then
                            k = False
                            Exit Function
                        End If
                    Else
                        k = False
                        Exit Function
                    End If
                End If
            End If
            '*********************************************************************************************
            Dim sqlstr As String = "Update c_buyOrderbill set Auditing='已审核',AuditingDate=getdate(),AuditingUserNo=@UserNo where no=@No"
            ' A single update sets the status text, the server time from getdate() and the
            ' auditing user number. The time it writes into AuditingDate is what
            ' IsAuditingBuyOrderBill later tests.
            da.UpdateCommand = New SqlCommand(sqlstr, cn)
            da.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim)
            da.UpdateCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            ' The log uses the client clock from Date.Now, while the stored AuditingDate uses the
            ' database server clock, so the two times can differ.
            MeClassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "审核采购定单［" & BuyOrderNo.Trim & "］。")
            k = True
        Catch ex As Exception
            ' A throw from GetBillDate or from the cost helpers also lands here, and the audit is
            ' then reported as failed.
            k = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return k
    End Function

    ''' <summary>
    ''' 反审核单据
    ''' </summary>
    Public Shared Function CancelAuditingBuyOrderBill( _
            ByVal loginInformation As Meclass.Share.Login, _
            ByVal BuyOrderNo As String, _
            ByVal ShowNoAuditingImpower As Boolean, _
        ByRef c As SqlConnection _
            ) As Boolean
        ' Un-auditing reuses the audit permission, so any user allowed to audit a bill may also
        ' reverse the audit.
        Dim k As Boolean = True
        Dim sqlcnntxt As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim MeClassObj As New Meclass.MeClass(cn)
        sqlcnntxt = MeClassObj.SqlCnnTxt
        Try
            ' The connection is opened before the permission test, unlike in AuditingBuyOrderBill.
            ' Both helpers open it themselves when needed, so the order has no effect on the
            ' result.
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = sqlcnntxt
                cn.Open()
            End If
            '判断是否有权审核
            Dim ex As New Exception
            ' Only permission is checked; the bill's current audit state is not tested, so the
            ' update below runs for an unaudited bill too.
            If Not IsCanAuditingBuyOrderBill(loginInformation, BuyOrderNo, ex, c) Then
                k = False
                If ShowNoAuditingImpower Then
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            '*********************************************************************************************
            '反审核时，需要判断该单据的日期是否已核算
            If MeClassObj.GetSystemSet("AuditingAndPeriod") Then
                '如果启用了审核与核算期间安全策略
                Dim d As Date = GetBillDate(BuyOrderNo.Trim, MeClassObj, cn)
                ' When the audit-and-period setting is on, a bill dated inside a counted period
                ' can be un-audited only after the user agrees to remove those periods.
                If ProductCost.Share.Cost.IsInCostCountDate(d, MeClassObj, cn) Then
                    '如果反审核的采购定单属于已核算的期间
                    Dim i As Integer = MessageBox.Show("当前单据［" & BuyOrderNo.Trim & "］已经核算过，启用审核与核算期间安全策略时不充许反审核已核算过的单据。除非拆消相关已核算期间。" & Chr(13) & _
                                                        "确认要删除相关核算期间吗？", _
                                                        "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                    ' As in auditing, No or a failed DeleteCostAfterAndThisDate returns False and
                    ' leaves the bill's audit fields untouched.
                    If i = Windows.Forms.DialogResult.Yes Then
                        Dim n As Boolean = ProductCost.Share.Cost.DeleteCostAfterAndThisDate(loginInformation, d, MeClassObj, cn)
                        If Not n Then
                            k = False
                            Exit Function
                        End If
                    Else
                        k = False
                        Exit Function
                    End If
                End If
            End If
            '*********************************************************************************************
            Dim sqlstr As String = "Update c_buyOrderbill set Auditing='',AuditingDate=Null,AuditingUserNo='' where no=@No"
            ' All three audit fields are cleared, with AuditingDate set to Null, which is what
            ' makes IsAuditingBuyOrderBill report the bill as unaudited afterwards.
            da.UpdateCommand = New SqlCommand(sqlstr, cn)
            da.UpdateCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            MeClassObj.WriteSqlLog(loginInformation.UserName, Date.Now, "反审核采购定单［" & BuyOrderNo.Trim & "］。")
            k = True
        Catch ex As Exception
            k = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return k
    End Function

    ''' <summary>
    ''' Private helper for the audit-period checks that reads the bill's Date column on the shared
    ''' connection.
    ''' </summary>
    Private Shared Function GetBillDate( _
            ByVal BillNoString As String, _
             ByRef meClassObj As Meclass.MeClass, _
             ByRef c As SqlConnection) As Date
        ' The ByRef arguments are only read here; the method never assigns to c or meClassObj, so
        ' the caller's references are left as they were.
        Dim cn As SqlConnection = c
        Dim objMeClass As Meclass.MeClass = meClassObj
        Dim da As New SqlDataAdapter
        Dim d As Date
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = objMeClass.SqlCnnTxt
                cn.Open()
            End If
            Dim sqlstr As String = "select date from c_buyOrderbill where No=@No"
            Dim tb As New DataTable
            da.SelectCommand = New SqlCommand(sqlstr, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            ' Bill numbers are matched after trimming, the same way as in every other query in
            ' this class.
            da.Fill(tb)
            If tb.Rows.Count > 0 Then
                ' A null date makes the assignment throw. That error, and a missing bill, are
                ' shown, logged and passed on, so no default date meets the counted periods.
                d = tb.Rows(0).Item("date")
            Else
                ' A missing bill is raised as an error, not returned as a default date, so the
                ' Catch below shows, logs and rethrows it.
                Throw New Exception("［" & BillNoString.Trim & "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            objMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' Throw without an argument keeps the original stack trace. The auditing or
            ' un-auditing caller's Catch then turns it into a False result.
            Throw
        End Try
        Return d
    End Function

    ''' <summary>
    ''' Appends row filters to a list query according to the three List permissions. The query must
    ''' expose 采购员 and 所属部门 columns, which are compared with the login's UserName and BmName text,
    ''' not with numbers. A user holding all three permissions gets sql back unchanged.
    ''' </summary>
    Public Shared Function SqlAddListImpowerWhere(ByVal LoginInformation As Meclass.Share.Login, ByVal sql As String) As String
        Dim syql As String
        ' The filters are appended at the very end of sql, so the incoming text must end at its
        ' WHERE clause or its FROM, never in ORDER BY or GROUP BY.
        syql = sql
        ' The empty Then branches mean "allowed"; only a missing permission adds a clause.
        If LoginInformation.Impower("ListMyselfBuyOrderBill") Then

        Else
            '无权操作自己的单据
            If syql.ToUpper.Contains("WHERE") Then
                ' Quotes in the name are doubled before it is placed in the literal. Example: a
                ' user named O'Neil becomes 采购员<>'O''Neil', which hides that user's own bills.
                syql = syql & " and 采购员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            Else
                syql = syql & " where 采购员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            End If
        End If
        If LoginInformation.Impower("ListMyBMBuyOrderBill") Then

        Else
            '无权操作本部门中其他人的单据
            If syql.ToUpper.Contains("WHERE") Then
                ' Hides bills of the user's department that belong to someone else. Example with
                ' BmName A and UserName x: a row with department A and buyer y is dropped; rows
                ' with department A and buyer x, or department B, pass this clause.
                syql = syql & " and ( not (所属部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 采购员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            Else
                syql = syql & " where ( not (所属部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 采购员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            End If
        End If
        If LoginInformation.Impower("ListOtherBMBuyOrderBill") Then

        Else
            '无权操作其他部门的单据
            If syql.ToUpper.Contains("WHERE") Then
                ' Without the other-department right, only bills of the user's own department name
                ' remain, combined with whatever the two earlier clauses kept.
                syql = syql & " and 所属部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            Else
                syql = syql & " where 所属部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            End If
        End If
        Return syql
    End Function

    ''' <summary>
    ''' 根据操作人员权限，判断是否能够删除指定的采购定单
    ''' </summary>
    Public Shared Function IsCanDeleteBuyOrderBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BuyOrderNo As String, ByRef Exception As Exception, _
           ByRef c As SqlConnection) As Boolean
        ' Sorts the bill relative to the user into three cases, checked in order: own bill
        ' (EmployeeNo equals UserNo), someone else's bill in the same department, and a bill of
        ' another department. A case whose Delete permission is missing sets Exception and returns
        ' False. Example: user E1 in B1 and a bill by E2 in B1 pass the first test and then need
        ' DeleteMyBMBuyOrderBill.
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim k As Boolean = True
        Dim MeClassObj As New Meclass.MeClass(cn)
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = MeClassObj.SqlCnnTxt
                cn.Open()
            End If
            ' Only the number, the department number and the employee number are fetched, because
            ' they are all the checks compare.
            Dim sqlstr As String = "select No,BmNO,EmployeeNo from c_BuyOrderBill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(sqlstr, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                If LoginInformation.Impower("DeleteMyselfBuyOrderBill") Then
                    '有权删除自己的单据
                Else
                    ' ToString turns a DBNull column into an empty string, and both sides are
                    ' trimmed, so padded char values still match.
                    If dt.Rows(0).Item("EmployeeNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        '无权操作自己的单据
                        k = False
                        Exception = New Exception("无权删除自己的采购定单［" & BuyOrderNo.Trim & "］。")
                        ' Exit Function returns the function's own unassigned value, which is
                        ' False, and that matches k here.
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("DeleteMyBMBuyOrderBill") Then
                    '有权删除自己部门中其他人员的单据
                Else
                    ' Own bills fail this test because of the <> on EmployeeNo, so an own bill is
                    ' governed only by the first check and, if its department differs, by the
                    ' third.
                    If dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And dt.Rows(0).Item("EmployeeNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        '无权操作自己部门中其他人的单据
                        k = False
                        Exception = New Exception("无权删除本部门中其他人员的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("DeleteOtherBMBuyOrderBill") Then
                    '有权删除其他部门的单据
                Else
                    ' An own bill stored under a different department number is still refused here
                    ' when DeleteOtherBMBuyOrderBill is missing.
                    If dt.Rows(0).Item("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        '无权操作其他部门的单据
                        k = False
                        Exception = New Exception("无权删除其他部门的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
            Else
                ' A bill number with no row is refused with a "does not exist" message rather than
                ' treated as allowed.
                k = False
                Exception = New Exception("［" & BuyOrderNo.Trim & "］不存在。")
                Exit Function
            End If
        Catch ex As Exception
            ' A query error is both shown here and passed back through Exception, so a caller that
            ' shows the refusal message displays the same text again.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            k = False
        End Try
        Return k
    End Function

    ''' <summary>
    ''' 根据操作人员权限，判断是否能够审核指定的采购定单
    ''' </summary>
    Public Shared Function IsCanAuditingBuyOrderBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BuyOrderNo As String, ByRef Exception As Exception, _
          ByRef c As SqlConnection) As Boolean
        ' Same three-case test as the delete check, using the Auditing permission names. Both
        ' AuditingBuyOrderBill and CancelAuditingBuyOrderBill call it.
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim k As Boolean = True
        Dim MeClassObj As New Meclass.MeClass(cn)
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = MeClassObj.SqlCnnTxt
                cn.Open()
            End If
            Dim sqlstr As String = "select No,BmNO,EmployeeNo from  c_BuyOrderBill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(sqlstr, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                If LoginInformation.Impower("AuditingMyselfBuyOrderBill") Then
                    '有权审核自己的单据
                Else
                    ' Without AuditingMyselfBuyOrderBill, a user can never audit a bill whose
                    ' EmployeeNo equals their own UserNo.
                    If dt.Rows(0).Item("EmployeeNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        '无权操作自己的单据
                        k = False
                        Exception = New Exception("无权审核自己的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("AuditingMyBMBuyOrderBill") Then
                    '有权审核自己部门中其他人员的单据
                Else
                    ' And is VB's non-short-circuit operator, so both comparisons are always
                    ' evaluated; both only read columns that the select already returned.
                    If dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And dt.Rows(0).Item("EmployeeNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        '无权操作自己部门中其他人的单据
                        k = False
                        Exception = New Exception("无权审核本部门中其他人员的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("AuditingOtherBMBuyOrderBill") Then
                    '有权审核其他部门的单据
                Else
                    If dt.Rows(0).Item("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        '无权操作其他部门的单据
                        k = False
                        Exception = New Exception("无权审核其他部门的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
            Else
                ' A missing bill sets k False and fills Exception; AuditingBuyOrderBill has
                ' usually caught this earlier, since IsAuditingBuyOrderBill returns False for it
                ' and the flow reaches here.
                k = False
                Exception = New Exception("［" & BuyOrderNo.Trim & "］不存在。")
                Exit Function
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            k = False
        End Try
        Return k
    End Function

    ''' <summary>
    ''' 判断是否有权修改指定的采购定单
    ''' </summary>
    Public Shared Function IsCanUpdateBuyOrderBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BuyOrderNo As String, ByRef Exception As Exception, _
     ByRef c As SqlConnection) As Boolean
        ' Same three-case test as the delete check, using the Update permission names, and
        ' returning the refusal reason through Exception.
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim k As Boolean = True
        Dim MeClassObj As New Meclass.MeClass(cn)
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = MeClassObj.SqlCnnTxt
                cn.Open()
            End If
            Dim sqlstr As String = "select No,BmNO,EmployeeNo from  c_BuyOrderBill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(sqlstr, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                If LoginInformation.Impower("UpdateMyselfBuyOrderBill") Then
                    '有权修改自己的单据
                Else
                    ' EmployeeNo on the bill is compared with UserNo from the login, so the check
                    ' assumes users and employees share one numbering.
                    If dt.Rows(0).Item("EmployeeNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        '无权操作自己的单据
                        k = False
                        Exception = New Exception("无权修改自己的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("UpdateMyBMBuyOrderBill") Then
                    '有权修改自己部门中其他人员的单据
                Else
                    If dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And dt.Rows(0).Item("EmployeeNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        '无权操作自己部门中其他人的单据
                        k = False
                        Exception = New Exception("无权修改本部门中其他人员的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("UpdateOtherBMBuyOrderBill") Then
                    '有权修改其他部门的单据
                Else
                    ' The department test compares department numbers (BmNO with BmNo), while
                    ' SqlAddListImpowerWhere compares department names.
                    If dt.Rows(0).Item("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        '无权操作其他部门的单据
                        k = False
                        Exception = New Exception("无权修改其他部门的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
            Else
                k = False
                Exception = New Exception("［" & BuyOrderNo.Trim & "］不存在。")
                Exit Function
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            k = False
        End Try
        Return k
    End Function

    ''' <summary>
    ''' 判断是否有权处理采购定单
    ''' </summary>
    Public Shared Function IsCanDisposeBuyOrderBill(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass)
        ' The result depends only on the DisposeBuyOrderBill permission, not on any bill. It is
        ' True when granted and False otherwise.
        Dim k As Boolean = False
        Dim objMeClass As Meclass.MeClass = meClassObj
        Try
            ' Return inside Try skips the final Return below; both give the same value of k.
            If LoginInformation.Impower("DisposeBuyOrderBill") Then
                k = True
                Return k
            Else
                k = False
            End If
        Catch ex As Exception
            ' An error from Impower is logged without a message box and simply denies the right.
            k = False
            objMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return k
    End Function

    Public Shared Function IsCanPrintBuyOrderBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BuyOrderNo As String, ByRef Exception As Exception, _
           ByRef c As SqlConnection) As Boolean
        ' Same three-case test as the delete check, using the Print permission names; both print
        ' methods call it before querying report data.
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim k As Boolean = True
        Dim MeClassObj As New Meclass.MeClass(cn)
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = MeClassObj.SqlCnnTxt
                cn.Open()
            End If
            Dim sqlstr As String = "select No,BmNO,EmployeeNo from  c_BuyOrderBill where No=@No"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(sqlstr, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                If LoginInformation.Impower("PrintMyselfBuyOrderBill") Then
                    '有权打印自己的单据
                Else
                    If dt.Rows(0).Item("EmployeeNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        '无权操作自己的单据
                        k = False
                        Exception = New Exception("无权打印自己的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("PrintMyBMBuyOrderBill") Then
                    '有权打印自己部门中其他人员的单据
                Else
                    If dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And dt.Rows(0).Item("EmployeeNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        '无权操作自己部门中其他人的单据
                        k = False
                        Exception = New Exception("无权打印本部门中其他人员的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("PrintOtherBMBuyOrderBill") Then
                    '有权打印其他部门的单据
                Else
                    If dt.Rows(0).Item("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        '无权操作其他部门的单据
                        k = False
                        Exception = New Exception("无权打印其他部门的采购定单［" & BuyOrderNo.Trim & "］。")
                        Exit Function
                    End If
                End If
            Else
                k = False
                Exception = New Exception("［" & BuyOrderNo.Trim & "］不存在。")
                Exit Function
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            k = False
        End Try
        Return k
    End Function

    Public Shared Function Disposal( _
    ByVal LoginInformation As Meclass.Share.Login, _
    ByVal BuyOrderNo As String, _
    ByVal ShowIsNotAuditing As Boolean, _
    ByVal ShowNoImpower As Boolean, _
    ByRef c As SqlConnection) As Boolean
        ' Marks a bill as handled. The order is: Dispose permission first, then the bill must be
        ' audited, then Complete is written.
        Dim k As Boolean = True
        Dim sqlcnntxt As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim MeClassObj As New Meclass.MeClass(cn)
        sqlcnntxt = MeClassObj.SqlCnnTxt
        Try
            ' MeClassObj is passed so the permission helper can log to the same error file if
            ' Impower throws.
            If Not IsCanDisposeBuyOrderBill(LoginInformation, MeClassObj) Then
                k = False
                If ShowNoImpower Then
                    MsgBox("您没有权限处理［" & BuyOrderNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            ' A missing bill also fails here, because IsAuditingBuyOrderBill returns False when no
            ' row matches.
            If Not IsAuditingBuyOrderBill(BuyOrderNo, c) Then
                k = False
                If ShowIsNotAuditing Then
                    MsgBox("未审核的采购定单［" & BuyOrderNo.Trim & "］不能设置为已处理状态。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = sqlcnntxt
                cn.Open()
            End If
            ' Complete becomes 已处理［user name｜time］. CONVERT style 20 gives the time as yyyy-mm-dd
            ' hh:mi:ss, a plain nchar pads it with trailing spaces, and rtrim removes them before
            ' the closing bracket.
            Dim sqlstr As String = "Update c_buyOrderbill set Complete='已处理［' + @UserName + '｜' + rtrim(Convert(nchar,getdate() ,20)) + '］' where no=@No"
            da.UpdateCommand = New SqlCommand(sqlstr, cn)
            ' The user name is a parameter, concatenated on the server side, so quotes in the name
            ' need no doubling here.
            da.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
            da.UpdateCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            MeClassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "处理采购定单［" & BuyOrderNo.Trim & "］。")
            k = True
        Catch ex As Exception
            k = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return k
    End Function

    Public Shared Function CancelDisposal( _
    ByVal loginInformation As Meclass.Share.Login, _
    ByVal BuyOrderNo As String, _
    ByVal ShowNoImpower As Boolean, _
    ByRef c As SqlConnection) As Boolean
        ' Clearing the handled mark needs only the Dispose permission; neither the audit state nor
        ' the current Complete value is consulted.
        Dim k As Boolean = True
        Dim sqlcnntxt As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim MeClassObj As New Meclass.MeClass(cn)
        sqlcnntxt = MeClassObj.SqlCnnTxt
        Try
            If Not IsCanDisposeBuyOrderBill(loginInformation, MeClassObj) Then
                k = False
                If ShowNoImpower Then
                    MsgBox("您没有权限反处理［" & BuyOrderNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = sqlcnntxt
                cn.Open()
            End If
            ' Setting Complete to an empty string, not Null, is how the handled mark is cleared.
            Dim sqlstr As String = "Update c_buyOrderbill set Complete='' where no=@No"
            da.UpdateCommand = New SqlCommand(sqlstr, cn)
            da.UpdateCommand.Parameters.AddWithValue("@No", BuyOrderNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            MeClassObj.WriteSqlLog(loginInformation.UserName, Date.Now, "反处理采购定单［" & BuyOrderNo.Trim & "］。")
            k = True
        Catch ex As Exception
            k = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            MeClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return k
    End Function

    Public Shared Sub PrintBuyOrderBill(ByRef LoginInformation As Meclass.Share.Login, ByVal BuyOrderBillNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ' Checks the print permission, loads one row per item joined with the header and lookup
        ' tables, totals quantity times price, fills in category names, then either previews or
        ' prints the report.
        Dim cn As SqlConnection = c
        Dim objMeClass As Meclass.MeClass = meClassObj
        Dim BillNoString As String = BuyOrderBillNo.Trim
        Dim LoginInfo As Meclass.Share.Login = LoginInformation
        Dim sqlcnntxt As String = objMeClass.SqlCnnTxt
        Dim da As New SqlDataAdapter
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = sqlcnntxt
                cn.Open()
            End If
            Dim ex As New Exception
            ' The permission helper shows query errors itself and also returns them through ex, so
            ' such an error is shown twice before the method exits.
            If Not IsCanPrintBuyOrderBill(LoginInfo, BillNoString, ex, cn) Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            ' Item rows drive the result: the bill group is left-joined to c_BuyOrderItems by the
            ' final ON clause and then filtered on the bill number. A bill without items therefore
            ' yields no rows and takes the "not found" branch below. The column '' AS 类别名称 is
            ' filled per row later.
            Dim sqlStr As String = "SELECT dbo.c_BuyOrderBill.No AS 采购定单号, dbo.b_bm.BmName AS 采购部门, dbo.b_Employee.Name AS 采购人, dbo.b_bm.Tel AS 部门电话, " & _
                                       " dbo.b_bm.Fax AS 部门传真, dbo.c_BuyOrderBill.Date AS 日期, dbo.c_BuyOrderBill.Note AS 本单备注, dbo.c_BuyOrderBill.TimeLimit AS 有效期, " & _
                                       " dbo.c_BuyOrderBill.Auditing AS 审核状态, dbo.c_BuyOrderBill.AuditingDate AS 审核日期, dbo.b_users.UserName AS 审核用户, " & _
                                       " dbo.c_BuyOrderBill.Complete AS 处理情况, dbo.b_Provide.No AS 供应商编号, dbo.b_Provide.Name AS 供应商名称, dbo.b_Provide.LinkMan AS 联系人, " & _
                                       " dbo.b_Provide.Tel1 AS 电话1, dbo.b_Provide.Fax1 AS 传真1, dbo.b_PayableSet.PayableName AS 付款方式, " & _
                                       " dbo.c_BuyOrderItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, dbo.b_dw.dwName AS 单位, " & _
                                       " dbo.c_BuyOrderItems.Number AS 数量, dbo.c_BuyOrderItems.UnitPrice AS 单价, dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, " & _
                                       " dbo.c_BuyOrderItems.Note AS 行备注" & _
                                       " FROM dbo.b_Product LEFT OUTER JOIN dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO RIGHT OUTER JOIN" & _
                                       " dbo.c_BuyOrderItems ON dbo.b_Product.No = dbo.c_BuyOrderItems.ProductNo LEFT OUTER JOIN" & _
                                       " dbo.b_PayableSet RIGHT OUTER JOIN dbo.c_BuyOrderBill ON dbo.b_PayableSet.No = dbo.c_BuyOrderBill.PayableNo LEFT OUTER JOIN" & _
                                       " dbo.b_Provide ON dbo.c_BuyOrderBill.ProvideNo = dbo.b_Provide.No LEFT OUTER JOIN" & _
                                       " dbo.b_users ON dbo.c_BuyOrderBill.AuditingUserNo = dbo.b_users.UserNo LEFT OUTER JOIN" & _
                                       " dbo.b_Employee ON dbo.c_BuyOrderBill.EmployeeNo = dbo.b_Employee.No LEFT OUTER JOIN" & _
                                       " dbo.b_bm ON dbo.c_BuyOrderBill.BmNo = dbo.b_bm.BmNo ON dbo.c_BuyOrderItems.BuyOrderNo = dbo.c_BuyOrderBill.No" & _
                                       " where dbo.c_BuyOrderBill.No=@No"
            da.SelectCommand = New SqlCommand(sqlStr, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim sum As Double = 0
                For Each rw As DataRow In dt.Rows
                    ' Rows with a null quantity or price are left out of the total. Example: rows
                    ' 3 × 10.5 and 2 × 4 give 39.5, shown as 39.50, and 1234.5 would show as
                    ' 1,234.50.
                    If rw.Item("数量") IsNot DBNull.Value AndAlso rw.Item("单价") IsNot DBNull.Value Then
                        sum += rw.Item("数量") * rw.Item("单价")
                    End If
                    ' Category names are resolved one row at a time through
                    ' Product.Share.GetFullClassName with a backslash separator, so each item
                    ' costs one extra lookup.
                    rw.Item("类别名称") = Product.Share.GetFullClassName(rw.Item("类别编号").ToString.Trim, "\", objMeClass, cn)
                Next
                ' AcceptChanges commits the filled-in category names as the rows' current values
                ' before the table becomes the report's data source.
                dt.AcceptChanges()
                Dim rdoc As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                ' The preview window keeps using the report document, so the Finally closes and
                ' disposes it only when it was printed, not shown.
                Dim rdocShown As Boolean = False
                Try
                    ' The report file is loaded from the Report folder under the application's
                    ' startup path; a missing file throws and is reported by the outer Catch.
                    rdoc.Load(Application.StartupPath & "\Report\ReportBuyOrderBill.rpt")
                    objMeClass.PrinterSet(rdoc, "ReportBuyOrderBill")
                    rdoc.SetDataSource(dt)
                    If PrintToView Then
                        Dim reportview As New Meclass.ReportView(rdoc, False)
                        reportview.WindowState = FormWindowState.Maximized
                        ' The total parameter holds the text from Meclass.MoneyConver.Conver for
                        ' the sum, followed by the same sum in #,##0.00 format.
                        rdoc.SetParameterValue("TotalJe", "合计大写：" & Meclass.MoneyConver.Conver(sum) & "     小写：" & sum.ToString("#,##0.00"))
                        rdoc.SetParameterValue("CompanyName", objMeClass.GetLtdName)
                        reportview.Show()
                        rdocShown = True
                        ' Exit Sub inside the Try still runs the Finally, and rdocShown being True
                        ' stops it from closing the document the viewer is using.
                        Exit Sub
                    Else
                        rdoc.SetParameterValue("TotalJe", "合计大写：" & Meclass.MoneyConver.Conver(sum) & "     小写：" & sum.ToString("#,##0.00"))
                        rdoc.SetParameterValue("CompanyName", objMeClass.GetLtdName)
                        ' Printing sends one collated copy to the printer set up by PrinterSet;
                        ' the document is then closed in the Finally.
                        rdoc.PrintToPrinter(1, True, 0, 100)
                    End If
                Finally
                    If Not rdocShown Then
                        rdoc.Close()
                        rdoc.Dispose()
                    End If
                End Try
            Else
                ' This branch also covers a bill that exists but has no item rows, because of the
                ' join above.
                MsgBox("没有找到相关单据[" & BillNoString.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            objMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Public Shared Sub PrintBuyOrderLeatherBill(ByRef LoginInformation As Meclass.Share.Login, ByVal BuyOrderBillNo As String, _
                                               ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, _
                                               ByRef c As SqlConnection)
        Dim cn As SqlConnection = c
        Dim objMeClass As Meclass.MeClass = meClassObj
        Dim BillNoString As String = BuyOrderBillNo.Trim
        Dim LoginInfo As Meclass.Share.Login = LoginInformation
        Dim sqlcnntxt As String = objMeClass.SqlCnnTxt
        Dim da As New SqlDataAdapter
        ' The setting is read and PropertyLeather is built before the Try, so an error in either
        ' is not caught by this method's handler.
        Dim leatherOpen As Boolean = False
        leatherOpen = Meclass.Share.SystemConfig.SystemSet.GetSysKey("ShowLeatherProperty", objMeClass, cn)
        Dim PropertyLeather As New leather.PropertyLeather(LoginInfo, objMeClass, cn)
        ' The leather properties must be switched on in the system settings; otherwise nothing is
        ' queried or printed.
        If Not leatherOpen Then
            MsgBox("您的系统没有启用皮革产品属性，请先设置。", MsgBoxStyle.Exclamation, "提示窗口")
            Exit Sub
        End If
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = sqlcnntxt
                cn.Open()
            End If
            Dim ex As New Exception
            ' Permission is checked only after the leather setting, so a user without the setting
            ' sees that message even when printing would be refused.
            If Not IsCanPrintBuyOrderBill(LoginInfo, BillNoString, ex, cn) Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            Dim sqlStr As String = "SELECT dbo.c_BuyOrderBill.No AS 采购定单号, dbo.b_bm.BmName AS 采购部门, dbo.b_Employee.Name AS 采购人, dbo.b_bm.Tel AS 部门电话, " & _
                                       " dbo.b_bm.Fax AS 部门传真, dbo.c_BuyOrderBill.Date AS 日期, dbo.c_BuyOrderBill.Note AS 本单备注, dbo.c_BuyOrderBill.TimeLimit AS 有效期, " & _
                                       " dbo.c_BuyOrderBill.Auditing AS 审核状态, dbo.c_BuyOrderBill.AuditingDate AS 审核日期, dbo.b_users.UserName AS 审核用户, " & _
                                       " dbo.c_BuyOrderBill.Complete AS 处理情况, dbo.b_Provide.No AS 供应商编号, dbo.b_Provide.Name AS 供应商名称, dbo.b_Provide.LinkMan AS 联系人, " & _
                                       " dbo.b_Provide.Tel1 AS 电话1, dbo.b_Provide.Fax1 AS 传真1, dbo.b_PayableSet.PayableName AS 付款方式, " & _
                                       " dbo.c_BuyOrderItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, dbo.b_dw.dwName AS 单位, " & _
                                       " dbo.c_BuyOrderItems.Number AS 数量, dbo.c_BuyOrderItems.UnitPrice AS 单价, dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, " & _
                                       " dbo.c_BuyOrderItems.Note AS 行备注" & _
                                       " FROM dbo.b_Product LEFT OUTER JOIN dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO RIGHT OUTER JOIN" & _
                                       " dbo.c_BuyOrderItems ON dbo.b_Product.No = dbo.c_BuyOrderItems.ProductNo LEFT OUTER JOIN" & _
                                       " dbo.b_PayableSet RIGHT OUTER JOIN dbo.c_BuyOrderBill ON dbo.b_PayableSet.No = dbo.c_BuyOrderBill.PayableNo LEFT OUTER JOIN" & _
                                       " dbo.b_Provide ON dbo.c_BuyOrderBill.ProvideNo = dbo.b_Provide.No LEFT OUTER JOIN" & _
                                       " dbo.b_users ON dbo.c_BuyOrderBill.AuditingUserNo = dbo.b_users.UserNo LEFT OUTER JOIN" & _
                                       " dbo.b_Employee ON dbo.c_BuyOrderBill.EmployeeNo = dbo.b_Employee.No LEFT OUTER JOIN" & _
                                       " dbo.b_bm ON dbo.c_BuyOrderBill.BmNo = dbo.b_bm.BmNo ON dbo.c_BuyOrderItems.BuyOrderNo = dbo.c_BuyOrderBill.No" & _
                                       " where dbo.c_BuyOrderBill.No=@No"
            da.SelectCommand = New SqlCommand(sqlStr, cn)
            da.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            Dim dt As New DataTable
            da.Fill(dt)
            '添加皮革列
            AddColLeather(dt)
            If dt.Rows.Count > 0 Then
                Dim sum As Double = 0
                For Each rw As DataRow In dt.Rows
                    If rw.Item("数量") IsNot DBNull.Value AndAlso rw.Item("单价") IsNot DBNull.Value Then
                        sum += rw.Item("数量") * rw.Item("单价")
                    End If
                    rw.Item("类别名称") = Product.Share.GetFullClassName(rw.Item("类别编号").ToString.Trim, "\", objMeClass, cn)
                    ' One PropertyLeather object is read again for each row's product number, and
                    ' its properties are copied into the row's leather columns straight after.
                    PropertyLeather.Read(rw.Item("产品编号").ToString.Trim)
                    rw.Item("规格") = PropertyLeather.Specification
                    rw.Item("花纹套印") = PropertyLeather.HuaWen
                    rw.Item("色号") = PropertyLeather.ColorNo
                    rw.Item("颜色") = PropertyLeather.Color
                    rw.Item("光度") = PropertyLeather.Light
                    rw.Item("贝斯") = PropertyLeather.BeiSi
                    rw.Item("表面处理") = PropertyLeather.FaceDispose
                Next
                dt.AcceptChanges()
                Dim rdoc As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim rdocShown As Boolean = False
                Try
                    ' A separate report file and printer key are used here, and this report
                    ' expects the seven extra leather columns in its data source.
                    rdoc.Load(Application.StartupPath & "\Report\ReportBuyOrderLeatherBill.rpt")
                    objMeClass.PrinterSet(rdoc, "ReportBuyOrderLeatherBill")
                    rdoc.SetDataSource(dt)
                    If PrintToView Then
                        Dim reportview As New Meclass.ReportView(rdoc, False)
                        reportview.WindowState = FormWindowState.Maximized
                        rdoc.SetParameterValue("TotalJe", "合计大写：" & Meclass.MoneyConver.Conver(sum) & "     小写：" & sum.ToString("#,##0.00"))
                        rdoc.SetParameterValue("CompanyName", objMeClass.GetLtdName)
                        reportview.Show()
                        rdocShown = True
                        ' As in the plain print, this flag keeps the Finally from closing a
                        ' document that the preview window is still showing.
                        Exit Sub
                    Else
                        rdoc.SetParameterValue("TotalJe", "合计大写：" & Meclass.MoneyConver.Conver(sum) & "     小写：" & sum.ToString("#,##0.00"))
                        rdoc.SetParameterValue("CompanyName", objMeClass.GetLtdName)
                        rdoc.PrintToPrinter(1, True, 0, 100)
                    End If
                Finally
                    If Not rdocShown Then
                        rdoc.Close()
                        rdoc.Dispose()
                    End If
                End Try
            Else
                MsgBox("没有找到相关单据[" & BillNoString.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            objMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Adds seven string columns for leather properties, each capped at 100 characters, and skips
    ''' any column already present, so calling it twice is harmless. A longer value assigned later
    ''' makes that assignment throw, and the print method's Catch reports it.
    ''' </summary>
    Private Shared Sub AddColLeather(ByRef tb As DataTable)
        Try
            Dim col2 As New DataColumn("规格", GetType(String))
            col2.MaxLength = 100
            ' The test uses the column name, so an existing column of that name from the query is
            ' kept with its own type and length.
            If Not tb.Columns.Contains(col2.ColumnName) Then
                tb.Columns.Add(col2)
            End If
            Dim col3 As New DataColumn("花纹套印", GetType(String))
            col3.MaxLength = 100
            If Not tb.Columns.Contains(col3.ColumnName) Then
                tb.Columns.Add(col3)
            End If
            Dim col4 As New DataColumn("色号", GetType(String))
            col4.MaxLength = 100
            If Not tb.Columns.Contains(col4.ColumnName) Then
                tb.Columns.Add(col4)
            End If
            Dim col5 As New DataColumn("颜色", GetType(String))
            col5.MaxLength = 100
            If Not tb.Columns.Contains(col5.ColumnName) Then
                tb.Columns.Add(col5)
            End If
            Dim col6 As New DataColumn("光度", GetType(String))
            col6.MaxLength = 100
            If Not tb.Columns.Contains(col6.ColumnName) Then
                tb.Columns.Add(col6)
            End If
            Dim col7 As New DataColumn("贝斯", GetType(String))
            col7.MaxLength = 100
            If Not tb.Columns.Contains(col7.ColumnName) Then
                tb.Columns.Add(col7)
            End If
            Dim col8 As New DataColumn("表面处理", GetType(String))
            col8.MaxLength = 100
            If Not tb.Columns.Contains(col8.ColumnName) Then
                tb.Columns.Add(col8)
            End If
        Catch ex As Exception
            ' Errors here are shown with their stack trace but not written to the error file, and
            ' the caller then goes on to fill whichever columns exist.
            MsgBox(ex.Message + ex.StackTrace, MsgBoxStyle.Exclamation, "提示窗口")
        End Try
    End Sub
#End Region
End Class
