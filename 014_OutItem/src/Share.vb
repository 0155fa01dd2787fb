' Handles outbound stock bills, a c_OutBill header with c_OutItems rows: deleting them, auditing
' them and reversing an audit, marking them handled and clearing that mark, building a rights
' filter for bill lists, and printing them through a Crystal report. The changing actions check
' rights through one of the IsCan functions, and most also check the audit state through
' IsAuditingOutBill. Only after that do they change the database and write a WriteSqlLog entry,
' returning True only when every step succeeds. All methods are Shared and keep no state between
' calls. They share the caller's MeClass and SqlConnection, opening the connection from
' MeClass.SqlCnnTxt when it is closed and leaving it open. Failures are caught, usually shown in a
' message box and written through ErrWriteToFile, rather than raised; GetBillDate is the one
' helper that rethrows.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Windows.Forms
''' <summary>
''' Every method copies the ByRef meClassObj and c into locals and never reassigns them, so the
''' caller's references stay as they were passed. The caller's connection is only opened when
''' closed.
''' </summary>
Public Class Share

#Region " OutBill "
    ''' <summary>
    ''' 删除出库单
    ''' </summary>
    ''' <param name="OutNo">出库单号</param>
    ''' <param name="ShowIsAuditing">如果单据已经审核，是否弹出提示信息框</param>
    ''' <param name="ShowNoDeleteImpower">如果用户无权删除，是否弹出提示信息框</param>
    Public Shared Function DeleteOutBill(ByVal LoginInformation As Meclass.Share.Login, ByVal OutNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoDeleteImpower As Boolean, _
                                         ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        ' The gates run in a fixed order: a bill with a set AuditingDate is refused first, then
        ' IsCanDeleteOutBill decides rights, and only then are rows touched. ShowIsAuditing and
        ' ShowNoDeleteImpower only decide whether each refusal shows a message; the return value
        ' is False either way.
        Dim FlagDelete As Boolean = True
        ' Stays Nothing until BeginTransaction, so the catch can tell whether there is anything to
        ' roll back.
        Dim tran As SqlTransaction = Nothing

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim sqlDa As New SqlClient.SqlDataAdapter
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnnTxt As String = myMeClass.SqlCnnTxt

        Try
            If IsAuditingOutBill(OutNo, myMeClass, c) Then
                FlagDelete = False
                If ShowIsAuditing = True Then
                    MsgBox("要删除的出库单［" & OutNo.Trim & "］已审核，不能被删除。", vbExclamation, "提示窗口")
                End If
                Return FlagDelete
            Else
                ' Passed ByRef. IsCanDeleteOutBill replaces it with an exception carrying the
                ' refusal reason, and that is the message shown below. When the check passes, it
                ' keeps its default message, which is never shown.
                Dim Exception As New Exception
                If IsCanDeleteOutBill(LoginInformation, OutNo, Exception, myMeClass, c) Then
                Else
                    FlagDelete = False
                    If ShowNoDeleteImpower Then
                        MsgBox(Exception.Message, vbExclamation + vbOKOnly, "提示窗口")
                    End If
                    Return FlagDelete
                End If
                ' The caller's connection is reused. It is opened only when closed and is not
                ' closed again on return.
                If SqlCnn.State = ConnectionState.Closed Then
                    SqlCnn.ConnectionString = SqlCnnTxt
                    SqlCnn.Open()
                End If
                ' Items go first, then the red cost entries for this bill number, then the header.
                ' Each statement is logged on its own; all run in one transaction, so an exception
                ' part-way returns False with the earlier deletes rolled back. DeleteRedCostItem
                ' shows and logs its own errors instead of raising them.
                tran = SqlCnn.BeginTransaction()
                Dim strSql As String = " delete from c_OutItems where OutBillNo =@OutNo"
                '===================
                sqlDa.DeleteCommand = New SqlClient.SqlCommand(strSql, SqlCnn, tran)
                sqlDa.DeleteCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
                ' Zero affected rows is not an error. A bill with no items still goes on to the
                ' cost and header deletes.
                sqlDa.DeleteCommand.ExecuteNonQuery()
                myMeClass.WriteSqlLog(LoginInformation.UserName, Now, "删除出库单［" & OutNo.Trim & "］的条目。")
                '===================
                Dim SrcostObjInItem As New RedOutBillCost(LoginInformation, myMeClass, SqlCnn)
                SrcostObjInItem.DeleteRedCostItem(OutNo.Trim, tran)

                strSql = " delete from c_OutBill where NO =@OutNo"
                '===================
                sqlDa.DeleteCommand = New SqlClient.SqlCommand(strSql, SqlCnn, tran)
                sqlDa.DeleteCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
                sqlDa.DeleteCommand.ExecuteNonQuery()
                ' The header log entry is written only after Commit. The item log entry above was
                ' written while the transaction was still open.
                tran.Commit()
                myMeClass.WriteSqlLog(LoginInformation.UserName, Now, "删除出库单［" & OutNo.Trim & "］。")
                '===================
                FlagDelete = True
            End If
        Catch ex As Exception
            FlagDelete = False
            ' After Commit, or after the server has rolled the transaction back,
            ' SqlTransaction.Connection is Nothing, so this guard skips Rollback in those states.
            ' For example, an exception from the log call after Commit leaves the delete committed
            ' while the method returns False.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            myMeClass.MsgboxShow("删除单据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return FlagDelete
    End Function

    ''' <summary>
    ''' 判断要删除单据是不是已经被审核
    ''' </summary>
    ''' <param name="OutNo">要删除的单据编号</param>
    Public Shared Function IsAuditingOutBill(ByVal OutNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        ' A bill counts as audited only when its header has a non-null AuditingDate; the Auditing
        ' text column is not read. An unknown bill number gives no rows and so False, and
        ' DeleteOutBill and AuditingOutBill then leave the refusal to their rights checks, which
        ' report the bill as missing.
        Dim flagIsAuditing As Boolean = True

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnnTxt As String = myMeClass.SqlCnnTxt

        ' Holds at most the one matching header, since the query filters by bill number.
        Dim Sdt As New DataTable
        Try
            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = SqlCnnTxt
                SqlCnn.Open()
            End If
            Dim strSql As String = " select NO from c_OutBill where not(AuditingDate is null) and no=@OutNo"
            '===================
            SqlDa.SelectCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            SqlDa.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            SqlDa.Fill(Sdt)
            If Sdt.Rows.Count > 0 Then
                flagIsAuditing = True
                Return flagIsAuditing
            Else
                flagIsAuditing = False
            End If
            '===================
        Catch ex As Exception
            ' A query error shows the message and returns True, the same answer as "audited", so
            ' delete and audit callers stop.
            flagIsAuditing = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return flagIsAuditing
    End Function

    ''' <summary>
    ''' Audits one bill. It refuses an audited bill, checks auditing rights, then runs the optional
    ''' stock and costing-period checks keyed to the bill date, and finally stamps the header. Every
    ''' refusal returns False. The stamp is a single UPDATE with no transaction around the checks
    ''' that precede it.
    ''' </summary>
    Public Shared Function AuditingOutBill(ByVal LoginInformation As Meclass.Share.Login, ByVal OutNo As String, ByVal ShowIsAuditing As Boolean, ByVal ShowNoAuditingImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        ' Starts False, so any early Return or the catch reports failure; only a completed UPDATE
        ' sets it to True.
        Dim flagAuditing As Boolean = False

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim sqlDa As New SqlClient.SqlDataAdapter
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnnTxt As String = myMeClass.SqlCnnTxt

        Try
            '判断要审核的单据是不是已经审核，如果是就不用审核了。
            If IsAuditingOutBill(OutNo, myMeClass, SqlCnn) Then
                flagAuditing = False
                If ShowIsAuditing Then
                    MsgBox("要审核的出库单［" & OutNo.Trim & "］已经审核。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Return flagAuditing
            End If

            Dim Exception As New Exception
            ' IsCanAuditingOutBill also refuses an unknown bill number, with a "not exist" reason.
            If IsCanAuditingOutBill(LoginInformation, OutNo, Exception, myMeClass, c) Then
            Else
                flagAuditing = False
                If ShowNoAuditingImpower Then
                    MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Return flagAuditing
            End If
            '判断完成
            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = SqlCnnTxt
                SqlCnn.Open()
            End If
            ' The bill date sets both the stock cut-off and the costing-period test. When the bill
            ' is missing or the query fails, GetBillDate throws into the catch below.
            Dim myBillDate As Date = GetBillDate(OutNo.Trim, myMeClass, SqlCnn)

            '20090101 add 判断该单据所在的部门的库存的产品数量是否大于或等于要出货的数量
            If myMeClass.GetSystemSet("OutStorage") Then
                ' Both helpers report their own read errors and hand back an empty table or an
                ' empty department number instead of raising, so the audit goes on with those
                ' values.
                Dim SdtForCount As DataTable = GetBillItem(OutNo.Trim, myMeClass, SqlCnn)
                Dim BillSendBmNo As String = GetBillSendBmNo(OutNo.Trim, myMeClass, SqlCnn)

                ' One StorageCountForBmInProductNo object serves every row. CountSet is called per
                ' row with the sending department, the product and the bill date, and
                ' StorageNumber is read right after it.
                Dim StorageCount As New Storage.Share.StorageCountForBmInProductNo("", "", myBillDate, LoginInformation, myMeClass, SqlCnn)
                ' Running total per product, so rows of the same product are checked together.
                Dim OutNumberByProduct As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

                For Each BillItem As DataRow In SdtForCount.Rows
                    Dim tempProductNo As String = BillItem("ProductNo").ToString.Trim
                    ' Number is converted to Double by late binding. A NULL quantity cannot
                    ' convert, throws, and ends in the catch with False.
                    Dim OutNumber As Double = BillItem("Number")
                    ' Example: two rows of product P01 with quantities 3 and 4, against a stock
                    ' read as 6. The first row tests 6−3=3 and passes; the second tests 6−7=−1 and
                    ' refuses, showing 7 as the outgoing quantity. The key comparer ignores case,
                    ' so p01 and P01 add into one total.
                    If OutNumberByProduct.ContainsKey(tempProductNo) Then OutNumber += OutNumberByProduct(tempProductNo)
                    OutNumberByProduct(tempProductNo) = OutNumber
                    Dim StorageNumbers As Double

                    With StorageCount
                        .CountSet(BillSendBmNo.Trim, tempProductNo, myBillDate)
                        StorageNumbers = .StorageNumber
                    End With

                    ' A stock that could not be read (NaN) is refused as well.
                    If Not (StorageNumbers - OutNumber >= 0) Then
                        MsgBox("在启用库存出库安全策略时，不充许要出库的产品数量大于出库部门中该产品的库存数量。" & vbCr & _
                               "部门[" & BillSendBmNo.Trim & "]中产品[" & tempProductNo.Trim & "]的库存数为[" & StorageNumbers.ToString("#,##0.00") & "]" & _
                                "，库存截止日期为当前单据日期[" & myBillDate.ToString("yyyy-MM-dd") & "]，不够出库数量[" & _
                               OutNumber.ToString("#,##0.00") & "]。", MsgBoxStyle.Exclamation, "提示窗口")
                        ' The audit stops at the first product that is short. Later rows are not
                        ' checked, and the header is not updated.
                        Return False
                    End If

                Next
            End If
            '20090101 add
            '如果启用审核与核算期间挂钩安全策略，则在已核算过的期间内不充许新增审核的单据。除非拆消了已核算期间
            If myMeClass.GetSystemSet("AuditingAndPeriod") Then
                ' IsInCostCountDate decides whether the bill date falls in a costed period. The
                ' dialog defaults to No. Only Yes plus a successful DeleteCostAfterAndThisDate
                ' lets the audit continue, and those periods are removed before the UPDATE below,
                ' outside any transaction.
                If ProductCost.Share.Cost.IsInCostCountDate(myBillDate, myMeClass, SqlCnn) Then
                    If MessageBox.Show("当前单据［" & OutNo.Trim & "］的日期在已核算过的期间内，" & _
                           "启用审核与核算期间安全策略时不充许在已核算过的期间内新增审核单据。除非拆消相关已核算期间。" & _
                            vbCr & "确认要删除相关核算期间吗？", _
                            "提示窗口", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
                        If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(LoginInformation, myBillDate, myMeClass, SqlCnn) = True Then
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
            End If
            ' AuditingDate takes the database server's clock through getdate(), while the log line
            ' uses the client's Now. That date is what IsAuditingOutBill later tests.
            Dim strSql As String = "Update c_OutBill" & _
                                " set Auditing='已审核'" & _
                                ",AuditingDate=getdate()" & _
                                ",AuditingUserNo=@UserNo" & _
                                " where no=@OutNo"
            '===================
            sqlDa.UpdateCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            sqlDa.UpdateCommand.Parameters.AddWithValue("@UserNo", LoginInformation.UserNo.Trim)
            sqlDa.UpdateCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            sqlDa.UpdateCommand.ExecuteNonQuery()
            myMeClass.WriteSqlLog(LoginInformation.UserName, Now, "审核出库单［" & OutNo.Trim & "］。")
            '===================
            flagAuditing = True

        Catch ex As Exception
            flagAuditing = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return flagAuditing
    End Function

    ''' <summary>
    ''' Reverses an audit. Rights come from the same IsCanAuditingOutBill rules used for auditing.
    ''' When AuditingAndPeriod is on, a bill dated inside a costed period needs the user to agree to
    ''' drop those periods. The current audit state is not checked first, so an unaudited bill goes
    ''' through the same update.
    ''' </summary>
    Public Shared Function CancelAuditingOutBill(ByVal loginInformation As Meclass.Share.Login, ByVal OutNO As String, ByVal ShowNoAuditingImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        ' Starts False; it becomes True only after the UPDATE has run.
        Dim flagCancelAuditing As Boolean = False

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim sqlDa As New SqlClient.SqlDataAdapter
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnnTxt As String = myMeClass.SqlCnnTxt

        Try
            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = SqlCnnTxt
                SqlCnn.Open()
            End If

            Dim Exception As New Exception
            If IsCanAuditingOutBill(loginInformation, OutNO, Exception, myMeClass, c) Then
            Else
                flagCancelAuditing = False
                If ShowNoAuditingImpower Then
                    MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Return flagCancelAuditing
            End If
            ' The bill date is read only when the period setting is on. For a missing bill,
            ' GetBillDate throws, which ends in the catch with False.
            If myMeClass.GetSystemSet("AuditingAndPeriod") Then
                Dim myDate As Date = GetBillDate(OutNO.Trim, myMeClass, SqlCnn)
                If ProductCost.Share.Cost.IsInCostCountDate(myDate, myMeClass, SqlCnn) Then
                    If MessageBox.Show("当前单据［" & OutNO.Trim & "］已经核算过，" & _
                           "启用审核与核算期间安全策略时不充许反审核已核算过的单据。除非拆消相关已核算期间。" & _
                            vbCr & "确认要删除相关核算期间吗？", _
                            "提示窗口", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
                        If ProductCost.Share.Cost.DeleteCostAfterAndThisDate(loginInformation, myDate, myMeClass, SqlCnn) = True Then
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
            End If
            ' Setting AuditingDate to NULL makes IsAuditingOutBill answer False again, which lets
            ' DeleteOutBill and AuditingOutBill act on the bill once more.
            Dim strSql As String = "Update c_Outbill" & _
                                   " set Auditing=''" & _
                                   ",AuditingDate=Null" & _
                                   ",AuditingUserNo=''" & _
                                   " where no=@OutNo"
            '===================
            sqlDa.UpdateCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            sqlDa.UpdateCommand.Parameters.AddWithValue("@OutNo", OutNO.Trim)
            sqlDa.UpdateCommand.ExecuteNonQuery()
            myMeClass.WriteSqlLog(loginInformation.UserName, Now, "反审核出库单［" & OutNO.Trim & "］。")
            '===================
            flagCancelAuditing = True
        Catch ex As Exception
            flagCancelAuditing = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return flagCancelAuditing
    End Function

    ''' <summary>
    ''' 获取单据日期
    ''' </summary>
    Private Shared Function GetBillDate(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Date
        ' Used only by the audit paths. Unlike the other helpers, it shows and logs the error and
        ' then rethrows with a bare Throw, which keeps the original stack trace, so callers stop
        ' instead of working with a default Date.
        Dim tempDate As Date
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim sqlDa As New SqlClient.SqlDataAdapter

        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = myMeClass.SqlCnnTxt
                c.Open()
            End If
            Dim strsql As String = "select date from c_outbill where No=@No"
            '===================
            Dim dt As New DataTable
            sqlDa.SelectCommand = New SqlClient.SqlCommand(strsql, c)
            sqlDa.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            sqlDa.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' A null date cannot be assigned to a Date. It falls to the catch, which passes
                ' the error on.
                tempDate = dt.Rows(0).Item("date")
            Else
                ' This exception is raised inside the Try, so it also passes through the catch
                ' below: it is shown and logged there before it reaches the caller.
                Throw New Exception("［" & BillNoString.Trim & "］不存在。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try
        Return tempDate
    End Function

    ''' <summary>
    ''' 获取单据出货部门
    ''' </summary>
    Private Shared Function GetBillSendBmNo(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As String
        ' Returns the trimmed BmNo of the header. An unknown bill and a read error both give an
        ' empty string, and AuditingOutBill then passes that string to CountSet as the department.
        Dim returnValue As String = String.Empty
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim sqlDa As New SqlClient.SqlDataAdapter

        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = myMeClass.SqlCnnTxt
                c.Open()
            End If
            Dim strsql As String = "select BmNo from c_outbill where No=@No"
            '===================
            Dim dt As New DataTable
            sqlDa.SelectCommand = New SqlClient.SqlCommand(strsql, c)
            sqlDa.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            sqlDa.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' ToString turns a NULL BmNo into an empty string, so a header without a
                ' department gives the same result as a missing bill.
                returnValue = dt.Rows(0).Item("BmNo").ToString.Trim
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            returnValue = String.Empty
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' 获取单据的条目
    ''' </summary>
    ''' <returns>只包括ProductNo与Number两列</returns>
    Private Shared Function GetBillItem(ByVal BillNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As DataTable
        ' Returns one row per item with ProductNo and Number. Rows of the same product are not
        ' merged, and the query has no ORDER BY. A bill without items gives an empty table. On an
        ' error, the message is shown and logged, and the table is returned as it stands.
        Dim returnValue As New DataTable
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim sqlDa As New SqlClient.SqlDataAdapter
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = myMeClass.SqlCnnTxt
                c.Open()
            End If
            Dim strsql As String = "SELECT ProductNo, Number" & _
                                   " FROM c_OutItems" & _
                                   " WHERE (OutBillNo = @No)"
            '===================
            sqlDa.SelectCommand = New SqlClient.SqlCommand(strsql, c)
            sqlDa.SelectCommand.Parameters.AddWithValue("@No", BillNoString.Trim)
            sqlDa.Fill(returnValue)
            '===================
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' 获取添加ListMyselfOutBill等权限后的实际条件
    ''' </summary>
    ''' <param name="sql">初使的条件</param>
    ''' <returns>加上权限后的条件</returns>
    Public Shared Function SqlAddListImpowerWhere(ByVal LoginInformation As Meclass.Share.Login, ByVal sql As String) As String
        ' Builds the list filter by appending conditions on the view columns 操作员 and 出库部门. These
        ' are compared with the user's name and department name, not with their numbers. Each
        ' right the user lacks adds one condition, and single quotes in the names are doubled so
        ' the names stay inside the SQL literals.
        Dim returnValue As String = sql
        ' Without ListMyselfOutBill, rows whose operator is the user are dropped.
        If LoginInformation.Impower("ListMyselfOutBill") Then
        Else
            ' The choice between the and-form and the where-form is a substring test on the
            ' upper-cased text, so any WHERE in the input selects the and-form, even one inside a
            ' name or literal. Each appended condition also makes the later ones use the and-form.
            If returnValue.ToUpper.Contains("WHERE") Then
                returnValue += " and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            Else
                returnValue += " where 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            End If
        End If
        If LoginInformation.Impower("ListMyBMOutBill") Then
        Else
            If returnValue.ToUpper.Contains("WHERE") Then
                ' Example: a user named u in department d who lacks only ListMyBMOutBill, with sql
                ' "select * from v". The result is "select * from v where ( not (出库部门='d'and
                ' 操作员<>'u'))". This hides other users' bills of d and keeps the user's own bills
                ' and those of other departments.
                returnValue = returnValue & " and ( not (出库部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            Else
                returnValue = returnValue & " where ( not (出库部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            End If
        End If
        If LoginInformation.Impower("ListOtherBMOutBill") Then
        Else
            If returnValue.ToUpper.Contains("WHERE") Then
                ' Without ListOtherBMOutBill, only rows carrying the user's own department name
                ' remain.
                returnValue += " and 出库部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            Else
                returnValue += " where 出库部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"
            End If
        End If
        Return returnValue
    End Function

#End Region

#Region "Bill Permissions"
    ''' <summary>
    ''' 判断用户是不是可以删除单据
    ''' </summary>
    ''' <param name="OutNo">要删除的单据编号</param>
    Public Shared Function IsCanDeleteOutBill(ByVal LoginInformation As Meclass.Share.Login, ByVal OutNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        ' Three rules are tested in order against the header's UserNo and BmNO: own bill, another
        ' user's bill in the same department, and a bill of another department. The first rule the
        ' user lacks ends the check through Exit Try, leaving False and the reason in the ByRef
        ' Exception. A missing bill is refused with a "not exist" reason. A passing check leaves
        ' Exception as the caller passed it.
        Dim flagResult As Boolean = True

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim Sds As New DataSet
        Dim myMeClass As Meclass.MeClass = meClassObj
        Try
            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = myMeClass.SqlCnnTxt
                SqlCnn.Open()
            End If
            Dim strSql As String = "select No,BmNO,UserNo from c_OutBill where No=@OutNo"
            '===================
            Dim Sdt As New DataTable
            SqlDa.SelectCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            SqlDa.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            SqlDa.Fill(Sdt)
            If Sdt.Rows.Count > 0 Then
                '是不是有权删除自己的单据
                If LoginInformation.Impower("DeleteMyselfOutBill") Then
                Else
                    ' Matching is by trimmed UserNo. A bill entered by this user can only be
                    ' refused by this first rule or by the third.
                    If Sdt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权删除自己的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
                '是不是有权删除本部门中的其他人员的单据
                If LoginInformation.Impower("DeleteMyBMOutBill") Then
                Else
                    ' Example: a user with UserNo 7 in department A tries to delete a bill entered
                    ' by user 9 of department A. The first rule does not match; the second matches
                    ' and refuses when DeleteMyBMOutBill is missing. For a bill of department B,
                    ' only the third rule can refuse. VB And evaluates both sides here.
                    If Sdt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And _
                        Sdt.Rows(0).Item("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权删除本部门中其他人员的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
                '是不是有权删除其他部门的单据
                If LoginInformation.Impower("DeleteOtherBMOutBill") Then
                Else
                    '如果单据所在部门与登录者不同
                    If Sdt.Rows(0).Item("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权删除其他部门的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
            Else
                flagResult = False
                Exception = New Exception("［" & OutNo.Trim & "］不存在。")
                Exit Try
            End If

            '===================
        Catch ex As Exception
            ' A read error is shown and logged here, and is also returned through Exception
            ' together with False.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            flagResult = False
        End Try
        Return flagResult
    End Function

    ''' <summary>
    ''' Same three-rule scheme and order as IsCanDeleteOutBill, using the Auditing rights.
    ''' AuditingOutBill and CancelAuditingOutBill both take their rights decision from it.
    ''' </summary>
    Public Shared Function IsCanAuditingOutBill(ByVal LoginInformation As Meclass.Share.Login, ByVal OutNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim flagResult As Boolean = True

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim Sds As New DataSet
        Dim myMeClass As Meclass.MeClass = meClassObj
        Try
            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = myMeClass.SqlCnnTxt
                SqlCnn.Open()
            End If
            Dim strSql As String = "select No,BmNO,UserNo from  c_OutBill where No=@OutNo"
            '===================
            Dim sdt As New DataTable
            SqlDa.SelectCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            SqlDa.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            SqlDa.Fill(sdt)
            If sdt.Rows.Count > 0 Then
                '是不是有权审核自己的单据
                If LoginInformation.Impower("AuditingMyselfOutBill") Then
                Else
                    If sdt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权审核自己的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
                '是不是有权审核本部门中的其他人员的单据
                If LoginInformation.Impower("AuditingMyBMOutBill") Then
                Else
                    If sdt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And _
                        sdt.Rows(0).Item("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权审核本部门中其他人员的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
                '是不是有权审核其他部门的单据
                If LoginInformation.Impower("AuditingOtherBMOutBill") Then
                Else
                    '如果单据所在部门与登录者的所在部门不同
                    If sdt.Rows(0).Item("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权审核其他部门的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
            Else
                flagResult = False
                Exception = New Exception("［" & OutNo.Trim & "］不存在。")
                Exit Try
            End If
            '===================
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            flagResult = False
        End Try
        Return flagResult
    End Function

    ''' <summary>
    ''' Same three-rule scheme and order as IsCanDeleteOutBill, using the Update rights. The reason
    ''' for a refusal comes back through Exception.
    ''' </summary>
    Public Shared Function IsCanUpdateOutBill(ByVal LoginInformation As Meclass.Share.Login, ByVal OutNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim flagResult As Boolean = True

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim Sds As New DataSet
        Dim myMeClass As Meclass.MeClass = meClassObj
        Try
            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = myMeClass.SqlCnnTxt
                SqlCnn.Open()
            End If
            Dim strSql As String = "select No,BmNO,UserNo from  c_OutBill where No=@OutNo"
            '===================
            Dim sdt As New DataTable
            SqlDa.SelectCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            SqlDa.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            SqlDa.Fill(sdt)
            If sdt.Rows.Count > 0 Then
                '是不是有权修改自己的单据
                If LoginInformation.Impower("UpdateMyselfOutBill") Then
                Else
                    If sdt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权修改自己的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
                '是不是有权修改本部门中的其他人员的单据
                If LoginInformation.Impower("UpdateMyBMOutBill") Then
                Else
                    If sdt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And _
                        sdt.Rows(0).Item("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权修改本部门中其他人员的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
                '是不是有权修改其他部门的单据
                If LoginInformation.Impower("UpdateOtherBMOutBill") Then
                Else
                    '如果单据所在部门与登录者的所在部门不同
                    If sdt.Rows(0).Item("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权修改其他部门的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
            Else
                flagResult = False
                Exception = New Exception("［" & OutNo.Trim & "］不存在。")
                Exit Try
            End If
            '===================
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            flagResult = False
        End Try
        Return flagResult
    End Function

    ''' <summary>
    ''' 是不是可处理单据
    ''' </summary>
    Public Shared Function IsCanDisposeOutBill(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        ' The result depends only on the DisposeOutBill right, with no per-owner or per-department
        ' rules, and the connection is not touched. The function has no As clause, so it returns
        ' an Object holding the Boolean, which callers use in a Not test.
        Dim flagIsCan As Boolean = False

        Dim myMeClass As Meclass.MeClass = meClassObj

        Try
            '===========================
            If LoginInformation.Impower("DisposeOutBill") Then
                flagIsCan = True
            Else
                flagIsCan = False
            End If
            '===========================
        Catch ex As Exception
            flagIsCan = False
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return flagIsCan
    End Function

    ''' <summary>
    ''' Same three-rule scheme and order as IsCanDeleteOutBill, using the Print rights. PrintBill
    ''' calls it after opening the connection.
    ''' </summary>
    Public Shared Function IsCanPrintOutBill(ByVal LoginInformation As Meclass.Share.Login, ByVal OutNo As String, ByRef Exception As Exception, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim flagResult As Boolean = True

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim SqlDa As New SqlClient.SqlDataAdapter
        Dim Sds As New DataSet
        Dim myMeClass As Meclass.MeClass = meClassObj
        Try
            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = myMeClass.SqlCnnTxt
                SqlCnn.Open()
            End If
            Dim strSql As String = "select No,BmNO,UserNo from  c_OutBill where No=@OutNo"
            '===================
            Dim Sdt As New DataTable
            SqlDa.SelectCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            SqlDa.SelectCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            SqlDa.Fill(Sdt)
            If Sdt.Rows.Count > 0 Then
                '是不是有权打印自己的单据
                If LoginInformation.Impower("PrintMyselfOutBill") Then
                Else
                    If Sdt.Rows(0).Item("UserNo").ToString.Trim = LoginInformation.UserNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权打印自己的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
                '是不是有权打印本部门中的其他人员的单据
                If LoginInformation.Impower("PrintMyBMOutBill") Then
                Else
                    If Sdt.Rows(0).Item("BmNO").ToString.Trim = LoginInformation.BmNo.ToString.Trim And _
                        Sdt.Rows(0).Item("UserNo").ToString.Trim <> LoginInformation.UserNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权打印本部门中其他人员的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
                '是不是有权打印其他部门的单据
                If LoginInformation.Impower("PrintOtherBMOutBill") Then
                Else
                    '如果单据所在部门与登录者的所在部门不同
                    If Sdt.Rows(0).Item("BmNO").ToString.Trim <> LoginInformation.BmNo.ToString.Trim Then
                        flagResult = False
                        Exception = New Exception("无权打印其他部门的出库单［" & OutNo.Trim & "］。")
                        Exit Try
                    End If
                End If
            Else
                flagResult = False
                Exception = New Exception("［" & OutNo.Trim & "］不存在。")
                Exit Try
            End If
            '===================
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Exception = ex
            flagResult = False
        End Try
        Return flagResult
    End Function

#End Region

#Region "处理单据"
    ''' <summary>
    ''' Marks an audited bill as handled. The check order is the DisposeOutBill right first, then
    ''' the audit state; an unaudited bill is refused. Running it again overwrites the earlier
    ''' stamp.
    ''' </summary>
    Public Shared Function DisposalBill(ByVal LoginInformation As Meclass.Share.Login, ByVal OutNo As String, ByVal ShowIsNotAuditing As Boolean, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        ' Every path assigns this flag before returning, so its True start value never decides the
        ' result.
        Dim flagDisposal As Boolean = True

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim sqlDa As New SqlClient.SqlDataAdapter
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnnTxt As String = myMeClass.SqlCnnTxt

        Try

            If Not IsCanDisposeOutBill(LoginInformation, myMeClass, SqlCnn) Then
                flagDisposal = False
                If ShowNoImpower Then
                    MsgBox("您没有权限处理单据［" & OutNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Return flagDisposal
            End If

            If IsAuditingOutBill(OutNo, myMeClass, c) = False Then
                flagDisposal = False
                If ShowIsNotAuditing Then
                    MsgBox("未审核的出库单［" & OutNo.Trim & "］不能设置为已处理状态。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Return flagDisposal
            End If

            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = SqlCnnTxt
                SqlCnn.Open()
            End If
            ' For user u1, the stored text has the form 已处理［u1｜yyyy-mm-dd hh:mi:ss］. Style 20
            ' formats getdate() that way, and rtrim removes the padding of the default-length
            ' nchar.
            Dim strSql As String = "Update c_Outbill" & _
                                " set Complete='已处理［' + @UserName + '｜' + rtrim(Convert(nchar,getdate() ,20)) + '］'" & _
                                " where no=@OutNo"
            sqlDa.UpdateCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            sqlDa.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
            sqlDa.UpdateCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            '===================
            sqlDa.UpdateCommand.ExecuteNonQuery()
            myMeClass.WriteSqlLog(LoginInformation.UserName, Now, "处理出库单［" & OutNo.Trim & "］。")
            '===================

            flagDisposal = True

        Catch ex As Exception
            flagDisposal = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return flagDisposal
    End Function

    ''' <summary>
    ''' Clears Complete to an empty string under the same DisposeOutBill right. Neither the audit
    ''' state nor the current Complete value is checked.
    ''' </summary>
    Public Shared Function CancelDisposalBill(ByVal loginInformation As Meclass.Share.Login, ByVal OutNo As String, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim flagCancelDisposal As Boolean = True

        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim sqlDa As New SqlClient.SqlDataAdapter
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnnTxt As String = myMeClass.SqlCnnTxt

        Try

            If Not IsCanDisposeOutBill(loginInformation, myMeClass, SqlCnn) Then
                flagCancelDisposal = False
                If ShowNoImpower Then
                    MsgBox("您没有权限反处理单据［" & OutNo.Trim & "］。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
                Return flagCancelDisposal
            End If

            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = SqlCnnTxt
                SqlCnn.Open()
            End If
            Dim strSql As String = "Update c_Outbill" & _
                                " set Complete=''" & _
                                " where no=@OutNo"
            sqlDa.UpdateCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            sqlDa.UpdateCommand.Parameters.AddWithValue("@OutNo", OutNo.Trim)
            '===================
            sqlDa.UpdateCommand.ExecuteNonQuery()
            myMeClass.WriteSqlLog(loginInformation.UserName, Now, "反处理出库单据［" & OutNo.Trim & "］。")
            '===================

            flagCancelDisposal = True

        Catch ex As Exception
            flagCancelDisposal = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return flagCancelDisposal
    End Function

#End Region

#Region "打印单据"

    ''' <summary>
    ''' Prints or previews one bill. After the print rights check, it reads one row per item with
    ''' the header fields repeated, fills the class-name column, and binds the rows to
    ''' ReportOutBill.rpt. It then sets two report parameters: the amount in words with its figure,
    ''' and the company name. Refusals and errors are reported in message boxes; nothing is
    ''' returned.
    ''' </summary>
    Public Shared Sub PrintBill(ByRef LoginInformation As Meclass.Share.Login, ByVal OutBillNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim myMeClass As Meclass.MeClass = meClassObj
        Dim BillNo As String = OutBillNo.Trim
        Dim SqlCnnTxt As String = myMeClass.SqlCnnTxt

        Dim sqlDa As New SqlClient.SqlDataAdapter
        Try
            If SqlCnn.State = ConnectionState.Closed Then
                SqlCnn.ConnectionString = SqlCnnTxt
                SqlCnn.Open()
            End If
            Dim Exception As New Exception
            If IsCanPrintOutBill(LoginInformation, BillNo, Exception, myMeClass, SqlCnn) Then
            Else
                MsgBox(Exception.Message, MsgBoxStyle.Exclamation, "提示窗口")
                Return
            End If
            ' c_OutItems drives the query. It is right-joined to products, and all header lookups
            ' hang off a nested left join, so every item row appears even when a lookup row is
            ' missing. A header without items yields no rows and leads to the not-found message.
            ' 类别名称 is selected as an empty column that is filled in below.
            Dim strSql As String = "SELECT dbo.c_OutItems.OutBillNo AS 出库单号, dbo.b_bm.BmName AS 出货部门," & _
                                   " dbo.b_Employee.Name AS 出货人," & _
                                   " b_users_1.UserName AS 操作员, " & _
                                   " dbo.c_OutBill.Date AS 日期, dbo.c_OutBill.Note AS 单备注," & _
                                   " dbo.b_OutSort.OutSortName AS 出库类别," & _
                                   " dbo.c_OutBill.Auditing AS 审核状态, " & _
                                   " dbo.c_OutBill.AuditingDate AS 审核日期," & _
                                   " dbo.b_users.UserName AS 审核用户," & _
                                   " dbo.c_OutBill.ComPlete AS 处理情况, " & _
                                   " dbo.c_OutBill.ClientNo AS 客户编号, dbo.b_Client.ClientName AS 客户名称," & _
                                   " dbo.b_Client.Tel1 AS 电话1, dbo.b_Client.Fax1 AS 传真1, " & _
                                   " dbo.b_ReceivableSet.ReceivableName AS 收款方式," & _
                                   " dbo.b_MoneySort.MoneySortName AS 币别, dbo.c_OutBill.RealSumPrice AS 实收金额, " & _
                                   " dbo.c_OutBill.ExchangeRate AS 汇率," & _
                                   " dbo.c_OutItems.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称," & _
                                   " dbo.b_dw.dwName AS 单位," & _
                                   " dbo.b_Product.ClassNo AS 类别编号, '' AS 类别名称," & _
                                   " dbo.c_OutItems.Number AS 数量, dbo.c_OutItems.UnitPrice AS 单价, " & _
                                   " dbo.c_OutItems.Note AS 行备注" & _
                                   " FROM dbo.b_Product LEFT OUTER JOIN" & _
                                   " dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO RIGHT OUTER JOIN" & _
                                   " dbo.c_OutItems ON dbo.b_Product.No = dbo.c_OutItems.ProductNo LEFT OUTER JOIN" & _
                                   " dbo.c_OutBill LEFT OUTER JOIN" & _
                                   " dbo.b_MoneySort ON dbo.c_OutBill.MoneySortNo = dbo.b_MoneySort.No LEFT OUTER JOIN" & _
                                   " dbo.b_ReceivableSet ON dbo.c_OutBill.ReceivableNo = dbo.b_ReceivableSet.No LEFT OUTER JOIN" & _
                                   " dbo.b_Client ON dbo.c_OutBill.ClientNo = dbo.b_Client.ClientNo LEFT OUTER JOIN" & _
                                   " dbo.b_users ON dbo.c_OutBill.AuditingUserNo = dbo.b_users.UserNo LEFT OUTER JOIN" & _
                                   " dbo.b_OutSort ON dbo.c_OutBill.OutSortNo = dbo.b_OutSort.OutSortNo LEFT OUTER JOIN" & _
                                   " dbo.b_users AS b_users_1 ON dbo.c_OutBill.UserNo = b_users_1.UserNo LEFT OUTER JOIN" & _
                                   " dbo.b_Employee ON dbo.c_OutBill.EmPloyeeNo = dbo.b_Employee.No LEFT OUTER JOIN" & _
                                   " dbo.b_bm ON dbo.c_OutBill.BmNo = dbo.b_bm.BmNo ON" & _
                                   " dbo.c_OutItems.OutBillNo = dbo.c_OutBill.No" & _
                                   " Where dbo.c_OutItems.OutBillNo=@OutBillNo"
            '===================
            sqlDa.SelectCommand = New SqlClient.SqlCommand(strSql, SqlCnn)
            sqlDa.SelectCommand.Parameters.AddWithValue("@OutBillNo", BillNo.Trim)
            Dim Sdt As New DataTable
            sqlDa.Fill(Sdt)
            If Sdt.Rows.Count > 0 Then
                ' Amount and rate are taken from the first row because the header columns repeat
                ' on every item row. A NULL in either cannot convert to Double and ends in the
                ' catch, so nothing prints.
                Dim tMoney As Double = Sdt.Rows(0).Item("实收金额")
                Dim BillExchangeRate As Double = Sdt.Rows(0).Item("汇率")
                '==== 填入类别名称 ====
                Dim BillItemRow As DataRow
                For Each BillItemRow In Sdt.Rows
                    ' Each row gets the full class path for its 类别编号, with a backslash passed as
                    ' the separator.
                    BillItemRow.Item("类别名称") = Product.Share.GetFullClassName(BillItemRow.Item("类别编号").ToString.Trim, "\", myMeClass, SqlCnn)
                Next
                ' Marks the filled rows as unchanged before they are bound as the report's data
                ' source.
                Sdt.AcceptChanges()

                Dim cReportBill As New ReportDocument
                ' The report file is loaded from the Report folder under the application's startup
                ' directory.
                cReportBill.Load(Application.StartupPath & "\Report\ReportOutBill.rpt")
                myMeClass.PrinterSet(cReportBill, "ReportOutBill")
                cReportBill.SetDataSource(Sdt)

                ' The name and sign come from the current money sort, not from the bill's 币别
                ' column, because the amount is converted below with the bill's exchange rate.
                Dim MoneySortNo As String = Meclass.Share.MoneySort.CurrentMoneySortNo(myMeClass, SqlCnn)
                Dim MoneySortName As String = Meclass.Share.MoneySort.GetMoneySortNameFromMoneySortNo(MoneySortNo, myMeClass, SqlCnn)
                Dim MoneySortSign As String = Meclass.Share.MoneySort.GetSignFromMoneySortNo(MoneySortNo, myMeClass, SqlCnn)

                ' Example: 实收金额 100 at 汇率 6.5 gives 650. The parameter then reads the money sort
                ' name, 大写, the words from MoneyConver.Conver, and the figure 650.00 preceded by
                ' the sign placed in the #,##0.00 pattern.
                Dim JELocal As Double = tMoney * BillExchangeRate

                ' The preview hands cReportBill to ReportView and leaves it open, with both
                ' parameters set before Show. The print branch closes and disposes the document
                ' right after printing.
                If PrintToView Then
                    Dim myreportview As New Meclass.ReportView(cReportBill, False)
                    myreportview.WindowState = FormWindowState.Maximized
                    cReportBill.SetParameterValue("UpperJe", MoneySortName.Trim & "大写" & Meclass.MoneyConver.Conver(JELocal) & "   " & JELocal.ToString(MoneySortSign.Trim & "#,##0.00"))
                    cReportBill.SetParameterValue("CompanyName", myMeClass.GetLtdName)
                    myreportview.Show()
                Else
                    cReportBill.SetParameterValue("UpperJe", MoneySortName.Trim & "大写" & Meclass.MoneyConver.Conver(JELocal) & "   " & JELocal.ToString(MoneySortSign.Trim & "#,##0.00"))
                    cReportBill.SetParameterValue("CompanyName", myMeClass.GetLtdName)
                    ' One copy, collated, with page bounds 0 and 100.
                    cReportBill.PrintToPrinter(1, True, 0, 100)
                    cReportBill.Close()
                    cReportBill.Dispose()
                End If
            Else
                MsgBox("没有找到相关单据[" & BillNo.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
            '===================
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

#End Region

End Class
