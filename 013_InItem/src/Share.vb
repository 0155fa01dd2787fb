' Manages inbound stock bills, which are a c_InBill header with c_InItems item rows: deleting
' them, approving and unapproving them, marking them handled and back, checking per-user and
' per-department rights, narrowing list queries and printing a bill through a Crystal report.
' Every database method takes the caller's SqlConnection by reference, opens it with the MeClass
' connection string when it is closed and leaves it open, so the caller owns it. The action
' methods run the approval check and a permission check first, then one update or delete, then
' write a log line through MeClass. The checks report a refusal as False plus a ByRef Exception
' carrying the message instead of throwing. Most failures end as a message box, an error-file
' entry and a False result.
Imports System.Data.SqlClient
''' <summary>
''' All members are Shared, so the class keeps no state between calls. State lives in the database
''' and in the connection and MeClass objects that are passed in or built per call.
''' </summary>
Public Class Share

#Region "入库单处理函数"
    ''' <summary>
    ''' 删除入库单函数（调用前要定义好相关的对象）,注意，必须使用事务来保证。
    ''' </summary>
    ''' <param name="LoginInformation">登陆用户信息的公共类型变量名称。</param>
    ''' <param name="InNo">要删除的单据编号。</param>
    ''' <param name="ShowIsAuditing">是否显示已审核的信息，True则显示，反之不显示。</param>
    ''' <param name="ShowNoDeleteImpower">是否显示没有删除权限信息，True则显示，反之不显示。</param>
    ''' <param name="c">外部传入连接对象。</param>
    Public Shared Function DeleteInBill(ByVal LoginInformation As Meclass.Share.Login, ByVal InNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoDeleteImpower As Boolean, ByRef c As SqlConnection) As Boolean
        ' The result starts True, but every path below sets it again. It is False for an approved
        ' bill, a refused permission or any exception, and True only after the commit.
        DeleteInBill = True
        Dim cnntxt As String
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim tran As SqlTransaction = Nothing
        ' Unlike the other methods, which take a MeClass from the caller, this one builds its own
        ' on the passed connection. Its SqlCnnTxt is used to reopen the connection.
        Dim meCls As New Meclass.MeClass(cn)
        cnntxt = meCls.SqlCnnTxt
        Try
            ' The approval check runs before the permission check, so for an approved bill the
            ' user sees the approved message and no rights are looked up. Nothing is changed in
            ' either refused case.
            If IsAuditingInBill(InNo, meCls, c) Then
                DeleteInBill = False
                If ShowIsAuditing Then
                    MsgBox("要删除的入库单［" & InNo.Trim & "］已审核，不能被删除。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            ' The new Exception is only a placeholder. IsCanDeleteInBill replaces it through its
            ' ByRef parameter with the reason for refusal, which is shown only when
            ' ShowNoDeleteImpower is True.
            Dim Exception As New System.Exception
            If Not IsCanDeleteInBill(LoginInformation, InNo, Exception, meCls, c) Then
                DeleteInBill = False
                If ShowNoDeleteImpower Then
                    MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            ' The two checks above normally leave the connection open already. This reopen covers
            ' a connection closed since then, and a transaction can only begin on an open one.
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = cnntxt
                cn.Open()
            End If
            Dim StrDeleteSql As String
            ' Item rows go before the header row. The two deletes run in one transaction, so a
            ' failure on the header delete leaves the items in place.
            tran = cn.BeginTransaction()
            ' The number is trimmed in both deletes, the same way the checks trimmed it, so " X1 "
            ' and "X1" address the same bill.
            StrDeleteSql = " delete from c_InItems where InBillNo =@InNo"
            da.DeleteCommand = New SqlCommand(StrDeleteSql, cn, tran)
            da.DeleteCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.DeleteCommand.ExecuteNonQuery()
            ' Each delete is logged right after it runs, so the item delete is logged even if the
            ' header delete then fails and rolls it back.
            meCls.WriteSqlLog(LoginInformation.UserName, Date.Now(), "删除入库单［" & InNo.Trim & "］的条目。")
            StrDeleteSql = " delete from c_InBill where NO =@InNo"
            da.DeleteCommand = New SqlCommand(StrDeleteSql, cn, tran)
            da.DeleteCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.DeleteCommand.ExecuteNonQuery()
            tran.Commit()
            ' Written after the commit, so this entry appears only when both deletes are
            ' committed.
            meCls.WriteSqlLog(LoginInformation.UserName, Date.Now(), "删除入库单［" & InNo.Trim & "］。")
            DeleteInBill = True
        Catch ex As Exception
            DeleteInBill = False
            ' SqlTransaction.Connection becomes Nothing once the transaction is committed or
            ' rolled back, so this test skips Rollback when the failure came after the commit, for
            ' example from the final WriteSqlLog. In that case the bill stays deleted while the
            ' result is False.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            ' Errors here go through meCls.MsgboxShow rather than MsgBox, and are also written to
            ' the error file with the stack trace.
            meCls.MsgboxShow("删除单据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function


    ''' <summary>
    ''' 判断是否审核台单据，已审核返回True,否则返回False
    ''' </summary>
    ''' <param name="InNo">要判断的单据编号。</param>
    ''' <param name="meClassObj">外部传入的MeClass类的实列。</param>
    ''' <param name="c">外部传入连接对象。</param>
    Public Shared Function IsAuditingInBill(ByVal InNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        IsAuditingInBill = True
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meCls As Meclass.MeClass = meClassObj
        Dim cnntxt As String = meCls.SqlCnnTxt
        Dim dt As New DataTable
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = cnntxt
                cn.Open()
            End If
            Dim strSql As String
            ' Approval is judged only by AuditingDate being non-null, not by the Auditing text
            ' column. AuditingInBill sets the date and CancelAuditingInBill clears it to Null,
            ' which is what flips this result.
            strSql = " select NO from c_InBill where not(AuditingDate is null) and no=@InNo"
            da.SelectCommand = New SqlCommand(strSql, cn)
            da.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.Fill(dt)
            ' A number with no row gives zero rows and so False: an unknown bill counts as not
            ' approved, and the caller's permission check then reports it as missing. Example:
            ' DeleteInBill on a number not in c_InBill passes this check, then IsCanDeleteInBill
            ' returns False with the "不存在" message.
            If dt.Rows.Count > 0 Then
                IsAuditingInBill = True
                Exit Function
            Else
                IsAuditingInBill = False
            End If
        Catch ex As Exception
            ' On a query error the result is True, the same answer as approved, given after
            ' the message box.
            IsAuditingInBill = True
            ' For the callers shown, this True makes DeleteInBill and AuditingInBill stop with
            ' their approved message, and lets DisposalBill continue to its update.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' 审核入库单。（注意调用之前要作好数据库事务处理的准备）
    ''' </summary>
    ''' <param name="LoginInformation">登陆用户信息的公共类型变量名称。</param>
    ''' <param name="InNo">要审核单据编号。</param>
    ''' <param name="ShowIsAuditing">是否显示已审核的信息，True则显示，反之不显示。</param>
    ''' <param name="ShowNoAuditingImpower">是否显示没有审核权限信息，True则显示，反之不显示。</param>
    ''' <param name="meClassObj">外部传入的MeClass类的实列。</param>
    ''' <param name="c">外部传入连接对象。</param>
    Public Shared Function AuditingInBill(ByVal LoginInformation As Meclass.Share.Login, _
                                                                ByVal InNo As String, _
                                                                ByVal ShowIsAuditing As Boolean, _
                                                                ByVal ShowNoAuditingImpower As Boolean, _
                                                     ByRef meClassObj As Meclass.MeClass, _
                                                ByRef c As SqlConnection _
                                                ) As Boolean
        ' The result is set again on every exit below. The flow is the approval check, the
        ' permission check, the optional costing-period check, then the update.
        AuditingInBill = True
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meCls As Meclass.MeClass = meClassObj
        Dim cnntxt As String = meCls.SqlCnnTxt

        Try
            ' An already approved bill returns False with no change, so approving twice never
            ' overwrites the first approver and date.
            If IsAuditingInBill(InNo, meCls, cn) Then
                AuditingInBill = False
                If ShowIsAuditing Then
                    MsgBox("要审核的入库单［" & InNo.Trim & "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            Dim Exception As New Exception
            ' A refusal leaves the bill untouched. The reason comes back in Exception and is shown
            ' only when ShowNoAuditingImpower is True.
            If Not IsCanAuditingInBill(LoginInformation, InNo, Exception, meCls, c) Then
                AuditingInBill = False
                If ShowNoAuditingImpower Then
                    MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = cnntxt
                cn.Open()
            End If
            '首先判断安全策略中，是否充许新增核算期间在已核算过的期间中。
            If meCls.GetSystemSet("AuditingAndPeriod") Then
                ' GetBillDate shows and logs its own error and rethrows. A missing bill here
                ' therefore reaches the Catch below, produces a second message box and gives
                ' False.
                Dim BillDate As Date = GetBillDate(InNo.Trim, meCls, cn)
                ' The bill date is passed to IsInCostCountDate. Only when it returns True must the
                ' user choose between deleting costing periods and abandoning the approval.
                If ProductCost.Share.Cost.IsInCostCountDate(BillDate, meCls, cn) Then
                    ' The default button is the second one, No, so pressing Enter abandons the
                    ' approval and keeps the costing data.
                    If MessageBox.Show("当前单据［" & InNo.Trim & "］的日期在已核算过的期间内，" & _
                       "启用审核与核算期间安全策略时不充许在已核算过的期间内新增审核单据。" & _
                        "除非拆消相关已核算期间。" & vbCr & "确认要删除相关核算期间吗？", "提示窗口", _
                                                            MessageBoxButtons.YesNo, _
                                                            MessageBoxIcon.Question, _
                                                            MessageBoxDefaultButton.Button2 _
                                                            ) = Windows.Forms.DialogResult.Yes Then
                        ' The cost-period deletion runs before the approval update and outside any
                        ' transaction used here, so it stays done even if the update below then
                        ' fails. A False from it stops the approval.
                        If Not ProductCost.Share.Cost.DeleteCostAfterAndThisDate _
                               (LoginInformation, BillDate, meCls, cn) Then
                            AuditingInBill = False
                            Exit Function
                        End If
                    Else
                        AuditingInBill = False
                        Exit Function
                    End If
                End If
            End If

            ' getdate() stamps the server's time, not the client's. Setting AuditingDate is what
            ' makes IsAuditingInBill report the bill as approved from then on.
            Dim strUpdateSql As String = "Update c_Inbill set Auditing='已审核',AuditingDate=getdate(),AuditingUserNo=@UserNo where no=@InNo"
            da.UpdateCommand = New SqlCommand(strUpdateSql, cn)
            da.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim)
            da.UpdateCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            ' The log is written whatever row count the update reports. The bill's existence was
            ' already confirmed by the permission check.
            meCls.WriteSqlLog(LoginInformation.UserName, Date.Now(), "审核入库单［" & InNo.Trim & "］。")
            AuditingInBill = True
        Catch ex As Exception
            AuditingInBill = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Reverses approval under the same Auditing rights and the same costing-period policy as
    ''' AuditingInBill. It does not check that the bill is currently approved, so on an unapproved
    ''' bill it just rewrites the empty values and logs. Unlike the other actions, it opens the
    ''' connection before the permission check and its result starts False.
    ''' </summary>
    Public Shared Function CancelAuditingInBill(ByVal loginInformation As Meclass.Share.Login, _
                                                        ByVal InNo As String, _
                                                        ByVal ShowNoAuditingImpower As Boolean, _
                                              ByRef meClassObj As Meclass.MeClass, _
                                              ByRef c As SqlConnection) As Boolean
        CancelAuditingInBill = False
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meCls As Meclass.MeClass = meClassObj
        Dim cnntxt As String = meCls.SqlCnnTxt
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = cnntxt
                cn.Open()
            End If

            Dim Exception As New Exception
            If Not IsCanAuditingInBill(loginInformation, InNo, Exception, meCls, c) Then
                CancelAuditingInBill = False
                If ShowNoAuditingImpower Then
                    MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            '首先判断安全策略中，是否充许新增核算期间在已核算过的期间中。
            If meCls.GetSystemSet("AuditingAndPeriod") Then
                ' The costing-period guard matches the one in AuditingInBill, with a message about
                ' unapproving costed bills. Choosing No, the default, leaves the bill approved.
                Dim BillDate As Date = GetBillDate(InNo.Trim, meCls, cn)
                If ProductCost.Share.Cost.IsInCostCountDate(BillDate, meCls, cn) Then
                    If MessageBox.Show("当前单据［" & InNo.Trim & "］已经核算过，" & _
                                        "启用审核与核算期间安全策略时不充许反审核已核算过的单据。" & _
                                        "除非拆消相关已核算期间。" & vbCr & "确认要删除相关核算期间吗？", "提示窗口", _
                                                            MessageBoxButtons.YesNo, _
                                                            MessageBoxIcon.Question, _
                                                            MessageBoxDefaultButton.Button2 _
                                                            ) = Windows.Forms.DialogResult.Yes Then
                        If Not ProductCost.Share.Cost.DeleteCostAfterAndThisDate _
                               (loginInformation, BillDate, meCls, cn) Then
                            CancelAuditingInBill = False
                            Exit Function
                        End If
                    Else
                        CancelAuditingInBill = False
                        Exit Function
                    End If
                End If
            End If

            ' Clearing AuditingDate to Null is what makes IsAuditingInBill return False again. The
            ' Complete column is left untouched, so a bill marked handled keeps that mark after
            ' unapproval.
            Dim strUpdateSql As String = "Update c_Inbill set Auditing='',AuditingDate=Null,AuditingUserNo='' where no=@InNo"
            da.UpdateCommand = New SqlCommand(strUpdateSql, cn)
            da.UpdateCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            meCls.WriteSqlLog(loginInformation.UserName, Date.Now(), "反审核入库单［" & InNo.Trim & "］。")
            CancelAuditingInBill = True
        Catch ex As Exception
            CancelAuditingInBill = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Returns the bill's date. If no row matches, or the query fails, the error is shown, logged
    ''' and thrown to the caller, so the costing check does not run with a default value.
    ''' </summary>
    Private Shared Function GetBillDate(ByVal BillNoString As String, _
                                        ByRef meClassObj As Meclass.MeClass, _
                                        ByRef c As SqlConnection) As Date
        Dim meCls As Meclass.MeClass = meClassObj
        Dim da As New SqlDataAdapter
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = meCls.SqlCnnTxt
                c.Open()
            End If
            Dim sqltxt As String = "select date from c_Inbill where No=@BillNo"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(sqltxt, c)
            da.SelectCommand.Parameters.AddWithValue("@BillNo", BillNoString.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' CDate throws InvalidCastException on a DBNull date, so a bill whose date is null
                ' takes the same show, log and rethrow path as a missing one.
                GetBillDate = CDate(dt.Rows(0)("date"))
            Else
                Throw New Exception("［" & BillNoString.Trim & "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends viewing limits to the end of a list query, one clause per list right the user lacks,
    ''' and returns the query unchanged when the user holds all three. The query must expose the
    ''' columns 操作员 and 入库部门 and end where a further where or and can follow, since text is only
    ''' ever appended at the end.
    ''' </summary>
    Public Shared Function SqlAddListImpowerWhere(ByVal LoginInformation As Meclass.Share.Login, ByVal sql As String) As String
        SqlAddListImpowerWhere = sql
        ' Each right is tested with an empty Then branch, so holding it adds no clause and lacking
        ' it runs the Else. Without ListMyselfInBill, rows whose operator is the current user are
        ' hidden.
        If LoginInformation.Impower("ListMyselfInBill") Then
        Else
            ' The WHERE test is a case-insensitive substring search over the whole text, so a
            ' WHERE anywhere, even inside a subquery, makes the new clause start with and.
            If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") Then
                ' Single quotes in the name are doubled so the name stays one SQL string literal.
                SqlAddListImpowerWhere = SqlAddListImpowerWhere & " and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            Else
                SqlAddListImpowerWhere = SqlAddListImpowerWhere & " where 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            End If
        End If
        ' Without ListMyBMInBill, rows of the user's department entered by someone else are
        ' hidden. The user's own rows pass this clause.
        If LoginInformation.Impower("ListMyBMInBill") Then
        Else
            If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") Then
                SqlAddListImpowerWhere = SqlAddListImpowerWhere & " and ( not (入库部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            Else
                SqlAddListImpowerWhere = SqlAddListImpowerWhere & " where ( not (入库部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            End If
        End If
        ' Without ListOtherBMInBill, only rows of the user's department remain. Example: with none
        ' of the three rights, user u1 in department d1, and "select * from v", the query ends
        ' with where 操作员<>'u1' and ( not (入库部门='d1'and 操作员<>'u1')) and 入库部门='d1'. No row can
        ' satisfy this, since a d1 row must be u1's to pass the second clause and must not be u1's
        ' to pass the first.
        If LoginInformation.Impower("ListOtherBMInBill") Then
        Else
            If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") Then
                SqlAddListImpowerWhere = SqlAddListImpowerWhere & " and 入库部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            Else
                SqlAddListImpowerWhere = SqlAddListImpowerWhere & " where 入库部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            End If
        End If
    End Function

    ''' <summary>
    ''' 返回是否可以删除入库单，可以返回True，同时返回异常信息，否则返回False，同时返回异常信息。
    ''' </summary>
    ''' <param name="LoginInformation">登陆用户信息的公共类型变量名称。</param>
    ''' <param name="InNo">要判断的单据编号。</param>
    ''' <param name="Exception">异常信息的变量名称。</param>
    ''' <param name="meClassObj">外部传入的MeClass类的实列。</param>
    ''' <param name="c">外部传入连接对象。</param>
    Public Shared Function IsCanDeleteInBill(ByVal LoginInformation As Meclass.Share.Login, ByVal InNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        ' The result stays True when a row is found and none of the three checks refuses. The
        ' caller's placeholder Exception is then left as passed.
        IsCanDeleteInBill = True
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim meCls As Meclass.MeClass = meClassObj
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = meCls.SqlCnnTxt
                cn.Open()
            End If
            Dim strSql As String
            ' Reads the bill's UserNo and BmNO. All three checks compare these, trimmed, with the
            ' logged-in user's UserNo and BmNo.
            strSql = "select No,BmNO,UserNo from c_InBill where No=@InNo"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(strSql, cn)
            da.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.Fill(dt)
            ' The checks run in order, and the first refusal exits with its own message. The
            ' own-bill check and the other-department check can both apply to the same bill.
            If dt.Rows.Count > 0 Then

                '检测当前用户是否可以删除自己的入库单
                If LoginInformation.Impower("DeleteMyselfInBill") Then
                ElseIf dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanDeleteInBill = False
                    Exception = New Exception("无权删除自己的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

                '检测当前用户是否可以删除本部门其他人员的入库单
                If LoginInformation.Impower("DeleteMyBMInBill") Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    ' This case covers a bill in the user's department entered by another user. A
                    ' bill the user entered is never refused here, whatever its department.
                    IsCanDeleteInBill = False
                    Exception = New Exception("无权删除本部门中其他人员的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

                '检测当前用户是否可以删除其他部门的入库单
                If LoginInformation.Impower("DeleteOtherBMInBill") Then
                ElseIf Not dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                    ' Own bills are not exempt. A bill the user entered under another department
                    ' needs DeleteMyselfInBill and also DeleteOtherBMInBill, because this check
                    ' looks at the department alone.
                    IsCanDeleteInBill = False
                    Exception = New Exception("无权删除其他部门的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

            Else
                ' A missing bill is refused with a "不存在" message, which DeleteInBill shows when
                ' asked to.
                IsCanDeleteInBill = False
                Exception = New Exception("［" & InNo.Trim & "］不存在。")
            End If
        Catch ex As Exception
            ' A database error is shown here and also handed back through Exception, so a caller
            ' that shows the refusal message displays it a second time.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanDeleteInBill = False
        End Try
    End Function

    ''' <summary>
    ''' 判断当前用户是否可以审核单据，可以返回True，同时返回异常信息，否则返回False，同时返回异常信息。
    ''' </summary>
    ''' <param name="LoginInformation">登陆用户信息的公共类型变量名称。</param>
    ''' <param name="InNo">要判断的单据编号。</param>
    ''' <param name="Exception">异常信息的变量名称。</param>
    ''' <param name="meClassobj">外部传入的MeClass类的实列。</param>
    ''' <param name="c">外部传入连接对象。</param>
    Public Shared Function IsCanAuditingInBill(ByVal LoginInformation As Meclass.Share.Login, ByVal InNo As String, ByRef Exception As Exception, ByRef meClassobj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        ' Follows the same three-step rule and error handling as IsCanDeleteInBill, checked
        ' against AuditingMyselfInBill, AuditingMyBMInBill and AuditingOtherBMInBill.
        IsCanAuditingInBill = True
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim meCls As Meclass.MeClass = meClassobj
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = meCls.SqlCnnTxt
                cn.Open()
            End If
            Dim strSql As String
            strSql = "select No,BmNO,UserNo from  c_InBill where No=@InNo"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(strSql, cn)
            da.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then

                '检测当前用户是否可以审核自己的入库单
                If LoginInformation.Impower("AuditingMyselfInBill") Then
                ElseIf dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanAuditingInBill = False
                    Exception = New Exception("无权审核自己的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

                '检测当前用户是否可以审核本部门其他人员的入库单
                If LoginInformation.Impower("AuditingMyBMInBill") Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanAuditingInBill = False
                    Exception = New Exception("无权审核本部门中其他人员的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

                '检测当前用户是否可以审核其他部门的入库单
                If LoginInformation.Impower("AuditingOtherBMInBill") Then
                ElseIf Not dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                    ' Example: take user u1 in d1 holding only AuditingMyselfInBill. An own d1
                    ' bill passes all three checks, another user's d1 bill is refused at the
                    ' second check, and an own bill under d2 is refused here.
                    IsCanAuditingInBill = False
                    Exception = New Exception("无权审核其他部门的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

            Else
                IsCanAuditingInBill = False
                Exception = New Exception("［" & InNo.Trim & "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanAuditingInBill = False
        End Try
    End Function

    ''' <summary>
    ''' 判断当前用户是否可以修改单据，可以返回True，同时返回异常信息，否则返回False，同时返回异常信息。
    ''' </summary>
    ''' <param name="LoginInformation">登陆用户信息的公共类型变量名称。</param>
    ''' <param name="InNo">要判断的单据编号。</param>
    ''' <param name="Exception">异常信息的变量名称。</param>
    ''' <param name="meClassObj">外部传入的MeClass类的实列。</param>
    ''' <param name="c">外部传入连接对象。</param>
    Public Shared Function IsCanUpdateInBill(ByVal LoginInformation As Meclass.Share.Login, ByVal InNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        ' Follows the same rule as IsCanDeleteInBill against the three Update rights. A missing
        ' bill or a database error also gives False with the reason in Exception.
        IsCanUpdateInBill = True
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim meCls As Meclass.MeClass = meClassObj
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = meCls.SqlCnnTxt
                cn.Open()
            End If
            Dim strSql As String
            strSql = "select No,BmNO,UserNo from  c_InBill where No=@InNo"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(strSql, cn)
            da.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then

                '检测当前用户是否可以修改自己的入库单
                If LoginInformation.Impower("UpdateMyselfInBill") Then
                ElseIf dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanUpdateInBill = False
                    Exception = New Exception("无权修改自己的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

                '检测当前用户是否可以修改本部门其他人员的入库单
                If LoginInformation.Impower("UpdateMyBMInBill") Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanUpdateInBill = False
                    Exception = New Exception("无权修改本部门中其他人员的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

                '检测当前用户是否可以修改其他部门的入库单
                If LoginInformation.Impower("UpdateOtherBMInBill") Then
                ElseIf Not dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                    IsCanUpdateInBill = False
                    Exception = New Exception("无权修改其他部门的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

            Else
                IsCanUpdateInBill = False
                Exception = New Exception("［" & InNo.Trim & "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanUpdateInBill = False
        End Try
    End Function

    ''' <summary>
    ''' Declared without an As clause, so it returns Object holding a Boolean, which the callers'
    ''' Not converts. Unlike the other checks, it looks only at the single DisposeInBill right,
    ''' ignoring the bill, its owner and its department, and uses no connection. An error is only
    ''' written to the error file, with no message box, and gives False.
    ''' </summary>
    Public Shared Function IsCanDisposeInBill(ByVal LoginInformation As Meclass.Share.Login, _
                                                    ByRef meClassObj As Meclass.MeClass)
        IsCanDisposeInBill = False
        Dim meCls As Meclass.MeClass = meClassObj
        Try
            If LoginInformation.Impower("DisposeInBill") Then
                IsCanDisposeInBill = True
                Exit Function
            Else
                IsCanDisposeInBill = False
            End If
        Catch ex As Exception
            IsCanDisposeInBill = False
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same rule as IsCanDeleteInBill with the three Print rights. PrintBill calls it
    ''' and always shows the refusal message.
    ''' </summary>
    Public Shared Function IsCanPrintInBill(ByVal LoginInformation As Meclass.Share.Login, ByVal InNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        IsCanPrintInBill = True
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim meCls As Meclass.MeClass = meClassObj
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = meCls.SqlCnnTxt
                cn.Open()
            End If
            Dim strSql As String
            strSql = "select No,BmNO,UserNo from  c_InBill where No=@InNo"
            Dim dt As New DataTable
            da.SelectCommand = New SqlCommand(strSql, cn)
            da.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then

                '检测当前用户是否可以打印自己的入库单
                If LoginInformation.Impower("PrintMyselfInBill") Then
                ElseIf dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanPrintInBill = False
                    Exception = New Exception("无权打印自己的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

                '检测当前用户是否可以打印本部门其他人员的入库单
                If LoginInformation.Impower("PrintMyBMInBill") Then
                ElseIf dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                    IsCanPrintInBill = False
                    Exception = New Exception("无权打印本部门中其他人员的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

                '检测当前用户是否可以打印其他部门的入库单
                If LoginInformation.Impower("PrintOtherBMInBill") Then
                ElseIf Not dt.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                    IsCanPrintInBill = False
                    Exception = New Exception("无权打印其他部门的入库单［" & InNo.Trim & "］。")
                    Exit Function
                End If

            Else
                IsCanPrintInBill = False
                Exception = New Exception("［" & InNo.Trim & "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanPrintInBill = False
        End Try
    End Function

    Public Shared Function DisposalBill(ByVal LoginInformation As Meclass.Share.Login, _
                                                   ByVal InNO As String, _
                                                   ByVal ShowIsNotAuditing As Boolean, _
                                                   ByVal ShowNoImpower As Boolean, _
                                                   ByRef meClassObj As Meclass.MeClass, _
                                                   ByRef c As SqlConnection) As Boolean

        ' Marks an approved bill as handled. The right is checked before approval, so a user
        ' without DisposeInBill never triggers the approval query.
        DisposalBill = True
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meCls As Meclass.MeClass = meClassObj
        Dim cnntxt As String = meCls.SqlCnnTxt
        Try
            If Not IsCanDisposeInBill(LoginInformation, meCls) Then
                DisposalBill = False
                If ShowNoImpower Then
                    MsgBox("您没有权限处理［" & InNO.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            ' Only approved bills can be marked handled. A missing number counts as unapproved and
            ' is refused here with the unapproved message.
            If Not IsAuditingInBill(InNO, meCls, cn) Then
                DisposalBill = False
                If ShowIsNotAuditing Then
                    MsgBox("未审核的入库单［" & InNO.Trim & "］不能设置为已处理状态。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = cnntxt
                cn.Open()
            End If
            ' The Complete text is built on the server from 已处理［, the user name, ｜, getdate()
            ' converted with style 20 to nchar and right-trimmed, then ］. For user u1 this gives a
            ' value like 已处理［u1｜yyyy-mm-dd hh:mi:ss］. Running it again overwrites the name and
            ' time, since nothing checks whether the bill is already handled.
            Dim strUpdateSql As String = "Update c_Inbill set Complete='已处理［' + @UserName + " & _
                                         "'｜' + rtrim(Convert(nchar,getdate() ,20)) + '］' where no=@InNo"
            da.UpdateCommand = New SqlCommand(strUpdateSql, cn)
            da.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
            da.UpdateCommand.Parameters.AddWithValue("@InNo", InNO.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            meCls.WriteSqlLog(LoginInformation.UserName, Date.Now(), "处理入库单［" & InNO.Trim & "］。")
            DisposalBill = True
        Catch ex As Exception
            DisposalBill = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    Public Shared Function CancelDisposalBill(ByVal loginInformation As Meclass.Share.Login, _
                                                        ByVal InNo As String, _
                                                        ByVal ShowNoImpower As Boolean, _
                                              ByRef meClassObj As Meclass.MeClass, _
                                              ByRef c As SqlConnection) As Boolean
        ' Clears the handled mark under the same single DisposeInBill right. It checks neither
        ' approval nor whether the bill is handled, so for a missing number it updates no row and
        ' still logs and returns True.
        CancelDisposalBill = True
        Dim cn As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim meCls As Meclass.MeClass = meClassObj
        Dim cnntxt As String = meCls.SqlCnnTxt
        Try
            If Not IsCanDisposeInBill(loginInformation, meCls) Then
                CancelDisposalBill = False
                If ShowNoImpower Then
                    MsgBox("您没有权限反处理［" & InNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = cnntxt
                cn.Open()
            End If
            Dim strUpdateSql As String = "Update c_Inbill set Complete='' where no=@InNo"
            da.UpdateCommand = New SqlCommand(strUpdateSql, cn)
            da.UpdateCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            da.UpdateCommand.ExecuteNonQuery()
            meCls.WriteSqlLog(loginInformation.UserName, Date.Now(), "反处理入库单据［" & InNo.Trim & "］。")
            CancelDisposalBill = True
        Catch ex As Exception
            CancelDisposalBill = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Checks print rights, loads the bill's item rows through one joined query, totals them and
    ''' fills in category names. It then either previews the report in a maximized window or sends
    ''' it straight to the printer. Nothing is returned; every outcome, including a refusal and a
    ''' missing bill, ends in a message box or the report.
    ''' </summary>
    Public Shared Sub PrintBill(ByRef LoginInformation As Meclass.Share.Login, _
                                                ByVal InBillNo As String, _
                                                ByVal PrintToView As Boolean, _
                                                ByRef meClassObj As Meclass.MeClass, _
                                                ByRef c As SqlConnection)
        Dim cn As SqlConnection = c
        Dim meCls As Meclass.MeClass = meClassObj
        Dim InNo As String = InBillNo.Trim
        Dim Login As Meclass.Share.Login = LoginInformation
        Dim cnntxt As String = meCls.SqlCnnTxt
        Dim da As New SqlDataAdapter
        Try
            If cn.State = ConnectionState.Closed Then
                cn.ConnectionString = cnntxt
                cn.Open()
            End If
            Dim Exception As New System.Exception
            ' Unlike the action methods, there is no flag here: a refusal is always shown.
            If Not IsCanPrintInBill(Login, InNo, Exception, meCls, cn) Then
                MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            Dim SqlTxt As String
            ' The query is driven by c_InItems, so it yields one row per item line with the
            ' header, supplier, currency and user columns repeated. A bill with no item rows
            ' returns nothing and is reported as not found. 类别名称 is selected as an empty string so
            ' the loop below can fill it.
            SqlTxt = "SELECT dbo.c_InItems.InBillNo AS 入库单号, dbo.b_bm.BmName AS 入库部门, dbo.b_Employee.Name AS 收货人, " & _
                         "b_users_1.UserName AS 操作员,  dbo.c_InBill.Date AS 日期, dbo.c_InBill.Note AS 单备注, dbo.b_InSort.InSortName AS 入库类别, " & _
                             "dbo.c_InBill.Auditing AS 审核状态,  dbo.c_InBill.AuditingDate AS 审核日期, dbo.b_users.UserName AS 审核用户, " & _
                               "dbo.c_InBill.Complete AS 处理情况,  dbo.c_InBill.ProvideNo AS 供应商编号, dbo.b_Provide.Name AS 供应商名称, dbo.b_Provide.Tel1 AS 电话1, " & _
                                   "dbo.b_Provide.Fax1 AS 传真1,  dbo.b_Provide.LinkMan AS 联系人, dbo.b_PayableSet.PayableName AS 付款方式, " & _
                                      "dbo.b_MoneySort.MoneySortName AS 币别,  dbo.c_InBill.ExchangeRate AS 汇率, dbo.c_InItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, " & _
                                          "dbo.b_dw.dwName AS 单位,  dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, dbo.c_InItems.Number AS 数量, dbo.c_InItems.UnitPrice AS 单价, " & _
                                              " dbo.c_InItems.Note AS 行备注" & _
                             " FROM dbo.b_Product LEFT OUTER JOIN dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO " & _
                            "RIGHT OUTER JOIN dbo.c_InItems ON dbo.b_Product.No = dbo.c_InItems.ProductNo LEFT OUTER JOIN " & _
                            "dbo.b_MoneySort RIGHT OUTER JOIN dbo.c_InBill ON dbo.b_MoneySort.No = dbo.c_InBill.MoneySortNo LEFT OUTER JOIN " & _
                            "dbo.b_PayableSet ON dbo.c_InBill.PayableNo = dbo.b_PayableSet.No LEFT OUTER JOIN " & _
                            "dbo.b_Provide ON dbo.c_InBill.ProvideNo = dbo.b_Provide.No LEFT OUTER JOIN " & _
                            "dbo.b_users ON dbo.c_InBill.AuditingUserNo = dbo.b_users.UserNo LEFT OUTER JOIN " & _
                            "dbo.b_InSort ON dbo.c_InBill.InSortNo = dbo.b_InSort.InSortNo LEFT OUTER JOIN " & _
                            "dbo.b_users AS b_users_1 ON dbo.c_InBill.UserNo = b_users_1.UserNo LEFT OUTER JOIN " & _
                            "dbo.b_Employee ON dbo.c_InBill.EmPloyeeNo = dbo.b_Employee.No LEFT OUTER JOIN " & _
                            "dbo.b_bm ON dbo.c_InBill.BmNo = dbo.b_bm.BmNo ON dbo.c_InItems.InBillNo = dbo.c_InBill.No " & _
                            "where dbo.c_InItems.InBillNo=@InNo"

            da.SelectCommand = New SqlCommand(SqlTxt, cn)
            da.SelectCommand.Parameters.AddWithValue("@InNo", InNo.Trim)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim TotalPrice As Double = 0
                ' The rate is read from the first row only, as the rows of one bill share the
                ' header's rate. A null rate makes CDbl throw, which ends in the outer Catch with
                ' no report.
                Dim ExchangeRate As Double = CDbl(dt.Rows(0)("汇率"))
                For Each rw As DataRow In dt.Rows
                    ' Items missing a quantity or a price are left out of the total but still
                    ' printed. Example: items of 2 × 10.5 and 3 × null give a total of 21.
                    If Not rw("数量") Is DBNull.Value AndAlso _
                         Not rw("单价") Is DBNull.Value Then
                        TotalPrice = TotalPrice + rw("数量") * rw("单价")
                    End If
                    ' Each row's category name is filled from its category number through
                    ' Product.Share.GetFullClassName with "\" as the separator, one call per row.
                    rw("类别名称") = Product.Share.GetFullClassName(rw("类别编号").ToString.Trim, "\", meCls, cn)
                Next
                ' AcceptChanges marks the filled rows as unchanged before the table is handed to
                ' the report.
                dt.AcceptChanges()
                Dim rptd As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                ' The report file is looked up in a Report folder under the application's startup
                ' path. If it cannot be loaded, the outer Catch shows the error.
                rptd.Load(Application.StartupPath & "\Report\ReportInBill.rpt")
                meCls.PrinterSet(rptd, "ReportInBill")
                rptd.SetDataSource(dt)
                ' The currency name and symbol come from the current money sort, not from the
                ' bill's own MoneySortNo, while the converted amount is the item total times the
                ' bill's rate.
                Dim DwNo As String = Meclass.Share.MoneySort.CurrentMoneySortNo(meCls, cn)
                Dim MoneyName As String = Meclass.Share.MoneySort.GetMoneySortNameFromMoneySortNo(DwNo, meCls, cn)
                Dim Sign As String = Meclass.Share.MoneySort.GetSignFromMoneySortNo(DwNo, meCls, cn)
                ' Example: a total of 21 at rate 6.5 gives 136.5. TotalJe then shows 21.00
                ' unconverted, and UpperJe shows the name, 大写, the amount in words from
                ' MoneyConver.Conver and 136.50 prefixed by the symbol.
                Dim UpperTotalPrice As Double = TotalPrice * ExchangeRate
                If PrintToView Then
                    ' In preview, the report document is handed to the ReportView form and is not
                    ' closed here. The three parameters are set before the form is shown.
                    Dim f As New Meclass.ReportView(rptd, False)
                    f.WindowState = FormWindowState.Maximized
                    rptd.SetParameterValue("TotalJe", TotalPrice.ToString("#,##0.00"))
                    rptd.SetParameterValue("UpperJe", MoneyName.Trim & "大写" & Meclass.MoneyConver.Conver(UpperTotalPrice) & "   " & UpperTotalPrice.ToString(Sign.Trim & "#,##0.00"))
                    rptd.SetParameterValue("CompanyName", meCls.GetLtdName)
                    f.Show()
                Else
                    ' For direct printing, the report is closed and disposed in Finally, so it is
                    ' released even when printing fails. The failure still reaches the outer
                    ' Catch.
                    Try
                        rptd.SetParameterValue("TotalJe", TotalPrice.ToString("#,##0.00"))
                        rptd.SetParameterValue("UpperJe", MoneyName.Trim & "大写" & Meclass.MoneyConver.Conver(UpperTotalPrice) & "   " & UpperTotalPrice.ToString(Sign.Trim & "#,##0.00"))
                        rptd.SetParameterValue("CompanyName", meCls.GetLtdName)
                        rptd.PrintToPrinter(1, True, 0, 100)
                    Finally
                        rptd.Close()
                        rptd.Dispose()
                    End Try
                End If
            Else
                ' Reached when no item rows match. This covers an unsaved or deleted bill, and
                ' also a header saved with no items.
                MsgBox("没有找到相关单据[" & InNo.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

#End Region

End Class
