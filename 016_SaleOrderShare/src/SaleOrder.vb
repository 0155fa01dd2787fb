''' <summary>
''' Shared helpers for sale-order bills, kept in the c_SaleOrderBill header table and the
''' c_SaleOrderItems line table: rights checks, a list filter, state changes (audit, unaudit,
''' dispose, undispose, delete) and report printing. Every database method takes a connection the
''' caller owns, opens it with mc.SqlCnnTxt only if it is closed, and never closes it, so nested
''' calls share one open connection. The action methods first call read-only checks: IsAuditingBill,
''' and an IsCan*Bill method that reports a refusal through a ByRef Exception and returns False.
''' Only then do they run a parameterised UPDATE or DELETE keyed on the trimmed bill number and
''' write a line through mc.WriteSqlLog. Failures are shown in a message box, passed to
''' mc.ErrWriteToFile and returned as False, except in GetBillDate, which rethrows.
''' </summary>
Public Class SaleOrder
    ''' <summary>
    ''' Appends up to three conditions to a list query, one for each view right the login lacks.
    ''' Each condition starts with " and " if the text so far already holds WHERE in any letter
    ''' case, and with " where " otherwise, so the SQL passed in must end where a WHERE clause or
    ''' condition can follow. Example: user u1 of department d1 lacks only ListMyselfSaleOrderBill,
    ''' and "select * from v" becomes "select * from v where 操作员&lt;&gt;'u1'".
    ''' </summary>
    Public Shared Function SqlAddListImpowerWhere(ByRef LoginInformation As Meclass.Share.Login, ByVal sql As String) As String
        Dim RetSql As String = sql
        '是否有权浏览个人单据权限
        If LoginInformation.Impower("ListMyselfSaleOrderBill") = False Then
            ' This is a substring test on the upper-cased text, so WHERE found anywhere in it
            ' counts, not only as a keyword.
            If RetSql.ToUpper.Contains("WHERE") Then
                ' Values are placed into the SQL text, not passed as parameters, so each one is
                ' trimmed and has its single quotes doubled to keep the literal closed.
                RetSql += " and 操作员<>'" + LoginInformation.UserName.Trim.Replace("'", "''") + "'"
            Else
                RetSql += " where 操作员<>'" + LoginInformation.UserName.Trim.Replace("'", "''") + "'"
            End If
        End If

        '是否有权浏览部门单据权限
        If LoginInformation.Impower("ListMyBMSaleOrderBill") = False Then
            ' By now RetSql may already hold a WHERE added by the first block, so this block and
            ' the next one join with " and ".
            If RetSql.ToUpper.Contains("WHERE") Then
                ' Excludes rows of the user's own department that were entered by someone else.
                ' Rows the user entered, and rows of other departments, pass this condition.
                RetSql += " and ( not (接单部门='" + LoginInformation.BmName.Trim.Replace("'", "''") + "'and 操作员<>'" + LoginInformation.UserName.Trim.Replace("'", "''") + "'))"
            Else
                RetSql += " where ( not (接单部门='" + LoginInformation.BmName.Trim.Replace("'", "''") + "'and 操作员<>'" + LoginInformation.UserName.Trim.Replace("'", "''") + "'))"
            End If
        End If

        '是否有权浏览其他部门单据权限
        If LoginInformation.Impower("ListOtherBMSaleOrderBill") = False Then
            If RetSql.ToUpper.Contains("WHERE") Then
                ' Keeps only rows whose 接单部门 equals the user's department name. The name is
                ' compared as text, not as a department number.
                RetSql += " and 接单部门='" + LoginInformation.BmName.Trim.Replace("'", "''") + "'"
            Else
                RetSql += " where 接单部门='" + LoginInformation.BmName.Trim.Replace("'", "''") + "'"
            End If
        End If
        ' If the login holds all three rights, the SQL comes back unchanged.
        Return RetSql
    End Function

    ''' <summary>
    ''' Returns True when a c_SaleOrderBill row with this number has a non-null AuditingDate. A bill
    ''' that does not exist counts as not audited. Any failure returns True as well, so AuditingBill
    ''' and DeleteBill refuse a bill whose state cannot be read, while DisposalBill lets it through.
    ''' </summary>
    Public Shared Function IsAuditingBill(ByVal BillNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim CnnText As String = mc.SqlCnnTxt '取连接字符串
        Dim cmdstring As String

        Dim tb As New DataTable '数据表实体

        Try
            ' The connection is opened only if it is closed, and it is left open afterwards.
            ' Callers go on to run their own statements on it.
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = CnnText
                Cn.Open() '打开连接
            End If

            ' Audit state is judged by AuditingDate alone, not by the Auditing text column.
            ' AuditingBill sets both columns and CancelAuditingBill clears both.
            cmdstring = " select No from c_SaleOrderBill where not(AuditingDate is null) and no=@No"
            DA.SelectCommand = New SqlClient.SqlCommand(cmdstring, Cn)
            ' The number is trimmed here, as in every query in this class, so " X01 " and "X01"
            ' reach the same bill.
            DA.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            DA.Fill(tb)
            ' Only the presence of a matching row matters. The selected No value is never read.
            If tb.Rows.Count > 0 Then
                IsAuditingBill = True
            Else
                IsAuditingBill = False
            End If
        Catch ex As Exception
            IsAuditingBill = True '有异常发生时，返回到已审核的状态，提高系统安全
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Checks three delete rights against the UserNo and BmNO stored on the bill. The rules run in
    ''' this order: own bill, same department but another user, other department. The first rule
    ''' that blocks sets Exception to a message for the caller to show and returns False. If no rule
    ''' blocks, the result is True and Exception is left as the caller passed it. A missing bill or
    ''' a query error also returns False; an error is shown and logged here as well.
    ''' </summary>
    Public Shared Function IsCanDeleteBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim sql As String
        ' Starts at True, so getting through all three rules without a block means the delete is
        ' allowed.
        IsCanDeleteBill = True
        Try
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = mc.SqlCnnTxt
                Cn.Open()
            End If
            sql = "select No, BmNO,UserNo from c_SaleOrderBill where No=@No"
            Dim tb As New DataTable
            DA.SelectCommand = New SqlClient.SqlCommand(sql, Cn)
            DA.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            DA.Fill(tb)
            If tb.Rows.Count > 0 Then
                '是否有权限删除自己录入的单据
                If LoginInformation.Impower("DeleteMyselfSaleOrderBill") = False Then
                    ' Trimmed text is compared on both sides, so padded numbers in the table still
                    ' match the login's UserNo.
                    If tb.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        IsCanDeleteBill = False
                        Exception = New Exception("无权删除自己的销售单［" + BillNo.Trim + "］。")
                        Exit Function
                    End If
                End If

                '是否有权限删除本部门其他人的单据
                If LoginInformation.Impower("DeleteMyBMSaleOrderBill") = False Then
                    ' Blocks only bills of the user's own department entered by another user. Own
                    ' bills are left to the first rule, and other departments to the third.
                    If tb.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And tb.Rows(0)("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        IsCanDeleteBill = False
                        Exception = New Exception("无权删除本部门中其他人员的销售定单［" + BillNo.Trim + "］。")
                        Exit Function
                    End If
                End If

                ' Blocks any bill of another department, whoever entered it. Example: user U2 of
                ' department D1, without DeleteOtherBMSaleOrderBill, asks to delete a bill of D2
                ' entered by U1; rules one and two do not match, and this rule refuses.
                If LoginInformation.Impower("DeleteOtherBMSaleOrderBill") = False AndAlso tb.Rows(0)("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                    IsCanDeleteBill = False
                    Exception = New Exception("无权删除其他部门的销售定单［" + BillNo.Trim + "］。")
                    Exit Function
                End If
            Else
                ' A bill number with no row is treated as a refusal with a not-found message.
                IsCanDeleteBill = False
                Exception = New Exception("［" + BillNo.Trim + "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' The caught exception itself is handed back, so the caller can show its message the
            ' same way as a refusal.
            Exception = ex
            IsCanDeleteBill = False
        End Try
    End Function

    ''' <summary>
    ''' Same three-rule check as IsCanDeleteBill, using the Auditing rights keys. AuditingBill and
    ''' CancelAuditingBill both call it, so these keys control audit and unaudit alike. Example:
    ''' user U1 of D1 lacks only AuditingMyBMSaleOrderBill and tries a bill of D1 entered by U2;
    ''' rule one is skipped, and rule two matches and returns False.
    ''' </summary>
    Public Shared Function IsCanAuditingBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim sql As String
        IsCanAuditingBill = True
        Try
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = mc.SqlCnnTxt
                Cn.Open()
            End If
            sql = "select No, BmNO,UserNo from  c_SaleOrderBill where No=@No"
            Dim tb As New DataTable
            DA.SelectCommand = New SqlClient.SqlCommand(sql, Cn)
            DA.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            DA.Fill(tb)
            If tb.Rows.Count > 0 Then
                '是否有权限审核自己录入的单据
                If LoginInformation.Impower("AuditingMyselfSaleOrderBill") = False Then
                    ' Applies only when the own-bill right is missing. It matches when the bill's
                    ' UserNo equals the login's UserNo after both are trimmed.
                    If tb.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        IsCanAuditingBill = False
                        Exception = New Exception("无权审核自己的销售定单［" + BillNo.Trim + "］。")
                        Exit Function
                    End If
                End If

                '是否有权限审核本部门其他人的单据
                If LoginInformation.Impower("AuditingMyBMSaleOrderBill") = False Then
                    If tb.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And tb.Rows(0)("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        IsCanAuditingBill = False
                        Exception = New Exception("无权审核本部门中其他人员的销售定单［" + BillNo.Trim + "］。")
                        Exit Function
                    End If
                End If

                ' AndAlso means the department comparison is read only when the right is missing.
                If LoginInformation.Impower("AuditingOtherBMSaleOrderBill") = False AndAlso tb.Rows(0)("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                    IsCanAuditingBill = False
                    Exception = New Exception("无权审核其他部门的销售定单［" + BillNo.Trim + "］。")
                    Exit Function
                End If
            Else
                IsCanAuditingBill = False
                Exception = New Exception("［" + BillNo.Trim + "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanAuditingBill = False
        End Try
    End Function

    ''' <summary>
    ''' Same three-rule check as IsCanDeleteBill, using the Update rights keys. No method of this
    ''' class calls it; it serves callers that edit bills.
    ''' </summary>
    Public Shared Function IsCanUpdateBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim sql As String
        IsCanUpdateBill = True
        Try
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = mc.SqlCnnTxt
                Cn.Open()
            End If
            sql = "select No, BmNO,UserNo from  c_SaleOrderBill where No=@No"
            Dim tb As New DataTable
            DA.SelectCommand = New SqlClient.SqlCommand(sql, Cn)
            DA.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            DA.Fill(tb)
            If tb.Rows.Count > 0 Then
                '是否有权限修改自己录入的单据
                If LoginInformation.Impower("UpdateMyselfSaleOrderBill") = False Then
                    ' A refusal here ends the method at once, so the department rules are not
                    ' reached for the user's own bill.
                    If tb.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        IsCanUpdateBill = False

                        Exception = New Exception("无权修改自己的销售定单［" + BillNo.Trim + "］。")
                        Exit Function
                    End If
                End If

                '是否有权限修改本部门其他人的单据
                If LoginInformation.Impower("UpdateMyBMSaleOrderBill") = False Then
                    If tb.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And tb.Rows(0)("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        IsCanUpdateBill = False
                        Exception = New Exception("无权修改本部门中其他人员的销售定单［" + BillNo.Trim + "］。")
                        Exit Function
                    End If
                End If

                If LoginInformation.Impower("UpdateOtherBMSaleOrderBill") = False AndAlso tb.Rows(0)("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                    IsCanUpdateBill = False
                    Exception = New Exception("无权修改其他部门的销售定单［" + BillNo.Trim + "］。")
                    Exit Function
                End If
            Else
                IsCanUpdateBill = False
                Exception = New Exception("［" + BillNo.Trim + "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanUpdateBill = False
        End Try
    End Function

    ''' <summary>
    ''' A rights check only, on DisposeSaleOrderBill; no bill is read. DisposalBill and
    ''' CancelDisposalBill both use it. The function has no As clause, so its result is typed Object
    ''' and holds a Boolean.
    ''' </summary>
    Public Shared Function IsCanDisposeBill(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass)
        Dim retValue As Boolean = False
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例

        Try
            '是否有权限设置已处理状态
            If LoginInformation.Impower("DisposeSaleOrderBill") Then
                retValue = True
            Else
                retValue = False
            End If
        Catch ex As Exception
            retValue = False
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Same three-rule check as IsCanDeleteBill, using the Print rights keys. PrintBill and
    ''' PrintLeatherBill call it before any report work starts.
    ''' </summary>
    Public Shared Function IsCanPrintBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim sql As String
        IsCanPrintBill = True
        Try
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = mc.SqlCnnTxt
                Cn.Open()
            End If
            sql = "select No, BmNO,UserNo from  c_SaleOrderBill where No=@No"
            Dim tb As New DataTable
            DA.SelectCommand = New SqlClient.SqlCommand(sql, Cn)
            DA.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            DA.Fill(tb)
            If tb.Rows.Count > 0 Then
                '是否有权限打印自己录入的单据
                If LoginInformation.Impower("PrintMyselfSaleOrderBill") = False Then
                    If tb.Rows(0)("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        IsCanPrintBill = False

                        Exception = New Exception("无权打印自己的销售定单［" + BillNo.Trim + "］。")
                        Exit Function
                    End If
                End If

                '是否有权限打印本部门其他人的单据
                If LoginInformation.Impower("PrintMyBMSaleOrderBill") = False Then
                    If tb.Rows(0)("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And tb.Rows(0)("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        IsCanPrintBill = False
                        Exception = New Exception("无权打印本部门中其他人员的销售定单［" + BillNo.Trim + "］。")
                        Exit Function
                    End If
                End If

                ' Other-department bills are refused even when the department rule above allowed
                ' the user's own department.
                If LoginInformation.Impower("PrintOtherBMSaleOrderBill") = False AndAlso tb.Rows(0)("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                    IsCanPrintBill = False
                    Exception = New Exception("无权打印其他部门的销售定单［" + BillNo.Trim + "］。")
                    Exit Function
                End If
            Else
                IsCanPrintBill = False
                Exception = New Exception("［" + BillNo.Trim + "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            IsCanPrintBill = False
        End Try
    End Function

    ''' <summary>
    ''' Marks an audited bill as handled by writing 已处理［user｜time］ into Complete. The steps run in
    ''' order: the dispose right, then the audit state, then the update and the log line. Each
    ''' refusal returns False, and shows a message box only when its flag is True.
    ''' </summary>
    Public Shared Function DisposalBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowIsNotAuditing As Boolean, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim CnnString As String = mc.SqlCnnTxt '取连接字符串
        Dim cmdstring As String
        Try
            ' The rights check runs before any database access, so a user without the right never
            ' opens the connection here.
            If Not IsCanDisposeBill(LoginInformation, mc) Then
                DisposalBill = False
                If ShowNoImpower Then MsgBox("您没有权限处理单据［" + BillNo.Trim + "］。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            End If


            ' Unaudited bills are refused. IsAuditingBill returns True on a lookup error, so in
            ' that case the update still goes ahead.
            If Not IsAuditingBill(BillNo, mc, Cn) Then '取是否已经审核的记号
                DisposalBill = False
                If ShowIsNotAuditing Then MsgBox("未审核的销售定单［" + BillNo.Trim + "］不能设置为已处理状态。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            End If

            ' IsAuditingBill has normally opened the connection already; this check covers the
            ' case where it is closed again.
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = CnnString
                Cn.Open() '打开连接
            End If

            ' The text for Complete is built in SQL from the trimmed user name and the server
            ' time. CONVERT style 20 gives yyyy-mm-dd hh:mi:ss, and rtrim removes the padding of
            ' the nchar conversion.
            cmdstring = "Update c_SaleOrderBill set Complete='已处理［' + @UserName + '｜' + rtrim(Convert(nchar,getdate() ,20)) + '］' where no=@No"
            DA.UpdateCommand = New SqlClient.SqlCommand(cmdstring, Cn)
            DA.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
            DA.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            DA.UpdateCommand.ExecuteNonQuery()
            ' The log line is written only after the update has run without an exception.
            mc.WriteSqlLog(LoginInformation.UserName, Date.Now, "处理销售定单［" + BillNo.Trim + "］。")
            DisposalBill = True
            Exit Function
        Catch ex As Exception
            DisposalBill = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Sets Complete to an empty string under the same dispose right. Unlike DisposalBill, it
    ''' checks neither the audit state nor whether the bill exists.
    ''' </summary>
    Public Shared Function CancelDisposalBill(ByVal loginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim CnnString As String = mc.SqlCnnTxt '取连接字符串
        Dim cmdstring As String

        ' Every path sets the result again, so this first value has no effect on what the function
        ' returns.
        CancelDisposalBill = True

        Try
            If Not IsCanDisposeBill(loginInformation, mc) Then
                CancelDisposalBill = False
                If ShowNoImpower Then MsgBox("您没有权限反处理单据［" + BillNo.Trim + "］。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            End If

            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = CnnString
                Cn.Open() '打开连接
            End If

            ' An empty string, not NULL, is stored, which matches the starting state that
            ' DisposalBill overwrites.
            cmdstring = "Update c_SaleOrderBill set Complete='' where no=@No"
            DA.UpdateCommand = New SqlClient.SqlCommand(cmdstring, Cn)
            DA.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            DA.UpdateCommand.ExecuteNonQuery()
            mc.WriteSqlLog(loginInformation.UserName, Date.Now, "反处理销售定单［" + BillNo.Trim + "］。")
            CancelDisposalBill = True
            Exit Function
        Catch ex As Exception
            CancelDisposalBill = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Reverses an audit by clearing Auditing, AuditingDate and AuditingUserNo. It needs the audit
    ''' right from IsCanAuditingBill. When the AuditingAndPeriod setting is on and the bill date
    ''' lies in a cost-counted period, it asks the user whether to remove those periods; a No answer
    ''' or a failed removal returns False and leaves the bill unchanged. It does not check that the
    ''' bill is audited at the moment.
    ''' </summary>
    Public Shared Function CancelAuditingBill(ByVal loginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowNoAuditingImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim retValue As Boolean = False
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim CnnString As String = mc.SqlCnnTxt '取连接字符串
        Dim cmdstring As String
        Try
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = CnnString
                Cn.Open() '打开连接
            End If

            ' The check replaces e only when it refuses. The message is shown only when
            ' ShowNoAuditingImpower is True.
            Dim e As New Exception
            If Not IsCanAuditingBill(loginInformation, BillNo, e, mc, c) Then
                retValue = False
                If ShowNoAuditingImpower Then MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
                ' retValue is still False here, but Exit Function skips the final Return, so the
                ' function gives back its default value, which is also False.
                Exit Function
            End If


            '检查是否已核算过，如已核算过，不能反审核单据
            If mc.GetSystemSet("AuditingAndPeriod") Then
                ' GetBillDate rethrows on an error or a missing bill, which lands in this method's
                ' Catch and returns False after a second message box.
                Dim DateString As DateTime = GetBillDate(BillNo.Trim, mc, Cn)
                If ProductCost.Share.Cost.IsInCostCountDate(DateString, mc, Cn) Then
                    ' The default button is No, so pressing Enter declines. On Yes,
                    ' DeleteCostAfterAndThisDate is called with the bill date, and only a True
                    ' result lets the unaudit go on.
                    If MessageBox.Show("当前单据［" + BillNo.Trim + "］已经核算过，启用审核与核算期间安全策略时不充许反审核已核算过的单据。除非拆消相关已核算期间。" + vbCr + "确认要删除相关核算期间吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                        ' The empty Then branch means success simply falls through to the update
                        ' below.
                        If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(loginInformation, DateString, mc, Cn) Then
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
            End If

            ' Clearing AuditingDate to NULL is what makes IsAuditingBill report the bill as not
            ' audited.
            cmdstring = "Update c_SaleOrderBill set Auditing='',AuditingDate=Null,AuditingUserNo='' where no=@No"
            DA.UpdateCommand = New SqlClient.SqlCommand(cmdstring, Cn)
            DA.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            DA.UpdateCommand.ExecuteNonQuery()

            mc.WriteSqlLog(loginInformation.UserName, Date.Now, "反审核销售定单［" + BillNo.Trim + "］。")
            retValue = True
        Catch ex As Exception
            retValue = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Sets Auditing to 已审核, AuditingDate to the server time and AuditingUserNo to the login's
    ''' UserNo. Steps, in order: refuse a bill that is already audited, check the audit right, apply
    ''' the same cost-period guard as CancelAuditingBill, then update and log. Each early exit
    ''' returns False, and its message depends on the matching Show flag.
    ''' </summary>
    Public Shared Function AuditingBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoAuditingImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim retValue As Boolean = False
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim CnnString As String = mc.SqlCnnTxt '取连接字符串
        Dim cmdstring As String

        Try
            ' IsAuditingBill returns True on a lookup error, so a failure here is reported as
            ' already audited. A missing bill passes this test and is then refused by
            ' IsCanAuditingBill with a not-found message.
            If IsAuditingBill(BillNo, mc, Cn) Then '取是否已经审核的标记
                retValue = False
                If ShowIsAuditing Then MsgBox("要审核的销售定单［" + BillNo.Trim + "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            Else
                Dim e As New Exception
                If Not IsCanAuditingBill(LoginInformation, BillNo, e, mc, c) Then
                    retValue = False
                    If ShowNoAuditingImpower Then MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Function
                End If
                ' The rights checks have normally opened the connection already; it is reopened
                ' here only if it was closed again.
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = CnnString
                    Cn.Open() '打开连接
                End If
                '检查是否已核算过，如已核算过，不能新增相关单据
                If mc.GetSystemSet("AuditingAndPeriod") Then
                    Dim DateString As DateTime = GetBillDate(BillNo.Trim, mc, Cn)
                    ' Here the guard stops a new audit from entering a period that is already
                    ' counted, while in CancelAuditingBill it stops one from being removed.
                    If ProductCost.Share.Cost.IsInCostCountDate(DateString, mc, Cn) Then
                        If MessageBox.Show("当前单据［" + BillNo.Trim + "］的日期在已核算过的期间内，启用审核与核算期间安全策略时不充许在已核算过的期间内新增审核单据。除非拆消相关已核算期间。" + vbCr + "确认要删除相关核算期间吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                            If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(LoginInformation, DateString, mc, Cn) Then
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    End If
                End If

                ' The audit stamp uses the database server's clock, not the client's clock.
                cmdstring = "Update c_SaleOrderBill set Auditing='已审核',AuditingDate=getdate(),AuditingUserNo=@UserNo where no=@No"
                DA.UpdateCommand = New SqlClient.SqlCommand(cmdstring, Cn)
                DA.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim)
                DA.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                DA.UpdateCommand.ExecuteNonQuery()

                mc.WriteSqlLog(LoginInformation.UserName, Date.Now, "审核销售定单［" + BillNo.Trim + "］。")
                retValue = True
            End If
        Catch ex As Exception
            retValue = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' The date is read on the connection passed in. Errors, and a missing bill, are shown,
    ''' logged and thrown to the caller.
    ''' </summary>
    Private Shared Function GetBillDate(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As DateTime
        Dim retDateTime As DateTime
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = mc.SqlCnnTxt
                c.Open()
            End If

            Dim sql As String = "select date from c_SaleOrderBill where No=@No"
            Dim tb As New DataTable
            DA.SelectCommand = New SqlClient.SqlCommand(sql, c)
            DA.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            DA.Fill(tb)
            If tb.Rows.Count > 0 Then
                ' The date value is converted implicitly from the row. A NULL date cannot become a
                ' DateTime and throws here, and the Catch below handles and rethrows it.
                retDateTime = tb.Rows(0)("date")
            Else
                Throw New Exception("［" & BillNoString.Trim & "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' A bare Throw keeps the original stack trace. The user has already seen the message
            ' box, and the caller's Catch then handles the same exception again.
            Throw

        End Try
        Return retDateTime
    End Function

    ''' <summary>
    ''' Deletes a bill's item rows and then its header row, after refusing an audited bill and
    ''' checking the delete rights. A refusal returns False, with a message only if its flag is set.
    ''' Any error rolls back the transaction, shows a box through mc.MsgboxShow and logs the error.
    ''' </summary>
    Public Shared Function DeleteBill(ByVal LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoDeleteImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim DA As New SqlClient.SqlDataAdapter
        Dim CnnString As String = mc.SqlCnnTxt '取连接字符串
        Dim cmdstring As String

        Dim tr As SqlClient.SqlTransaction = Nothing
        ' The result starts at True and is set again on every path below.
        DeleteBill = True
        Try
            ' A lookup error inside IsAuditingBill returns True, so a bill whose state cannot be
            ' read is refused as audited.
            If IsAuditingBill(BillNo, mc, c) Then
                DeleteBill = False
                If ShowIsAuditing Then MsgBox("要删除的销售定单［" + BillNo.Trim + "］已审核，不能被删除。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            Else
                Dim e As New Exception
                ' A missing bill passes the audit check, since no row means not audited, and is
                ' refused here with the not-found message.
                If Not IsCanDeleteBill(LoginInformation, BillNo, e, mc, c) Then
                    DeleteBill = False
                    If ShowNoDeleteImpower Then MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Function

                End If

                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = CnnString
                    Cn.Open() '打开连接
                End If

                ' Both deletes run in one transaction. If the header delete fails, the item
                ' delete is rolled back, though the log line for the items is already written.
                tr = Cn.BeginTransaction()
                ' Item rows are matched on SaleOrderNo and removed before the header, which is
                ' matched on NO.
                cmdstring = " delete from c_SaleOrderItems where SaleOrderNo =@No"
                DA.DeleteCommand = New SqlClient.SqlCommand(cmdstring, Cn, tr)
                DA.DeleteCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                DA.DeleteCommand.ExecuteNonQuery()
                mc.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除销售定单［" + BillNo.Trim + "］的条目。")

                cmdstring = " delete from c_SaleOrderBill where NO =@No"
                DA.DeleteCommand = New SqlClient.SqlCommand(cmdstring, Cn, tr)
                DA.DeleteCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                DA.DeleteCommand.ExecuteNonQuery()
                ' The second log line is written only after the commit succeeds.
                tr.Commit()
                mc.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除销售定单［" + BillNo.Trim + "］。")

                DeleteBill = True
            End If
        Catch ex As Exception
            DeleteBill = False
            ' SqlTransaction.Connection is Nothing once the transaction has been committed or
            ' rolled back. This test therefore skips the rollback when tr was never started and
            ' when a failure comes after a successful Commit.
            If tr IsNot Nothing AndAlso tr.Connection IsNot Nothing Then
                Try
                    ' An error from Rollback is swallowed, so the exception reported below is
                    ' still the original one.
                    tr.Rollback()
                Catch
                End Try
            End If
            mc.MsgboxShow("删除单据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Checks the print rights, then loads the bill's item rows joined with header, client,
    ''' product, unit, department, user, currency, payment and order-type lookups. For each row it
    ''' fills 类别名称 and adds quantity times unit price to a total. The table and three parameters go
    ''' to the ReportSaleOrderBill.rpt Crystal report, shown in a maximised ReportView when
    ''' PrintToView is True and sent to the printer otherwise. Every refusal, empty result or error
    ''' is shown in a message box; nothing is returned.
    ''' </summary>
    Public Shared Sub PrintBill(ByRef LoginInformation As Meclass.Share.Login, ByVal SaleOrderBillNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim SaleOrderBill As String = SaleOrderBillNo.Trim
        Dim LoginInfo As Meclass.Share.Login = LoginInformation
        Dim CnnString As String = mc.SqlCnnTxt
        Dim DA As New SqlClient.SqlDataAdapter

        Dim sql As String
        Try
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = CnnString
                Cn.Open()
            End If

            Dim e1 As New Exception
            ' A refused print always shows its reason; this method has no flag to keep it quiet.
            If Not IsCanPrintBill(LoginInfo, SaleOrderBill, e1, mc, Cn) Then
                MsgBox(e1.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            ' Rows come from c_SaleOrderItems filtered by SaleOrderNo, so a header with no item
            ' lines gives no rows and the not-found message below. The constant '' AS 类别名称 makes a
            ' string column that the loop fills in.
            sql = "SELECT dbo.c_SaleOrderItems.SaleOrderNo AS 销售定单号, dbo.c_SaleOrderBill.ClientNo AS 客户编号, dbo.b_Client.ClientName AS 客户名称, " _
                + " dbo.b_Client.Tel1 AS 客户电话1, dbo.b_Client.Fax1 AS 客户传真1, dbo.b_Client.Address AS 客户地址, " _
                + " dbo.c_SaleOrderBill.DeliveryAddress AS 交货地址, dbo.c_SaleOrderBill.DeliveryDate AS 交货日期, dbo.c_SaleOrderBill.ClientOrderNo AS 客户定单号, " _
                + " dbo.b_SaleOrderSort.SortName AS 定单类别, dbo.c_SaleOrderBill.Date AS 日期, dbo.b_bm.BmName AS 接单部门, dbo.b_Employee.Name AS 接单人, " _
                + " dbo.b_users.UserName AS 操作人, dbo.c_SaleOrderBill.Note AS 单备注, dbo.c_SaleOrderBill.Auditing AS 审核状态, " _
                + " dbo.c_SaleOrderBill.AuditingDate AS 审核日期, b_users_1.UserName AS 审核用户, dbo.c_SaleOrderBill.Complete AS 处理情况, " _
                + " dbo.b_ReceivableSet.ReceivableName AS 收款方式, dbo.b_MoneySort.MoneySortName AS 币别, dbo.c_SaleOrderBill.ExchangeRate AS 汇率, " _
                + " dbo.b_MoneySort.Sign AS 币别标示, dbo.c_SaleOrderItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, " _
                + " dbo.b_dw.dwName AS 单位, dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, dbo.c_SaleOrderItems.Number AS 数量, " _
                + " dbo.c_SaleOrderItems.UnitPrice AS 单价, dbo.c_SaleOrderItems.Note AS 行备注 FROM dbo.b_dw RIGHT OUTER JOIN" _
                + " dbo.b_Product ON dbo.b_dw.dwNO = dbo.b_Product.DwNo RIGHT OUTER JOIN dbo.c_SaleOrderItems ON dbo.b_Product.No = dbo.c_SaleOrderItems.ProductNo" _
                + " LEFT OUTER JOIN dbo.b_users RIGHT OUTER JOIN dbo.b_Employee RIGHT OUTER JOIN dbo.c_SaleOrderBill ON dbo.b_Employee.No = dbo.c_SaleOrderBill.EmployeeNo" _
                + " LEFT OUTER JOIN dbo.b_MoneySort ON dbo.c_SaleOrderBill.MoneySortNo = dbo.b_MoneySort.No LEFT OUTER JOIN dbo.b_ReceivableSet ON" _
                + " dbo.c_SaleOrderBill.ReceivableNo = dbo.b_ReceivableSet.No LEFT OUTER JOIN dbo.b_users AS b_users_1 ON dbo.c_SaleOrderBill.AuditingUserNo = b_users_1.UserNo ON  dbo.b_users.UserNo = dbo.c_SaleOrderBill.UserNo" _
                + " LEFT OUTER JOIN dbo.b_bm ON dbo.c_SaleOrderBill.BmNo = dbo.b_bm.BmNo LEFT OUTER JOIN dbo.b_SaleOrderSort ON" _
                + " dbo.c_SaleOrderBill.SaleOrderSortNo = dbo.b_SaleOrderSort.SortNo LEFT OUTER JOIN dbo.b_Client ON dbo.c_SaleOrderBill.ClientNo = dbo.b_Client.ClientNo ON" _
                + " dbo.c_SaleOrderItems.SaleOrderNo = dbo.c_SaleOrderBill.No" & _
                " Where dbo.c_SaleOrderItems.SaleOrderNo=@SaleOrderNo"
            DA.SelectCommand = New SqlClient.SqlCommand(sql, Cn)
            DA.SelectCommand.Parameters.AddWithValue("@SaleOrderNo", SaleOrderBill.Trim)
            Dim tb As New DataTable
            DA.Fill(tb)

            If tb.Rows.Count > 0 Then
                Dim TotalPrice As Double = 0
                Dim DestinationMoneyName As String
                Dim DestinationMoneySign As String

                ' Currency name, rate and sign are read from the first row. Every row repeats the
                ' same header values because all rows belong to one bill.
                Dim ItemMoneyName As String = tb.Rows(0)("币别").ToString.Trim
                ' CType fails on a NULL exchange rate, which ends in the Catch with no report.
                Dim ItemExchangeRate As Double = CType(tb.Rows(0)("汇率"), Double)
                Dim ItemMoneySign As String = tb.Rows(0)("币别标示").ToString.Trim

                For Each r As DataRow In tb.Rows
                    ' A row with no quantity or no price is left out of the total but still
                    ' printed. Example: rows (2, 10.5), (3, NULL) and (1, 4) give a total of 25.
                    If Not r("数量") Is System.DBNull.Value AndAlso Not r("单价") Is System.DBNull.Value Then
                        ' The two values are Object and are multiplied late-bound before being
                        ' added to the Double total.
                        TotalPrice += r("数量") * r("单价")
                    End If
                    ' One call per row on the shared connection fills the full class path of the
                    ' product, with parts joined by a backslash.
                    r("类别名称") = Product.Share.GetFullClassName(r("类别编号").ToString.Trim(), "\", mc, Cn)
                Next
                ' AcceptChanges clears the Modified state that the column writes set on each row,
                ' before the table is bound to the report.
                tb.AcceptChanges()

                Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                ' The report file path is built from the program's startup folder.
                rpt.Load(Application.StartupPath + "\Report\ReportSaleOrderBill.rpt")
                mc.PrinterSet(rpt, "ReportSaleOrderBill")
                rpt.SetDataSource(tb)

                ' The total in the bill's currency is multiplied by the header's exchange rate.
                ' Example: 25 at rate 7 gives 175, which UpperJe shows in the currency returned by
                ' CurrentMoneySortNo.
                Dim TotalMoney As Double = TotalPrice * ItemExchangeRate
                Dim DestinationMoneySortNo As String = Meclass.Share.MoneySort.CurrentMoneySortNo(mc, Cn)
                DestinationMoneyName = Meclass.Share.MoneySort.GetMoneySortNameFromMoneySortNo(DestinationMoneySortNo, mc, Cn)
                DestinationMoneySign = Meclass.Share.MoneySort.GetSignFromMoneySortNo(DestinationMoneySortNo, mc, Cn)

                If PrintToView Then
                    Dim rv As New Meclass.ReportView(rpt, False)
                    rv.WindowState = FormWindowState.Maximized
                    rpt.SetParameterValue("CompanyName", mc.GetLtdName()) '传递参数
                    ' The currency sign is put in front of the pattern #,##0.00, so 1234.5 with
                    ' sign $ prints as $1,234.50 after 总计：.
                    rpt.SetParameterValue("TotalJE", "总计：" + TotalPrice.ToString(ItemMoneySign.Trim & "#,##0.00")) '传递参数
                    ' UpperJe joins the target currency's name, 大写, the output of
                    ' MoneyConver.Conver for TotalMoney, three spaces, and TotalMoney formatted
                    ' with the target sign.
                    rpt.SetParameterValue("UpperJe", DestinationMoneyName.Trim + "大写" + Meclass.MoneyConver.Conver(TotalMoney) + "   " + TotalMoney.ToString(DestinationMoneySign.Trim & "#,##0.00")) '传递参数

                    ' In the preview branch rpt stays open, because the ReportView window holds
                    ' it; only the printer branch closes and disposes it.
                    rv.Show()
                Else
                    rpt.SetParameterValue("CompanyName", mc.GetLtdName()) '传递参数
                    rpt.SetParameterValue("TotalJE", "总计：" + TotalPrice.ToString(ItemMoneySign.Trim & "#,##0.00")) '传递参数
                    rpt.SetParameterValue("UpperJe", DestinationMoneyName.Trim + "大写" + Meclass.MoneyConver.Conver(TotalMoney) + "   " + TotalMoney.ToString(DestinationMoneySign.Trim & "#,##0.00")) '传递参数
                    ' Prints one collated copy with page bounds 0 and 100, then releases the
                    ' report document.
                    rpt.PrintToPrinter(1, True, 0, 100)
                    rpt.Close()
                    rpt.Dispose()
                End If
            Else
                ' Reached when the bill has no item rows as well as when the bill does not exist.
                MsgBox("没有找到相关单据[" + SaleOrderBill.Trim + "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as PrintBill, using the leather report. It adds seven property columns, filled per
    ''' product from leather.PropertyLeather, plus Address, Tel and Fax report parameters. It stops
    ''' at once unless the ShowLeatherProperty system key is set.
    ''' </summary>
    Public Shared Sub PrintLeatherBill(ByRef LoginInformation As Meclass.Share.Login, ByVal SaleOrderBillNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Dim Cn As SqlClient.SqlConnection = c
        Dim mc As Meclass.MeClass = meClassObj '实体化类的实例
        Dim SaleOrderBill As String = SaleOrderBillNo.Trim
        Dim LoginInfo As Meclass.Share.Login = LoginInformation
        Dim CnnString As String = mc.SqlCnnTxt
        Dim DA As New SqlClient.SqlDataAdapter
        '是否启用物料属性
        Dim ExistsProperty As Boolean = False
        ' These two calls run before the Try, so an exception from reading the key or from
        ' building PropertyLeather reaches the caller instead of the message box below.
        ExistsProperty = Meclass.Share.SystemConfig.SystemSet.GetSysKey("ShowLeatherProperty", mc, Cn)
        Dim Lth As New leather.PropertyLeather(LoginInfo, mc, Cn)
        If Not ExistsProperty Then
            MsgBox("您的系统没有启用皮革产品属性，请先设置。", MsgBoxStyle.Exclamation, "提示窗口")
            Exit Sub
        End If

        Dim sql As String
        Try
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = CnnString
                Cn.Open()
            End If

            Dim e1 As New Exception
            If Not IsCanPrintBill(LoginInfo, SaleOrderBill, e1, mc, Cn) Then
                MsgBox(e1.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            sql = "SELECT dbo.c_SaleOrderItems.SaleOrderNo AS 销售定单号, dbo.c_SaleOrderBill.ClientNo AS 客户编号, dbo.b_Client.ClientName AS 客户名称, " _
                + " dbo.b_Client.Tel1 AS 客户电话1, dbo.b_Client.Fax1 AS 客户传真1, dbo.b_Client.Address AS 客户地址, " _
                + " dbo.c_SaleOrderBill.DeliveryAddress AS 交货地址, dbo.c_SaleOrderBill.DeliveryDate AS 交货日期, dbo.c_SaleOrderBill.ClientOrderNo AS 客户定单号, " _
                + " dbo.b_SaleOrderSort.SortName AS 定单类别, dbo.c_SaleOrderBill.Date AS 日期, dbo.b_bm.BmName AS 接单部门, dbo.b_Employee.Name AS 接单人, " _
                + " dbo.b_users.UserName AS 操作人, dbo.c_SaleOrderBill.Note AS 单备注, dbo.c_SaleOrderBill.Auditing AS 审核状态, " _
                + " dbo.c_SaleOrderBill.AuditingDate AS 审核日期, b_users_1.UserName AS 审核用户, dbo.c_SaleOrderBill.Complete AS 处理情况, " _
                + " dbo.b_ReceivableSet.ReceivableName AS 收款方式, dbo.b_MoneySort.MoneySortName AS 币别, dbo.c_SaleOrderBill.ExchangeRate AS 汇率, " _
                + " dbo.b_MoneySort.Sign AS 币别标示, dbo.c_SaleOrderItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, " _
                + " dbo.b_dw.dwName AS 单位, dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, dbo.c_SaleOrderItems.Number AS 数量, " _
                + " dbo.c_SaleOrderItems.UnitPrice AS 单价, dbo.c_SaleOrderItems.Note AS 行备注 FROM dbo.b_dw RIGHT OUTER JOIN" _
                + " dbo.b_Product ON dbo.b_dw.dwNO = dbo.b_Product.DwNo RIGHT OUTER JOIN dbo.c_SaleOrderItems ON dbo.b_Product.No = dbo.c_SaleOrderItems.ProductNo" _
                + " LEFT OUTER JOIN dbo.b_users RIGHT OUTER JOIN dbo.b_Employee RIGHT OUTER JOIN dbo.c_SaleOrderBill ON dbo.b_Employee.No = dbo.c_SaleOrderBill.EmployeeNo" _
                + " LEFT OUTER JOIN dbo.b_MoneySort ON dbo.c_SaleOrderBill.MoneySortNo = dbo.b_MoneySort.No LEFT OUTER JOIN dbo.b_ReceivableSet ON" _
                + " dbo.c_SaleOrderBill.ReceivableNo = dbo.b_ReceivableSet.No LEFT OUTER JOIN dbo.b_users AS b_users_1 ON dbo.c_SaleOrderBill.AuditingUserNo = b_users_1.UserNo ON  dbo.b_users.UserNo = dbo.c_SaleOrderBill.UserNo" _
                + " LEFT OUTER JOIN dbo.b_bm ON dbo.c_SaleOrderBill.BmNo = dbo.b_bm.BmNo LEFT OUTER JOIN dbo.b_SaleOrderSort ON" _
                + " dbo.c_SaleOrderBill.SaleOrderSortNo = dbo.b_SaleOrderSort.SortNo LEFT OUTER JOIN dbo.b_Client ON dbo.c_SaleOrderBill.ClientNo = dbo.b_Client.ClientNo ON" _
                + " dbo.c_SaleOrderItems.SaleOrderNo = dbo.c_SaleOrderBill.No" & _
                " Where dbo.c_SaleOrderItems.SaleOrderNo=@SaleOrderNo"
            DA.SelectCommand = New SqlClient.SqlCommand(sql, Cn)
            DA.SelectCommand.Parameters.AddWithValue("@SaleOrderNo", SaleOrderBill.Trim)
            Dim tb As New DataTable
            DA.Fill(tb)
            ' The seven string columns are added before the rows are read, and even when the table
            ' is empty.
            AddColLeather(tb)
            If tb.Rows.Count > 0 Then
                Dim TotalPrice As Double = 0
                Dim DestinationMoneyName As String
                Dim DestinationMoneySign As String

                Dim ItemMoneyName As String = tb.Rows(0)("币别").ToString.Trim
                Dim ItemExchangeRate As Double = CType(tb.Rows(0)("汇率"), Double)
                Dim ItemMoneySign As String = tb.Rows(0)("币别标示").ToString.Trim

                For Each r As DataRow In tb.Rows
                    If Not r("数量") Is System.DBNull.Value AndAlso Not r("单价") Is System.DBNull.Value Then
                        TotalPrice += r("数量") * r("单价")
                    End If
                    r("类别名称") = Product.Share.GetFullClassName(r("类别编号").ToString.Trim(), "\", mc, Cn)
                    ' One PropertyLeather object is reused for every row. Each Read loads one
                    ' product's properties, and those values are copied into the row at once.
                    Lth.Read(r("产品编号").ToString.Trim)
                    r("规格") = Lth.Specification
                    r("花纹套印") = Lth.HuaWen
                    r("色号") = Lth.ColorNo
                    r("颜色") = Lth.Color
                    r("光度") = Lth.Light
                    r("贝斯") = Lth.BeiSi
                    r("表面处理") = Lth.FaceDispose
                Next
                tb.AcceptChanges()

                Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                rpt.Load(Application.StartupPath & "\Report\ReportSaleOrderLeatherBill.rpt")
                mc.PrinterSet(rpt, "ReportSaleOrderLeatherBill")
                rpt.SetDataSource(tb)

                Dim TotalMoney As Double = TotalPrice * ItemExchangeRate
                Dim DestinationMoneySortNo As String = Meclass.Share.MoneySort.CurrentMoneySortNo(mc, Cn)
                DestinationMoneyName = Meclass.Share.MoneySort.GetMoneySortNameFromMoneySortNo(DestinationMoneySortNo, mc, Cn)
                DestinationMoneySign = Meclass.Share.MoneySort.GetSignFromMoneySortNo(DestinationMoneySortNo, mc, Cn)

                If PrintToView Then
                    Dim rv As New Meclass.ReportView(rpt, False)
                    rv.WindowState = FormWindowState.Maximized
                    rpt.SetParameterValue("CompanyName", mc.GetLtdName()) '传递参数
                    rpt.SetParameterValue("TotalJE", "总计：" & TotalPrice.ToString(ItemMoneySign.Trim & "#,##0.00")) '传递参数
                    rpt.SetParameterValue("UpperJe", DestinationMoneyName.Trim + "大写" + Meclass.MoneyConver.Conver(TotalMoney) + "   " + TotalMoney.ToString(DestinationMoneySign.Trim & "#,##0.00")) '传递参数
                    ' The address, telephone and fax parameters belong only to the leather report,
                    ' and both branches set them.
                    rpt.SetParameterValue("Address", mc.GetLtdAddress())
                    rpt.SetParameterValue("Tel", mc.GetLtdTel().Trim)
                    rpt.SetParameterValue("Fax", mc.GetLtdFax.Trim)
                    rv.Show()
                Else
                    rpt.SetParameterValue("CompanyName", mc.GetLtdName()) '传递参数
                    rpt.SetParameterValue("TotalJE", "总计：" & TotalPrice.ToString(ItemMoneySign.Trim & "#,##0.00")) '传递参数
                    rpt.SetParameterValue("UpperJe", DestinationMoneyName.Trim + "大写" + Meclass.MoneyConver.Conver(TotalMoney) + "   " + TotalMoney.ToString(DestinationMoneySign.Trim & "#,##0.00")) '传递参数
                    rpt.SetParameterValue("Address", mc.GetLtdAddress())
                    rpt.SetParameterValue("Tel", mc.GetLtdTel().Trim)
                    rpt.SetParameterValue("Fax", mc.GetLtdFax.Trim)
                    ' Like PrintBill, this prints one collated copy with page bounds 0 and 100,
                    ' then closes and disposes the report.
                    rpt.PrintToPrinter(1, True, 0, 100)
                    rpt.Close()
                    rpt.Dispose()
                End If
            Else
                MsgBox("没有找到相关单据[" + SaleOrderBill.Trim + "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the seven nullable string property columns that PrintLeatherBill fills and the leather
    ''' report reads. A column that already exists under the same name is kept, so calling it again
    ''' adds nothing. Errors show a message box that includes the stack trace but are neither logged
    ''' nor rethrown.
    ''' </summary>
    Private Shared Sub AddColLeather(ByRef tb As DataTable)
        Try
            Dim col_Specification As New DataColumn("规格", GetType(System.String))
            ' With MaxLength set to 100, assigning a longer value later throws, which ends
            ' PrintLeatherBill in its Catch with no report.
            col_Specification.MaxLength = 100
            If Not tb.Columns.Contains(col_Specification.ColumnName) Then
                tb.Columns.Add(col_Specification)
            End If

            Dim col_HuaWen As New DataColumn("花纹套印", GetType(System.String))
            col_HuaWen.MaxLength = 100
            If Not tb.Columns.Contains(col_HuaWen.ColumnName) Then
                tb.Columns.Add(col_HuaWen)
            End If

            Dim col_ColorNo As New DataColumn("色号", GetType(System.String))
            col_ColorNo.MaxLength = 100
            If Not tb.Columns.Contains(col_ColorNo.ColumnName) Then
                tb.Columns.Add(col_ColorNo)
            End If

            Dim col_Color As New DataColumn("颜色", GetType(System.String))
            col_Color.MaxLength = 100
            If Not tb.Columns.Contains(col_Color.ColumnName) Then
                tb.Columns.Add(col_Color)
            End If

            Dim col_Light As New DataColumn("光度", GetType(System.String))
            col_Light.MaxLength = 100
            If Not tb.Columns.Contains(col_Light.ColumnName) Then
                tb.Columns.Add(col_Light)
            End If

            Dim col_BeiSi As New DataColumn("贝斯", GetType(System.String))
            col_BeiSi.MaxLength = 100
            If Not tb.Columns.Contains(col_BeiSi.ColumnName) Then
                tb.Columns.Add(col_BeiSi)
            End If

            Dim col_FaceDispose As New DataColumn("表面处理", GetType(System.String))
            col_FaceDispose.MaxLength = 100
            If Not tb.Columns.Contains(col_FaceDispose.ColumnName) Then
                tb.Columns.Add(col_FaceDispose)
            End If

        Catch ex As Exception
            MsgBox(ex.Message + ex.StackTrace, MsgBoxStyle.Exclamation, "提示窗口")
        End Try

    End Sub

End Class
