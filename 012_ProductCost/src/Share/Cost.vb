' Shared cost-accounting helpers that build per-product totals (stock, inbound cost, red-out cost)
' from SQL Server tables, and that read, check and delete rows of the b_CostList cost table. Each
' method that runs SQL takes a MeClass object, which supplies the connection string and the error
' log, plus a SqlConnection. The method opens the connection when it is closed and leaves it open,
' so one connection can pass through a series of calls. These methods catch their own failures:
' they show a message box, log through ErrWriteToFile, and fall back to a table as filled so far,
' a default value or False. GetEndCostDate feeds IsInCostCountDate and GetProductCost, which both
' work from the latest date in b_CostList, while GetCurrentStorage searches a table built by
' GetCurrentStorageTable.
Imports System.Data.SqlClient
Imports Meclass.Share

Namespace Share
''' <summary>
''' 成本预算类模块
''' </summary>
''' <remarks></remarks>
Public Class Cost

#Region "得到当前库存信息表"
    ''' <summary>
    ''' 得到当前库存信息表,若没有库存,则不显示.
    ''' </summary>
    ''' <param name="dt">需要查询库存的时间.例如:若此参数为2008-01-31 10:00:00,则返回2008-01-31 11:59:59及以前的库存</param>
    ''' <returns>返回的库存表字段为ProductNo(产品编号),Storage(库存数量)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCurrentStorageTable(ByVal dt As System.DateTime, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As DataTable
        ' meClassObj and c are declared ByRef but are only read here and never reassigned, so the
        ' caller's objects stay the ones in use.
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim CurrentStorageTable As New DataTable
        Dim ThisDa As New SqlClient.SqlDataAdapter
        Try
            ' Storage is the inbound sum minus the outbound sum minus the manufacturing-usage sum,
            ' each counting only bills with a non-null AuditingDate and a date, taken through
            ' dbo.GetDateYYYYMMDD, on or before dt's yyyy-MM-dd date. InTable drives the query and
            ' the other two sums attach with LEFT OUTER JOIN. So only products with audited
            ' inbound lines appear, and a product with no outbound or usage lines still gets a
            ' row. Example: 100 in, 30 out and 20 used gives Storage 50. The time of day in dt is
            ' dropped by the format string.
            Dim StorageString As String = "SELECT InTable.ProductNo," & _
                                            " dbo.NullToNumber(InTable.SumNumber) - dbo.NullToNumber(OutTable.SumNumber) - dbo.NullToNumber(ManufactureUsed.SumNumber) AS Storage" & _
                                            " FROM (SELECT dbo.c_InItems.ProductNo, SUM(dbo.c_InItems.Number) AS SumNumber" & _
                                            " FROM dbo.c_InBill RIGHT OUTER JOIN" & _
                                            " dbo.c_InItems ON dbo.c_InBill.No = dbo.c_InItems.InBillNo" & _
                                            " WHERE (dbo.GetDateYYYYMMDD(dbo.c_InBill.Date) <= CONVERT(datetime,'" & dt.ToString("yyyy-MM-dd") & "')) AND (NOT (dbo.c_InBill.AuditingDate IS NULL)) GROUP BY dbo.c_InItems.ProductNo) AS InTable LEFT OUTER JOIN" & _
                                            " (SELECT dbo.d_ManufactureUsedItems.ProductNo, SUM(dbo.d_ManufactureUsedItems.Number)" & _
                                            " AS SumNumber FROM dbo.d_ManufactureUsedItems LEFT OUTER JOIN dbo.d_ManufactureUsedProduct ON dbo.d_ManufactureUsedItems.UsedNo = dbo.d_ManufactureUsedProduct.No" & _
                                            " WHERE (dbo.GetDateYYYYMMDD(dbo.d_ManufactureUsedProduct.Date) <= CONVERT(DATETIME,'" & dt.ToString("yyyy-MM-dd") & "')) AND" & _
                                            "  (NOT (dbo.d_ManufactureUsedProduct.AuditingDate IS NULL))" & _
                                            " GROUP BY dbo.d_ManufactureUsedItems.ProductNo) AS ManufactureUsed ON InTable.ProductNo = ManufactureUsed.ProductNo LEFT OUTER JOIN" & _
                                            " (SELECT dbo.c_OutItems.ProductNo, SUM(dbo.c_OutItems.Number) AS SumNumber" & _
                                            " FROM dbo.c_OutBill RIGHT OUTER JOIN" & _
                                            " dbo.c_OutItems ON dbo.c_OutBill.No = dbo.c_OutItems.OutBillNo" & _
                                            " WHERE (dbo.GetDateYYYYMMDD(dbo.c_OutBill.Date) <= CONVERT(datetime, '" & dt.ToString("yyyy-MM-dd") & "')) AND (NOT (dbo.c_OutBill.AuditingDate IS NULL))" & _
                                            " GROUP BY dbo.c_OutItems.ProductNo) AS OutTable ON InTable.ProductNo = OutTable.ProductNo"
            ' ConnectionString is assigned only while the connection is closed, because
            ' SqlConnection refuses a new ConnectionString once it is open. A connection the
            ' caller has already opened is reused as it is, and no method here closes it.
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = ThisMeClass.SqlCnnTxt : SqlCnn.Open()
            ThisDa.SelectCommand = New SqlClient.SqlCommand(StorageString, SqlCnn)
            ThisDa.Fill(CurrentStorageTable)
        Catch ex As Exception
            ' Any failure is reported and logged, and execution falls through to return the table
            ' in whatever state Fill left it.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        ' An empty table can therefore mean either no audited inbound lines or a failed query.
        Return CurrentStorageTable
    End Function
#End Region

#Region "得到当前库存信息"
    ''' <summary>
    ''' 得到指定产品在当前库存中的数量
    ''' </summary>
    ''' <param name="CurrentStorageTable">当前库存信息表<seealso cref="GetCurrentStorageTable"></seealso></param>
    ''' <param name="ProductNo">产品编号</param>
    ''' <returns>返回具体数量值.若不存在,则反回零</returns>
    ''' <remarks>注意方法内部异常已处理!,返回的值是准确的.如果为零,请考虑是否真的库存数为零</remarks>
    Public Shared Function GetCurrentStorage(ByRef CurrentStorageTable As DataTable, ByVal ProductNo As String, ByRef meClassObj As Meclass.MeClass) As Double
        ' Reports nothing to the user; only the log records errors, and the result is always a
        ' Double.
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim Storage As Double = 0.0
        Try
            For Each Sr As DataRow In CurrentStorageTable.Rows
                ' Every row is scanned and the last match wins, so with duplicate ProductNo rows
                ' the later Storage is kept. Both sides are trimmed, so "A01 " matches "A01". No
                ' match leaves 0.0.
                If Sr("ProductNo").ToString.Trim = ProductNo.Trim Then Storage = Sr("Storage")
            Next
        Catch ex As Exception
            ' A DBNull Storage that cannot convert to Double, or a Nothing ProductNo once the loop
            ' has a row to compare, lands here. Either way the method returns 0, so a zero from
            ' this method alone does not prove empty stock.
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Storage = 0.0
        End Try
        Return Storage
    End Function
#End Region

#Region "得到入库成本信息表"
    ''' <summary>
    ''' 得到指定时间内的入库成本信息,返回按产品编号的分组表.
    ''' </summary>
    ''' <param name="startDt">开始时间</param>
    ''' <param name="EndDt">截至时间</param>
    ''' <returns>返回的成本信息表.字段：ProductNo（产品编号）,SumNumber（数量）,SumPrice（成本）</returns>
    ''' <remarks>注意返回表的所有成本仅仅是入库单的成本,不包含其它任何成本或损失的支出.请考虑:入库单成本的准确性</remarks>
    Public Shared Function GetInCostTable(ByVal startDt As DateTime, ByVal EndDt As DateTime, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As DataTable
        Dim InCostTable As New DataTable
        Dim [MyClass] As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlConnection = c
        Dim ThisDa As New SqlDataAdapter
        Dim SqlGetInCost As String
        Try
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = [MyClass].SqlCnnTxt : SqlCnn.Open()
            ' Each item line is converted by its bill's ExchangeRate before summing: 10 units at
            ' UnitPrice 2.5 with ExchangeRate 6.8 add 170 to SumPrice. Both date bounds are
            ' inclusive. The AuditingDate test also drops lines whose bill row is missing, because
            ' the LEFT OUTER JOIN leaves those bill columns NULL.
            SqlGetInCost = "SELECT dbo.c_InItems.ProductNo, SUM(dbo.c_InItems.Number) AS SumNumber, " & _
                    " SUM(dbo.c_InItems.UnitPrice * dbo.c_InItems.Number * dbo.c_InBill.ExchangeRate) AS SumPrice" & _
                    " FROM dbo.c_InItems LEFT OUTER JOIN dbo.c_InBill ON dbo.c_InItems.InBillNo = dbo.c_InBill.No" & _
                    " WHERE (NOT (dbo.c_InBill.AuditingDate IS NULL)) AND (dbo.GetDateYYYYMMDD(dbo.c_InBill.Date) >= dbo.GetDateYYYYMMDD(convert(datetime,'" & startDt.ToString("yyyy-MM-dd") & "'))) AND " & _
                                         " (dbo.GetDateYYYYMMDD(dbo.c_InBill.Date) <= dbo.GetDateYYYYMMDD(convert(datetime,'" & EndDt.ToString("yyyy-MM-dd") & "'))) GROUP BY dbo.c_InItems.ProductNo"
            ThisDa.SelectCommand = New SqlClient.SqlCommand(SqlGetInCost, SqlCnn)
            ThisDa.Fill(InCostTable)
        Catch ex As Exception
            ' After reporting, the empty table is returned, so callers see no inbound cost rather
            ' than an exception.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            [MyClass].ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return InCostTable
    End Function
#End Region

#Region "得到红字出库成本"
    ''' <summary>
    ''' 得到红字出库表.以此表冲抵出现负出库
    ''' </summary>
    ''' <param name="startDt">开始时间</param>
    ''' <param name="EndDt">截至时间</param>
    ''' <returns>返回的成本信息表.字段：ProductNo（产品编号）,SumNumber（数量）,SumPrice（成本）</returns>
    ''' <remarks></remarks>
    Public Shared Function GetRedOutTable(ByVal startDt As DateTime, ByVal EndDt As DateTime, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As DataTable
        Dim TempTable As New DataTable
        Dim [MyClass] As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlConnection = c
        Dim ThisDa As New SqlDataAdapter
        Dim SqlGetInCost As String
        Try
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = [MyClass].SqlCnnTxt : SqlCnn.Open()
            ' Red-out lines are valued by their own UnitCost with no exchange rate: 4 units at
            ' UnitCost 12 add 48 to SumPrice. Only lines whose out bill has an AuditingDate count.
            ' Lines with no matching out bill drop out for the same NULL reason as in
            ' GetInCostTable. The range includes both the startDt and EndDt dates.
            SqlGetInCost = "SELECT c_RedOutBillCostList.ProductNo, SUM(c_RedOutBillCostList.Number) AS SumNumber," & _
                            " SUM(c_RedOutBillCostList.Number * c_RedOutBillCostList.UnitCost) AS SumPrice" & _
                            " FROM c_RedOutBillCostList LEFT OUTER JOIN c_OutBill ON c_RedOutBillCostList.OutBillNo = c_OutBill.No WHERE" & _
                            " (NOT (c_OutBill.AuditingDate IS NULL)) AND (dbo.GetDateYYYYMMDD(c_OutBill.Date) >= dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" & _
                            startDt.ToString("yyyy-MM-dd") & "', 102))) AND (dbo.GetDateYYYYMMDD(c_OutBill.Date) <= dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" & EndDt.ToString("yyyy-MM-dd") & "', 102)))" & _
                            " GROUP BY c_RedOutBillCostList.ProductNo"
            ThisDa.SelectCommand = New SqlClient.SqlCommand(SqlGetInCost, SqlCnn)
            ThisDa.Fill(TempTable)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            [MyClass].ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return TempTable
    End Function
#End Region

#Region "得到指定日期的成本信息表"
    ''' <summary>
    ''' 得到成本表中指定日期的成本信息
    ''' </summary>
    ''' <param name="Dt">指定的日期</param>
    ''' <param name="CostMode">成本模式</param>
    ''' <returns>返回的成本信息表.字段：Date（日期）,ProductNo（产品编号）,SumNumber（数量）,SumPrice（成本）</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCostListTable(ByVal Dt As DateTime, ByVal CostMode As CostingMode, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As DataTable
        Dim CostListTable As New DataTable
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlConnection = c
        Dim ThisDa As New SqlDataAdapter
        Try
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = ThisMeClass.SqlCnnTxt : SqlCnn.Open()
            Dim mySqlString As String = String.Empty
            ' Selects every b_CostList row whose Date, through dbo.GetDateYYYYMMDD, equals Dt's
            ' yyyy-MM-dd date. A date with no costing run yields an empty table with the four
            ' columns.
            mySqlString = "select Date,ProductNo,SumNumber,SumPrice from  b_CostList where dbo.GetDateYYYYMMDD(date)=dbo.GetDateYYYYMMDD(convert(datetime,'" & Dt.ToString("yyyy-MM-dd") & "'))"
            ThisDa.SelectCommand = New SqlClient.SqlCommand(mySqlString, SqlCnn)
            ThisDa.Fill(CostListTable)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return CostListTable
    End Function
#End Region

#Region "得到当前成本模式"
    ''' <summary>
    ''' 得到当前成本模式,
    ''' </summary>
    ''' <returns>返回的值.如果成本表中没有数据,则返回默认的成本模式:混合时点加权平均法</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCurrentCostMode(ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As CostingMode
        Dim myStringSql As String
        ' AllAreaMoveAverage is returned when b_costingMode is empty, when its first No is neither
        ' 1 nor 2, and when the query fails.
        Dim CostMode As CostingMode = CostingMode.AllAreaMoveAverage
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnnTxt As String = ThisMeClass.SqlCnnTxt
        Dim aDa As New SqlClient.SqlDataAdapter
        Dim SqlCnn As SqlClient.SqlConnection = c
        Try
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = SqlCnnTxt : SqlCnn.Open()
            myStringSql = "select No,Name,RowGuid from b_costingMode"
            Dim CostingModeTable As New DataTable
            aDa.SelectCommand = New SqlClient.SqlCommand(myStringSql, SqlCnn)
            aDa.Fill(CostingModeTable)
            If CostingModeTable.Rows.Count > 0 Then
                ' Only the first returned row is read: No 1 selects AllAreaAverage and No 2
                ' selects AllAreaMoveAverage. The query has no ORDER BY, so with several rows the
                ' server's row order decides.
                If CostingModeTable.Rows(0)("No") = 1 Then
                    CostMode = CostingMode.AllAreaAverage
                ElseIf CostingModeTable.Rows(0)("No") = 2 Then
                    CostMode = CostingMode.AllAreaMoveAverage
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return CostMode
    End Function
#End Region

#Region "删除成本表中指定日期的成本信息"
    ''' <summary>
    ''' 删除成本表中指定日期的成本信息
    ''' </summary>
    ''' <param name="LoginInformation">登录信息</param>
    ''' <param name="CostDate">指定删除的日期</param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteCostList(ByRef LoginInformation As Login, ByVal CostDate As DateTime, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        Dim mySqlString As String
        Dim aDa As New SqlClient.SqlDataAdapter
        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim [MyClass] As Meclass.MeClass = meClassObj
        Dim SqlCnnTxt As String = [MyClass].SqlCnnTxt
        ' LoginInformation serves only to put the user name on the log entry.
        Dim UserLogin As Login = LoginInformation
        Try
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = SqlCnnTxt : SqlCnn.Open()
            mySqlString = ""
            ' Removes, in one statement, every cost row whose date matches CostDate's yyyy-MM-dd
            ' date.
            mySqlString = "Delete from b_CostList where dbo.GetDateYYYYMMDD(Date)=dbo.GetDateYYYYMMDD(Convert(Datetime,'" & CostDate.ToString("yyyy-MM-dd") & "'))"
            aDa.DeleteCommand = New SqlClient.SqlCommand(mySqlString, SqlCnn)
            ' The command runs directly through ExecuteNonQuery; the adapter only holds it and
            ' Update is never called.
            aDa.DeleteCommand.ExecuteNonQuery()
            ' The log line is written only when the delete did not throw, because an exception
            ' jumps straight to the catch.
            [MyClass].WriteSqlLog(UserLogin.UserName, DateTime.Now, "删除成本表中核算时间[" & CostDate.ToString("yyyy-MM-dd") & "]的成本信息。")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            [MyClass].ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "删除成本表中指定日期及以后日期的成本信息"
    ''' <summary>
    ''' 删除成本表中指定日期及以后日期的成本信息
    ''' </summary>
    ''' <param name="LoginInformation">登录信息</param>
    ''' <param name="dt">指定日期</param>
    ''' <returns>返回的值.若删除成功,则返回值为True.若没有删除成功[比如没有权限]则返回值为false,同时弹窗提示.</returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteCostAfterAndThisDate(ByRef LoginInformation As Login, ByVal dt As DateTime, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim Back As Boolean = False
        Dim mySqlString As String
        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim aDa As New SqlClient.SqlDataAdapter
        Try
            ' The Costing right is checked before the connection is touched. Without it the user
            ' gets a message and False, and no row is deleted.
            If LoginInformation.Impower("Costing") = False Then MsgBox("您没有成本核算的权限。所以不能做此删除操作。", MsgBoxStyle.Exclamation, "提示窗口") : Return False
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = ThisMeClass.SqlCnnTxt : SqlCnn.Open()
            mySqlString = ""
            ' With dt on day D, rows dated D and every later day are removed, while rows dated
            ' before D stay.
            mySqlString = "Delete from b_CostList where dbo.GetDateYYYYMMDD(Date)>=dbo.GetDateYYYYMMDD(Convert(Datetime,'" & dt.ToString("yyyy-MM-dd") & "'))"
            aDa.DeleteCommand = New SqlClient.SqlCommand(mySqlString, SqlCnn)
            aDa.DeleteCommand.ExecuteNonQuery()
            ' Back becomes True only after ExecuteNonQuery returns, so a delete that throws leaves
            ' it False.
            Back = True
            ThisMeClass.WriteSqlLog(LoginInformation.UserName, DateTime.Now, "删除成本表中核算时间[" & dt.ToString("yyyy-MM-dd") & "以后(包含此日期)]的成本信息。")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Back = False
        End Try
        Return Back
    End Function
#End Region

#Region "得到成本表中最后核算时间"
    ''' <summary>
    ''' 得到成本表中最后核算的时间
    ''' </summary>
    ''' <returns>返回值.如果成本表中没有纪录,则默认返回2000年1月1日</returns>
    ''' <remarks></remarks>
    Public Shared Function GetEndCostDate(ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As DateTime
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim EndCostDate As DateTime
        Dim aDa As New SqlClient.SqlDataAdapter
        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim SqlCnnTxt As String = ThisMeClass.SqlCnnTxt
        Try
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = SqlCnnTxt : SqlCnn.Open()
            Dim myStringSql As String
            Dim BackTable As New DataTable
            myStringSql = ""
            ' MAX over the whole table returns exactly one row, holding NULL when b_CostList is
            ' empty, so Rows(0) exists even then.
            myStringSql = "select max(date) as date from  b_CostList"
            aDa.SelectCommand = New SqlClient.SqlCommand(myStringSql, SqlCnn)
            aDa.Fill(BackTable)
            ' A NULL maximum means no costing run and maps to the fixed fallback date. The same
            ' date comes back on error, so the value alone does not tell an empty table from a
            ' failed query.
            If BackTable.Rows(0)("Date") Is DBNull.Value Then
                EndCostDate = New DateTime(2000, 1, 1, 0, 0, 0)
            Else
                EndCostDate = BackTable.Rows(0)("Date")
            End If
        Catch ex As Exception
            EndCostDate = New DateTime(2000, 1, 1, 0, 0, 0)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return EndCostDate
    End Function
#End Region

#Region "是否是已核算日期"
    ''' <summary>
    ''' 检查时间是否在已核算范围内
    ''' </summary>
    ''' <param name="dt">输入的时间</param>
    ''' <returns>返回的值.若在已出库齐账范围内,则返回为True.否则返回值为False</returns>
    ''' <remarks>如果成本表没有记录，则数据库中默认的最后核算时间为2000—1-1 00:00:00,所以no1下不管输入的时间是否在2000-1-1,若给库存查询,账目查询，结帐等模块应用时,编程时应注意到此默认时间</remarks>
    Public Shared Function IsInCostCountDate(ByVal dt As DateTime, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlClient.SqlConnection = c
        Dim BackValue As Boolean = True
        Try
            ' Only date parts are compared, so any time on the last costing day counts as costed.
            ' With the last cost stored at 15:00 on day D, 09:00 on day D gives True and any time
            ' on day D+1 gives False. With an empty cost table, every day after the fallback date
            ' gives False.
            If (dt.Date <= GetEndCostDate(ThisMeClass, SqlCnn).Date) Then
                BackValue = True
            Else
                BackValue = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' On failure the date is treated as already costed.
            BackValue = True
        End Try
        Return BackValue
    End Function
#End Region

#Region "给定某产品,得到其成本价"
    ''' <summary>
    ''' 得到某产品的成本价
    ''' </summary>
    ''' <param name="ProductNoString">需要查询的产品编号</param>
    ''' <returns>若成本表中没有此产品的成本信息.或没有做过成本核算,或此产品的库存数小于或等于零,则返回零</returns>
    ''' <remarks>使用此函数时,请充分考虑返回零的情况.</remarks>
    Public Shared Function GetProductCost(ByVal ProductNoString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Double
        Dim ProductCostValue As Double = 0
        Dim aDa As New SqlClient.SqlDataAdapter
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlClient.SqlConnection = c
        ' The latest costing date is fetched before the Try. GetEndCostDate opens the connection
        ' itself and turns its own errors into the fallback date.
        Dim LowDate As DateTime = GetEndCostDate(ThisMeClass, SqlCnn)
        Dim SqlCnnTxt As String = ThisMeClass.SqlCnnTxt
        Try
            If SqlCnn.State = ConnectionState.Closed Then SqlCnn.ConnectionString = SqlCnnTxt : SqlCnn.Open()
            ' Only rows on the latest costing date are searched, so the price comes from the most
            ' recent costing run. The trimmed ProductNo goes in as a parameter, while the date is
            ' embedded as yyyy-MM-dd text.
            Dim mySqlString As String = "SELECT dbo.GetDateYYYYMMDD(Date) AS Expr1, ProductNo, SumNumber, SumPrice FROM b_CostList" & _
                " WHERE (dbo.GetDateYYYYMMDD(Date) = CONVERT(DATETIME, '" & LowDate.ToString("yyyy-MM-dd") & "', 102)) AND (ProductNo = @ProductNo)"
            Dim ProductNoValue As String = ProductNoString.Trim
            aDa.SelectCommand = New SqlClient.SqlCommand(mySqlString, SqlCnn)
            aDa.SelectCommand.Parameters.AddWithValue("@ProductNo", ProductNoValue)
            Dim myTable As New DataTable
            aDa.Fill(myTable)
            If myTable.Rows.Count > 0 Then
                ' A NULL or zero SumNumber yields 0 instead of a division. GoTo FinishHere leaves
                ' the Try and skips the later reset to 0.
                If myTable.Rows(0)("SumNumber") Is DBNull.Value OrElse myTable.Rows(0)("SumNumber") = 0 Then ProductCostValue = 0 : GoTo FinishHere
                ' Unit cost is total cost over quantity, taken from the first matching row only:
                ' SumPrice 500 with SumNumber 40 gives 12.5.
                ProductCostValue = myTable.Rows(0)("SumPrice") / myTable.Rows(0)("SumNumber")
                GoTo FinishHere
            End If
            ' Reached only when the product has no cost row on the latest costing date.
            ProductCostValue = 0
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            ProductCostValue = 0
        End Try
' The early exits and the error path all meet here, so the function result is assigned in one
' place.
FinishHere:
        GetProductCost = ProductCostValue
    End Function
#End Region

End Class
End Namespace
