' Checks permissions and changes state for the bills in c_ToBill, whose lines are in c_ToItems,
' and also builds a list filter and a printed report. Each public action (audit, cancel audit,
' process, cancel processing, delete, print) first runs an IsCan check. Most of these checks read
' the bill's creator and sender department and compare them with the login under three permission
' keys. The action then runs one UPDATE or DELETE and writes a log entry. Methods that query take
' the caller's connection by reference, open it with the shared connection text only when it is
' closed, and never close it, so one open connection can serve a chain of calls. Most failures are
' shown in a message box, written to the error file and turned into a False result; GetBillDate
' instead rethrows, so its callers' Catch blocks handle a missing bill.
Imports System.Data.SqlClient
Public Class Share
    ''' <summary>
    ''' Narrows a list query by adding one filter for each list permission the login lacks. Each
    ''' filter is joined with where or with and, depending on whether WHERE appears anywhere in the
    ''' uppercased text, so a WHERE inside a subquery also leads to and. The three tests run in
    ''' order, and each one sees the text the earlier ones built. Single quotes in the user and
    ''' department names are doubled before they go into the literals. Example: select * from v, for
    ''' user u1 in department B1 lacking only ListOtherBMToBill, becomes select * from v where
    ''' 发货部门='B1'.
    ''' </summary>
    Public Shared Function SqlAddListImpowerWhere(ByVal LoginInformation As Meclass.Share.Login, ByVal sql As String) As String
        Dim RetSql As String = sql
        With LoginInformation
            ' An empty Then branch means the permission adds nothing. Without ListMyselfToBill,
            ' rows whose 操作员 equals the trimmed user name are excluded.
            If .Impower("ListMyselfToBill") Then
            Else
                If RetSql.ToUpper.Contains("WHERE") Then
                    RetSql = RetSql & " and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
                Else
                    RetSql = RetSql & " where 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
                End If
            End If
            ' Without ListMyBMToBill, rows of the user's own department entered by someone else
            ' are dropped. The user's own rows and rows of other departments still pass. Lacking
            ' this key and the previous one together leaves only rows of other departments that
            ' the user did not enter.
            If .Impower("ListMyBMToBill") Then
            Else
                If RetSql.ToUpper.Contains("WHERE") Then
                    RetSql = RetSql & " and ( not (发货部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
                Else
                    RetSql = RetSql & " where ( not (发货部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
                End If
            End If
            ' Without ListOtherBMToBill, only rows of the user's department remain. Combined with
            ' the previous filter, this leaves only the user's own rows in that department; with
            ' all three keys missing, the conditions exclude every row.
            If .Impower("ListOtherBMToBill") Then
            Else
                If RetSql.ToUpper.Contains("WHERE") Then
                    RetSql = RetSql & " and 发货部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
                Else
                    RetSql = RetSql & " where 发货部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
                End If
            End If
        End With
        Return RetSql
    End Function
    ''' <summary>
    ''' True when the bill row exists and AuditingDate is not null. A missing bill returns False;
    ''' any error returns True after its message box, so an error reads the same as an audited
    ''' bill.
    ''' </summary>
    Public Shared Function IsAuditingToBill(ByVal ToNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim ReturnValue As Boolean = True
        Dim sqlCommand As String
        Dim Cnn As SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlDataAdapter
        Dim CnnString As String = meClass.SqlCnnTxt
        Dim Dt As New DataTable
        Try
            ' The connection string is replaced only while the connection is closed. A connection
            ' the caller already opened is used as it is and stays open afterwards.
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = CnnString
                Cnn.Open()
            End If
            ' The bill number and a non-null AuditingDate must match together, so an unaudited
            ' bill and a missing bill both give zero rows.
            sqlCommand = " select No from c_ToBill where not(AuditingDate is null) and no=@No"
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sqlCommand, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                ReturnValue = True
                ' Exit Try skips the False assignment below, keeping the True result.
                Exit Try
            End If
            ReturnValue = False
        Catch ex As Exception
            ReturnValue = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        IsAuditingToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Reads the bill's creator and sender department and runs three checks in a fixed order,
    ''' stopping at the first refusal. A refusal sets the ByRef exception to a message naming the
    ''' bill; on success the passed exception is left untouched. A missing bill returns False with a
    ''' not-found message. Example with bill UserNo U1 and SenderBmNO B1: login U1/B1 without
    ''' DeleteMyselfToBill is refused by the first check; U2/B1 without DeleteMyBMToBill by the
    ''' second; U2/B2 without DeleteOtherBMToBill by the third. A login holding all three keys gets
    ''' True for any existing bill.
    ''' </summary>
    Public Shared Function IsCanDeleteToBill(ByVal LoginInformation As Meclass.Share.Login, ByVal ToNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = True
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim Ds As New DataSet
        Dim sql As String
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = meClass.SqlCnnTxt
                Cnn.Open()
            End If
            sql = "select No,SenderBmNO,UserNo from c_ToBill where No=@No"
            Dim dt As New DataTable
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                With LoginInformation
                    If Not .Impower("DeleteMyselfToBill") Then
                        ' Both sides are trimmed before comparing, so a stored 'U1 ' still matches
                        ' a login number of 'U1'.
                        If dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权删除自己的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                    If Not .Impower("DeleteMyBMToBill") Then
                        ' Bills the login created are excluded here because the first check
                        ' governs them, so a creator is never refused by this test.
                        If dt.Rows(0).Item("SenderBmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权删除本部门中其他人员的出库单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                    If Not .Impower("DeleteOtherBMToBill") Then
                        ' Any sender department other than the login's lands here, whoever created
                        ' the bill.
                        If dt.Rows(0).Item("SenderBmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权删除其他部门的出库单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                End With
            Else
                ReturnValue = False
                Exception = New Exception("［" & ToNo.Trim & "］不存在。")
            End If
        Catch e As Exception
            ' Database and conversion errors are shown and logged here. The same exception is also
            ' handed back through the ByRef argument, and the result is False.
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
            Exception = e
            ReturnValue = False
        End Try
        IsCanDeleteToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Applies the same three-tier creator and department test as the delete check, using the
    ''' Auditing keys. AuditingToBill and CancelAuditingToBill both call it, so a login allowed to
    ''' audit a bill may also cancel that audit.
    ''' </summary>
    Public Shared Function IsCanAuditingToBill(ByVal LoginInformation As Meclass.Share.Login, ByVal ToNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = True
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim Ds As New DataSet
        Dim sql As String
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = meClass.SqlCnnTxt
                Cnn.Open()
            End If
            sql = "select No,SenderBmNO,UserNo from  c_ToBill where No=@No"
            Dim dt As New DataTable
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                With LoginInformation
                    If Not .Impower("AuditingMyselfToBill") Then
                        If dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权审核自己的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                    If Not .Impower("AuditingMyBMToBill") Then
                        If dt.Rows(0).Item("SenderBmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权审核本部门中其他人员的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                    If Not .Impower("AuditingOtherBMToBill") Then
                        If dt.Rows(0).Item("SenderBmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权审核其他部门的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                End With
            Else
                ReturnValue = False
                Exception = New Exception("［" & ToNo.Trim & "］不存在。")
            End If
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
            Exception = e
            ReturnValue = False
        End Try
        IsCanAuditingToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Applies the same three-tier test to changes. The own-department check looks up the key
    ''' UpdateMyBMTToBill spelled exactly as here, so the permission entry has to carry that
    ''' spelling to take effect.
    ''' </summary>
    Public Shared Function IsCanUpdateToBill(ByVal LoginInformation As Meclass.Share.Login, ByVal ToNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = True
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim Ds As New DataSet
        Dim sql As String
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = meClass.SqlCnnTxt
                Cnn.Open()
            End If
            sql = "select No,SenderBmNO,UserNo from  c_ToBill where No=@No"
            Dim dt As New DataTable
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                With LoginInformation
                    If Not .Impower("UpdateMyselfToBill") Then
                        If dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权修改自己的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                    If Not .Impower("UpdateMyBMTToBill") Then
                        If dt.Rows(0).Item("SenderBmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权修改本部门中其他人员的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                    If Not .Impower("UpdateOtherBMToBill") Then
                        If dt.Rows(0).Item("SenderBmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权修改其他部门的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                End With
            Else
                ReturnValue = False
                Exception = New Exception("［" & ToNo.Trim & "］不存在。")
            End If
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
            Exception = e
            ReturnValue = False
        End Try
        IsCanUpdateToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Tests the single DisposeToBill key without reading the bill, so the answer is the same for
    ''' every bill. Both DisposalBill and CancelDisposalBill use it. An error from the permission
    ''' lookup is only logged, with no message box, and counts as no permission.
    ''' </summary>
    Public Shared Function IsCanDisposeToBill(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass)
        Dim ReturnValue As Boolean = False
        Dim meClass As Meclass.MeClass = meClassObj
        Try
            With LoginInformation
                If .Impower("DisposeToBill") Then
                    ReturnValue = True
                Else
                    ReturnValue = False
                End If
            End With
        Catch e As Exception
            ReturnValue = False
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
        End Try
        IsCanDisposeToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Applies the same three-tier test with the Print keys. PrintBill calls it after opening the
    ''' connection and, on refusal, stops and shows the reason.
    ''' </summary>
    Public Shared Function IsCanPrintToBill(ByVal LoginInformation As Meclass.Share.Login, ByVal ToNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = True
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim Ds As New DataSet
        Dim sql As String
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = meClass.SqlCnnTxt
                Cnn.Open()
            End If
            sql = "select No,SenderBmNO,UserNo from  c_ToBill where No=@No"
            Dim dt As New DataTable
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                With LoginInformation
                    If Not .Impower("PrintMyselfToBill") Then
                        If dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权打印自己的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                    If Not .Impower("PrintMyBMToBill") Then
                        If dt.Rows(0).Item("SenderBmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And Not dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权打印本部门中其他人员的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                    If Not .Impower("PrintOtherBMToBill") Then
                        If dt.Rows(0).Item("SenderBmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                            ReturnValue = False
                            Exception = New Exception("无权打印其他部门的内部调货单［" & ToNo.Trim & "］。")
                            Exit Try
                        End If
                    End If
                End With
            Else
                ReturnValue = False
                Exception = New Exception("［" & ToNo.Trim & "］不存在。")
            End If
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
            Exception = e
            ReturnValue = False
        End Try
        IsCanPrintToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Marks an audited bill as processed by writing a stamp into Complete. The permission check
    ''' runs before the audit check, so a login without DisposeToBill never queries the bill. A
    ''' missing bill has no audited row and is refused with the not-audited message. The two Show
    ''' flags only decide whether a refusal pops up; the result is False either way.
    ''' </summary>
    Public Shared Function DisposalBill(ByVal LoginInformation As Meclass.Share.Login, ByVal ToNo As String, ByVal ShowIsNotAuditing As Boolean, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = True
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim sql As String
        Dim CnnString As String = meClass.SqlCnnTxt
        Try
            If Not IsCanDisposeToBill(LoginInformation, meClass) Then
                ReturnValue = False
                If ShowNoImpower Then MsgBox("您没有权限处理单据［" & ToNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If
            ' Only audited bills can be processed.
            If Not IsAuditingToBill(ToNo, meClass, Cnn) Then
                ReturnValue = False
                If ShowIsNotAuditing Then MsgBox("未审核的内部调货单［" & ToNo.Trim & "］不能设置为已处理状态。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If
            ' The audit lookup may already have opened the connection; in that case this block
            ' does nothing.
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = CnnString
                Cnn.Open()
            End If
            ' The stamp joins the user name and the server time. Convert with style 20 yields
            ' yyyy-mm-dd hh:mi:ss inside a padded nchar, and rtrim removes the padding before the
            ' closing bracket. The user name is passed as a parameter, so quotes in it need no
            ' doubling.
            sql = "Update c_Tobill set Complete='已处理［' + @UserName + '｜' + rtrim(Convert(nchar,getdate() ,20)) + '］'" & " where no=@No"
            SdrAdapter.UpdateCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
            SdrAdapter.UpdateCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.UpdateCommand.ExecuteNonQuery()
            ' The log entry is written only after the update returns without an error.
            meClass.WriteSqlLog(LoginInformation.UserName, Date.Now, "处理内部调货单［" & ToNo.Trim & "］。")
            ReturnValue = True
        Catch e As Exception
            ReturnValue = False
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
        End Try
        DisposalBill = ReturnValue
    End Function
    ''' <summary>
    ''' Clears the processed stamp after the same DisposeToBill check. Unlike DisposalBill, it does
    ''' not look at the audit state. The update runs whether or not the bill was processed, so
    ''' calling it twice gives the same result.
    ''' </summary>
    Public Shared Function CancelDisposalBill(ByVal loginInformation As Meclass.Share.Login, ByVal ToNo As String, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = True
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim sql As String
        Dim CnnString As String = meClass.SqlCnnTxt
        Try
            If Not IsCanDisposeToBill(loginInformation, meClass) Then
                ReturnValue = False
                If ShowNoImpower Then MsgBox("您没有权限反处理单据［" & ToNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = CnnString
                Cnn.Open()
            End If
            sql = "Update c_Tobill set Complete='' where no=@No"
            SdrAdapter.UpdateCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.UpdateCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.UpdateCommand.ExecuteNonQuery()
            meClass.WriteSqlLog(loginInformation.UserName, Date.Now, "反处理内部调货单据［" & ToNo.Trim & "］。")
            ReturnValue = True
        Catch e As Exception
            ReturnValue = False
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
        End Try
        CancelDisposalBill = ReturnValue
    End Function
    ''' <summary>
    ''' Reverses an audit by clearing Auditing, AuditingDate and AuditingUserNo. The steps run in
    ''' order: open the connection, check the auditing permission, then guard counted cost periods
    ''' when the AuditingAndPeriod setting is on. The current audit state is not tested, so on an
    ''' unaudited bill the update just writes the cleared values again. ReturnValue starts False, so
    ''' every early exit reports failure.
    ''' </summary>
    Public Shared Function CancelAuditingToBill(ByVal loginInformation As Meclass.Share.Login, ByVal ToNo As String, ByVal ShowNoAuditingImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim sql As String
        Dim CnnString As String = meClass.SqlCnnTxt
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = CnnString
                Cnn.Open()
            End If
            'check Impower
            Dim Exception As New Exception
            ' The fresh exception is replaced by the check on refusal, so its message is the
            ' reason shown.
            If Not IsCanAuditingToBill(loginInformation, ToNo, Exception, meClass, c) Then
                ReturnValue = False
                If ShowNoAuditingImpower Then MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If


            'Check Is Counting
            If meClass.GetSystemSet("AuditingAndPeriod") Then
                ' A missing bill makes GetBillDate throw; the exception lands in this method's
                ' Catch and the result is False.
                Dim billDate As Date = GetBillDate(ToNo.Trim, meClass, Cnn)
                If ProductCost.Share.Cost.IsInCostCountDate(billDate, meClass, Cnn) Then
                    ' The prompt defaults to No (Button2), so pressing Enter keeps the cost
                    ' periods and cancels the reversal. Yes passes the bill date to
                    ' DeleteCostAfterAndThisDate, and only a True result from it lets the reversal
                    ' continue.
                    If MessageBox.Show("当前单据［" & ToNo.Trim & "］已经核算过，启用审核与核算期间安全策略时不充许反审核已核算过的单据。除非拆消相关已核算期间。" & vbCr & "确认要删除相关核算期间吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                        If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(loginInformation, billDate, meClass, Cnn) = False Then
                            ReturnValue = False
                            Exit Try
                        End If
                    Else
                        ReturnValue = False
                        Exit Try
                    End If
                End If
            End If




            ' Null is what IsAuditingToBill tests for, so after this update the bill counts as
            ' unaudited again, and DeleteToBill and AuditingToBill accept it once more.
            sql = "Update c_Tobill set Auditing='',AuditingDate=Null,AuditingUserNo='' where no=@No"
            SdrAdapter.UpdateCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.UpdateCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.UpdateCommand.ExecuteNonQuery()
            meClass.WriteSqlLog(loginInformation.UserName, Date.Now, "反审核内部调货单［" & ToNo.Trim & "］。")
            ReturnValue = True
        Catch e As Exception
            ReturnValue = False
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
        End Try
        CancelAuditingToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Audits a bill after four gates, in this order: the bill is not already audited, the login
    ''' has the auditing permission, stock is sufficient when OutStorage is on, and there is no
    ''' clash with counted cost periods when AuditingAndPeriod is on. Any refusal exits with False
    ''' before the update, so a stock shortage never reaches the cost-period prompt.
    ''' IsAuditingToBill returns True on an error, so a failed lookup is refused here as already
    ''' audited.
    ''' </summary>
    Public Shared Function AuditingToBill(ByVal LoginInformation As Meclass.Share.Login, ByVal ToNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoAuditingImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim sql As String
        Dim CnnString As String = meClass.SqlCnnTxt
        Try
            If IsAuditingToBill(ToNo, meClass, Cnn) Then
                ReturnValue = False
                If ShowIsAuditing Then MsgBox("要审核的内部调货单［" & ToNo.Trim & "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If

            Dim Exception As New Exception
            If Not IsCanAuditingToBill(LoginInformation, ToNo, Exception, meClass, c) Then
                ReturnValue = False
                If ShowNoAuditingImpower Then MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = CnnString
                Cnn.Open()
            End If

            ' The bill date is both the stock cut-off and the date tested against cost
            ' periods. For a missing bill row, GetBillDate throws into the catch below.
            Dim billDate As Date = GetBillDate(ToNo.Trim, meClass, Cnn)
            'Check OutStorage
            If meClass.GetSystemSet("OutStorage") Then
                ' With OutStorage on, each line is compared with the sending department's
                ' stock as of the bill date. Stock 5.00 against quantity 8.00 gives 5 − 8 = −3
                ' and refuses; equal stock and quantity passes. Lines of the same product are
                ' added together before the check. An empty item table, from no lines or a
                ' read error, checks nothing.
                Dim BillItem As DataTable = GetBillItem(ToNo.Trim, meClass, Cnn)
                ' This returns an empty string when the header is missing or its read fails; the
                ' loop below then passes that empty department number to CountSet.
                Dim sendBmNo As String = GetBillSendBmNo(ToNo.Trim, meClass, Cnn)
                ' One counter object is built with blank department and product and with the bill
                ' date. For each line, CountSet is called with department, product and date, and
                ' StorageNumber is read straight after.
                Dim count As New Storage.Share.StorageCountForBmInProductNo("", "", billDate, LoginInformation, meClass, Cnn)
                Dim storageNumber As Double
                Dim outNumber As Double
                Dim productNo As String
                ' Keys ignore case, so lines for p1 and P1 add into one running total.
                Dim outNumberByProduct As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
                For Each row As DataRow In BillItem.Rows
                    productNo = row.Item("ProductNo").ToString.Trim
                    ' Number is converted to Double on assignment, so a NULL quantity fails the
                    ' conversion and ends in the Catch.
                    outNumber = row.Item("Number")
                    ' The check uses the running total per product. Example: two lines of P1 with
                    ' 3 and 4 against stock 6 pass first at 6 − 3 = 3, then fail at 6 − 7 = −1,
                    ' and the message reports 7 as the quantity.
                    If outNumberByProduct.ContainsKey(productNo) Then outNumber += outNumberByProduct(productNo)
                    outNumberByProduct(productNo) = outNumber
                    count.CountSet(sendBmNo.Trim, productNo, billDate)
                    storageNumber = count.StorageNumber
                    If Not (storageNumber - outNumber >= 0) Then
                        MsgBox("在启用库存出库安全策略时，不充许要出库的产品数量大于出库部门中该产品的库存数量。" & vbCr & _
                               "部门[" & sendBmNo.Trim & "]中产品[" & productNo.Trim & "]的库存数为[" & _
                               storageNumber.ToString("#,##0.00") & "]，库存截止日期为当前单据日期[" & billDate.ToString("yyyy-MM-dd") & _
                               "]，不够出库数量[" & outNumber.ToString("#,##0.00") & "]。", MsgBoxStyle.Exclamation, "提示窗口")
                        ' The first short line ends the loop, so later lines are neither checked
                        ' nor reported.
                        ReturnValue = False
                        Exit Try
                    End If
                Next
            End If

            'Check Is Counting
            If meClass.GetSystemSet("AuditingAndPeriod") Then
                ' The same bill date used for stock is tested against counted cost periods. The
                ' prompt defaults to No, and only a successful DeleteCostAfterAndThisDate lets
                ' auditing go on.
                If ProductCost.Share.Cost.IsInCostCountDate(billDate, meClass, Cnn) Then
                    If MessageBox.Show("当前单据［" & ToNo.Trim & "］的日期在已核算过的期间内，启用审核与核算期间安全策略时不充许在已核算过的期间内新增审核单据。除非拆消相关已核算期间。" & vbCr & "确认要删除相关核算期间吗？", "提示窗口", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                        If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(LoginInformation, billDate, meClass, Cnn) = False Then
                            ReturnValue = False
                            Exit Try
                        End If
                    Else
                        ReturnValue = False
                        Exit Try
                    End If
                End If
            End If


            ' getdate() stamps the server time, which makes AuditingDate non-null, the value
            ' IsAuditingToBill later reads. The login's UserNo, not its name, goes into
            ' AuditingUserNo, and PrintBill joins that column to b_users to show the auditor's
            ' name.
            sql = "Update c_ToBill set Auditing='已审核',AuditingDate=getdate(),AuditingUserNo=@UserNo where no=@No"
            SdrAdapter.UpdateCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim)
            SdrAdapter.UpdateCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.UpdateCommand.ExecuteNonQuery()
            meClass.WriteSqlLog(LoginInformation.UserName, Date.Now, "审核内部调货单［" & ToNo.Trim & "］。")
            ReturnValue = True
        Catch e As Exception
            ReturnValue = False
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
        End Try
        AuditingToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Returns the trimmed SenderBmNo of the bill, or an empty string when no row matches or the
    ''' read fails. Errors are shown and logged, not thrown.
    ''' </summary>
    Private Shared Function GetBillSendBmNo(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As String
        Dim ReturnValue As String = String.Empty
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = meClass.SqlCnnTxt
                Cnn.Open()
            End If
            Dim sql As String
            sql = "select SenderBmNo from c_Tobill where No=@No"
            Dim dt As New DataTable
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            SdrAdapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                ReturnValue = dt.Rows(0).Item("SenderBmNo").ToString.Trim
            End If
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
            ReturnValue = String.Empty
        End Try
        GetBillSendBmNo = ReturnValue
    End Function
    ''' <summary>
    ''' Returns the bill's ProductNo and Number lines as a table. On an error the message is shown
    ''' and logged and the table is still returned, so callers see no exception; an empty table
    ''' leaves nothing to loop over.
    ''' </summary>
    Private Shared Function GetBillItem(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As DataTable
        Dim ReturnValue As New DataTable
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim Cnn As SqlClient.SqlConnection = c
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = meClass.SqlCnnTxt
                Cnn.Open()
            End If
            Dim sql As String
            sql = "SELECT ProductNo, Number FROM dbo.c_ToItems WHERE (ToBillNo = @No)"
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            SdrAdapter.Fill(ReturnValue)
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
        End Try
        GetBillItem = ReturnValue
    End Function
    ''' <summary>
    ''' When no row is found or the read fails, the error is shown, logged and thrown to the
    ''' caller. A NULL date column also fails the conversion and ends in the Catch.
    ''' </summary>
    Private Shared Function GetBillDate(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Date
        ' Declared without a value; every path that leaves it unassigned ends in a rethrow.
        Dim ReturnValue As Date
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = meClass.SqlCnnTxt
                Cnn.Open()
            End If
            Dim sql As String
            sql = "select date from c_Tobill where No=@No"
            Dim dt As New DataTable
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            SdrAdapter.Fill(dt)
            If dt.Rows.Count > 0 Then
                ReturnValue = dt.Rows(0).Item("date")
            Else
                Throw New Exception("［" & BillNoString.Trim & "］不存在。")
            End If
        Catch e As Exception
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
            ' Throw without an argument rethrows the caught exception with its original stack, so
            ' the caller's Catch logs the same error.
            Throw
        End Try
        GetBillDate = ReturnValue
    End Function
    ''' <summary>
    ''' Deletes an unaudited bill together with its lines. The gates run before any delete: an
    ''' audited bill is refused first, then the delete permission is checked, and only after both is
    ''' the transaction opened. An error inside IsAuditingToBill counts as audited, so such a
    ''' failure refuses the delete instead of removing rows.
    ''' </summary>
    Public Shared Function DeleteToBill(ByVal LoginInformation As Meclass.Share.Login, ByVal ToNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoDeleteImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ReturnValue As Boolean = True
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Dim tran As SqlClient.SqlTransaction = Nothing
        Dim sql As String
        Dim CnnString As String = meClass.SqlCnnTxt
        Try
            If IsAuditingToBill(ToNo, meClass, c) Then
                ReturnValue = False
                If ShowIsAuditing Then MsgBox("要删除的内部调货单［" & ToNo.Trim & "］已审核，不能被删除。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If
            Dim e As New Exception
            ' The placeholder exception receives the refusal reason from the check, and that
            ' message is what the box shows.
            If Not IsCanDeleteToBill(LoginInformation, ToNo, e, meClass, c) Then
                ReturnValue = False
                If ShowNoDeleteImpower Then MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Try
            End If
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = CnnString
                Cnn.Open()
            End If
            ' Lines are deleted before the header so no c_ToItems row is left referring to a
            ' removed bill number. Each delete is logged on its own; both run in one transaction.
            tran = Cnn.BeginTransaction()
            sql = " delete from c_ToItems where ToBillNo =@No"
            ' Both delete commands are bound to the transaction; SqlClient refuses a command run
            ' on this connection without the pending transaction.
            SdrAdapter.DeleteCommand = New SqlClient.SqlCommand(sql, Cnn, tran)
            SdrAdapter.DeleteCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.DeleteCommand.ExecuteNonQuery()
            meClass.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除内部调货单［" & ToNo.Trim & "］的条目。")
            sql = " delete from c_ToBill where NO =@No"
            SdrAdapter.DeleteCommand = New SqlClient.SqlCommand(sql, Cnn, tran)
            SdrAdapter.DeleteCommand.Parameters.AddWithValue("@No", ToNo.Trim)
            SdrAdapter.DeleteCommand.ExecuteNonQuery()
            ' Commit comes before the second log call, so the header log entry is written only
            ' after both deletes are final.
            tran.Commit()
            meClass.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除内部调货单［" & ToNo.Trim & "］。")

            ReturnValue = True
        Catch ex As Exception
            ReturnValue = False
            ' After Commit or Rollback, the transaction's Connection becomes Nothing. An error
            ' raised after Commit, such as from the log call, therefore skips Rollback instead of
            ' failing on a finished transaction.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            meClass.MsgboxShow("删除单据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            meClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        DeleteToBill = ReturnValue
    End Function
    ''' <summary>
    ''' Builds one report row per bill line and either previews or prints it. The connection is
    ''' opened before the print permission check. A refusal shows its reason and ends the method;
    ''' being a Sub, it reports success or failure to the caller only through message boxes.
    ''' </summary>
    Public Shared Sub PrintBill(ByRef LoginInformation As Meclass.Share.Login, ByVal ToBillNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Dim Cnn As SqlClient.SqlConnection = c
        Dim meClass As Meclass.MeClass = meClassObj
        Dim BillNo As String = ToBillNo.Trim
        Dim LogingInfo As Meclass.Share.Login = LoginInformation
        Dim CnnString As String = meClass.SqlCnnTxt
        Dim SdrAdapter As New SqlClient.SqlDataAdapter
        Try
            If Cnn.State = ConnectionState.Closed Then
                Cnn.ConnectionString = CnnString
                Cnn.Open()
            End If
            Dim exception As New Exception
            If Not IsCanPrintToBill(LogingInfo, BillNo, exception, meClass, Cnn) Then
                MsgBox(exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If
            Dim sql As String
            ' The joins keep each c_ToItems row of the bill and attach the header, the sender and
            ' receiver departments and employees, the creator, the auditor, the sort, the product
            ' and the unit where they match, leaving NULLs otherwise. Second aliases of b_bm,
            ' b_Employee and b_users keep the sender and creator apart from the receiver and
            ' auditor. 类别名称 is selected as an empty string so it can be filled in afterwards.
            sql = "SELECT dbo.c_ToItems.ToBillNo AS 调货单号, b_bm_1.BmName AS 发货部门, b_Employee_1.Name AS 发货人, " & _
                        "dbo.c_ToBill.Date AS 日期,  dbo.b_ToSort.ToSortName AS 调货类型, b_users_1.UserName AS 操作员, " & _
                        "dbo.c_ToBill.Note AS 单备注, dbo.b_bm.BmName AS 收货部门,  dbo.b_Employee.Name AS 收货人, " & _
                        "dbo.c_ToBill.Auditing AS 审核状态, dbo.c_ToBill.AuditingDate AS 审核日期, dbo.b_users.UserName AS 审核用户,  " & _
                        "dbo.c_ToBill.Complete AS 处理情况, dbo.c_ToItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, " & _
                        "dbo.b_dw.dwName AS 单位,  dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, " & _
                        "dbo.c_ToItems.Number AS 数量, dbo.c_ToItems.UnitPrice AS 单价,  dbo.c_ToItems.Note AS 行备注 " & _
                        "FROM dbo.b_Product LEFT OUTER JOIN " & _
                        "dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO RIGHT OUTER JOIN " & _
                        "dbo.c_ToItems ON dbo.b_Product.No = dbo.c_ToItems.ProductNo LEFT OUTER JOIN " & _
                        "dbo.b_users RIGHT OUTER JOIN " & _
                        "dbo.c_ToBill ON dbo.b_users.UserNo = dbo.c_ToBill.AuditingUserNo LEFT OUTER JOIN " & _
                        "dbo.b_Employee ON dbo.c_ToBill.ReceiveEmployeeNo = dbo.b_Employee.No LEFT OUTER JOIN " & _
                        "dbo.b_bm ON dbo.c_ToBill.ReceiveBmNo = dbo.b_bm.BmNo LEFT OUTER JOIN " & _
                        "dbo.b_users AS b_users_1 ON dbo.c_ToBill.UserNo = b_users_1.UserNo LEFT OUTER JOIN " & _
                        "dbo.b_ToSort ON dbo.c_ToBill.ToSortNo = dbo.b_ToSort.ToSortNo LEFT OUTER JOIN " & _
                        "dbo.b_Employee AS b_Employee_1 ON dbo.c_ToBill.SenderEmployeeNo = b_Employee_1.No LEFT OUTER JOIN " & _
                        "dbo.b_bm AS b_bm_1 ON dbo.c_ToBill.SenderBmNo = b_bm_1.BmNo ON dbo.c_ToItems.ToBillNo = dbo.c_ToBill.No " & _
                        "where dbo.c_ToItems.ToBillNo=@No"
            SdrAdapter.SelectCommand = New SqlClient.SqlCommand(sql, Cnn)
            SdrAdapter.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
            Dim dt As New DataTable
            SdrAdapter.Fill(dt)
            ' Filtering on c_ToItems.ToBillNo means a saved header with no lines returns no rows
            ' and shows the not-found message.
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    ' Each row's full class path is looked up from its class number with a
                    ' backslash separator, one call per line.
                    dr.Item("类别名称") = Product.Share.GetFullClassName(dr.Item("类别编号").ToString.Trim, "\", meClass, Cnn)
                Next
                ' AcceptChanges marks the filled class names as unchanged before the table is
                ' handed to the report.
                dt.AcceptChanges()
                Dim rptView As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                rptView.Load(Application.StartupPath & "\Report\ReportToBill.rpt")
                ' The printer settings stored under the ReportToBill name are applied before the
                ' data source is attached.
                meClass.PrinterSet(rptView, "ReportToBill")
                rptView.SetDataSource(dt)
                If PrintToView Then
                    ' With PrintToView, a maximized preview window receives the report; otherwise
                    ' one collated copy goes straight to the printer with page bounds 0 and 100.
                    Dim rptv As New Meclass.ReportView(rptView, False)
                    rptv.WindowState = FormWindowState.Maximized
                    rptv.Show()
                Else
                    rptView.PrintToPrinter(1, True, 0, 100)
                End If
            Else
                MsgBox("没有找到相关单据[" & BillNo.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch e As Exception
            ' Errors from the query, the class lookups or the report are shown and logged, and
            ' nothing is rethrown.
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClass.ErrWriteToFile(e.Message, e.StackTrace)
        End Try
    End Sub
End Class
