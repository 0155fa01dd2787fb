' Computes a cost balance for each product over the period since the last costing run, writes it
' to the database, and applies the resulting unit cost to documents dated in that period. The
' constructor stores the costing mode and the server's current time, finds the previous costing
' date, and loads four lookup tables once: stock, inbound cost, previous balances and red
' outbound. Start then reads every product and deletes balance rows already written for the
' current time. For each product it adds the previous balance, inbound and red outbound totals
' into a unit price, inserts unit price times current stock as the new balance, and stamps that
' price onto outbound, quotation and manufacturing-use items. All SQL runs on one caller-supplied
' connection through one shared data adapter, and Start does nothing unless the constructor loaded
' all four tables.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Meclass.Share

Public Class Cost
    ''' <summary>
    ''' Connection supplied by the caller and shared by every query here; helpers set its connection
    ''' string and open it when they find it closed, and nothing in this class closes it.
    ''' </summary>
    Private objcnn As SqlConnection
    ''' <summary>
    ''' Supplies the connection string, the server time, the error log file and the SQL operation
    ''' log used throughout.
    ''' </summary>
    Private mycls As Meclass.MeClass
    Private cnntxt As String
    Private myLogin As Meclass.Share.Login
    ''' <summary>
    ''' Current stock per product, read by GetCurrentStorage through its ProductNo and Storage
    ''' columns.
    ''' </summary>
    Private StorageTb As DataTable
    ''' <summary>
    ''' Inbound quantity and amount totals per product for the costing window, read through
    ''' ProductNo, SumNumber and SumPrice.
    ''' </summary>
    Private InCostTb As DataTable
    ''' <summary>
    ''' Balance rows recorded at LastCostDt for the current mode; they are the starting point for
    ''' each product's new balance.
    ''' </summary>
    Private CostListTb As DataTable
    ''' <summary>
    ''' Red outbound totals per product for the same window as InCostTb, with the same three
    ''' columns.
    ''' </summary>
    Private RedOutTb As DataTable

    ''' <summary>
    ''' The mode and CostDt are assigned before GetLastCostDate runs, because that query branches on
    ''' CostMode and, in the monthly average mode, filters on CostDt's month.
    ''' </summary>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByVal CurrentCostMode As Share.CostingMode, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        cnntxt = mycls.SqlCnnTxt

        '初始化时间，如果不设置则表示到当前时间。
        CostModeValue = CurrentCostMode
        CostDt = mycls.GetCurrentServerDateTime
        ' If GetLastCostDate fails, it ends without a Return and yields Date's default value; the
        ' tables below are then left unloaded and Start does nothing.
        LastCostDt = GetLastCostDate()
        If LastCostDt = Date.MinValue Then
            Exit Sub
        End If

        '初始化各种表
        Try
            ' The four tables are loaded once here and reused for every product. If loading fails
            ' they stay Nothing and Start does nothing.
            StorageTb = Share.Cost.GetCurrentStorageTable(CostDt, mycls, objcnn)
            ' The window starts the day after the previous costing date, so documents already
            ' covered by that run are not counted again. If the last balance is on day D, the
            ' window is D+1 through CostDt.
            InCostTb = Share.Cost.GetInCostTable(LastCostDt.AddDays(1), CostDt, mycls, objcnn)
            ' Previous balances are read at LastCostDt itself, the date GetLastCostDate found,
            ' rather than from the day after.
            CostListTb = Share.Cost.GetCostListTable(LastCostDt, CostMode, mycls, objcnn)
            RedOutTb = Share.Cost.GetRedOutTable(LastCostDt.AddDays(1), CostDt, mycls, objcnn)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub


    ''' <summary>
    ''' Runs the whole costing pass synchronously and writes its progress to the given label and
    ''' progress bar.
    ''' </summary>
    Public Sub Start(ByRef lbmsg As Label, ByRef bar As ProgressBar)

        Try
            '成本核算
            '对于每一种产品：
            '1.查询该产品的最后一次成本结余，计算成本结余总数量和总金额
            '2.查询该产品的最后一次成本到当前时间的所有入库，计算成本结余总数量和总金额。
            '2.查询该产品的最后一次成本到当前时间的所有红色出库，计算数量和总金额
            '3.汇总1.和2.的数量和总金额，相加计算成本单价，再乘以现有库存，得到成本总价，该结果写入服务器，待查。
            '6.从最后一个成本分成，到当前，的所有出库单中的所有该产品的项处其出库成本。

            If StorageTb Is Nothing OrElse InCostTb Is Nothing OrElse CostListTb Is Nothing OrElse RedOutTb Is Nothing Then
                ' If the constructor could not load all four tables, the pass ends without a
                ' message.
                Exit Sub
            End If

            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If

            '选择所有产品基本信息到DataTable表中
            lbmsg.Text = ""
            lbmsg.Text = "正在组织产品基本信息表......"
            bar.Value = 10
            ' Ordering by class and then product number only sets the processing order and the
            ' order of progress messages.
            Dim sqlstr As String = "select No,ProductName,ClassNo from b_product order by ClassNo,No"
            objadp.SelectCommand = New SqlCommand(sqlstr, objcnn)
            Dim ProductListTb As New DataTable()
            objadp.Fill(ProductListTb)


            '删除成本表中当前时间已经添加的成本结余信息，因为万一出现错误，不可以作弊。
            lbmsg.Text = "清除服务器中成本表中当前时间的成本列表......"
            bar.Value = 20
            ' Balance rows already stored for this CostDt are removed before the loop, so
            ' rerunning at the same time replaces them instead of adding a second set.
            Share.Cost.DeleteCostList(myLogin, CostDt, mycls, objcnn)

            '开始核算，先对产品列表中每一项分别核算。
            bar.Value = 100
            ' With no products Maximum keeps its previous value and the loop body never runs.
            If ProductListTb.Rows.Count > 0 Then
                bar.Maximum = ProductListTb.Rows.Count
            End If
            bar.Value = 0
            For Each ProductRow As DataRow In ProductListTb.Rows
                Dim CurrentProductNo As String = ProductRow("No").ToString.Trim


                '核算成本：CurrentProductNo......
                Dim SumNumber As Double
                Dim SumPrice As Double
                Dim UnitPrice As Double

                lbmsg.Text = "核算成本：" & CurrentProductNo & "......"
                Dim lastCostCs As ProductCost.Share.CostListSet = GetLastCostSum(CurrentProductNo)
                Dim incostCs As ProductCost.Share.CostListSet = GetInCostSum(CurrentProductNo)
                Dim redoutCs As ProductCost.Share.CostListSet = GetCurrentRedOut(CurrentProductNo)
                ' The three sets are added as stored, so any sign on red outbound comes from its
                ' table. Example: a balance of 10 units worth 100, inbound of 5 units worth 60 and
                ' red outbound of 1 unit worth 10 give 16 units worth 170.
                SumNumber = lastCostCs.SumNumber + incostCs.SumNumber + redoutCs.SumNumber
                SumPrice = lastCostCs.SumPrice + incostCs.SumPrice + redoutCs.SumPrice
                ' Guards against dividing by zero when quantities cancel out; continuing the
                ' example, 170 / 16 gives a unit price of 10.625.
                If SumPrice = 0.0 OrElse SumNumber = 0.0 Then
                    UnitPrice = 0.0
                Else
                    UnitPrice = SumPrice / SumNumber
                End If


                '核算成本：CurrentProductNo的总库存量......
                lbmsg.Text = "核算成本：" & CurrentProductNo & "的总库存量......"
                ' A product missing from the stock table counts as zero stock, so its balance
                ' value becomes zero.
                Dim StorageNumber As Double = GetCurrentStorage(CurrentProductNo)

                '核算成本：CurrentProductNo的总价值......
                lbmsg.Text = "核算成本：" & CurrentProductNo & "的总价值......"
                ' Continuing the example, 12 units in stock at 10.625 give a balance value of
                ' 127.5.
                Dim SumCostPrice As Double = UnitPrice * StorageNumber

                '核算成本：CurrentProductNo的成本信息写入服务器中......
                lbmsg.Text = "核算成本：" & CurrentProductNo & "的成本信息写入服务器中......"
                ' The stock quantity and its value are stored as this product's SumNumber and
                ' SumPrice for CostDt.
                WriteCostList(CostDt, CurrentProductNo, StorageNumber, SumCostPrice)

                '核算成本：CurrentProductNo的成本更新到各出库表......
                lbmsg.Text = "核算成本：" & CurrentProductNo & "的成本更新到各出库表......"
                ' Every helper catches its own errors, shows them and logs them. A failure to write
                ' a balance row is passed on and stops the loop; other helper failures do not, and
                ' Start's own handler sees those only when raised outside the helpers.
                WriteOutItems(LastCostDt.AddDays(1), CostDt, CurrentProductNo, UnitPrice)
                bar.Value += 1

            Next
            lbmsg.Text = "成本核算完成。"
            ' Records in the SQL log the costed date range and the mode once every product has
            ' been processed.
            mycls.WriteSqlLog(myLogin.UserName, Now, "所有产品成本核算完成，核算时间为[" & LastCostDt.AddDays(1).ToString("yyyy-MM-dd") & "至" & CostDt.ToString("yyyy-MM-dd") & "]，核算方式为[" & CostMode.ToString.Trim & "]。")

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    '将该产品的成本更新到各出库单。
    Private Sub WriteOutItems(ByVal StartDt As Date, ByVal EndDt As Date, ByVal ProductNo As String, ByVal UnitCostPrice As Double)
        Try
            '在最后一次成本计算之后，当前时间之前的所有出库单中的所有出库自品，将其成本更新。
            Dim sqlstr As String = String.Empty
            ' For example, a unit price of 10.625 on an outbound line with Number 3 sets its
            ' CurrentTotalCost to 31.875.
            sqlstr = " UPDATE c_OutItems SET CurrentTotalCost = " & UnitCostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture).Trim & " * c_OutItems.Number" & _
                     " FROM c_OutItems LEFT OUTER JOIN" & _
                      " c_OutBill ON c_OutItems.OutBillNo = c_OutBill.No" & _
                     " WHERE (dbo.GetDateYYYYMMDD(c_OutBill.Date) >= dbo.GetDateYYYYMMDD(convert(datetime,'" & StartDt.ToString("yyyy-MM-dd") & "'))) And" & _
                     " (dbo.GetDateYYYYMMDD(c_OutBill.Date) <= dbo.GetDateYYYYMMDD(convert(datetime,'" & EndDt.ToString("yyyy-MM-dd") & "')))" & _
                     " AND (c_OutItems.ProductNo = @ProductNo) "
            ' The adapter is only a holder here: each statement gets a fresh command with its own
            ' ProductNo parameter, which is then executed directly.
            objadp.UpdateCommand = New SqlCommand(sqlstr, objcnn)
            objadp.UpdateCommand.Parameters.AddWithValue("@ProductNo", ProductNo.Trim)
            objadp.UpdateCommand.ExecuteNonQuery()

            '在最后一次成本计算之后，当前时间之前的所有报价单中的所有报价自品，将其成本更新。
            sqlstr = "UPDATE c_QuoteItems SET CurrentTotalCost = " & UnitCostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture).Trim & _
                     " * c_QuoteItems.Number FROM c_QuoteItems LEFT OUTER JOIN" & _
                     " c_QuoteBill ON c_QuoteItems.QuoteBillNo = c_QuoteBill.No" & _
                     " WHERE (dbo.GetDateYYYYMMDD(c_QuoteBill.Date) >= dbo.GetDateYYYYMMDD(CONVERT(datetime, '" & StartDt.ToString("yyyy-MM-dd") & "'))) AND " & _
                     " (dbo.GetDateYYYYMMDD(c_QuoteBill.Date) <= dbo.GetDateYYYYMMDD(CONVERT(datetime, '" & EndDt.ToString("yyyy-MM-dd") & "'))) AND" & _
                     " (c_QuoteItems.ProductNo = @ProductNo)"
            objadp.UpdateCommand = New SqlCommand(sqlstr, objcnn)
            objadp.UpdateCommand.Parameters.AddWithValue("@ProductNo", ProductNo.Trim)
            objadp.UpdateCommand.ExecuteNonQuery()

            '在最后一次成本计算之后，当前时间之前的所有生产领用单中的所有领自品，将其成本更新。
            sqlstr = "UPDATE d_ManufactureUsedItems SET CurrentTotalCost = " & UnitCostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture).Trim & _
                     " * d_ManufactureUsedItems.Number FROM d_ManufactureUsedItems LEFT OUTER JOIN" & _
                     " d_ManufactureUsedProduct ON d_ManufactureUsedItems.UsedNo = d_ManufactureUsedProduct.No" & _
                     " WHERE (dbo.GetDateYYYYMMDD(d_ManufactureUsedProduct.Date) >= dbo.GetDateYYYYMMDD(CONVERT(datetime, '" & StartDt.ToString("yyyy-MM-dd") & "'))) AND " & _
                     " (dbo.GetDateYYYYMMDD(d_ManufactureUsedProduct.Date) <= dbo.GetDateYYYYMMDD(CONVERT(datetime, '" & EndDt.ToString("yyyy-MM-dd") & "'))) AND " & _
                     " (d_ManufactureUsedItems.ProductNo = @ProductNo)"
            objadp.UpdateCommand = New SqlCommand(sqlstr, objcnn)
            objadp.UpdateCommand.Parameters.AddWithValue("@ProductNo", ProductNo.Trim)
            objadp.UpdateCommand.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub

    '将上述结果记录入b_costlist表中
    Private Sub WriteCostList(ByVal CostDate As DateTime, ByVal ProductNo As String, ByVal SumNumber As Double, ByVal SumPrice As Double)
        ' Inserts one balance row per product per run. Unlike the other helpers it rethrows after
        ' reporting, so Start's handler stops the loop.
        Dim sqlstr As String
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If
            ' The sortable "s" pattern with the invariant culture keeps the date text independent
            ' of the client locale, and the numbers are formatted the same way.
            sqlstr = "Insert into b_CostList(Date,ProductNo,SumNumber,SumPrice) values ('" & CostDate.ToString("s", System.Globalization.CultureInfo.InvariantCulture) & " ',@ProductNo," & SumNumber.ToString(System.Globalization.CultureInfo.InvariantCulture).Trim & "," & SumPrice.ToString(System.Globalization.CultureInfo.InvariantCulture).Trim & ")"
            objadp.InsertCommand = New SqlCommand(sqlstr, objcnn)
            objadp.InsertCommand.Parameters.AddWithValue("@ProductNo", ProductNo.Trim)
            objadp.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try

    End Sub
    #Region "4.获取结果"


    ''' <summary>
    ''' Returns the Storage value of the first stock row for the product, or zero when there is none
    ''' or the lookup fails.
    ''' </summary>
    Private Function GetCurrentStorage(ByVal ProductNo As String) As Double
        Dim StorageNumber As Double = 0.0
        Dim rowCs() As DataRow

        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If
            rowCs = StorageTb.Select("ProductNo='" & ProductNo.Trim & "'")
            If StorageTb.Select("ProductNo='" & ProductNo.Trim & "'").Length > 0 Then
                ' Only the first matching row is used, and the field value is converted implicitly
                ' to Double.
                StorageNumber = rowCs(0).Item("Storage")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return StorageNumber
    End Function

    ''' <summary>
    ''' Returns the product's previous balance, or a zero-filled set when none was recorded, so new
    ''' products start from nothing.
    ''' </summary>
    Private Function GetLastCostSum(ByVal ProductNo As String) As Share.CostListSet
        Dim newCostListCs As New Share.CostListSet
        Dim currentCs() As DataRow

        newCostListCs.ProductNo = ProductNo.Trim
        newCostListCs.SumNumber = 0.0
        newCostListCs.SumPrice = 0.0
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If
            currentCs = CostListTb.Select("ProductNo='" & ProductNo.Trim & "'")
            If CostListTb.Select("ProductNo='" & ProductNo.Trim & "'").Length > 0 Then
                newCostListCs.ProductNo = currentCs(0).Item("ProductNo").ToString.Trim
                newCostListCs.SumNumber = currentCs(0).Item("SumNumber")
                newCostListCs.SumPrice = currentCs(0).Item("SumPrice")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return newCostListCs
    End Function

    ''' <summary>
    ''' Same lookup as GetLastCostSum, applied to the inbound totals of the costing window.
    ''' </summary>
    Private Function GetInCostSum(ByVal ProductNo As String) As Share.CostListSet
        Dim newCostListCs As New Share.CostListSet
        Dim currentCs() As DataRow

        newCostListCs.ProductNo = ProductNo.Trim
        newCostListCs.SumNumber = 0.0
        newCostListCs.SumPrice = 0.0
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If

            currentCs = InCostTb.Select("ProductNo='" & ProductNo.Trim & "'")
            If InCostTb.Select("ProductNo='" & ProductNo.Trim & "'").Length > 0 Then
                newCostListCs.ProductNo = currentCs(0).Item("ProductNo").ToString.Trim
                newCostListCs.SumNumber = currentCs(0).Item("SumNumber")
                newCostListCs.SumPrice = currentCs(0).Item("SumPrice")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return newCostListCs
    End Function

    ''' <summary>
    ''' Same lookup applied to red outbound totals. It reads only the in-memory table and does not
    ''' touch the connection.
    ''' </summary>
    Private Function GetCurrentRedOut(ByVal ProductNo As String) As Share.CostListSet
        Dim newCostListCs As New Share.CostListSet
        Dim currentCs() As DataRow

        newCostListCs.ProductNo = ProductNo.Trim
        newCostListCs.SumNumber = 0.0
        newCostListCs.SumPrice = 0.0
        Try

            '计算红色出库退货金额
            currentCs = RedOutTb.Select("ProductNo='" & ProductNo.Trim & "'")
            If RedOutTb.Select("ProductNo='" & ProductNo.Trim & "'").Length > 0 Then
                newCostListCs.ProductNo = currentCs(0).Item("ProductNo").ToString.Trim
                newCostListCs.SumNumber = currentCs(0).Item("SumNumber")
                newCostListCs.SumPrice = currentCs(0).Item("SumPrice")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return newCostListCs
    End Function

    '获取最后一天产品成本的最后时间
    Public Function GetLastCostDate() As Date
        Dim sqlstr As String
        Dim tb As New DataTable

        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = cnntxt
                objcnn.Open()
            End If
            sqlstr = String.Empty
            ' The monthly average mode ignores balances in CostDt's own month, so a rerun inside
            ' that month continues from the previous month's last balance. The moving average mode
            ' takes the latest balance of any date. For any other mode the query text stays empty
            ' and Fill fails into the handler.
            If CostMode = ProductCost.Share.CostingMode.AllAreaAverage Then
                sqlstr = "select max(date) as date from b_costlist where not dbo.DateToStringYYYYMM(date)=dbo.DateToStringYYYYMM(convert(datetime,'" & CostDt.ToString("yyyy-MM-dd") & "'))"
            ElseIf CostMode = ProductCost.Share.CostingMode.AllAreaMoveAverage Then
                sqlstr = "select max(date) as date from  b_CostList"
            End If

            objadp.SelectCommand = New SqlCommand(sqlstr, objcnn)
            objadp.Fill(tb)
            ' An aggregate without GROUP BY always yields exactly one row, which is NULL when no
            ' balance matches. That case returns the fixed starting date, so the first run covers
            ' everything after it.
            If tb.Rows(0).Item("Date") Is System.DBNull.Value Then
                Return #1/1/2000#
            Else
                Return tb.Rows(0).Item("Date")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Function
    #End Region


    ''' <summary>
    ''' Shared by all queries. Its Select, Insert and Update commands are replaced before each use.
    ''' </summary>
    Private objadp As New SqlDataAdapter

    '不公开具体公式和算法，只公开具体的计算时间，各里面具体地点，均仓公式。

    '当前统计时间
    Private CostDtValue As Date
    ''' <summary>
    ''' Set from server time in the constructor. Changing it afterwards does not reload the tables
    ''' already filtered by it.
    ''' </summary>
    Public Property CostDt() As Date
        Get
            Return CostDtValue
        End Get
        Set(ByVal value As Date)
            CostDtValue = value
        End Set
    End Property

    '承接上一个统计时间
    Private lastCostDtValue As DateTime
    ''' <summary>
    ''' Found by GetLastCostDate in the constructor. Setting it later changes only the window used
    ''' by WriteOutItems and the log text, not the loaded tables.
    ''' </summary>
    Public Property LastCostDt() As Date
        Get
            Return lastCostDtValue
        End Get
        Set(ByVal value As Date)
            lastCostDtValue = value
        End Set
    End Property

    '表示当前成本核算计算方式
    Private CostModeValue As ProductCost.Share.CostingMode
    ''' <summary>
    ''' Fixed at construction; GetLastCostDate and GetCostListTable both depend on it.
    ''' </summary>
    Public ReadOnly Property CostMode() As ProductCost.Share.CostingMode
        Get
            Return CostModeValue
        End Get
    End Property
End Class
