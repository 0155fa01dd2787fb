' Checks, changes and prints material-requisition slips, which are stored as a header row in
' d_ManufactureUsedProduct and line rows in d_ManufactureUsedItems. It also narrows list queries
' to what the login may see. Each action method (audit, reverse audit, handle, reverse handling,
' delete, print) first calls the matching check and then writes and calls WriteSqlLog. The audit
' state comes from IsAuditingBill, and the per-slip rights come from an IsCan… function that reads
' SenderBmNO and UserNo of the slip. The database methods take the caller's SqlConnection by
' reference, open it with mc.SqlCnnTxt when it is closed and do not close it, so one connection
' carries a whole chain of checks and updates. Most methods catch their own errors, show the
' message in a box, pass it to ErrWriteToFile and return False. IsAuditingBill returns True
' instead, and GetBillDate rethrows.
#Region "导入相关命名空间"
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports Storage.Share

#End Region

Namespace Share
''' <summary>
''' Has only Shared functions and no fields, so all state, the connection and login included, comes
''' in through parameters on each call.
''' </summary>
Public Class ShareManufactureUsed
#Region "领料管理中相关共享函数集合"

#Region "对增加了条件WHERE的SQL语句加入权限约束"
    ''' <summary>
    ''' 对增加了条件WHERE的SQL语句加入权限约束
    ''' </summary>
    Public Shared Function SqlAddListImpowerWhere(ByVal LoginInformation As Meclass.Share.Login, _
                                              ByVal sql As String) As String

        ' Appends up to three filters to the end of sql, one for each missing list right. The text
        ' must expose result columns named 操作员 and 发货部门 and must end where a condition can follow,
        ' with no ORDER BY or GROUP BY after it. With all three rights missing the filters cancel
        ' out. A row must then be from the user's department (rule 3) and not by the user (rule
        ' 1), yet rule 2 removes exactly those rows, so nothing is returned.
        Dim mysql As String
        mysql = sql
        '没有权限浏览自己的帐单时，显示别人的
        If LoginInformation.Impower("ListMyselfUsedBill") = False Then
            If mysql.ToUpper.Contains("WHERE") Then   '但SQL已经有WHERE了 
                ' Quotes in the name are doubled so the value stays one SQL string literal; for
                ' example a'b becomes a''b. The list filters compare the operator by UserName and
                ' the department by BmName. The per-slip checks below compare the UserNo and
                ' SenderBmNO codes instead.
                mysql = mysql & " and 操作员<>'" & LoginInformation.UserName.Trim().Replace("'", "''") & "'"
            Else
                mysql = mysql & " where 操作员<>'" & LoginInformation.UserName.Trim().Replace("'", "''") & "'"
            End If
        End If
        '没有权限浏览本部门其他人员的帐单，显示其他部门的所有单和本部门自己的帐单
        If LoginInformation.Impower("ListMyBMUsedBill") = False Then
            If mysql.ToUpper.Contains("WHERE") Then   '但SQL已经有WHERE了 
                ' Keeps rows from other departments and the user's own rows in the home
                ' department. It removes only rows whose 发货部门 equals BmName and whose 操作员 is
                ' someone else.
                mysql = mysql & " and ( not (发货部门='" & LoginInformation.BmName.Trim().Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim().Replace("'", "''") & "'))"
            Else
                mysql = mysql & " where ( not (发货部门='" & LoginInformation.BmName.Trim().Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim().Replace("'", "''") & "'))"
            End If
        End If
        '没有权限浏览其他部门的帐单
        If LoginInformation.Impower("ListOtherBMUsedBill") = False Then
            ' The WHERE test is repeated in each block because an earlier block may have just
            ' added a where. It is a case-insensitive substring search, so a WHERE anywhere in the
            ' text counts.
            If mysql.ToUpper.Contains("WHERE") Then   '但SQL已经有WHERE了 
                mysql = mysql & " and 发货部门='" & LoginInformation.BmName.Trim().Replace("'", "''") & "'"
            Else
                mysql = mysql & " where 发货部门='" & LoginInformation.BmName.Trim().Replace("'", "''") & "'"
            End If

        End If
        ' Returns the input unchanged when the login holds all three list rights.
        Return mysql
    End Function
#End Region

#Region "判断某领料单是否已经审核"
    ''' <summary>
    ''' 判断某领料单是否已经审核
    ''' </summary>
    Public Shared Function IsAuditingBill(ByVal BillNo As String, _
                                          ByRef meClassObj As Meclass.MeClass, _
                                          ByRef c As SqlConnection) As Boolean
        ' Returns True when the slip's header row has a non-null AuditingDate. Returns False when
        ' the row is absent or the date is null, so a missing slip looks the same as an unaudited
        ' one. The Auditing text column is not read.
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim ds As New DataTable
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter
        sqlstring = mc.SqlCnnTxt

        IsAuditingBill = True
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = sqlstring
                cnn.Open()
            End If

            Dim sql As String = " select No from d_ManufactureUsedProduct where not(AuditingDate is null) and no=@No"
            myda.SelectCommand = New SqlClient.SqlCommand(sql, cnn)
            ' BillNo is trimmed before binding, so ' A01 ' and 'A01' find the same slip. A Nothing
            ' BillNo throws in Trim inside the Try and therefore yields True.
            myda.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            myda.Fill(ds)

            If ds.Rows.Count > 0 Then
                IsAuditingBill = True
            Else
                IsAuditingBill = False
            End If
        Catch myerror As Exception
            ' On a database error the result is True, so callers treat the slip as audited and
            ' stop.
            IsAuditingBill = True
            ' MsgBox is modal, so the caller's flow waits here until the user dismisses the error.
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        End Try
    End Function
#End Region

#Region "判断是否可以删除单据"
    ''' <summary>
    ''' 判断是否可以删除单据
    ''' </summary>
    ''' <param name="LoginInformation">登录信息</param>
    ''' <param name="BillNo">要判断的单据号</param>
    ''' <param name="Exception">出错信息</param>
    ''' <returns>True为允许，False为不允许</returns>
    Public Shared Function IsCanDeleteBill(ByVal LoginInformation As Meclass.Share.Login, _
                                         ByVal BillNo As String, _
                                         ByRef Exception As Exception, _
                                         ByRef meClassObj As Meclass.MeClass, _
                                         ByRef c As SqlConnection) As Boolean

        ' Reads SenderBmNO and UserNo of the slip and applies three delete rights in a fixed
        ' order: own slip, other users in the own department, then other departments. The first
        ' rule that refuses puts its message into Exception and leaves with False.
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim ds As New DataSet
        Dim mc As Meclass.MeClass                           '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter

        ' True survives only when the row exists and none of the three rules refuses. A login
        ' holding all three delete rights passes for any existing slip.
        IsCanDeleteBill = True
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = mc.SqlCnnTxt
                cnn.Open()
            End If
            sqlstring = "select No,SenderBmNO,UserNo from d_ManufactureUsedProduct" & _
                        " where No=@No"
            Dim myDT As New DataTable
            myda.SelectCommand = New SqlClient.SqlCommand(sqlstring, cnn)
            myda.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            myda.Fill(myDT)
            If myDT.Rows.Count > 0 Then
                If LoginInformation.Impower("DeleteMyselfUsedBill") = False Then
                    ' Own slip means the stored UserNo equals the login's UserNo, with both sides
                    ' trimmed.
                    If myDT.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        IsCanDeleteBill = False
                        Exception = New Exception("无权删除自己的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("DeleteMyBMUsedBill") = False Then
                    ' Example with login department 01 and user 07. A slip 01/09 is refused only
                    ' when DeleteMyBMUsedBill is missing. A slip 02/07 matches both the own-slip
                    ' rule and the other-department rule, so the own-slip message wins if that
                    ' right is missing.
                    If myDT.Rows(0).Item("SenderBmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim _
                      And myDT.Rows(0).Item("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        IsCanDeleteBill = False
                        Exception = New Exception("无权删除本部门中其他人员的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If

                If LoginInformation.Impower("DeleteOtherBMUsedBill") = False Then
                    If myDT.Rows(0).Item("SenderBmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        IsCanDeleteBill = False
                        Exception = New Exception("无权删除其他部门的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If
            Else
                ' A slip number with no header row is refused with a not-found message rather than
                ' allowed.
                IsCanDeleteBill = False
                Exception = New Exception("［" & BillNo.Trim & "］不存在。")
            End If
        Catch myerror As Exception
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
            ' On a database error the caught exception itself goes back through Exception. A
            ' caller that displays Exception.Message repeats the text already shown here.
            Exception = myerror
            IsCanDeleteBill = False
        End Try
    End Function

#End Region

#Region "判断是否可以审核单据"
    ''' <summary>
    ''' 判断是否可以审核单据
    ''' </summary>
    Public Shared Function IsCanAuditingBill(ByVal LoginInformation As Meclass.Share.Login, _
                                          ByVal BillNo As String, _
                                          ByRef Exception As Exception, _
                                          ByRef meClassObj As Meclass.MeClass, _
                                          ByRef c As SqlConnection) As Boolean
        ' Same lookup and three-rule order as IsCanDeleteBill, but with the Auditing… right names.
        ' AuditingBill and CancelAuditingBill both call it, so the same rights govern auditing and
        ' reversing an audit. It does not look at whether the slip is already audited.
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim ds As New DataSet
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter

        IsCanAuditingBill = True
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = mc.SqlCnnTxt
                cnn.Open()
            End If
            sqlstring = "select No,SenderBmNO,UserNo from " & _
                        " d_ManufactureUsedProduct where No=@No"
            Dim myDT As New DataTable
            myda.SelectCommand = New SqlClient.SqlCommand(sqlstring, cnn)
            myda.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            myda.Fill(myDT)
            If myDT.Rows.Count > 0 Then
                If LoginInformation.Impower("AuditingMyselfUsedBill") = False Then
                    If myDT.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        IsCanAuditingBill = False
                        Exception = New Exception("无权审核自己的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("AuditingMyBMUsedBill") = False Then
                    If myDT.Rows(0).Item("SenderBmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim _
                      And myDT.Rows(0).Item("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        IsCanAuditingBill = False
                        Exception = New Exception("无权审核本部门中其他人员的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If

                If LoginInformation.Impower("AuditingOtherBMUsedBill") = False Then
                    If myDT.Rows(0).Item("SenderBmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        IsCanAuditingBill = False
                        Exception = New Exception("无权审核其他部门的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If
            Else
                IsCanAuditingBill = False
                Exception = New Exception("［" & BillNo.Trim & "］不存在。")
            End If
        Catch myerror As Exception
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
            Exception = myerror
            IsCanAuditingBill = False
        End Try
    End Function
#End Region

#Region "判断是否可以修改单据"
    ''' <summary>
    ''' Same lookup and rule order as IsCanDeleteBill, with the Update… right names. No method in
    ''' this class calls it; callers act on the Boolean and on the message in Exception.
    ''' </summary>
    Public Shared Function IsCanUpdateBill(ByVal LoginInformation As Meclass.Share.Login, _
                                           ByVal BillNo As String, _
                                           ByRef Exception As Exception, _
                                           ByRef meClassObj As Meclass.MeClass, _
                                           ByRef c As SqlConnection) As Boolean
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim ds As New DataSet
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter

        IsCanUpdateBill = True
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = mc.SqlCnnTxt
                cnn.Open()
            End If
            sqlstring = "select No,SenderBmNO,UserNo from " & _
                        " d_ManufactureUsedProduct where No=@No"
            Dim myDT As New DataTable
            myda.SelectCommand = New SqlClient.SqlCommand(sqlstring, cnn)
            myda.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            myda.Fill(myDT)
            If myDT.Rows.Count > 0 Then
                If LoginInformation.Impower("UpdateMyselfUsedBill") = False Then
                    If myDT.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        IsCanUpdateBill = False
                        Exception = New Exception("无权修改自己的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("UpdateMyBMUsedBill") = False Then
                    If myDT.Rows(0).Item("SenderBmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim _
                      And myDT.Rows(0).Item("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        IsCanUpdateBill = False
                        Exception = New Exception("无权修改本部门中其他人员的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If

                If LoginInformation.Impower("UpdateOtherBMUsedBill") = False Then
                    If myDT.Rows(0).Item("SenderBmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        IsCanUpdateBill = False
                        Exception = New Exception("无权修改其他部门的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If
            Else
                IsCanUpdateBill = False
                Exception = New Exception("［" & BillNo.Trim & "］不存在。")
            End If
        Catch myerror As Exception
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
            Exception = myerror
            IsCanUpdateBill = False
        End Try
    End Function
#End Region

#Region "判断是否可以处理单据"
    ''' <summary>
    ''' 判断是否可以处理单据
    ''' </summary>
    ''' <param name="LoginInformation">登录信息</param>
    ''' <returns>True为允许，False为不允许</returns>
    Public Shared Function IsCanDisposeBill(ByVal LoginInformation As Meclass.Share.Login, _
                                          ByRef meClassObj As Meclass.MeClass)
        ' Depends only on the DisposeUsedBill right and not on any slip, so it takes no connection
        ' or bill number. DisposalBill and CancelDisposalBill both use it.
        Dim mc As Meclass.MeClass               '处理日志用

        mc = meClassObj
        IsCanDisposeBill = False
        Try
            If LoginInformation.Impower("DisposeUsedBill") Then
                IsCanDisposeBill = True
            Else
                IsCanDisposeBill = False
            End If
        Catch myerror As Exception
            ' An error raised while reading the right is logged without a message box and counts
            ' as no right.
            IsCanDisposeBill = False
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        End Try

    End Function
#End Region

#Region "判断是否可以打印单据"
    Public Shared Function IsCanPrintBill(ByVal LoginInformation As Meclass.Share.Login, _
                                           ByVal BillNo As String, _
                                           ByRef Exception As Exception, _
                                           ByRef meClassObj As Meclass.MeClass, _
                                           ByRef c As SqlConnection) As Boolean
        ' Same three-rule pattern with the Print… right names. PrintBill calls it after it has
        ' opened the connection.
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim ds As New DataSet
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter

        IsCanPrintBill = True
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = mc.SqlCnnTxt
                cnn.Open()
            End If
            sqlstring = "select No,SenderBmNO,UserNo from " & _
                        " d_ManufactureUsedProduct where No=@No"
            Dim myDT As New DataTable
            myda.SelectCommand = New SqlClient.SqlCommand(sqlstring, cnn)
            myda.SelectCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            myda.Fill(myDT)
            If myDT.Rows.Count > 0 Then
                If LoginInformation.Impower("PrintMyselfUsedBill") = False Then
                    If myDT.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        IsCanPrintBill = False
                        Exception = New Exception("无权打印自己的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If
                If LoginInformation.Impower("PrintMyBMUsedBill") = False Then
                    If myDT.Rows(0).Item("SenderBmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim _
                      And myDT.Rows(0).Item("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        IsCanPrintBill = False
                        Exception = New Exception("无权打印本部门中其他人员的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If

                If LoginInformation.Impower("PrintOtherBMUsedBill") = False Then
                    If myDT.Rows(0).Item("SenderBmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        IsCanPrintBill = False
                        Exception = New Exception("无权打印其他部门的领料单［" & BillNo.Trim & "］。")
                        Exit Function
                    End If
                End If
            Else
                IsCanPrintBill = False
                Exception = New Exception("［" & BillNo.Trim & "］不存在。")
            End If
        Catch myerror As Exception
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
            Exception = myerror
            IsCanPrintBill = False
        End Try
    End Function
#End Region

#Region "处理相关单据"
    ''' <summary>
    ''' 处理相关单据
    ''' </summary>
    Public Shared Function DisposalBill(ByVal LoginInformation As Meclass.Share.Login, _
                                        ByVal BillNo As String, _
                                        ByVal ShowIsNotAuditing As Boolean, _
                                        ByVal ShowNoImpower As Boolean, _
                                        ByRef meClassObj As Meclass.MeClass, _
                                        ByRef c As SqlConnection) As Boolean
        ' Marks a slip handled by writing a text stamp into Complete. The two Show flags only
        ' decide whether a refusal is displayed; the Boolean result is the same either way.
        Dim auditingString As String
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter
        ' sqlstring holds the connection text, not SQL, here and in the other action methods. It
        ' is applied only when the connection is found closed.
        sqlstring = mc.SqlCnnTxt
        DisposalBill = True

        Try
            ' Order: the handling right, then the audit state, then the update, so only audited
            ' slips can be marked as handled.
            If Not IsCanDisposeBill(LoginInformation, mc) Then
                DisposalBill = False
                If ShowNoImpower Then
                    MsgBox("您没有权限处理单据［" & BillNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            '判断要处理的单据是否已经审核
            If IsAuditingBill(BillNo, mc, cnn) = False Then
                ' IsAuditingBill returns True on a database error, so such an error does not stop
                ' handling here. The update below then runs, or fails into its own catch.
                DisposalBill = False
                If ShowIsNotAuditing Then
                    MsgBox("未审核的领料单［" & BillNo.Trim & "］不能设置为已处理状态。", _
                                                 MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            ' IsAuditingBill has normally opened the connection already. This check keeps the
            ' update from relying on that.
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = sqlstring
                cnn.Open()
            End If

            ' The stamp reads 已处理［u1｜yyyy-mm-dd hh:mi:ss］ for user u1. The time is the database
            ' server's getdate in CONVERT style 20, and rtrim strips the padding that the nchar
            ' conversion adds.
            auditingString = "Update d_ManufactureUsedProduct set Complete='已处理［' + @UserName + '｜" & _
                             "' + rtrim(Convert(nchar,getdate() ,20)) + '］'" & _
                             " where no=@No"
            myda.UpdateCommand = New SqlClient.SqlCommand(auditingString, cnn)
            myda.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim())
            myda.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            ' The affected-row count is not checked. The audit test above has already required the
            ' header row to exist.
            myda.UpdateCommand.ExecuteNonQuery()
            ' The log entry uses the client clock (Date.Now), while the stamp uses the server
            ' clock, so the two times can differ.
            mc.WriteSqlLog(LoginInformation.UserName, Date.Now, "处理领料单［" & BillNo.Trim() & "］。")
            DisposalBill = True
        Catch myerror As Exception
            DisposalBill = False
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        End Try

    End Function
#End Region

#Region "反处理相关单据"
    Public Shared Function CancelDisposalBill(ByVal loginInformation As Meclass.Share.Login, _
                                        ByVal BillNo As String, _
                                        ByVal ShowNoImpower As Boolean, _
                                        ByRef meClassObj As Meclass.MeClass, _
                                        ByRef c As SqlConnection) As Boolean
        ' Clears Complete back to an empty string. It needs only the DisposeUsedBill right and
        ' does not test the audit state or whether the slip was handled before.
        Dim disposalString As String
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter
        sqlstring = mc.SqlCnnTxt

        CancelDisposalBill = True

        Try
            If Not IsCanDisposeBill(loginInformation, mc) Then
                CancelDisposalBill = False
                If ShowNoImpower Then
                    MsgBox("您没有权限反处理单据［" & BillNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = sqlstring
                cnn.Open()
            End If

            disposalString = "Update d_ManufactureUsedProduct set Complete=''" & _
                             " where no=@No"
            myda.UpdateCommand = New SqlClient.SqlCommand(disposalString, cnn)
            myda.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            ' The affected-row count is ignored, so a slip number with no row also returns True
            ' and writes a log entry.
            myda.UpdateCommand.ExecuteNonQuery()
            '写日志
            mc.WriteSqlLog(loginInformation.UserName, Date.Now, "反处理领料单据［" & BillNo.Trim() & "］。")
            CancelDisposalBill = True
        Catch myerror As Exception
            CancelDisposalBill = False
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        End Try
    End Function
#End Region

#Region "反审核相关单据"
    Public Shared Function CancelAuditingBill(ByVal loginInformation As Meclass.Share.Login, _
                                              ByVal BillNo As String, _
                                              ByVal ShowNoAuditingImpower As Boolean, _
                                              ByRef meClassObj As Meclass.MeClass, _
                                              ByRef c As SqlConnection) As Boolean

        ' Reverses an audit in this order: rights check, then the costing-period rule, then
        ' clearing the three audit columns.
        Dim auditingString As String
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter
        sqlstring = mc.SqlCnnTxt

        ' Starts at False, unlike DisposalBill, so only the full path through the update returns
        ' True.
        CancelAuditingBill = False

        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = sqlstring
                cnn.Open()
            End If

            '判断是否有反审核权限
            Dim myException As New Exception
            ' c and cnn are the same object here. No audited test comes first, so an unaudited
            ' slip that passes the rights test is still rewritten with empty audit fields and
            ' logged.
            If IsCanAuditingBill(loginInformation, BillNo, myException, mc, c) = False Then
                CancelAuditingBill = False
                If ShowNoAuditingImpower Then
                    MsgBox(myException.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            '库存安全策略中是否启用了“期间核算安全策略”
            If mc.GetSystemSet("AuditingAndPeriod") Then
                ' GetBillDate throws when the slip is missing and shows its own message first. The
                ' catch below then shows the error again and returns False.
                Dim billdate As Date = GetBillDate(BillNo.Trim, mc, cnn)
                If ProductCost.Share.Cost.IsInCostCountDate(billdate, mc, cnn) Then
                    ' The default button is No (Button2), so pressing Enter keeps the costing
                    ' period and cancels the reversal.
                    If MessageBox.Show("当前单据［" & BillNo.Trim & "］已经核算过，启用审核与核算期间安全策略时不充许反审核已核算过的单据。除非拆消相关已核算期间。" & vbCr & "确认要删除相关核算期间吗？", "提示窗口", _
                                      MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                        ' A False from the cost deletion stops the reversal without any message
                        ' from this method.
                        If Not ProductCost.Share.Cost.DeleteCostAfterAndThisDate(loginInformation, billdate, mc, cnn) Then
                            CancelAuditingBill = False
                            Exit Function
                        End If
                    Else
                        CancelAuditingBill = False
                        Exit Function
                    End If
                End If
            End If

            ' Auditing and AuditingUserNo become empty strings and AuditingDate becomes NULL.
            ' IsAuditingBill reads only AuditingDate, so this NULL is what makes the slip count as
            ' unaudited again.
            auditingString = "Update d_ManufactureUsedProduct set Auditing='',AuditingDate=Null,AuditingUserNo=''" & _
                             " where no=@No"
            myda.UpdateCommand = New SqlClient.SqlCommand(auditingString, cnn)
            myda.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            myda.UpdateCommand.ExecuteNonQuery()
            '写日志
            mc.WriteSqlLog(loginInformation.UserName, Date.Now, "反审核领料单［" & BillNo.Trim() & "］。")
            CancelAuditingBill = True
        Catch myerror As Exception
            CancelAuditingBill = False
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        End Try
    End Function
#End Region

#Region "审核相关单据"
    Public Shared Function AuditingBill(ByVal LoginInformation As Meclass.Share.Login, _
                                        ByVal BillNo As String, _
                                        ByVal ShowIsAuditing As Boolean, _
                                        ByVal ShowNoAuditingImpower As Boolean, _
                                        ByRef meClassObj As Meclass.MeClass, _
                                        ByRef c As SqlConnection) As Boolean
        ' Order: already-audited test, rights test, bill date, stock check when OutStorage is on,
        ' costing-period rule, then the update. A refusal at any step leaves the slip row
        ' unchanged.
        Dim auditingString As String
        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter
        sqlstring = mc.SqlCnnTxt
        AuditingBill = False

        Try
            '判断单据是否已经审核，如果已经审核，就返回
            '只有没有审核过的单据才会向下执行
            If IsAuditingBill(BillNo, mc, cnn) Then
                ' An error inside IsAuditingBill also yields True. When ShowIsAuditing is set, a
                ' failed lookup is therefore reported as already audited.
                AuditingBill = False
                If ShowIsAuditing Then
                    MsgBox("要审核的领料单［" & BillNo.Trim & "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            Dim myException As New Exception
            If Not IsCanAuditingBill(LoginInformation, BillNo, myException, mc, c) Then
                AuditingBill = False
                If ShowNoAuditingImpower Then
                    MsgBox(myException.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            End If

            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = sqlstring
                cnn.Open()
            End If

            ' If the slip row is missing, GetBillDate throws into the catch below.
            Dim billdate As Date = GetBillDate(BillNo.Trim, mc, cnn)

            If mc.GetSystemSet("OutStorage") = True Then '只有在设置为出库时要检查库存
                ' GetBillItem returns the table as far as it was filled when its query fails. An
                ' empty table makes the loop do nothing, and the stock check passes.
                Dim BillItemDataTable As DataTable = GetBillItem(BillNo.Trim, mc, cnn)
                ' GetBillSendBmNo returns String.Empty when the row is absent or its query fails.
                ' The stock is then counted for that empty department code.
                Dim SendBmNo As String = GetBillSendBmNo(BillNo.Trim, mc, cnn)

                ' One StorageCountForBmInProductNo object is built with two empty codes and the
                ' bill date, then reused. For each line, CountSet receives department, product and
                ' date, and StorageNumber is read right after it.
                Dim myClassStorage As New StorageCountForBmInProductNo("", "", billdate, LoginInformation, mc, cnn)

                Dim Number As Double
                Dim ProductNo As String
                Dim StorageNumber As Double
                ' Keys ignore case, so P01 and p01 are summed as one product.
                Dim UsedByProduct As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
                ' Lines of the same product are added together before being tested against the
                ' stock. The loop stops at the first short line, and
                ' nothing has been written by then.
                For Each CurrentRow As DataRow In BillItemDataTable.Rows
                    ProductNo = CurrentRow("ProductNo").ToString.Trim
                    ' CDbl throws on a DBNull Number, which ends in the catch with False.
                    Number = CDbl(CurrentRow("Number"))
                    ' Example: lines P01 4 and P01 7 test 4 against the stock on the first pass
                    ' and 11 on the second. The second pass is therefore the one that can fail.
                    If UsedByProduct.ContainsKey(ProductNo) Then Number += UsedByProduct(ProductNo)
                    UsedByProduct(ProductNo) = Number
                    myClassStorage.CountSet(SendBmNo.Trim, ProductNo, billdate)
                    StorageNumber = myClassStorage.StorageNumber
                    ' Equal stock passes: stock 10 with a line of 10 gives 0 and is allowed, while
                    ' a line of 12 gives -2 and is refused. So is a stock that could not be read (NaN).
                    If Not (StorageNumber - Number >= 0) Then
                        MsgBox("在启用库存出库安全策略时，不充许要出库的产品数量大于出库部门中该产品的库存数量。" & vbCr & _
                                                      "部门[" & SendBmNo.Trim & "]中产品[" & ProductNo.Trim & _
                                                      "]的库存数为[" & StorageNumber.ToString("#,##0.00") & _
                                                      "]，库存截止日期为当前单据日期[" & billdate.ToString("yyyy-MM-dd") & _
                                                      "]，不够出库数量[" & Number.ToString("#,##0.00") & "]。" _
                                                      , MsgBoxStyle.Exclamation, "提示窗口")
                        AuditingBill = False
                        Exit Function
                    End If
                Next
            End If

            ' AndAlso skips the costing-period query when the rule is off. When it is on and the
            ' user declines, the audit is cancelled as in CancelAuditingBill.
            If mc.GetSystemSet("AuditingAndPeriod") AndAlso ProductCost.Share.Cost.IsInCostCountDate(billdate, mc, cnn) Then
                If MessageBox.Show("当前单据［" & BillNo.Trim & "］的日期在已核算过的期间内，启用审核与核算期间安全策略时不充许在已核算过的期间内新增审核单据。除非拆消相关已核算期间。" & vbCr & "确认要删除相关核算期间吗？", "提示窗口", _
                                  MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    If Not ProductCost.Share.Cost.DeleteCostAfterAndThisDate(LoginInformation, billdate, mc, cnn) Then
                        AuditingBill = False
                        Exit Function
                    End If
                Else
                    AuditingBill = False
                    Exit Function
                End If
            End If

            ' AuditingDate comes from the server clock and AuditingUserNo stores the login's
            ' trimmed UserNo. From now on IsAuditingBill reports this slip as audited.
            auditingString = "Update d_ManufactureUsedProduct set Auditing='已审核',AuditingDate=getdate()," & _
                             "AuditingUserNo=@UserNo" & _
                             " where no=@No"
            myda.UpdateCommand = New SqlClient.SqlCommand(auditingString, cnn)
            myda.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim())
            myda.UpdateCommand.Parameters.AddWithValue("@No", BillNo.Trim())
            myda.UpdateCommand.ExecuteNonQuery()
            mc.WriteSqlLog(LoginInformation.UserName, Date.Now, "审核领料单［" & BillNo.Trim() & "］。")
            AuditingBill = True
        Catch myerror As Exception
            AuditingBill = False
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' 获取单据上的日期
    ''' </summary>
    Private Shared Function GetBillDate(ByVal BillNoString As String, _
                                        ByRef meClassObj As Meclass.MeClass, _
                                        ByRef c As SqlConnection) As Date

        ' When the slip is missing or the query fails, the error is shown and logged here, then
        ' raised to the caller.
        Dim mc As Meclass.MeClass               '处理日志用

        mc = meClassObj
        Dim myda As New SqlDataAdapter
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = mc.SqlCnnTxt
                c.Open()
            End If

            Dim sql As String = "select date from d_ManufactureUsedProduct where No=@No"
            Dim ds As New DataTable
            myda.SelectCommand = New SqlClient.SqlCommand(sql, c)
            myda.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            myda.Fill(ds)

            If ds.Rows.Count > 0 Then
                ' CDate throws on a NULL date, so a header row without a date also ends in the
                ' catch and is rethrown.
                GetBillDate = CDate(ds.Rows(0).Item("date"))
            Else
                Throw New Exception("［" & BillNoString.Trim & "］不存在。")
            End If
        Catch myerror As Exception
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
            ' Throw with no argument keeps the original stack trace for the caller's own
            ' ErrWriteToFile call.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 获取单据上的出库部门
    ''' </summary>
    Private Shared Function GetBillSendBmNo(ByVal BillNoString As String, _
                                            ByRef meClassObj As Meclass.MeClass, _
                                            ByRef c As SqlConnection) As String

        ' Returns the trimmed SenderBmNo of the header. It returns String.Empty when the row is
        ' absent or the query fails, after showing and logging that error.
        GetBillSendBmNo = String.Empty
        Dim mc As Meclass.MeClass               '处理日志用

        mc = meClassObj
        Dim myda As New SqlDataAdapter
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = mc.SqlCnnTxt
                c.Open()
            End If

            Dim sql As String = "select SenderBmNo from d_ManufactureUsedProduct where No=@No"
            Dim ds As New DataTable
            myda.SelectCommand = New SqlClient.SqlCommand(sql, c)
            myda.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            myda.Fill(ds)

            If ds.Rows.Count > 0 Then
                GetBillSendBmNo = ds.Rows(0).Item("SenderBmNo").ToString.Trim
            End If
        Catch myerror As Exception
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
            GetBillSendBmNo = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' 获取单据条目
    ''' </summary>
    Private Shared Function GetBillItem(ByVal BillNoString As String, _
                                        ByRef meClassObj As Meclass.MeClass, _
                                        ByRef c As SqlConnection) As DataTable
        ' Returns ProductNo and Number for each line of the slip. On error the table is returned
        ' as Fill left it, possibly empty, after the error is shown and logged.
        Dim ds As New DataTable
        Dim mc As Meclass.MeClass               '处理日志用
        Dim myda As New SqlDataAdapter

        mc = meClassObj

        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = mc.SqlCnnTxt
                c.Open()
            End If

            Dim sql As String = "SELECT ProductNo, Number FROM d_ManufactureUsedItems WHERE (UsedNo = @UsedNo)"
            myda.SelectCommand = New SqlClient.SqlCommand(sql, c)
            myda.SelectCommand.Parameters.AddWithValue("@UsedNo", BillNoString.Trim)
            myda.Fill(ds)
        Catch myerror As Exception
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        End Try

        Return ds
    End Function
#End Region

#Region "删除相关单据"
    Public Shared Function DeleteBill(ByVal LoginInformation As Meclass.Share.Login, _
                                      ByVal BillNo As String, _
                                      ByVal ShowIsAuditing As Boolean, _
                                      ByVal ShowNoDeleteImpower As Boolean, _
                                      ByRef meClassObj As Meclass.MeClass, _
                                      ByRef c As SqlConnection) As Boolean

        Dim myda As SqlDataAdapter
        Dim cnn As SqlClient.SqlConnection
        Dim sqlstring As String
        Dim mc As Meclass.MeClass               '处理日志用

        cnn = c
        mc = meClassObj
        myda = New SqlDataAdapter
        sqlstring = mc.SqlCnnTxt

        ' trans stays Nothing until BeginTransaction runs, so the catch can tell whether there is
        ' anything to roll back.
        Dim trans As SqlTransaction = Nothing
        DeleteBill = True
        ' Audited slips are never deleted. This check runs before the rights check, so its message
        ' takes precedence; an error inside IsAuditingBill returns True and so also blocks the
        ' deletion.
        Try

            '判断单据是否已经审核，如果已经审核，就返回
            If IsAuditingBill(BillNo, mc, c) Then
                DeleteBill = False
                If ShowIsAuditing Then
                    MsgBox("要删除的领料单［" & BillNo.Trim & "］已审核，不能被删除。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Exit Function
            Else
                '判断是否可以删除
                Dim myException As New Exception
                If IsCanDeleteBill(LoginInformation, BillNo, myException, mc, c) = False Then
                    DeleteBill = False
                    If ShowNoDeleteImpower Then
                        MsgBox(myException.Message, MsgBoxStyle.Exclamation, "提示窗口")
                    End If
                    Exit Function
                End If

                If cnn.State = ConnectionState.Closed Then
                    cnn.ConnectionString = sqlstring
                    cnn.Open()
                End If

                '先删除各条条目
                Dim sql As String = " delete from d_ManufactureUsedItems where UsedNo =@No"
                ' Lines are removed before the header. The two deletes run as separate commands
                ' in one transaction, and each writes its own log entry.
                trans = cnn.BeginTransaction()
                myda.DeleteCommand = New SqlClient.SqlCommand(sql, cnn)
                ' A command on a connection with a pending local transaction must be enlisted in
                ' it, or SqlClient refuses to execute it. Both deletes therefore set Transaction.
                myda.DeleteCommand.Transaction = trans
                myda.DeleteCommand.Parameters.AddWithValue("@No", BillNo.Trim())
                myda.DeleteCommand.ExecuteNonQuery()
                '写日志
                mc.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除领料单［" & BillNo.Trim() & "］的条目。")

                '再删除整个单据
                sql = " delete from d_ManufactureUsedProduct where NO =@No"
                myda.DeleteCommand = New SqlClient.SqlCommand(sql, cnn)
                myda.DeleteCommand.Transaction = trans
                myda.DeleteCommand.Parameters.AddWithValue("@No", BillNo.Trim())
                myda.DeleteCommand.ExecuteNonQuery()
                ' Commit follows both deletes, so a failure in the header delete rolls back the
                ' line delete as well.
                trans.Commit()
                '写日志
                mc.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除领料单［" & BillNo.Trim() & "］。")
                DeleteBill = True
            End If

        Catch myerror As Exception
            DeleteBill = False
            ' trans.Connection becomes Nothing once the transaction is committed or rolled back,
            ' so Rollback is tried only while it is still pending. A failing Rollback is swallowed
            ' so the original error is the one reported. An error raised after Commit, for example
            ' in the log call, leaves the deletion in place.
            If trans IsNot Nothing AndAlso trans.Connection IsNot Nothing Then
                Try
                    trans.Rollback()
                Catch
                End Try
            End If
            mc.MsgboxShow("删除单据时发生意外。", myerror.Message, "", MessageBoxIcon.Exclamation, False)
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        End Try

    End Function
#End Region

#Region "打印相关单据"
    ''' <summary>
    ''' 打印单据
    ''' </summary>
    ''' <param name="LoginInformation">登录信息</param>
    ''' <param name="UsedBillNo">领料单号</param>
    ''' <param name="PrintToView">True为窗口预览，False为直接打印</param>
    Public Shared Sub PrintBill(ByRef LoginInformation As Meclass.Share.Login, _
                                ByVal UsedBillNo As String, _
                                ByVal PrintToView As Boolean, _
                                ByRef meClassObj As Meclass.MeClass, _
                                ByRef c As SqlConnection)

        ' Checks the print right, then loads one row per slip line joined with the header and
        ' lookup tables, and fills 类别名称. The table is then bound to the report file, which is
        ' either previewed or printed.
        Dim BillNo As String = UsedBillNo.Trim
        Dim myda As New SqlDataAdapter
        Dim mc As Meclass.MeClass = meClassObj
        Dim Login As Meclass.Share.Login = LoginInformation
        Dim cnn As SqlClient.SqlConnection = c
        Dim sqlstring As String = mc.SqlCnnTxt
        ' Starts as Nothing so Finally can tell whether a report object still needs closing.
        Dim ThisReport As CrystalDecisions.CrystalReports.Engine.ReportDocument = Nothing

        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = sqlstring
                cnn.Open()
            End If

            '判断是否有权限打印单据
            Dim myException As New Exception
            ' Unlike the action methods there is no Show flag, so a refusal is always displayed.
            If IsCanPrintBill(Login, BillNo, myException, mc, cnn) = False Then
                MsgBox(myException.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If

            Dim Sql As String
            ' The outer-join chain keeps every item row even when product, unit, user, employee,
            ' department, workshop or sort rows are missing; those columns then come back NULL.
            ' The aliases are the column names the table hands to SetDataSource, and 类别名称 starts
            ' as an empty placeholder filled below.
            Sql = "SELECT dbo.d_ManufactureUsedItems.UsedNo AS 领料单号, dbo.d_ManufactureUsedProduct.Date AS 日期, " & _
                    " dbo.d_ManufactureUsedSort.SortName AS 领料类型, dbo.d_ManufactureUsedProduct.WorkNo AS 工作单, " & _
                    " dbo.b_ManufactureWorkShop.WorkShopName AS 领料车间, dbo.d_ManufactureUsedProduct.ReceiveEmployeeName AS 领料人, " & _
                    " dbo.d_ManufactureUsedProduct.Note AS 单备注, dbo.b_bm.BmName AS 发货部门, dbo.b_Employee.Name AS 发货人, " & _
                    " dbo.d_ManufactureUsedProduct.Auditing AS 审核状态, dbo.d_ManufactureUsedProduct.AuditingDate AS 审核日期, " & _
                    " dbo.b_users.UserName AS 审核用户, b_users_1.UserName AS 操作员, dbo.d_ManufactureUsedProduct.Complete AS 处理情况, " & _
                    " dbo.d_ManufactureUsedItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, dbo.b_dw.dwName AS 单位, " & _
                    " dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称, dbo.d_ManufactureUsedItems.Number AS 数量, dbo.d_ManufactureUsedItems.Note" & _
                    " AS 备注 FROM dbo.b_Product LEFT OUTER JOIN dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO RIGHT OUTER JOIN " & _
                    " dbo.d_ManufactureUsedItems ON dbo.b_Product.No = dbo.d_ManufactureUsedItems.ProductNo LEFT OUTER JOIN " & _
                    " dbo.b_users AS b_users_1 RIGHT OUTER JOIN dbo.d_ManufactureUsedProduct ON b_users_1.UserNo = dbo.d_ManufactureUsedProduct.UserNo " & _
                    " LEFT OUTER JOIN dbo.b_users ON dbo.d_ManufactureUsedProduct.AuditingUserNo = dbo.b_users.UserNo LEFT OUTER JOIN " & _
                    " dbo.b_Employee ON dbo.d_ManufactureUsedProduct.SenderEmployeeNo = dbo.b_Employee.No LEFT OUTER JOIN " & _
                    " dbo.b_bm ON dbo.d_ManufactureUsedProduct.SenderBmNo = dbo.b_bm.BmNo LEFT OUTER JOIN " & _
                    " dbo.b_ManufactureWorkShop ON dbo.d_ManufactureUsedProduct.ReceiveWorkShopNo = dbo.b_ManufactureWorkShop.No LEFT OUTER JOIN " & _
                    " dbo.d_ManufactureUsedSort ON dbo.d_ManufactureUsedProduct.UsedSortNo = dbo.d_ManufactureUsedSort.UsedSortNo ON " & _
                    " dbo.d_ManufactureUsedItems.UsedNo = dbo.d_ManufactureUsedProduct.No " & _
                    " Where dbo.d_ManufactureUsedItems.UsedNo=@UsedNo"

            myda.SelectCommand = New SqlClient.SqlCommand(Sql, cnn)
            myda.SelectCommand.Parameters.AddWithValue("@UsedNo", BillNo.Trim)
            Dim ThisDataTable As New DataTable
            myda.Fill(ThisDataTable)

            ' Rows exist only when the slip has lines, so a header without lines is reported as
            ' not found.
            If ThisDataTable.Rows.Count > 0 Then
                For Each CurrentRow As DataRow In ThisDataTable.Rows
                    ' GetFullClassName is called once per row, with a backslash separator, even
                    ' when rows share a class code.
                    CurrentRow.Item("类别名称") = Product.Share.GetFullClassName(CurrentRow.Item("类别编号").ToString.Trim, "\", mc, cnn)
                Next
                ' Marks the edited rows unchanged before the table is handed to the report.
                ThisDataTable.AcceptChanges()

                ThisReport = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                ' The report file is looked up in a Report folder beside the executable. If the
                ' file cannot be loaded, Load throws into the catch.
                ThisReport.Load(Windows.Forms.Application.StartupPath & "\Report\ReportManufactureUsedBill.rpt")

                mc.PrinterSet(ThisReport, "ReportManufactureUsedBill")
                ThisReport.SetDataSource(ThisDataTable)

                If PrintToView Then
                    ' Show opens the viewer without blocking, so this method returns while the
                    ' preview is still open.
                    Dim myReportViewForm As New Meclass.ReportView(ThisReport, False)

                    myReportViewForm.WindowState = FormWindowState.Maximized
                    ThisReport.SetParameterValue("CompanyName", mc.GetLtdName())
                    myReportViewForm.Show()
                    ' The viewer form keeps the report from here on.
                    ThisReport = Nothing
                Else
                    ThisReport.SetParameterValue("CompanyName", mc.GetLtdName())
                    ' Sends one collated copy to the printer with page bounds 0 and 100. The
                    ' report is then closed in Finally.
                    ThisReport.PrintToPrinter(1, True, 0, 100)
                End If
            Else
                ' Shown when the slip number matched no item rows.
                MsgBox("没有找到相关单据[" & BillNo.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch myerror As Exception
            MsgBox(myerror.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mc.ErrWriteToFile(myerror.Message, myerror.StackTrace)
        Finally
            ' Closes and disposes the report after direct printing or after an error. After a
            ' preview ThisReport is Nothing, so the report held by the viewer is left open.
            If ThisReport IsNot Nothing Then
                ThisReport.Close()
                ThisReport.Dispose()
            End If
        End Try
    End Sub
#End Region

#End Region

End Class
End Namespace
