' Checks permissions on manufacture-order bills and changes their state. The bills are stored in
' d_ManufactureOrderBill, with their lines in d_ManufactureOrderItems; the file also builds a list
' filter and prints a report. Each action method (AuditingBill, CancelAuditingBill, DisposalBill,
' CancelDisposalBill, DeleteBill, PrintBill) first calls the matching IsCan… or IsAuditingBill
' check, then runs a parameterized update, delete or select, and logs success through WriteSqlLog
' on the shared MeClass object. All database work goes through the one SqlConnection the caller
' passes in: each method opens it from SqlCnnTxt only when it is Closed, and no method closes it,
' so it stays open across a chain of calls. A bill counts as audited exactly when its AuditingDate
' is not null; AuditingBill sets that value and CancelAuditingBill clears it. Errors are mostly
' shown in a message box, written by ErrWriteToFile and turned into a False result rather than
' thrown.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Meclass
Imports Meclass.Share
Namespace Share
''' <summary>
''' Has no fields and only Shared members; the only state the methods share is the Login, MeClass
''' object and connection that callers pass into each call.
''' </summary>
Public Class ManufactureOrder

    ''' <summary>
    ''' Narrows a list query to the bills the user may see: for each of the three list permissions
    ''' the user lacks, it appends one more filter to the given SQL, joined with AND. Without
    ''' ListMyself the user's own bills (matched by 操作员 name) drop out. Without ListMyBM, bills of
    ''' the user's department (matched by 接单部门 name) entered by others drop out. Without
    ''' ListOtherBM, only the user's department remains. Unlike the IsCan… checks, which compare
    ''' UserNo and BmNO, these filters compare names.
    ''' </summary>
    Public Shared Function SqlAddListImpowerWhere(ByRef LoginInformation As Login, ByVal sql As String) As String
        Dim s As String = sql
        If LoginInformation.Impower("ListMyselfManufactureOrderBill") Then
        Else
            ' Picks the joining word by searching the whole upper-cased text for WHERE. For
            ' example, "select * from v" lacking only ListMyself becomes "select * from v where
            ' 操作员<>'name'", and any filter appended after that starts with " and".
            If s.ToUpper.Contains("WHERE") Then
                ' Each name is trimmed and its single quotes are doubled so the SQL literal stays
                ' closed, e.g. ab'c becomes ab''c.
                s = s & " and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            Else
                s = s & " where 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            End If
        End If
        If LoginInformation.Impower("ListMyBMManufactureOrderBill") Then
        Else
            If s.ToUpper.Contains("WHERE") Then
                ' The grouped NOT hides only rows that are both in the user's department and
                ' entered by another operator, so the user's own rows in that department stay
                ' visible.
                s = s & " and ( not (接单部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            Else
                s = s & " where ( not (接单部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            End If
        End If
        If LoginInformation.Impower("ListOtherBMManufactureOrderBill") Then
        Else
            If s.ToUpper.Contains("WHERE") Then
                ' Keeps only the user's own department. All filters are ANDed, so a user lacking
                ' all three permissions gets 操作员<>me, not(same dept and other operator) and same
                ' dept together; these contradict, and the list comes back empty.
                s = s & " and 接单部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            Else
                s = s & " where 接单部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Reports whether the bill is audited, judged only by a non-null AuditingDate for that number;
    ''' a bill number with no row returns False. AuditingBill and DeleteBill refuse bills reported
    ''' audited, and DisposalBill requires it.
    ''' </summary>
    Public Shared Function IsAuditingBill(ByVal BillNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean

        Dim IsAuditing As Boolean = True

        With meClassObj
            Dim sqlText As String
            Dim dt As New DataTable
            Dim sdp As New SqlDataAdapter
            Try
                ' Reuses the caller's connection: it is opened from the MeClass connection string
                ' only when closed, and left open for the caller and the calls that follow.
                If c.State = ConnectionState.Closed Then
                    c.ConnectionString = .SqlCnnTxt
                    c.Open()
                End If
                sqlText = " select No from d_manufactureOrderbill where not(AuditingDate is null) and no=@No"
                sdp.SelectCommand = New SqlCommand(sqlText, c)
                sdp.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    IsAuditing = True
                Else
                    IsAuditing = False
                End If

            Catch ex As Exception
                ' On any error the bill is reported as audited, so DeleteBill refuses it.
                IsAuditing = True
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
        Return IsAuditing
    End Function

    ''' <summary>
    ''' Decides whether the user may delete the bill. It reads the bill's creator (UserNo) and
    ''' department (BmNO) and checks three permissions in turn: own bill, other people's bills in
    ''' the own department, and bills of other departments. On refusal it returns False and passes a
    ''' reason back through the Exception argument, which DeleteBill may show; a missing bill also
    ''' gives False with a reason. IsCanAuditingBill, IsCanUpdateBill and IsCanPrintBill follow the
    ''' same structure with their own permission names.
    ''' </summary>
    Public Shared Function IsCanDeleteBill(ByVal LoginInformation As Login, ByVal BillNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim Canauditing As Boolean = True
        With meClassObj
            Dim cnn As SqlConnection = c
            Dim sql As String
            Dim sdp As New SqlDataAdapter
            Dim ds As New DataSet
            Try
                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = .SqlCnnTxt
                    cnn.Open()
                End If
                ' Only the first matching row is read below, so the number is treated as
                ' identifying a single bill.
                sql = "select No, BmNO,UserNo from d_ManufactureOrderBill where No=@No"
                Dim dt As New DataTable
                sdp.SelectCommand = New SqlCommand(sql, cnn)
                sdp.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    If LoginInformation.Impower("DeleteMyselfManufactureOrderBill") Then
                    Else
                        If dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            Canauditing = False
                            Exception = New Exception("无权删除自己的生产单［" & BillNo.Trim & "］。")
                            ' Exit Function skips Return Canauditing, so the result is the
                            ' function's own unassigned return value, which is False, and callers
                            ' see a refusal.
                            Exit Function
                        End If
                    End If
                    If LoginInformation.Impower("DeleteMyBMManufactureOrderBill") Then
                    Else
                        ' Matches same department but a different creator. A user's own bill never
                        ' reaches this refusal, because only the Myself permission governs it.
                        If (dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim) And (Not (dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim)) Then
                            Canauditing = False
                            Exception = New Exception("无权删除本部门中其他人员的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If
                    If LoginInformation.Impower("DeleteOtherBMManufactureOrderBill") Then
                    Else
                        ' Tests the department alone, so a user's own bill recorded under another
                        ' department also needs the OtherBM permission.
                        If Not dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                            Canauditing = False
                            Exception = New Exception("无权删除其他部门的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If

                Else
                    Canauditing = False
                    Exception = New Exception("［" & BillNo.Trim & "］不存在。")
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                ' A database error is shown and logged here and also returned through Exception
                ' with a False result, so a failed lookup blocks the action just like a refusal.
                Exception = ex
                Canauditing = False
            End Try
        End With
        Return Canauditing
    End Function


    ''' <summary>
    ''' Same three-tier check as IsCanDeleteBill, but with the Auditing… permissions. AuditingBill
    ''' and CancelAuditingBill both use it, so the right to audit a bill also governs the right to
    ''' reverse its audit.
    ''' </summary>
    Public Shared Function IsCanAuditingBill(ByVal LoginInformation As Login, ByVal BillNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim Canauditing As Boolean = True
        With meClassObj
            Dim cnn As SqlConnection = c
            Dim sql As String
            Dim sdp As New SqlDataAdapter
            Dim ds As New DataSet
            Try
                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = .SqlCnnTxt
                    cnn.Open()
                End If
                sql = "select No, BmNO,UserNo from  d_ManufactureOrderBill where No=@No"
                Dim dt As New DataTable
                sdp.SelectCommand = New SqlCommand(sql, cnn)
                sdp.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    If LoginInformation.Impower("AuditingMyselfManufactureOrderBill") Then
                    Else
                        If dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            Canauditing = False
                            Exception = New Exception("无权审核自己的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If
                    If LoginInformation.Impower("AuditingMyBMManufactureOrderBill") Then
                    Else
                        If (dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim) And (Not (dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim)) Then
                            Canauditing = False
                            Exception = New Exception("无权审核本部门中其他人员的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If
                    If LoginInformation.Impower("AuditingOtherBMManufactureOrderBill") Then
                    Else
                        If Not dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                            Canauditing = False
                            Exception = New Exception("无权审核其他部门的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If

                Else
                    Canauditing = False
                    Exception = New Exception("［" & BillNo.Trim & "］不存在。")
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                Exception = ex
                Canauditing = False
            End Try
        End With
        Return Canauditing
    End Function

    ''' <summary>
    ''' Same three-tier check with the Update… permissions and matching refusal messages.
    ''' </summary>
    Public Shared Function IsCanUpdateBill(ByVal LoginInformation As Login, ByVal BillNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim Canauditing As Boolean = True
        With meClassObj
            Dim cnn As SqlConnection = c
            Dim sql As String
            Dim sdp As New SqlDataAdapter
            Dim ds As New DataSet
            Try
                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = .SqlCnnTxt
                    cnn.Open()
                End If

                sql = "select No, BmNO,UserNo from  d_ManufactureOrderBill where No=@No"
                Dim dt As New DataTable
                sdp.SelectCommand = New SqlCommand(sql, cnn)
                sdp.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    If LoginInformation.Impower("UpdateMyselfManufactureOrderBill") Then
                    Else
                        If dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            Canauditing = False
                            Exception = New Exception("无权修改自己的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If
                    If LoginInformation.Impower("UpdateMyBMManufactureOrderBill") Then
                    Else
                        If (dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim) And (Not (dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim)) Then
                            Canauditing = False
                            Exception = New Exception("无权修改本部门中其他人员的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If
                    If LoginInformation.Impower("UpdateOtherBMManufactureOrderBill") Then
                    Else
                        If Not dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                            Canauditing = False
                            Exception = New Exception("无权修改其他部门的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If

                Else
                    Canauditing = False
                    Exception = New Exception("［" & BillNo.Trim & "］不存在。")
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                Exception = ex
                Canauditing = False
            End Try
        End With
        Return Canauditing
    End Function

    ''' <summary>
    ''' Returns the single DisposeManufactureOrderBill permission, with no per-bill or ownership
    ''' tiers; DisposalBill and CancelDisposalBill both gate on it. An exception from the permission
    ''' lookup is only logged, not shown, and gives False.
    ''' </summary>
    Public Shared Function IsCanDisposeBill(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass)
        Dim b As Boolean = False
        With meClassObj
            Try
                If LoginInformation.Impower("DisposeManufactureOrderBill") Then
                    b = True
                Else
                    b = False
                End If
            Catch ex As Exception
                b = False
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
        Return b
    End Function

    ''' <summary>
    ''' Same three-tier check with the Print… permissions; PrintBill calls it before loading any
    ''' report data.
    ''' </summary>
    Public Shared Function IsCanPrintBill(ByVal LoginInformation As Login, ByVal BillNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim CanPrint As Boolean = True
        With meClassObj
            Dim cnn As SqlConnection = c
            Dim sql As String
            Dim sdp As New SqlDataAdapter
            Dim ds As New DataSet
            Try
                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = .SqlCnnTxt
                    cnn.Open()
                End If
                sql = "select No, BmNO,UserNo from  d_ManufactureOrderBill where No=@No"
                Dim dt As New DataTable
                sdp.SelectCommand = New SqlCommand(sql, cnn)
                sdp.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    If LoginInformation.Impower("PrintMyselfManufactureOrderBill") Then
                    Else
                        If dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                            CanPrint = False
                            Exception = New Exception("无权打印自己的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If
                    If LoginInformation.Impower("PrintMyBMManufactureOrderBill") Then
                    Else
                        If (dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim) And (Not (dt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim)) Then
                            CanPrint = False
                            Exception = New Exception("无权打印本部门中其他人员的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If
                    If LoginInformation.Impower("PrintOtherBMManufactureOrderBill") Then
                    Else
                        If Not dt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim Then
                            CanPrint = False
                            Exception = New Exception("无权打印其他部门的生产定单［" & BillNo.Trim & "］。")
                            Exit Function
                        End If
                    End If

                Else
                    CanPrint = False
                    Exception = New Exception("［" & BillNo.Trim & "］不存在。")
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                Exception = ex
                CanPrint = False
            End Try
        End With
        Return CanPrint
    End Function

    ''' <summary>
    ''' Marks an audited bill as handled by writing a stamp into Complete. The steps run in order:
    ''' dispose permission, then audit state, then the update. The two Show flags only control
    ''' whether a refusal is reported, and either refusal returns False. The audit fields are not
    ''' touched.
    ''' </summary>
    Public Shared Function DisposalBill(ByVal LoginInformation As Login, ByVal BillNo As String, ByVal ShowIsNotAuditing As Boolean, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        DisposalBill = True
        Dim sqlText As String
        Dim sdp As New SqlDataAdapter
        Dim cnn As SqlConnection = c

        With meClassObj
            Dim SqlCnnText As String = .SqlCnnTxt
            Try
                If Not IsCanDisposeBill(LoginInformation, meClassObj) Then
                    DisposalBill = False
                    If ShowNoImpower Then MsgBox("您没有权限处理单据［" & BillNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Function
                End If
                If Not IsAuditingBill(BillNo, meClassObj, cnn) Then
                    DisposalBill = False
                    If ShowIsNotAuditing Then MsgBox("未审核的生产定单［" & BillNo.Trim & "］不能设置为已处理状态。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Function
                End If
                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = SqlCnnText
                    cnn.Open()
                End If
                ' The stamp is built on the server from 已处理［, the user name, ｜, and the server
                ' time. The time is converted with style 20 (yyyy-mm-dd hh:mi:ss), and rtrim
                ' removes the nchar padding before ］ is appended. If no row has the number, zero
                ' rows change, but the method still logs and returns True.
                sqlText = "Update d_ManufactureOrderBill set Complete='已处理［' + @UserName + " & _
                    "'｜' + rtrim(Convert(nchar,getdate() ,20)) + '］' where no=@No"
                sdp.UpdateCommand = New SqlCommand(sqlText, cnn)
                sdp.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
                sdp.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.UpdateCommand.ExecuteNonQuery()
                .WriteSqlLog(LoginInformation.UserName, Date.Now, "处理生产定单［" & BillNo.Trim & "］。")
                DisposalBill = True
            Catch ex As Exception
                DisposalBill = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Clears the Complete stamp back to an empty string. It needs the same dispose permission but
    ''' checks neither audit state nor whether the bill was handled.
    ''' </summary>
    Public Shared Function CancelDisposalBill(ByVal loginInformation As Login, ByVal BillNo As String, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        CancelDisposalBill = True
        Dim sqlText As String
        Dim sdp As New SqlDataAdapter
        Dim cnn As SqlConnection = c
        With meClassObj
            Dim SqlCnnText As String = .SqlCnnTxt
            Try
                If Not IsCanDisposeBill(loginInformation, meClassObj) Then
                    CancelDisposalBill = False
                    If ShowNoImpower Then MsgBox("您没有权限反处理单据［" & BillNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Function
                End If
                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = SqlCnnText
                    cnn.Open()
                End If
                sqlText = "Update d_ManufactureOrderBill set Complete='' where no=@No"
                sdp.UpdateCommand = New SqlCommand(sqlText, cnn)
                sdp.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.UpdateCommand.ExecuteNonQuery()
                .WriteSqlLog(loginInformation.UserName, Date.Now, "反处理生产定单［" & BillNo.Trim & "］。")
                CancelDisposalBill = True
            Catch ex As Exception
                CancelDisposalBill = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Reverses an audit, which makes IsAuditingBill report False again. It needs the audit
    ''' permission for the bill. When the AuditingAndPeriod system setting is on, it also requires
    ''' the bill date to lie outside any costed period, unless the user agrees to delete those
    ''' periods. It does not check that the bill is currently audited.
    ''' </summary>
    Public Shared Function CancelAuditingBill(ByVal loginInformation As Login, ByVal BillNo As String, ByVal ShowNoAuditingImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        CancelAuditingBill = False
        Dim sqlText As String
        Dim sdp As New SqlDataAdapter
        Dim cnn As SqlConnection = c
        With meClassObj
            Dim SqlCnnText As String = .SqlCnnTxt
            Try
                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = SqlCnnText
                    cnn.Open()
                End If
                Dim ex As New Exception
                If Not IsCanAuditingBill(loginInformation, BillNo, ex, meClassObj, c) Then
                    CancelAuditingBill = False
                    If ShowNoAuditingImpower Then
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    End If
                    Exit Function
                End If

                ' When this setting is on, a bill dated inside a costed period can only proceed if
                ' the user confirms DeleteCostAfterAndThisDate for that date. The dialog defaults
                ' to No, and declining or a failed deletion returns False with the bill unchanged.
                If meClassObj.GetSystemSet("AuditingAndPeriod") Then '启用审核与核算期间处理
                    ' GetBillDate throws when the bill is missing; the throw lands in the catch
                    ' below, which shows it and returns False.
                    Dim b As Date = GetBillDate(BillNo.Trim, meClassObj, cnn)
                    If (ProductCost.Share.Cost.IsInCostCountDate(b, meClassObj, cnn)) Then
                        If MessageBox.Show("当前单据［" & BillNo.Trim & "］已经核算过，启用审核与核算期间安全策略时不充许反审核已核算过的单据。除非拆消相关已核算期间。" & Chr(13) _
                                           & "确认要删除相关核算期间吗？", "提示窗口", MessageBoxButtons.YesNo, _
                                           MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                            If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(loginInformation, b, meClassObj, cnn) = True Then
                            Else
                                CancelAuditingBill = False
                                Exit Function
                            End If
                        Else
                            CancelAuditingBill = False
                            Exit Function
                        End If
                    End If
                End If

                ' Clears exactly the three fields AuditingBill sets. Complete is left as it is, so
                ' a handled bill keeps its stamp after its audit is reversed.
                sqlText = "Update d_ManufactureOrderBill set Auditing='',AuditingDate=Null,AuditingUserNo='' where no=@No"
                sdp.UpdateCommand = New SqlCommand(sqlText, cnn)
                sdp.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.UpdateCommand.ExecuteNonQuery()
                .WriteSqlLog(loginInformation.UserName, Date.Now, "反审核生产定单［" & BillNo.Trim & "］。")
                CancelAuditingBill = True
            Catch ex As Exception
                CancelAuditingBill = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Audits a bill in four steps: it refuses a bill that is already audited, checks the audit
    ''' permission, applies the costed-period rule, and then stamps Auditing, AuditingDate from the
    ''' server clock and the auditor's UserNo. The Show flags only control which refusals are
    ''' reported.
    ''' </summary>
    Public Shared Function AuditingBill(ByVal LoginInformation As Login, ByVal BillNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoAuditingImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        AuditingBill = False
        Dim sqlText As String
        Dim sdp As New SqlDataAdapter
        Dim cnn As SqlConnection = c
        With meClassObj
            Dim SqlCnnText As String = .SqlCnnTxt
            Try
                ' If IsAuditingBill hits a database error it reports True, so the bill is treated
                ' as audited and left unchanged here.
                If IsAuditingBill(BillNo, meClassObj, cnn) Then
                    AuditingBill = False
                    If ShowIsAuditing Then
                        MsgBox("要审核的生产定单［" & BillNo.Trim & "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                    End If
                    Exit Function
                End If

                Dim ex As New Exception
                If Not IsCanAuditingBill(LoginInformation, BillNo, ex, meClassObj, c) Then
                    AuditingBill = False
                    If ShowNoAuditingImpower Then
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    End If
                    Exit Function
                End If


                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = SqlCnnText
                    cnn.Open()
                End If

                If meClassObj.GetSystemSet("AuditingAndPeriod") Then '启用审核与核算期间处理
                    Dim b As Date = GetBillDate(BillNo.Trim, meClassObj, cnn)
                    If (ProductCost.Share.Cost.IsInCostCountDate(b, meClassObj, cnn)) Then
                        If MessageBox.Show("当前单据［" & BillNo.Trim & "］的日期在已核算过的期间内，启用审核与核算期间安全策略时不充许在已核算过的期间内新增审核单据。除非拆消相关已核算期间。" & Chr(13) _
                                           & "确认要删除相关核算期间吗？", "提示窗口", MessageBoxButtons.YesNo, _
                                           MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                            If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(LoginInformation, b, meClassObj, cnn) = True Then
                            Else
                                AuditingBill = False
                                Exit Function
                            End If
                        Else
                            AuditingBill = False
                            Exit Function
                        End If
                    End If
                End If

                ' IsAuditingBill tests the AuditingDate set here by getdate(), so after this
                ' update DeleteBill refuses the bill and DisposalBill accepts it.
                sqlText = "Update d_ManufactureOrderBill set Auditing='已审核',AuditingDate=getdate(),AuditingUserNo=@UserNo where no=@No"
                sdp.UpdateCommand = New SqlCommand(sqlText, cnn)
                sdp.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim)
                sdp.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.UpdateCommand.ExecuteNonQuery()
                .WriteSqlLog(LoginInformation.UserName, Date.Now, "审核生产定单［" & BillNo.Trim & "］。")
                AuditingBill = True
            Catch ex As Exception
                AuditingBill = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
    End Function


    ''' <summary>
    ''' Reads the bill's date for the costed-period rule, called by AuditingBill and
    ''' CancelAuditingBill. The value is converted to Date on return, inside the Try, so a null date
    ''' throws into the catch, where it is shown and rethrown.
    ''' </summary>
    Private Shared Function GetBillDate(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Date
        Dim dt As New DataTable
        With meClassObj
            Dim sdp As New SqlDataAdapter
            Try
                If c.State = ConnectionState.Closed Then
                    c.ConnectionString = .SqlCnnTxt
                    c.Open()
                End If
                Dim sqlText As String = "select date from d_ManufactureOrderBill where No=@No"
                sdp.SelectCommand = New SqlCommand(sqlText, c)
                sdp.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
                sdp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    ' If no bill has this number, or the query fails, the error is shown, logged
                    ' and thrown to the caller, so no period check runs against a default date.
                    Return dt.Rows(0).Item("date")
                Else
                    Throw New Exception("［" & BillNoString.Trim & "］不存在。")
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                ' Throw without an argument passes the original exception, with its stack trace,
                ' to the caller's handler.
                Throw
            End Try
        End With
    End Function

    ''' <summary>
    ''' Deletes a bill that is not audited and that the user may delete, removing its lines and its
    ''' header together. The Show flags control only the refusal messages; errors are reported
    ''' through MeClass.MsgboxShow rather than MsgBox.
    ''' </summary>
    Public Shared Function DeleteBill(ByVal LoginInformation As Login, ByVal BillNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoDeleteImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        DeleteBill = True
        Dim sqlText As String
        Dim tran As SqlTransaction = Nothing
        Dim sdp As New SqlDataAdapter
        Dim cnn As SqlConnection = c
        With meClassObj
            Dim SqlCnnText As String = .SqlCnnTxt
            Try
                ' The audit state is checked first, so an audited bill is refused with that
                ' message before any permission is read.
                If IsAuditingBill(BillNo, meClassObj, c) Then
                    DeleteBill = False
                    If ShowIsAuditing Then MsgBox("要删除的生产定单［" & BillNo.Trim & "］已审核，不能被删除。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Function
                End If

                Dim ex As New Exception
                If Not IsCanDeleteBill(LoginInformation, BillNo, ex, meClassObj, c) Then
                    DeleteBill = False
                    If ShowNoDeleteImpower Then
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    End If
                    Exit Function
                End If


                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = SqlCnnText
                    cnn.Open()
                End If
                ' Items are deleted before the header row. Both deletes run in one transaction,
                ' so a failure on the header delete leaves the items in place.
                tran = cnn.BeginTransaction()
                sqlText = " delete from d_ManufactureOrderItems where ManufactureOrderNO =@No"
                sdp.DeleteCommand = New SqlCommand(sqlText, cnn, tran)
                sdp.DeleteCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.DeleteCommand.ExecuteNonQuery()
                .WriteSqlLog(LoginInformation.UserName, Date.Now, "删除生产定单［" & BillNo.Trim & "］的条目。")
                sqlText = " delete from d_ManufactureOrderBill where NO =@No"
                sdp.DeleteCommand = New SqlCommand(sqlText, cnn, tran)
                sdp.DeleteCommand.Parameters.AddWithValue("@No", BillNo.Trim)
                sdp.DeleteCommand.ExecuteNonQuery()
                tran.Commit()
                .WriteSqlLog(LoginInformation.UserName, Date.Now, "删除生产定单［" & BillNo.Trim & "］。")
                DeleteBill = True
            Catch ex As Exception
                DeleteBill = False
                ' tran is Nothing when the failure happened before BeginTransaction, and its
                ' Connection is Nothing once committed, so a failure after Commit, such as in the
                ' final log write, does not attempt a rollback.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                .MsgboxShow("删除单据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Prints or previews the bill through a Crystal Reports file. It checks the print permission,
    ''' loads header and line data in one joined query, fills computed fields and report parameters,
    ''' and then either opens a preview window or sends the report to the printer. Results appear
    ''' only in the UI; nothing is returned.
    ''' </summary>
    Public Shared Sub PrintBill(ByRef LoginInformation As Login, ByVal OrderBillNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        With meClassObj
            Dim SqlCnnText As String = .SqlCnnTxt
            Dim OrderNo As String = OrderBillNo.Trim
            Dim LoginInfo As Login = LoginInformation

            Dim cnn As SqlConnection = c
            Dim ex As New Exception
            Dim sqlText As String
            Dim sdp As New SqlDataAdapter
            Dim dt As DataTable
            Try
                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = SqlCnnText
                    cnn.Open()
                End If
                ex = New Exception
                ' A refusal is always shown here; unlike the other action methods, there is no
                ' flag to silence it.
                If Not IsCanPrintBill(LoginInfo, OrderNo, ex, meClassObj, cnn) Then
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Sub
                End If

                ' Produces one row per line of d_ManufactureOrderItems, with the header and lookup
                ' tables attached by outer joins. The WHERE filters on the item's order number, so
                ' a bill with no lines returns no rows and is reported as not found. '' AS 类别名称
                ' reserves a column that the loop below fills.
                sqlText = "SELECT dbo.d_ManufactureOrderItems.ManufactureOrderNO AS 生产定单号, dbo.d_ManufactureOrderBill.ClientNo AS 客户编号, " & _
                    " dbo.b_Client.ClientName AS 客户名称, dbo.d_ManufactureOrderBill.DeliveryAddress AS 交货地址, " & _
                    " dbo.d_ManufactureOrderBill.DeliveryDate AS 交货日期, dbo.b_ManufactureOrderSort.SortName AS 生产定单类别, " & _
                    " dbo.d_ManufactureOrderBill.Date AS 日期, dbo.d_ManufactureOrderBill.ClientOrderNo AS 客户定单号, dbo.b_bm.BmName AS 接单部门, " & _
                    " dbo.b_bm.Tel AS 部门电话, dbo.b_bm.Fax AS 部门传真, dbo.b_Employee.Name AS 接单人员, dbo.b_users.UserName AS 操作员, " & _
                    " dbo.d_ManufactureOrderBill.Note AS 单备注, dbo.d_ManufactureOrderBill.Auditing AS 审核状态, dbo.d_ManufactureOrderBill.AuditingDate AS 审核日期, b_users_1.UserName AS 审核用户, dbo.d_ManufactureOrderBill.Complete AS 处理情况, dbo.b_ReceivableSet.ReceivableName AS 收款方式, " & _
                    " dbo.b_MoneySort.MoneySortName AS 币别, dbo.b_MoneySort.Sign AS 币别标示, dbo.d_ManufactureOrderBill.ExchangeRate AS 汇率, " & _
                    " dbo.d_ManufactureOrderItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, dbo.b_dw.dwName AS 单位, " & _
                    " dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, dbo.d_ManufactureOrderItems.Number AS 数量, dbo.d_ManufactureOrderItems.UnitPrice AS 单价, " & _
                    " dbo.d_ManufactureOrderItems.Note AS 行备注 " & _
                    "FROM dbo.b_Product LEFT OUTER JOIN " & _
                    "dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO RIGHT OUTER JOIN " & _
                    "dbo.d_ManufactureOrderItems ON dbo.b_Product.No = dbo.d_ManufactureOrderItems.ProductNo LEFT OUTER JOIN " & _
                    "dbo.b_Employee RIGHT OUTER JOIN " & _
                    "dbo.b_users RIGHT OUTER JOIN " & _
                    "dbo.b_MoneySort RIGHT OUTER JOIN " & _
                    "dbo.d_ManufactureOrderBill ON dbo.b_MoneySort.No = dbo.d_ManufactureOrderBill.MoneySortNo LEFT OUTER JOIN " & _
                    "dbo.b_ReceivableSet ON dbo.d_ManufactureOrderBill.ReceivableNo = dbo.b_ReceivableSet.No LEFT OUTER JOIN " & _
                    "dbo.b_users AS b_users_1 ON dbo.d_ManufactureOrderBill.AuditingUserNo = b_users_1.UserNo ON " & _
                    " dbo.b_users.UserNo = dbo.d_ManufactureOrderBill.UserNo ON dbo.b_Employee.No = dbo.d_ManufactureOrderBill.EmployeeNo LEFT OUTER JOIN " & _
                    "dbo.b_bm ON dbo.d_ManufactureOrderBill.BmNo = dbo.b_bm.BmNo LEFT OUTER JOIN " & _
                    "dbo.b_ManufactureOrderSort ON dbo.d_ManufactureOrderBill.ManufactureSortNo = dbo.b_ManufactureOrderSort.ManufactureSortNo LEFT OUTER JOIN " & _
                    "dbo.b_Client ON dbo.d_ManufactureOrderBill.ClientNo = dbo.b_Client.ClientNo ON " & _
                    " dbo.d_ManufactureOrderItems.ManufactureOrderNO = dbo.d_ManufactureOrderBill.No" & _
                    " Where dbo.d_ManufactureOrderItems.ManufactureOrderNO=@No"
                sdp.SelectCommand = New SqlCommand(sqlText, cnn)
                sdp.SelectCommand.Parameters.AddWithValue("@No", OrderNo.Trim)
                dt = New DataTable
                sdp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim TotalJE As Double = 0
                    ' Exchange rate and currency sign belong to the header, so they are read from
                    ' the first row. A null 汇率 cannot convert to Double and ends in the catch.
                    Dim CurrentExchangeRate As Double = dt.Rows(0).Item("汇率")
                    Dim CurrentMoneySignString As String = dt.Rows(0).Item("币别标示").ToString.Trim
                    For Each Row As DataRow In dt.Rows
                        If (Not Row.Item("数量") Is DBNull.Value) AndAlso (Not Row.Item("单价") Is DBNull.Value) Then
                            TotalJE = TotalJE + Row.Item("数量") * Row.Item("单价")
                        End If
                        ' Fills the reserved 类别名称 column with the full class name for the
                        ' product's class number, using "\" as the separator.
                        Row.Item("类别名称") = Product.Share.GetFullClassName(Row.Item("类别编号").ToString.Trim, "\", meClassObj, c)
                    Next
                    ' AcceptChanges commits the filled-in names, so the table has no pending edits
                    ' when it is handed to the report.
                    dt.AcceptChanges()
                    '打印相关部分
                    Dim cr As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    ' The report file is loaded from the Report folder under the application's
                    ' startup path; if loading fails, the catch reports it.
                    cr.Load(System.Windows.Forms.Application.StartupPath & "\Report\ReportManufactureOrderBill.rpt")

                    .PrinterSet(cr, "ReportManufactureOrderBill")
                    cr.SetDataSource(dt)
                    ' Converts the total into the currency from MoneySort.CurrentMoneySortNo using
                    ' the bill's rate; e.g. 33 at rate 6.5 gives 214.5. The spelled-out amount
                    ' uses that currency's name and sign, while TotalJE uses the bill's own sign.
                    Dim CurrentMoneyJE As Double = TotalJE * CurrentExchangeRate
                    Dim CurrentMoneySortNo As String = MoneySort.CurrentMoneySortNo(meClassObj, c)
                    Dim CurrentMoneySortName As String = MoneySort.GetMoneySortNameFromMoneySortNo(CurrentMoneySortNo, meClassObj, c)
                    Dim CurrentMoneySign As String = MoneySort.GetSignFromMoneySortNo(CurrentMoneySortNo, meClassObj, c)
                    '预览时指定位置
                    If PrintToView Then
                        ' The preview form is created first, and the parameters are set before
                        ' Show, with the same values as the print branch.
                        Dim fd As New ReportView(cr, False)
                        fd.WindowState = FormWindowState.Maximized
                        cr.SetParameterValue("CompanyName", .GetLtdName)
                        ' The sign is prefixed to the pattern #,##0.00, so sign "$" and 1234.5
                        ' give "$1,234.50".
                        cr.SetParameterValue("TotalJE", "总计：" & TotalJE.ToString(CurrentMoneySignString.Trim & "#,##0.00"))
                        cr.SetParameterValue("UpperJe", CurrentMoneySortName.Trim & "大写" & MoneyConver.Conver(CurrentMoneyJE) & "   " & CurrentMoneyJE.ToString(CurrentMoneySign.Trim & "#,##0.00"))
                        fd.Show()
                    Else
                        cr.SetParameterValue("CompanyName", .GetLtdName)
                        cr.SetParameterValue("TotalJE", "总计：" & TotalJE.ToString(CurrentMoneySignString.Trim & "#,##0.00"))
                        cr.SetParameterValue("UpperJe", CurrentMoneySortName.Trim & "大写" & MoneyConver.Conver(CurrentMoneyJE) & "   " & CurrentMoneyJE.ToString(CurrentMoneySign.Trim & "#,##0.00"))
                        ' Prints one collated copy directly, with no printer dialog.
                        cr.PrintToPrinter(1, True, 0, 100)
                    End If
                Else
                    ' Reached when the permission check passed but the joined query found no lines
                    ' for the number.
                    MsgBox("没有找到相关单据[" & OrderNo.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
            Catch ex0 As Exception
                MsgBox(ex0.Message, MsgBoxStyle.Exclamation, "提示窗口")
                .ErrWriteToFile(ex0.Message, ex0.StackTrace)
            End Try
        End With
    End Sub
End Class
End Namespace
