' Provides the quote bill forms with their shared SQL Server operations on c_QuoteBill and
' c_QuoteItems: a list filter built from the user's viewing rights, per-action permission checks,
' and the audit, un-audit, mark-handled, delete and print actions. Each action first runs the
' checks that gate it (IsAuditingBill and one of the IsCan* functions), then works through the
' SqlConnection the caller passes in. When that connection is closed, the action opens it with the
' MeClass object's connection string. Permission checks read the bill's creator and department,
' compare them with the Login object, and return False plus an Exception whose message the action
' shows on request. Errors are shown in a message box and written to MeClass's error file rather
' than thrown, except in GetBillDate. Successful writes are logged through WriteSqlLog.
Imports Meclass.Share.Login
Imports Meclass.MeClass
Namespace Share
    ''' <summary>
    ''' Holds only Shared members, so callers use it without an instance, and all state comes in
    ''' through the parameters.
    ''' </summary>
    Public Class Quote
        ''' <summary>
        ''' Appends up to three conditions to a list query, one for each viewing right the user
        ''' lacks; each right the user holds adds nothing. A condition starts with " where" if the
        ''' text so far contains WHERE in any letter case, and with " and" otherwise. A condition
        ''' added by an earlier step therefore turns the later ones into " and" conditions. User and
        ''' department names have single quotes doubled before they are placed in the literal, so
        ''' "a'b" becomes 'a''b'.
        ''' </summary>
        Public Shared Function SqlAddListImpowerWhere(ByVal LoginInformation As Meclass.Share.Login, ByVal sql As String) As String
            ' The function name doubles as the result variable and is built up step by step; a
            ' user holding all three rights gets the input back unchanged.
            SqlAddListImpowerWhere = sql
            ' Without ListMyselfBjBill, the user's own bills are hidden. Example: sql "select *
            ' from v" and user name "U1" give "select * from v where 操作员<>'U1'".
            If LoginInformation.Impower("ListMyselfBjBill") Then
            Else
                If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") Then
                    SqlAddListImpowerWhere = SqlAddListImpowerWhere & " and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
                Else
                    SqlAddListImpowerWhere = SqlAddListImpowerWhere & " where 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
                End If
            End If
            ' Without ListMyBMBjBill, bills of the user's department entered by other operators
            ' are hidden, while the user's own bills there stay. A row is kept unless both 报价部门
            ' equals the user's department and 操作员 differs from the user.
            If LoginInformation.Impower("ListMyBMBjBill") Then
            Else
                If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") Then
                    SqlAddListImpowerWhere = SqlAddListImpowerWhere & " and ( not (报价部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
                Else
                    SqlAddListImpowerWhere = SqlAddListImpowerWhere & " where ( not (报价部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
                End If
            End If
            ' Without ListOtherBMBjBill, only rows of the user's department are kept. Continuing
            ' the example with department "D1" and all three rights missing, the text grows to
            ' "... where 操作员<>'U1' and ( not (报价部门='D1'and 操作员<>'U1')) and 报价部门='D1'".
            If LoginInformation.Impower("ListOtherBMBjBill") Then
            Else
                If SqlAddListImpowerWhere.ToUpper.Contains("WHERE") Then
                    SqlAddListImpowerWhere = SqlAddListImpowerWhere & " and 报价部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
                Else
                    SqlAddListImpowerWhere = SqlAddListImpowerWhere & " where 报价部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
                End If
            End If
        End Function
#Region "Functions"
        ''' <summary>
        ''' 是否已审核单据
        ''' </summary>
        Public Shared Function IsAuditingBill(ByVal BillNo As String, ByRef meClassObj As Meclass.MeClass, _
                                              ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' A bill counts as audited unless the query below succeeds and finds no audited row;
            ' the catch also sets True.
            IsAuditingBill = True
            Dim me1 As Meclass.MeClass = meClassObj
            Dim Comm As New SqlClient.SqlDataAdapter
            Dim cmd As SqlClient.SqlCommand
            Dim SqlCnnTxt As String = me1.SqlCnnTxt, CnnObj As SqlClient.SqlConnection = c
            Dim Dar As System.Data.SqlClient.SqlDataAdapter
            Dim DTab As New DataTable
            Dim SqlTxt As String
            Dim Exception As Exception
            Try
                ' In a single-line If, the statements joined by the colon after Then all run only
                ' when the connection is closed. An already open connection is reused as it is and
                ' is left open afterwards.
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = SqlCnnTxt : CnnObj.Open()
                ' A bill counts as audited when its AuditingDate is not NULL; the Auditing text
                ' column is not read. A bill number that does not exist also returns no rows and
                ' is therefore reported as not audited.
                SqlTxt = " select No from c_QuoteBill where not(AuditingDate is null) and no=@No"
                Comm.SelectCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Comm.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Comm.Fill(DTab)
                If DTab.Rows.Count > 0 Then
                    IsAuditingBill = True
                Else
                    IsAuditingBill = False
                End If
            Catch Exception
                ' On a query error the bill is reported as audited after the message box, so
                ' callers do not change it.
                IsAuditingBill = True
                MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Exception.Message, Exception.StackTrace)
            End Try
        End Function
        ''' <summary>
        ''' 是否可删除的单据
        ''' </summary>
        Public Shared Function IsCanDeleteBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef Exception As Exception, _
                                               ByRef meClassObj As Meclass.MeClass, _
                                               ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' Starts True and stays True while every rule the user lacks a right for is passed.
            ' Each refusal sets False, puts its message in the ByRef Exception and jumps to label
            ' 100 at the end, so later rules are not checked. On success the caller's Exception is
            ' left untouched.
            IsCanDeleteBill = True
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim me1 As Meclass.MeClass = meClassObj
            Dim Dar As New SqlClient.SqlDataAdapter
            Dim ds As New System.Data.DataSet
            Try
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = me1.SqlCnnTxt : CnnObj.Open()
                ' Only the creator (UserNo) and the department (QuoteBmNo) of the first matching
                ' row are compared below.
                Dim SqlTxt As String = "select No,QuoteBmNo,UserNo from c_QuoteBill where No=@No"
                Dim Dt As New DataTable
                Dar.SelectCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Dar.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Dar.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    '==自己
                    If LoginInformation.Impower("DeleteMyselfBjBill") Then
                    Else
                        ' Both sides are trimmed strings, so trailing blanks in the stored codes
                        ' do not affect the match.
                        If Dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            IsCanDeleteBill = False
                            Exception = New Exception("无权删除自己的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                    '==本部门
                    If LoginInformation.Impower("DeleteMyBMBjBill") Then
                    Else
                        ' This rule fires only for a bill of the user's own department created by
                        ' someone else; the user's own bills are left to the first rule.
                        If Dt.Rows(0)("QuoteBmNo").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not Dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            IsCanDeleteBill = False
                            Exception = New Exception("无权删除本部门中其他人员的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                    '==其他部门
                    If LoginInformation.Impower("DeleteOtherBMBjBill") Then
                    Else
                        ' Example: user U1 of department D1 holds only DeleteMyselfBjBill and
                        ' DeleteMyBMBjBill. A bill of U2 in D1 passes every rule, while a bill of
                        ' U3 in D2 is refused here with the other-department message.
                        If Dt.Rows(0)("QuoteBmNo").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                        Else
                            IsCanDeleteBill = False
                            Exception = New Exception("无权删除其他部门的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                Else
                    ' A missing bill is refused with a not-found message; this path reaches the
                    ' end without the jump.
                    IsCanDeleteBill = False
                    Exception = New Exception("［" & BillNo.Trim & "］不存在。")
                End If
            Catch Ex As System.Exception
                ' The error is shown here and also handed back in Exception, so a caller that
                ' shows Exception.Message shows it a second time.
                MsgBox(Ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Ex.Message, Ex.StackTrace)
                Exception = Ex
                IsCanDeleteBill = False
            End Try
100:
        End Function
        ''' <summary>
        ''' 是否可反审核的单据
        ''' </summary>
        Public Shared Function IsCanAuditingBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef Exception As Exception, _
                                                 ByRef meClassObj As Meclass.MeClass, _
                                                 ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' Uses the same three-rule pattern with the Auditing* rights. Both AuditingBill and
            ' CancelAuditingBill call it, so the same rights govern auditing and un-auditing.
            IsCanAuditingBill = True
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim me1 As Meclass.MeClass = meClassObj
            Dim Dar As New SqlClient.SqlDataAdapter
            Dim ds As New System.Data.DataSet
            Try
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = me1.SqlCnnTxt : CnnObj.Open()
                Dim SqlTxt As String = "select No,QuoteBmNo,UserNo from  c_QuoteBill where No=@No"
                Dim Dt As New DataTable
                Dar.SelectCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Dar.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Dar.Fill(Dt)
                ' A user holding all three Auditing* rights still needs the bill to exist, but no
                ' comparison against its row is made.
                If Dt.Rows.Count > 0 Then
                    '==自己
                    If LoginInformation.Impower("AuditingMyselfBjBill") Then
                    Else
                        ' A user may hold the department right but not the self right. Then the
                        ' user's own bills are refused at this first rule, even though colleagues'
                        ' bills in the department pass.
                        If Dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            IsCanAuditingBill = False
                            Exception = New Exception("无权审核自己的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                    '==本部门
                    If LoginInformation.Impower("AuditingMyBMBjBill") Then
                    Else
                        If Dt.Rows(0)("QuoteBmNo").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not Dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            IsCanAuditingBill = False
                            Exception = New Exception("无权审核本部门中其他人员的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                    '==其他部门
                    If LoginInformation.Impower("AuditingOtherBMBjBill") Then
                    Else
                        If Dt.Rows(0)("QuoteBmNo").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                        Else
                            IsCanAuditingBill = False
                            Exception = New Exception("无权审核其他部门的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                Else
                    IsCanAuditingBill = False
                    ' Not-found refusals use the same message text in every IsCan* check.
                    Exception = New Exception("［" & BillNo.Trim & "］不存在。")
                End If
            Catch Ex As System.Exception
                ' An error while reading counts as a refusal, and the caught exception becomes the
                ' reason handed back.
                MsgBox(Ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Ex.Message, Ex.StackTrace)
                Exception = Ex
                IsCanAuditingBill = False
            End Try
100:
        End Function
        ''' <summary>
        ''' 是否可更新的单据
        ''' </summary>
        Public Shared Function IsCanUpdateBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef Exception As Exception, _
                                               ByRef meClassObj As Meclass.MeClass, _
                                               ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' Uses the same pattern with the Update* rights and the 修改 messages, for deciding
            ' whether a bill may be edited.
            IsCanUpdateBill = True
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim me1 As Meclass.MeClass = meClassObj
            Dim Dar As New SqlClient.SqlDataAdapter
            Dim ds As New System.Data.DataSet
            Try
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = me1.SqlCnnTxt : CnnObj.Open()
                Dim SqlTxt As String = "select No,QuoteBmNo,UserNo from  c_QuoteBill where No=@No"
                Dim Dt As New DataTable
                Dar.SelectCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Dar.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Dar.Fill(Dt)
                ' The bill is looked up by its trimmed number; an empty table goes to the
                ' not-found branch.
                If Dt.Rows.Count > 0 Then
                    '==自己
                    If LoginInformation.Impower("UpdateMyselfBjBill") Then
                    Else
                        If Dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            IsCanUpdateBill = False
                            Exception = New Exception("无权修改自己的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                    '==本部门
                    If LoginInformation.Impower("UpdateMyBMBjBill") Then
                    Else
                        If Dt.Rows(0)("QuoteBmNo").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not Dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            IsCanUpdateBill = False
                            Exception = New Exception("无权修改本部门中其他人员的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                    '==其他部门
                    If LoginInformation.Impower("UpdateOtherBMBjBill") Then
                    Else
                        ' A bill of the user's own department passes this rule whatever its
                        ' creator; the two rules above handle those bills.
                        If Dt.Rows(0)("QuoteBmNo").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                        Else
                            IsCanUpdateBill = False
                            Exception = New Exception("无权修改其他部门的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                Else
                    IsCanUpdateBill = False
                    Exception = New Exception("［" & BillNo.Trim & "］不存在。")
                End If
            Catch Ex As System.Exception
                ' The error is shown, logged and handed back through Exception, and the function
                ' returns False.
                MsgBox(Ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Ex.Message, Ex.StackTrace)
                Exception = Ex
                IsCanUpdateBill = False
            End Try
100:
        End Function
        ''' <summary>
        ''' 是否有处理单据的权限
        ''' </summary>
        Public Shared Function IsCanDisposeBill(ByVal LoginInformation As Meclass.Share.Login, _
                                                ByRef meClassObj As Meclass.MeClass) As Object
            ' Checks the single right DisposeBjBill without looking up any bill, so no connection
            ' is needed. The Boolean is returned boxed as Object, and DisposalBill and
            ' CancelDisposalBill apply Not to it directly.
            Dim x1 As Boolean = False
            Dim me1 As Meclass.MeClass = meClassObj
            Try
                If LoginInformation.Impower("DisposeBjBill") Then
                    x1 = True
                Else
                    x1 = False
                End If
            Catch Exception As System.Exception
                x1 = False
                me1.ErrWriteToFile(Exception.Message, Exception.StackTrace)
            End Try
            Return x1
        End Function
        ''' <summary>
        ''' 是否可打印的单据
        ''' </summary>
        Public Shared Function IsCanPrintBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef Exception As Exception, _
                                              ByRef meClassObj As Meclass.MeClass, _
                                              ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' Uses the same three-rule pattern with the Print* rights. PrintBill calls it after
            ' opening the connection and shows the returned message itself.
            IsCanPrintBill = True
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim me1 As Meclass.MeClass = meClassObj
            Dim Dar As New SqlClient.SqlDataAdapter
            Dim ds As New System.Data.DataSet
            Try
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = me1.SqlCnnTxt : CnnObj.Open()
                Dim SqlTxt As String = "select No,QuoteBmNo,UserNo from  c_QuoteBill where No=@No"
                Dim Dt As New DataTable
                Dar.SelectCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Dar.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Dar.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    '==自己
                    If LoginInformation.Impower("PrintMyselfBjBill") Then
                    Else
                        If Dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            IsCanPrintBill = False
                            Exception = New Exception("无权打印自己的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                    '==本部门
                    If LoginInformation.Impower("PrintMyBMBjBill") Then
                    Else
                        If Dt.Rows(0)("QuoteBmNo").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not Dt.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            IsCanPrintBill = False
                            Exception = New Exception("无权打印本部门中其他人员的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                    '==其他部门
                    If LoginInformation.Impower("PrintOtherBMBjBill") Then
                    Else
                        If Dt.Rows(0)("QuoteBmNo").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                        Else
                            IsCanPrintBill = False
                            Exception = New Exception("无权打印其他部门的报价单［" & BillNo.Trim & "］。")
                            GoTo 100
                        End If
                    End If
                Else
                    ' A bill number with no header row is refused before any report work starts.
                    IsCanPrintBill = False
                    Exception = New Exception("［" & BillNo.Trim & "］不存在。")
                End If
            Catch Ex As System.Exception
                MsgBox(Ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Ex.Message, Ex.StackTrace)
                Exception = Ex
                IsCanPrintBill = False
            End Try
100:
        End Function
#End Region
#Region "Procedure"
        ''' <summary>
        ''' 处理单据,设置处理状态
        ''' </summary>
        Public Shared Function DisposalBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowIsNotAuditing As Boolean, ByVal ShowNoImpower As Boolean, _
                                            ByRef meClassObj As Meclass.MeClass, _
                                            ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' The right is checked before the audit state, so a user without the right gets the
            ' no-right message even for an unaudited bill. Each Show flag only controls whether a
            ' refusal is displayed; the result is False either way.
            DisposalBill = True
            Dim me1 As Meclass.MeClass = meClassObj
            Dim SqlCnnTxt As String = me1.SqlCnnTxt
            Dim Comm As New SqlClient.SqlDataAdapter
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim SqlTxt As String
            Try
                If Not IsCanDisposeBill(LoginInformation, me1) Then
                    DisposalBill = False
                    If ShowNoImpower Then MsgBox("您没有权限处理单据［" & BillNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                    GoTo 100
                End If
                ' Only audited bills can be marked handled; the mark is stored in Complete,
                ' separately from the audit columns.
                If Not IsAuditingBill(BillNo, me1, CnnObj) Then
                    DisposalBill = False
                    If ShowIsNotAuditing Then MsgBox("未审核的报价单［" & BillNo.Trim & "］不能设置为已处理状态。", MsgBoxStyle.Exclamation, "提示窗口")
                    GoTo 100
                End If
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = SqlCnnTxt : CnnObj.Open()
                ' Writes '已处理［' + user name + '｜' + timestamp + '］' into Complete. Convert style
                ' 20 gives "yyyy-mm-dd hh:mi:ss", and rtrim removes the padding of the
                ' default-length nchar.
                SqlTxt = "Update c_QuoteBill set Complete='已处理［' + @UserName + '｜' + rtrim(Convert(nchar,getdate() ,20)) + '］' where no=@No"
                Comm.UpdateCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Comm.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
                Comm.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Comm.UpdateCommand.ExecuteNonQuery()
                ' The log entry carries the client clock (Now), while the stored mark carries the
                ' server time from getdate().
                me1.WriteSqlLog(LoginInformation.UserName, Now, "处理报价单［" & BillNo.Trim & "］。")
                DisposalBill = True
            Catch Exception As System.Exception
                DisposalBill = False
                MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Exception.Message, Exception.StackTrace)
            End Try
100:
        End Function
        ''' <summary>
        ''' 反处理单据
        ''' </summary>
        Public Shared Function CancelDisposalBill(ByVal loginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowNoImpower As Boolean, _
                                                  ByRef meClassObj As Meclass.MeClass, _
                                                  ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' Needs the same DisposeBjBill right as DisposalBill and does not read the audit
            ' state, so the handled mark can be cleared on any bill that passes the right check.
            CancelDisposalBill = True
            Dim me1 As Meclass.MeClass = meClassObj
            Dim SqlCnnTxt As String = me1.SqlCnnTxt
            Dim Comm As New SqlClient.SqlDataAdapter
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim SqlTxt As String
            Try
                If Not IsCanDisposeBill(loginInformation, me1) Then
                    CancelDisposalBill = False
                    If ShowNoImpower Then MsgBox("您没有权限反处理单据［" & BillNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                    GoTo 100
                End If
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = SqlCnnTxt : CnnObj.Open()
                ' Complete is reset to an empty string, not to NULL.
                SqlTxt = "Update c_QuoteBill set Complete='' where no=@No"
                Comm.UpdateCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Comm.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Comm.UpdateCommand.ExecuteNonQuery()
                me1.WriteSqlLog(loginInformation.UserName, Now, "反处理报价单据［" & BillNo.Trim & "］。")
                CancelDisposalBill = True
            Catch Exception As System.Exception
                CancelDisposalBill = False
                MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Exception.Message, Exception.StackTrace)
            End Try
100:
        End Function
        ''' <summary>
        ''' 反审核单据
        ''' </summary>
        Public Shared Function CancelAuditingBill(ByVal loginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowNoAuditingImpower As Boolean, _
                                                  ByRef meClassObj As Meclass.MeClass, _
                                                  ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' The result variable is never set before the checks, so it holds the Boolean default
            ' False on every refusal path; only the completed update sets True.
            Dim me1 As Meclass.MeClass = meClassObj
            Dim SqlCnnTxt As String = me1.SqlCnnTxt
            Dim Comm As New SqlClient.SqlDataAdapter
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim SqlTxt As String
            Try
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = SqlCnnTxt : CnnObj.Open()
                Dim Exception As New System.Exception
                ' Uses the auditing permission check. The bill's current audit state is not read,
                ' so a bill that is not audited is still reset if the user passes the check.
                If Not IsCanAuditingBill(loginInformation, BillNo, Exception, me1, c) Then
                    CancelAuditingBill = False
                    If ShowNoAuditingImpower Then MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    GoTo 100
                End If
                ' When the AuditingAndPeriod system setting is on and the bill's date lies in a
                ' period that IsInCostCountDate reports as costed, the user must confirm the
                ' DeleteCostAfterAndThisDate call for that date. The dialog defaults to No
                ' (Button2). Choosing No, or a False result from that call, ends the function
                ' without un-auditing.
                If me1.GetSystemSet("AuditingAndPeriod") Then
                    ' GetBillDate throws when the bill is missing or its date cannot be read, and
                    ' that exception lands in this function's catch.
                    Dim ThisBillDate As Date = GetBillDate(BillNo.Trim, me1, CnnObj)
                    If ProductCost.Share.Cost.IsInCostCountDate(ThisBillDate, me1, CnnObj) Then
                        If MessageBox.Show("当前单据［" & BillNo.Trim & "］已经核算过，启用审核与核算期间安全策略时不充许反审核已核算过的单据。除非拆消相关已核算期间。" & Chr(13) & "确认要删除相关核算期间吗？", "提示窗口", _
                                           MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
                            If Not ProductCost.Share.Cost.DeleteCostAfterAndThisDate(loginInformation, ThisBillDate, me1, CnnObj) Then
                                CancelAuditingBill = False
                                ' Label 200 is the Exit Function inside the Try. These paths
                                ' return False, skip the update, and show no further message.
                                GoTo 200
                            End If
                        Else
                            CancelAuditingBill = False
                            GoTo 200
                        End If
                    End If
                End If
                ' Clears all three audit columns. Setting AuditingDate back to NULL is what makes
                ' IsAuditingBill report the bill as not audited again, which reopens delete and
                ' audit.
                SqlTxt = "Update c_QuoteBill set Auditing='',AuditingDate=Null,AuditingUserNo='' where no=@No"
                Comm.UpdateCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Comm.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Comm.UpdateCommand.ExecuteNonQuery()
                me1.WriteSqlLog(loginInformation.UserName, Now, "反审核报价单［" & BillNo.Trim & "］。")
                CancelAuditingBill = True
200:            Exit Function
            Catch Exception As System.Exception
                CancelAuditingBill = False
                MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Exception.Message, Exception.StackTrace)
            End Try
100:
        End Function
        ''' <summary>
        ''' 审核单据
        ''' </summary>
        Public Shared Function AuditingBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoAuditingImpower As Boolean, _
                                            ByRef meClassObj As Meclass.MeClass, _
                                            ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' Starts False and proceeds in order: the already-audited check, the permission check,
            ' the cost-period check, then the update. The connection is opened explicitly only
            ' before the period check, because the first two checks open it themselves when it is
            ' closed.
            AuditingBill = False
            Dim me1 As Meclass.MeClass = meClassObj
            Dim SqlCnnTxt As String = me1.SqlCnnTxt
            Dim Comm As New SqlClient.SqlDataAdapter
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim SqlTxt As String
            Try
                ' IsAuditingBill also returns True when its own query fails, so a failed lookup
                ' refuses the audit here as well.
                If IsAuditingBill(BillNo, me1, CnnObj) Then
                    AuditingBill = False
                    If ShowIsAuditing Then MsgBox("要审核的报价单［" & BillNo.Trim & "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                    GoTo 100
                End If
                Dim Exception As New System.Exception
                If Not IsCanAuditingBill(LoginInformation, BillNo, Exception, me1, c) Then
                    AuditingBill = False
                    If ShowNoAuditingImpower Then MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    GoTo 100
                End If
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = SqlCnnTxt : CnnObj.Open()
                ' This is the same cost-period guard as in CancelAuditingBill, here for a bill
                ' dated inside a costed period; without confirmation the bill stays unaudited.
                If me1.GetSystemSet("AuditingAndPeriod") Then
                    Dim ThisBillDate As Date = GetBillDate(BillNo.Trim, me1, CnnObj)
                    If ProductCost.Share.Cost.IsInCostCountDate(ThisBillDate, me1, CnnObj) Then
                        If MessageBox.Show("当前单据［" & BillNo.Trim & "］的日期在已核算过的期间内，启用审核与核算期间安全策略时不充许在已核算过的期间内新增审核单据。除非拆消相关已核算期间。" & Chr(13) & "确认要删除相关核算期间吗？", "提示窗口", _
                                           MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
                            If Not ProductCost.Share.Cost.DeleteCostAfterAndThisDate(LoginInformation, ThisBillDate, me1, CnnObj) Then
                                AuditingBill = False
                                GoTo 200
                            End If
                        Else
                            AuditingBill = False
                            GoTo 200
                        End If
                    End If
                End If
                ' Stores the fixed text '已审核', the server time and the auditor's UserNo. The
                ' AuditingDate written here is what IsAuditingBill, and so DeleteBill and
                ' DisposalBill, test.
                SqlTxt = "Update c_QuoteBill set Auditing='已审核',AuditingDate=getdate(),AuditingUserNo=@UserNo where no=@No"
                Comm.UpdateCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Comm.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim)
                Comm.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Comm.UpdateCommand.ExecuteNonQuery()
                me1.WriteSqlLog(LoginInformation.UserName, Now, "审核报价单［" & BillNo.Trim & "］。")
                AuditingBill = True
200:            Exit Function
            Catch Exception As System.Exception
                ' An error after the checks leaves the bill unaudited and returns False after
                ' showing and logging the message.
                AuditingBill = False
                MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Exception.Message, Exception.StackTrace)
            End Try
100:
        End Function
        ''' <summary>
        ''' 获取相关单据件的日期
        ''' </summary>
        Private Shared Function GetBillDate(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As System.Data.SqlClient.SqlConnection) As Date
            ' Private helper for the two audit actions. Unlike the other methods it rethrows after
            ' showing and logging, so the calling action's catch shows the message a second time.
            Dim me1 As Meclass.MeClass = meClassObj
            Dim DBCmd As New SqlClient.SqlDataAdapter
            Try
                If c.State = ConnectionState.Closed Then c.ConnectionString = me1.SqlCnnTxt : c.Open()
                ' Reads the bill header's date, which the callers pass to the cost-period check.
                Dim SqlTxt As String = "select date from c_QuoteBill where No=@No"
                Dim DtTbl As New DataTable
                DBCmd.SelectCommand = New SqlClient.SqlCommand(SqlTxt, c)
                DBCmd.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
                DBCmd.Fill(DtTbl)
                ' When no row is found, or on an error, the error is shown, logged and thrown to
                ' the caller, so IsInCostCountDate never gets a default date. A NULL date makes
                ' CDate throw, which ends in the catch.
                If DtTbl.Rows.Count > 0 Then GetBillDate = CDate(DtTbl.Rows(0)("date")) Else Throw New Exception("［" & BillNoString.Trim & "］不存在。")
            Catch Exception As System.Exception
                MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Exception.Message, Exception.StackTrace)
                Throw
            End Try
        End Function
        ''' <summary>
        ''' 删除 报价单据
        ''' </summary>
        Public Shared Function DeleteBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoDeleteImpower As Boolean, _
                                          ByRef meClassObj As Meclass.MeClass, _
                                          ByRef c As System.Data.SqlClient.SqlConnection) As Boolean
            ' The audited check runs before the permission check, so an audited bill gets the
            ' audited message even when the user also lacks the delete right.
            DeleteBill = True
            Dim Tx As SqlClient.SqlTransaction = Nothing
            Dim me1 As Meclass.MeClass = meClassObj
            Dim SqlCnnTxt As String = me1.SqlCnnTxt
            Dim Comm As New SqlClient.SqlDataAdapter
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim SqlTxt As String
            Try
                ' A failure inside IsAuditingBill also counts as audited, so the delete is
                ' refused.
                If IsAuditingBill(BillNo, me1, c) Then
                    DeleteBill = False
                    If ShowIsAuditing Then MsgBox("要删除的报价单［" & BillNo.Trim & "］已审核，不能被删除。", MsgBoxStyle.Exclamation, "提示窗口")
                    GoTo 100
                End If
                Dim x1 As Boolean
                Dim Exception As New System.Exception
                ' Exception starts as a placeholder and is replaced by IsCanDeleteBill only on
                ' refusal, so its message is shown only on that path.
                x1 = IsCanDeleteBill(LoginInformation, BillNo, Exception, me1, c)
                If Not x1 Then
                    DeleteBill = False
                    If ShowNoDeleteImpower Then MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    GoTo 100
                End If
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = SqlCnnTxt : CnnObj.Open()
                ' Lines are deleted before the header. Both deletes run in one transaction, so a
                ' failure on the second rolls back the first. Each step is logged on its own.
                Tx = CnnObj.BeginTransaction()
                SqlTxt = " delete from c_QuoteItems where QuoteBillNo =@No"
                ' Each command is created with Tx, because SqlClient requires commands on a
                ' connection with an open local transaction to be enlisted in it.
                Comm.DeleteCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj, Tx)
                Comm.DeleteCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Comm.DeleteCommand.ExecuteNonQuery()
                SqlTxt = " delete from c_QuoteBill where NO =@No"
                Comm.DeleteCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj, Tx)
                Comm.DeleteCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                Comm.DeleteCommand.ExecuteNonQuery()
                ' Logging runs only after Commit. Once a SqlTransaction is committed, its
                ' Connection becomes Nothing, so if a logging call then fails, the catch skips
                ' Rollback and the delete stays.
                Tx.Commit()
                me1.WriteSqlLog(LoginInformation.UserName, Now, "删除报价单［" & BillNo.Trim & "］的条目。")
                me1.WriteSqlLog(LoginInformation.UserName, Now, "删除报价单［" & BillNo.Trim & "］。")
                DeleteBill = True
            Catch Exception As System.Exception
                DeleteBill = False
                ' Rollback is attempted only when the transaction was started and has not already
                ' completed. If the failure happened before BeginTransaction, Tx is still Nothing.
                If Not Tx Is Nothing AndAlso Not Tx.Connection Is Nothing Then Tx.Rollback()
                ' Reports the error through MeClass.MsgboxShow with a fixed headline and the error
                ' text, instead of the plain MsgBox used elsewhere.
                me1.MsgboxShow("删除单据时发生意外。", Exception.Message, "", MessageBoxIcon.Warning, False)
                me1.ErrWriteToFile(Exception.Message, Exception.StackTrace)
            End Try
100:
        End Function
        ''' <summary>
        ''' Checks the print right, loads the bill's lines with their joined header data, fills in
        ''' class names, totals the amount, then either previews or prints the report. Nothing is
        ''' returned, and every outcome is reported by message box.
        ''' </summary>
        Public Shared Sub PrintBill(ByRef LoginInformation As Meclass.Share.Login,
                                    ByVal QuoteBillNo As String, ByVal PrintToView As Boolean,
                                    ByRef meClassObj As Meclass.MeClass,
                                    ByRef c As System.Data.SqlClient.SqlConnection)
            Dim BillNo As String = QuoteBillNo.Trim
            Dim me1 As Meclass.MeClass = meClassObj
            Dim CnnObj As SqlClient.SqlConnection = c
            Dim Comm As New SqlClient.SqlDataAdapter
            Dim SqlCnnTxt As String = me1.SqlCnnTxt
            Dim IsCanPrint As Boolean
            Dim R As CrystalDecisions.CrystalReports.Engine.ReportDocument = Nothing
            Dim Exception As New System.Exception
            Try
                ' The connection is opened here so that IsCanPrintBill and the query below share
                ' it.
                If CnnObj.State = ConnectionState.Closed Then CnnObj.ConnectionString = SqlCnnTxt : CnnObj.Open()
                IsCanPrint = IsCanPrintBill(LoginInformation, BillNo, Exception, me1, CnnObj)
                If Not IsCanPrint Then
                    ' The refusal message comes from IsCanPrintBill and names the rule that
                    ' failed.
                    MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口") : Exit Sub
                End If
                ' Returns one row per line in c_QuoteItems for the bill, with header, client,
                ' department, employee, operator, payment, currency, product and unit data joined
                ' on. The outer joins keep an item row even when a joined record is missing,
                ' leaving those columns DBNull. 类别名称 is returned as an empty string and filled in
                ' below.
                Dim SqlTxt As String = "SELECT dbo.c_QuoteItems.QuoteBillNo AS 报价单号, dbo.c_QuoteBill.ClientNo AS 客户编号, dbo.b_Client.ClientName AS 客户名称, dbo.b_Client.Tel1 AS 电话1, dbo.b_Client.Fax1 AS 电话2, dbo.c_QuoteBill.Date AS 日期, " & _
                     "dbo.c_QuoteBill.Note AS 单备注, dbo.b_Bjsort.SortName AS 报价类别,  dbo.b_bm.BmName AS 报价部门, dbo.b_Employee.Name AS 报价人, dbo.b_bm.Tel AS 报价人电话, dbo.b_bm.Fax AS 报价人传真,  dbo.b_users.UserName AS 操作员, " & _
                     "dbo.b_ReceivableSet.ReceivableName AS 收款方式, dbo.b_MoneySort.MoneySortName AS 币别,  dbo.c_QuoteItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, dbo.b_dw.dwName AS 单位,  " & _
                      "dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, dbo.c_QuoteItems.Number AS 数量, dbo.c_QuoteItems.Unitprice AS 单价,  dbo.c_QuoteItems.Note AS 行备注 , dbo.b_MoneySort.Sign AS 币别标示 " & _
                        "FROM dbo.b_Product LEFT OUTER JOIN dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO RIGHT OUTER JOIN dbo.c_QuoteItems ON dbo.b_Product.No = dbo.c_QuoteItems.ProductNo LEFT OUTER JOIN " & _
                       "dbo.b_Bjsort RIGHT OUTER JOIN dbo.b_bm RIGHT OUTER JOIN dbo.b_MoneySort RIGHT OUTER JOIN dbo.c_QuoteBill ON dbo.b_MoneySort.No = dbo.c_QuoteBill.MoneySortNo LEFT OUTER JOIN " & _
                       "dbo.b_ReceivableSet ON dbo.c_QuoteBill.ReceivableNo = dbo.b_ReceivableSet.No LEFT OUTER JOIN dbo.b_users ON dbo.c_QuoteBill.UserNo = dbo.b_users.UserNo LEFT OUTER JOIN " & _
                  "dbo.b_Employee ON dbo.c_QuoteBill.QuoteEmployeeNo = dbo.b_Employee.No ON dbo.b_bm.BmNo = dbo.c_QuoteBill.QuoteBmNo ON  dbo.b_Bjsort.SortNo = dbo.c_QuoteBill.BJSortNo LEFT OUTER JOIN " & _
                  "dbo.b_Client ON dbo.c_QuoteBill.ClientNo = dbo.b_Client.ClientNo ON dbo.c_QuoteItems.QuoteBillNo = dbo.c_QuoteBill.No Where dbo.c_QuoteItems.QuoteBillNo=@BillNo"
                Comm.SelectCommand = New SqlClient.SqlCommand(SqlTxt, CnnObj)
                Comm.SelectCommand.Parameters.AddWithValue("@BillNo", BillNo.Trim)
                Dim Dtb As New DataTable
                Comm.Fill(Dtb)
                Dim Je As Double
                Dim UseSort As String
                Dim BJSign As String
                ' A bill header with no lines also lands in the not-found branch, because the
                ' query starts from c_QuoteItems.
                If Dtb.Rows.Count > 0 Then
                    Je = 0.0
                    ' The currency name and sign are taken from the first row; every row carries
                    ' the same bill header, so any row would give the same value.
                    UseSort = Dtb.Rows(0)("币别").ToString.Trim
                    For Each Dr As DataRow In Dtb.Rows
                        ' Lines missing a quantity or a price are left out of the total. Example:
                        ' rows (2, 10.5) and (3, NULL) give Je = 21.
                        If Not Dr("数量") Is DBNull.Value AndAlso Not Dr("单价") Is DBNull.Value Then
                            Je += Dr("数量") * Dr("单价")
                        End If
                        ' Calls Product.Share.GetFullClassName once per line, with "\" as the
                        ' separator, to fill the empty class-name column.
                        Dr("类别名称") = Product.Share.GetFullClassName(Dr("类别编号").ToString.Trim, "\", me1, CnnObj)
                    Next
                    ' AcceptChanges commits these edits, so the table handed to the report has no
                    ' pending row changes.
                    Dtb.AcceptChanges()
                    R = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    ' The report file is loaded from the Report folder under the application's
                    ' start-up path; a missing file throws into the catch.
                    R.Load(Application.StartupPath & "\Report\ReportQuoteBill.rpt")
                    ' Printer settings are applied under the key "ReportQuoteBill" before the data
                    ' source and parameters are set.
                    me1.PrinterSet(R, "ReportQuoteBill")
                    R.SetDataSource(Dtb)
                    BJSign = Dtb.Rows(0)("币别标示").ToString.Trim
                    If PrintToView Then
                        ' The preview form receives R and is shown without blocking, so R is not
                        ' closed or disposed on this path.
                        Dim View As New Meclass.ReportView(R, False)
                        View.WindowState = FormWindowState.Maximized
                        R.SetParameterValue("CompanyName", me1.GetLtdName())
                        R.SetParameterValue("LTDAddress", me1.GetLtdAddress.Trim)
                        ' UpperJe joins the currency name, the amount in words from
                        ' MoneyConver.Conver, and the figure formatted with the currency sign as a
                        ' literal prefix. For example, sign "$" with Je 1234.5 gives "$1,234.50".
                        R.SetParameterValue("UpperJe", "总计　" & UseSort.Trim & "大写" & Meclass.MoneyConver.Conver(Je) & "   " & Je.ToString(BJSign.Trim & "#,##0.00"))
                        R.SetParameterValue("Note", "")
                        View.Show()
                    Else
                        R.SetParameterValue("CompanyName", me1.GetLtdName())
                        R.SetParameterValue("LTDAddress", me1.GetLtdAddress.Trim)
                        R.SetParameterValue("UpperJe", "总计　" & UseSort.Trim & "大写" & Meclass.MoneyConver.Conver(Je) & "   " & Je.ToString(BJSign.Trim & "#,##0.00"))
                        R.SetParameterValue("Note", "")
                        ' Prints one collated copy directly, then closes and disposes R, since no
                        ' viewer holds it.
                        R.PrintToPrinter(1, True, 0, 100)
                        R.Close() : R.Dispose()
                    End If
                Else
                    ' Shown when the query returns no rows.
                    MsgBox("没有找到相关单据[" & BillNo.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
            Catch Ex As System.Exception
                ' Releases the report document if it was created before the error, whichever path
                ' was taken.
                If Not R Is Nothing Then R.Close() : R.Dispose()
                MsgBox(Ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                me1.ErrWriteToFile(Ex.Message, Ex.StackTrace)
            End Try
        End Sub
#End Region
    End Class
End Namespace
