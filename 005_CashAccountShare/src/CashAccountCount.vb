''' <summary>
''' Calculates one user's daily cash figures for a given date from SQL Server records: audited
''' sales, sales taken through receivable-type methods, receipts, and payments. It then stores them
''' as one row of c_cashlist. The constructor captures the date, the user number, the helper object
''' and the caller's connection. Start runs the four calculations; each one opens the connection if
''' it is closed, resets its own field and queries through the one shared adapter. SaveData writes
''' whatever the four fields hold, so calling it before Start stores zeros. CurrentCount combines
''' the fields into a net cash figure.
''' </summary>
Public Class CashAccountCount
    Private dtValue As Date
    Private UserNoValue As String
    Private SaleSumValue As Double
    Private AccountReceivableValue As Double
    Private CashPaymentValue As Double
    Private CashGatheringValue As Double
    ''' <summary>
    ''' Helper object that supplies the connection text and writes error and SQL log entries for
    ''' every method here.
    ''' </summary>
    Private mycls As Meclass.MeClass
    Private myLogin As Meclass.Share.Login
    ''' <summary>
    ''' The caller's connection object, so opening it here leaves it open for the caller; nothing in
    ''' this class closes it.
    ''' </summary>
    Private objcnn As SqlClient.SqlConnection
    Private cnntxt As String
    ''' <summary>
    ''' One adapter shared by all methods; each query replaces its SelectCommand, InsertCommand or
    ''' DeleteCommand before use.
    ''' </summary>
    Private objadp As New SqlClient.SqlDataAdapter
    ''' <summary>
    ''' 现金核算类的构造函数--现金核算的体现，现金核算是计算出营业日记数据，方便于“营业日记账”的查询
    ''' </summary>
    ''' <param name="LoginInformation"></param>
    ''' <param name="dt"></param>
    ''' <param name="UserNo"></param>
    ''' <param name="meClassObj"></param>
    ''' <param name="c"></param>
    ''' <remarks></remarks>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByVal dt As Date, ByVal UserNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        myLogin = LoginInformation
        dtValue = dt
        UserNoValue = UserNo
        mycls = meClassObj
        objcnn = c
        ' Kept so any calculation can reopen the connection with the helper's connection text when
        ' it finds it closed.
        cnntxt = mycls.SqlCnnTxt
    End Sub
    ''' <summary>
    ''' 计算开始，分开进行计算，抽成函数方便于异常处理
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Start()
        ' Each calculation catches its own exceptions and zeroes its field, so one failing query
        ' leaves that figure at zero while the others still run.
        Try
            CountSaleSum()
            CountAccountReceivable()
            CountCashGathering()
            CountCashPayment()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' 保存数据，保存之前首先删除对应用户的对应时间的现金核算值，避免重复
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveData()
        Dim blnResult As Boolean = False
        Try
            ' Removes any earlier row for the same day and user first, so repeated saves leave one
            ' row; a failed delete stops the save and returns False.
            If Not CBool(DeleteData(dtValue, UserNoCount, mycls, objcnn)) Then Return False
            ' The date and the four doubles are concatenated into the SQL text, and only the user
            ' number is passed as a parameter.
            Dim strSql As String = " insert into c_cashlist(" & _
                "Countdate," & _
                "userno," & _
                "SaleSum," & _
                "AccountReceivable," & _
                "CashPayment," & _
                "CashGathering) values ('" & _
                dtValue.ToString("yyyy-MM-dd") & "'," & _
                "@UserNo," & _
                SaleSumValue.ToString & "," & _
                AccountReceivableValue.ToString & "," & _
                CashPaymentValue.ToString & "," & _
                CashGatheringValue.ToString & ") "
            ' No open check here, so the connection must already be open, as the calculations in
            ' Start leave it; otherwise the insert throws and the method returns False.
            objadp.InsertCommand = New SqlClient.SqlCommand(strSql, objcnn)
            objadp.InsertCommand.Parameters.AddWithValue("@UserNo", UserNoCount.Trim)
            objadp.InsertCommand.ExecuteNonQuery()
            blnResult = True
            ' The log entry is written only after the insert succeeds and names the logged-in
            ' user, not the user being counted.
            mycls.WriteSqlLog(myLogin.UserName.Trim, Date.Now, "进行现金核算，核算用户编号为：" & UserNoCount.Trim & "。")
        Catch ex As Exception
            ' Any failure, in the insert or the log write, is reported only through the False
            ' result, with no message or error file entry.
            blnResult = False
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' 删除数据
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <param name="UserNo"></param>
    ''' <param name="meClassObj"></param>
    ''' <param name="c"></param>
    ''' <returns></returns>
    ''' <remarks>日期和用户编号，用作调用不同的数据的条件</remarks>
    Public Shared Function DeleteData(ByVal dt As Date, ByVal UserNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Dim blnResult As Boolean = False
        Try
            Dim objadp As New SqlClient.SqlDataAdapter
            ' The date is formatted as yyyy-MM-dd and converted with style 102, and both sides
            ' pass through dbo.GetDateYYYYMMDD, so stored CountDate values are matched in that
            ' same form.
            Dim strSql As String = "delete from c_cashlist where dbo.GetDateYYYYMMDD(dbo.c_cashlist.CountDate) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" & _
                dt.ToString("yyyy-MM-dd") & "', 102)) and UserNo=@UserNo"
            ' Shared so the row can be removed without a calculation object; it uses whatever
            ' connection the caller passes.
            objadp.DeleteCommand = New SqlClient.SqlCommand(strSql, c)
            objadp.DeleteCommand.Parameters.AddWithValue("@UserNo", UserNo.Trim)
            objadp.DeleteCommand.ExecuteNonQuery()
            blnResult = True
        Catch ex As Exception
            blnResult = False
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' 计算现金支出
    ''' </summary>
    ''' <remarks>现金支出包括对进货单据的付款和对已付款中的付款作废单（用负数实现）对于他款不参与计算,对于付款方式，我们的方式是不计算应付款方式的付款</remarks>
    Public Sub CountCashPayment()
        Try
            ' Setting ConnectionString is only allowed on a closed connection, which this check
            ' ensures.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If
            CashPaymentValue = 0
            ' Collects the payment method codes whose SortName differs from the payable-managed
            ' category, so only those bills count as cash paid.
            Dim strSql As String = "select No from b_PayableSet where SortName <> '纳入应付款管理方式'"
            objadp.SelectCommand = New SqlClient.SqlCommand(strSql, objcnn)
            Dim dt As New DataTable
            objadp.Fill(dt)
            Dim PayableSetNo As String = String.Empty
            ' Builds a quoted IN list with embedded quotes doubled; codes A and B give 'A','B'.
            For Each dr As DataRow In dt.Rows
                If PayableSetNo.Trim = String.Empty Then
                    PayableSetNo = "'" & dr("No").ToString.Trim.Replace("'", "''") & "'"
                Else
                    PayableSetNo = PayableSetNo & ",'" & dr("No").ToString.Trim.Replace("'", "''") & "'"
                End If
            Next
            ' An empty IN () is invalid SQL, so a single quoted literal stands in when no codes
            ' were found.
            If PayableSetNo.Trim = String.Empty Then PayableSetNo = "'没有非付款方式纳入应付款管理方式'"
            ' Sums quantity times unit price times exchange rate over audited incoming bills of
            ' this user and day paid by those methods; grouping by UserNo yields at most one row.
            strSql = "SELECT SUM(dbo.c_InItems.Number * dbo.c_InItems.UnitPrice * dbo.c_InBill.ExchangeRate) AS Sum, dbo.c_InBill.UserNo" & _
                " FROM dbo.c_InBill RIGHT OUTER JOIN" & _
                  " dbo.c_InItems ON dbo.c_InBill.No = dbo.c_InItems.InBillNo" & _
                  " WHERE (dbo.c_InBill.UserNo = @UserNo) AND (NOT (dbo.c_InBill.AuditingDate IS NULL))" & _
                  " AND (dbo.c_InBill.PayableNo IN (" & PayableSetNo & "))" & _
                  " AND  (dbo.GetDateYYYYMMDD(dbo.c_InBill.Date) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" & dtValue.ToString("yyyy-MM-dd") & "', 102))) " & _
                  " GROUP BY dbo.c_InBill.UserNo"
            Dim objdt1 As New DataTable
            objadp.SelectCommand = New SqlClient.SqlCommand(strSql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@UserNo", UserNoValue.Trim)
            objadp.Fill(objdt1)
            If objdt1.Rows.Count > 0 Then
                For Each dr As DataRow In objdt1.Rows
                    ' Uses += here because the payable return items below are added to the same
                    ' total.
                    If dr("UserNo").ToString.Trim = UserNoValue.Trim Then
                        CashPaymentValue += dr("Sum")
                    End If
                Next
            End If
            ' Adds this user's payable return item money for the day, converted by exchange rate,
            ' to the bill total.
            strSql = "SELECT SUM(Money * ExchangeRate) AS Sum, UserNo" & _
                     " FROM dbo.e_PayableReturnItems" & _
                     " WHERE (dbo.GetDateYYYYMMDD(Date) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" & dtValue.ToString("yyyy-MM-dd") & "', 102))) AND (UserNo = @UserNo)" & _
                     " GROUP BY UserNo"
            Dim objdt2 As New DataTable
            objadp.SelectCommand = New SqlClient.SqlCommand(strSql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@UserNo", UserNoValue.Trim)
            objadp.Fill(objdt2)
            If objdt2.Rows.Count > 0 Then
                For Each dr As DataRow In objdt2.Rows
                    If dr("UserNo").ToString.Trim = UserNoValue.Trim Then
                        CashPaymentValue += dr("Sum")
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' On any error the whole payment figure is zeroed, even if the first query had already
            ' added to it.
            CashPaymentValue = 0
        End Try
    End Sub
    ''' <summary>
    ''' 计算现金收入
    ''' </summary>
    ''' <remarks>现金收入包括对收款的收款和对已收款中的收款作废单（用负数实现）对于他款不参与计算</remarks>
    Private Sub CountCashGathering()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If
            CashGatheringValue = 0
            ' Receipts are the user's receivable return item money for the day times exchange
            ' rate, grouped to at most one row.
            Dim strSql As String = "SELECT UserNo, SUM(Money * ExchangeRate) AS Sum FROM dbo.e_ReceivableReturnItems WHERE (dbo.GetDateYYYYMMDD(Date) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" & dtValue.ToString("yyyy-MM-dd") & "', 102)))" & _
                " AND (UserNo = @UserNo) GROUP BY UserNo"
            Dim dt As New DataTable
            objadp.SelectCommand = New SqlClient.SqlCommand(strSql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@UserNo", UserNoValue.Trim)
            objadp.Fill(dt)
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    If dr("UserNo").ToString.Trim = UserNoValue.Trim Then
                        ' Plain assignment is enough because the filter and grouping give at most
                        ' one matching row.
                        CashGatheringValue = dr("Sum")
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            CashGatheringValue = 0
        End Try
    End Sub
    ''' <summary>
    ''' 计算应收账款
    ''' </summary>
    ''' <remarks>应收账款：非收款方式（比如提现，转帐）的对出库单的收款可能形成应收账款，故取出“纳入未收款管理方式”的收款方式编号，同时取出符合时间和用户编号条件的情况下出货单的实际销售额为应收账款值</remarks>
    Private Sub CountAccountReceivable()
        Try
            AccountReceivableValue = 0
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If
            ' Collects the receipt method codes in the unreceived-managed category; sales taken
            ' through these count as receivable rather than cash.
            Dim strSql As String = "select NO from  b_ReceivableSet where SortName='纳入未收款管理方式'"
            objadp.SelectCommand = New SqlClient.SqlCommand(strSql, objcnn)
            Dim dt As New DataTable
            objadp.Fill(dt)
            Dim ReceivableSetNo As String = String.Empty
            For Each dr As DataRow In dt.Rows
                If ReceivableSetNo.Trim = String.Empty Then
                    ReceivableSetNo = "'" & dr("No").ToString.Trim.Replace("'", "''") & "'"
                Else
                    ReceivableSetNo = ReceivableSetNo & ",'" & dr("No").ToString.Trim.Replace("'", "''") & "'"
                End If
            Next
            If ReceivableSetNo.Trim = String.Empty Then ReceivableSetNo = "'没有收款方式纳入未收款管理方式'"
            ' Same query as CountSaleSum plus the ReceivableNo filter, so this figure covers a
            ' subset of the same audited sales.
            strSql = "SELECT UserNo, SUM(RealSumPrice * ExchangeRate) AS SaleSum FROM dbo.c_OutBill WHERE" & _
                " (NOT (AuditingDate IS NULL)) AND (UserNo = @UserNo)" & _
                " AND (dbo.GetDateYYYYMMDD(Date) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME,  '" & dtValue.ToString("yyyy-MM-dd") & "', 102)))" & _
                " AND (ReceivableNo IN (" & ReceivableSetNo & "))" & _
                " GROUP BY UserNo"
            Dim objdt As New DataTable
            objadp.SelectCommand = New SqlClient.SqlCommand(strSql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@UserNo", UserNoValue.Trim)
            objadp.Fill(objdt)
            If objdt.Rows.Count > 0 Then
                For Each dr As DataRow In objdt.Rows
                    If dr("UserNo").ToString.Trim = UserNoValue.Trim Then
                        AccountReceivableValue = dr("SaleSum")
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            AccountReceivableValue = 0
        End Try
    End Sub
    ''' <summary>
    ''' 计算销售额
    ''' </summary>
    ''' <remarks>销售额：出库单的已到帐的销售额传值</remarks>
    Private Sub CountSaleSum()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If
            SaleSumValue = 0
            ' Sums real sale price times exchange rate over audited outgoing bills of this user
            ' and day; unaudited bills are excluded.
            Dim strSql As String = "SELECT UserNo, SUM(RealSumPrice * ExchangeRate) AS SaleSum FROM dbo.c_OutBill WHERE" & _
                " (NOT (AuditingDate IS NULL)) AND (UserNo = @UserNo)" & _
                " AND (dbo.GetDateYYYYMMDD(Date) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" & dtValue.ToString("yyyy-MM-dd") & "', 102)))" & _
                " GROUP BY UserNo"
            Dim objdt As New DataTable
            objadp.SelectCommand = New SqlClient.SqlCommand(strSql, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@UserNo", UserNoValue.Trim)
            objadp.Fill(objdt)
            If objdt.Rows.Count > 0 Then
                For Each dr As DataRow In objdt.Rows
                    If dr("UserNo").ToString.Trim = UserNoValue.Trim Then
                        SaleSumValue = dr("SaleSum")
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            SaleSumValue = 0
        End Try
    End Sub
    Public Property DateCount As Date
        Get
            Return dtValue
        End Get
        Set(ByVal Value As Date)
            dtValue = Value
        End Set
    End Property
    Public Property UserNoCount As String
        Get
            ' Returns the trimmed number; the constructor stores it untrimmed, but every query
            ' also trims it.
            Return UserNoValue.Trim
        End Get
        Set(ByVal Value As String)
            UserNoValue = Value.Trim
        End Set
    End Property
    Public ReadOnly Property GetSaleSum As Double
        Get
            Return SaleSumValue
        End Get
    End Property
    Public ReadOnly Property GetAccountReceivable As Double
        Get
            Return AccountReceivableValue
        End Get
    End Property
    Public ReadOnly Property GetCashPayment As Double
        Get
            Return CashPaymentValue
        End Get
    End Property
    Public ReadOnly Property GetCashGathering As Double
        Get
            Return CashGatheringValue
        End Get
    End Property
    ''' <summary>
    ''' Sales minus receivable-type sales minus payments plus receipts; 1000 - 300 - 200 + 150 gives
    ''' 650.
    ''' </summary>
    Public ReadOnly Property CurrentCount As Double
        Get
            Return SaleSumValue - AccountReceivableValue - CashPaymentValue + CashGatheringValue
        End Get
    End Property
End Class
