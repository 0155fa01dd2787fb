' Computes each product's stock for one department over a period: it reads the stored stock point
' on LastDate from b_StorageOfBm, sums the audited in, out, manufacture-used, transfer-in and
' transfer-out item quantities dated from StartDate (LastDate plus one day) through EndDate, and
' writes these onto a product list whose CurrentStorage column combines them. Start runs the
' loaders in a fixed order and then looks up every product in the resulting tables. All queries
' share one connection and one adapter, and each loader opens the connection with Cnntxt when it
' is closed. SaveCurrentStorage writes the nonzero CurrentStorage values back as a stock point
' dated EndDate, and GetLastDate's MAX(Date) then returns that day as the next LastDate. A
' progress bar and status label are optional and are set through SetProgressBarAndStatedMsg.
Option Explicit On

Public Class StorageCount
    '--------------------------------------
    '   第一步：建立一个统计库存的实体
    '--------------------------------------
    Private objcnn As SqlClient.SqlConnection
    Private mycls As Meclass.MeClass
    Private Cnntxt As String
    Private myLogin As Meclass.Share.Login
    ''' <summary>
    ''' One adapter reused for all commands: each method assigns a new Select, Insert or Delete
    ''' command just before use, so the adapter keeps only the most recently assigned command of
    ''' each kind.
    ''' </summary>
    Private objadp As New SqlClient.SqlDataAdapter
    Private BmNoValue As String
    ''' <summary>
    ''' EndDateValue is the inclusive upper bound of the period in every period query, and the day
    ''' the saved stock point is dated.
    ''' </summary>
    Private EndDateValue As DateTime
    ''' <summary>
    ''' LastDateValue and StartDateValue are written only by the LastDate setter, which keeps
    ''' StartDateValue exactly one day after LastDateValue.
    ''' </summary>
    Private LastDateValue As DateTime
    Private StartDateValue As DateTime
    ''' <summary>
    ''' Each period table holds one row per ProductNo with a SumNumber total; LastStorageTb holds
    ''' ProductNo and Storage rows of the previous point; ProductListtb is the result with one row
    ''' per product.
    ''' </summary>
    Private InBillTb As New DataTable
    Private OutBillTb As New DataTable
    Private ManufactureUsedTb As New DataTable
    Private ToOutBillTb As New DataTable
    Private ToInBillTb As New DataTable
    Private LastStorageTb As New DataTable
    Private ProductListtb As New DataTable

    ''' <summary>
    ''' Uses the value of mycls.GetCurrentServerDateTime as EndDate and reads LastDate from the
    ''' newest stored point. Cnntxt and BmNoValue must be set before GetLastDate, which opens the
    ''' connection with the first and filters by the second.
    ''' </summary>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByVal BmNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        Cnntxt = mycls.SqlCnnTxt
        BmNoValue = BmNo.Trim
        EndDateValue = mycls.GetCurrentServerDateTime
        GetLastDate()
    End Sub

    ''' <summary>
    ''' Takes both ends of the period from the caller and runs no query. Assigning through the
    ''' LastDate property rather than the field is what also sets StartDate.
    ''' </summary>
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, _
                  ByVal BmNo As String, ByVal LastDateSet As DateTime, ByVal EndDateSet As DateTime, _
                  ByRef meClassObj As Meclass.MeClass, _
                  ByRef c As SqlClient.SqlConnection)
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        Cnntxt = mycls.SqlCnnTxt
        BmNoValue = BmNo.Trim
        Me.LastDate = LastDateSet
        EndDateValue = EndDateSet
    End Sub

    ''' <summary>
    ''' Both stay Nothing unless SetProgressBarAndStatedMsg is called; Start and FillFullClassName
    ''' check them before touching the display.
    ''' </summary>
    Private prsBar As ToolStripProgressBar
    Private lbMsg As ToolStripStatusLabel
    Public Sub SetProgressBarAndStatedMsg(ByRef ProgressBarObj As ToolStripProgressBar, _
                                          ByRef msgLbObj As ToolStripStatusLabel)
        prsBar = ProgressBarObj
        lbMsg = msgLbObj
    End Sub

    Public Property LastDate() As DateTime
        Get
            Return LastDateValue
        End Get
        Set(ByVal value As DateTime)
            ' Example: a LastDate at midnight gives a StartDate at midnight of the next day, the
            ' first day the period queries include.
            LastDateValue = value
            StartDateValue = LastDateValue.AddDays(1)
        End Set
    End Property

    Public ReadOnly Property StartDate() As DateTime
        Get
            Return StartDateValue
        End Get
    End Property

    Public Property EndDate() As DateTime
        Get
            Return EndDateValue
        End Get
        Set(ByVal value As DateTime)
            EndDateValue = value
        End Set
    End Property

    ''' <summary>
    ''' Trimmed on both get and set, so every query parameter and log line uses the department
    ''' number without surrounding spaces.
    ''' </summary>
    Public Property BmNo() As String
        Get
            Return BmNoValue.Trim
        End Get
        Set(ByVal value As String)
            BmNoValue = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' These tables are empty until Start fills them. Start clears and refills the same instances,
    ''' so a caller holding a reference sees the new data after each run.
    ''' </summary>
    Public ReadOnly Property DataTableLastStorate() As DataTable
        Get
            Return LastStorageTb
        End Get
    End Property

    Public ReadOnly Property DataTableInStorate() As DataTable
        Get
            Return InBillTb
        End Get
    End Property

    Public ReadOnly Property DataTableOutStorate() As DataTable
        Get
            Return OutBillTb
        End Get
    End Property

    Public ReadOnly Property DataTableManufactureUsedStorate() As DataTable
        Get
            Return ManufactureUsedTb
        End Get
    End Property

    Public ReadOnly Property DataTableToInStorate() As DataTable
        Get
            Return ToInBillTb
        End Get
    End Property

    Public ReadOnly Property DataTableToOutStorate() As DataTable
        Get
            Return ToOutBillTb
        End Get
    End Property

    Public ReadOnly Property DataTableCurrentStorate() As DataTable
        Get
            Return ProductListtb
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the period tables must be filled before the product loop reads them, and the
    ''' product list with its added columns must exist before values are written to it. The bar runs
    ''' from 1 to 9 out of 10 for the steps, then is rescaled to one tick per product.
    ''' </summary>
    Public Sub Start()
        Try
            If Not prsBar Is Nothing Then
                prsBar.Value = 0
                prsBar.Maximum = 10
            End If

            If Not lbMsg Is Nothing Then
                prsBar.Value = 1
                lbMsg.Text = "核查统计时间段..."
            End If
            ' A period whose start lies after its end stops here with a message and leaves every
            ' table as it was.
            If IsDateError() = True Then
                MsgBox("当前的统计时间有逻辑错误：" + vbCr + vbCr + "1、上次库存点时间必须在本次统计时间之前。" + vbCr + _
                       "2、或者你服务器时间不对。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Sub
            End If


            If Not lbMsg Is Nothing Then
                prsBar.Value = 2
                lbMsg.Text = "获取上次库存点数据..."
            End If
            ' Unlike the five period loaders, a failure here is shown and logged but not raised,
            ' so Start goes on to the next step.
            GetLastStorageTb()

            If Not lbMsg Is Nothing Then
                prsBar.Value = 3
                lbMsg.Text = "获取本期入库数据..."
            End If
            GetInBilltb()

            If Not lbMsg Is Nothing Then
                prsBar.Value = 4
                lbMsg.Text = "获取本期出库数据..."
            End If
            GetOutBilltb()

            If Not lbMsg Is Nothing Then
                prsBar.Value = 5
                lbMsg.Text = "获取本期生产领用数据..."
            End If
            GetManufatureUsedtb()

            If Not lbMsg Is Nothing Then
                prsBar.Value = 6
                lbMsg.Text = "获取本期内部调入数据..."
            End If
            GetToInBilltb()

            If Not lbMsg Is Nothing Then
                prsBar.Value = 7
                lbMsg.Text = "获取本期内部调出数据..."
            End If
            GetToOutBilltb()

            If Not lbMsg Is Nothing Then
                prsBar.Value = 8
                lbMsg.Text = "获取核算产品列表数据..."
            End If
            GetProductListtb()

            If Not lbMsg Is Nothing Then
                prsBar.Value = 9
                lbMsg.Text = "组织库存数据..."
            End If
            ' Rescales the bar so the loop below advances it once per product row.
            If Not prsBar Is Nothing Then
                prsBar.Value = 0
                prsBar.Maximum = ProductListtb.Rows.Count
            End If

            Dim pNo As String
            ' Each row gets six looked-up amounts, and CurrentStorage follows from the column
            ' expression. Example: last 10, in 5, out 3, used 1, transfer in 2 and transfer out 4
            ' gives 10+5-3-1+2-4 = 9. A product that has no row in a period table gets 0 for that
            ' amount.
            For Each dr As DataRow In ProductListtb.Rows
                pNo = dr.Item("No").ToString.Trim
                dr.Item("LastStorage") = LastNumber(pNo)
                dr.Item("InStorage") = InNumber(pNo)
                dr.Item("OutStorage") = OutNumber(pNo)
                dr.Item("UsedStorage") = ManufactureUsedNumber(pNo)
                dr.Item("ToInStorage") = ToInNumber(pNo)
                dr.Item("ToOutStorage") = ToOutNumber(pNo)
                If Not lbMsg Is Nothing Then
                    prsBar.Value += 1
                End If
            Next
            ' Commits the filled values so the rows report no pending changes.
            ProductListtb.AcceptChanges()
            If Not lbMsg Is Nothing Then
                lbMsg.Text = "统计完成..."
            End If
        Catch ex As Exception
            ' Errors raised by the period loaders end up here, so the product loop is skipped. The
            ' loader has already shown the same message once before raising it.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Gives results only after Start has run, because it needs the rows and the FullClassName
    ''' column that GetProductListtb adds. Before that the table has no rows and the loop does
    ''' nothing. Each row makes one Product.Share.GetFullClassName call on the shared connection,
    ''' with "\" as the separator argument.
    ''' </summary>
    Public Sub FillFullClassName()
        Try
            If Not prsBar Is Nothing Then
                prsBar.Value = 0
                prsBar.Maximum = ProductListtb.Rows.Count
            End If
            Dim cid As String
            For Each dr As DataRow In ProductListtb.Rows
                cid = dr.Item("ClassNo").ToString.Trim
                dr.Item("FullClassName") = Product.Share.GetFullClassName(cid, "\", mycls, objcnn)
                If Not lbMsg Is Nothing Then
                    prsBar.Value += 1
                End If
            Next
            ProductListtb.AcceptChanges()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Compares full DateTime values, so time of day counts. Example: with LastDate at midnight and
    ''' EndDate later that same day, StartDate is the next midnight, which lies after EndDate, so
    ''' the result is True.
    ''' </summary>
    Public Function IsDateError() As Boolean
        Dim bl As Boolean = False
        Try
            If StartDateValue <= EndDateValue Then
                bl = False
            Else
                bl = True
            End If
        Catch ex As Exception
            bl = True
        End Try
        Return bl
    End Function

    ''' <summary>
    ''' Turns the CurrentStorage values in ProductListtb into a stock point dated EndDate for this
    ''' department, so Start must already have run for the same BmNo and EndDate. The permission and
    ''' same-day exits return False.
    ''' </summary>
    Public Function SaveCurrentStorage() As Boolean
        Dim bl As Boolean = False
        Try
            If Not Share.isCanSaveAndDeleteStorage(myLogin, mycls, objcnn) Then
                MsgBox("您没有权限保存库存点。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            End If
            ' Only the day part is compared, as yyyy-MM-dd text, so any EndDate on the current day
            ' is refused whatever its time.
            If EndDate.ToString("yyyy-MM-dd") = mycls.GetCurrentServerDateTime.ToString("yyyy-MM-dd") Then
                MsgBox("为了保证数据的完整性，不能将当天的库存情况保存到库存点。" + vbCr + vbCr + _
                       "您可以先查询到昨天的库存再保存。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            End If
            ' Rows already saved for this department on EndDate are removed first, so saving again
            ' replaces the point instead of adding a second row per product. LastNumber reads only
            ' the first matching row. Errors in the delete are shown and logged inside it and then
            ' raised, so no insert runs.
            DeleteStorageOnEndDate()
            Dim pn As String
            Dim sqlstr As String
            Dim csm As Double
            For Each dr As DataRow In ProductListtb.Rows
                ' Zero amounts are not stored. LastNumber returns 0 for a product with no row, so
                ' the next count opens with the same value either way.
                If dr.Item("CurrentStorage") <> 0 Then
                    pn = dr.Item("No").ToString.Trim
                    csm = CDbl(dr.Item("CurrentStorage"))
                    ' The date is written as a date-only literal, so the stored Date has no time
                    ' part and GetLastDate later returns the start of EndDate's day.
                    sqlstr = "INSERT INTO b_StorageOfBm (Date, ProductNo, Storage, BmNo) VALUES " + _
                                  "(CONVERT(DATETIME, '" + EndDateValue.ToString("yyyy-MM-dd") + "'), " + _
                                  "@ProductNo," + _
                                  csm.ToString.Trim + " , " + _
                                  "@BmNo)"
                    objadp.InsertCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
                    objadp.InsertCommand.Parameters.AddWithValue("@ProductNo", pn.Trim)
                    objadp.InsertCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
                    objadp.InsertCommand.ExecuteNonQuery()
                End If
            Next
            ' True is returned only when every insert and the log call complete without an
            ' exception.
            bl = True
            mycls.WriteSqlLog(myLogin.UserName, Date.Now, _
                              "成功保存库存结算。统计的部门编号为［" + BmNoValue.Trim + "］，库存点在［" + EndDateValue.ToString("D") + "］。")
        Catch ex As Exception
            bl = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return bl
    End Function

    ''' <summary>
    ''' Removes this department's rows whose Date falls on EndDate's day, matched through
    ''' dbo.GetDateYYYYMMDD on both sides, and leaves rows on other days. It has no permission check
    ''' of its own; SaveCurrentStorage makes that check before calling it.
    ''' </summary>
    Public Sub DeleteStorageOnEndDate()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            sqlstr = "DELETE FROM b_StorageOfBm WHERE (dbo.GetDateYYYYMMDD(Date) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" + _
                        EndDateValue.ToString("yyyy-MM-dd") + "'))) AND (BmNo = @BmNo)"
            objadp.DeleteCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.DeleteCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
            objadp.DeleteCommand.ExecuteNonQuery()
            mycls.WriteSqlLog(myLogin.UserName, Date.Now, _
                              "为保存库存结算。删除部门编号为［" + BmNoValue.Trim + "］，库存点在［" + EndDateValue.ToString("D") + "］的库存信息。")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Works on the date and department passed in, not on this instance's EndDate or BmNo. Unlike
    ''' DeleteStorageOnEndDate, it catches its own errors and reports them through a False result.
    ''' </summary>
    Public Function DeleteStorageOnThisDate(ByVal DateStorate As DateTime, ByVal StorageBmNo As String) As Boolean
        DeleteStorageOnThisDate = False
        Try
            If Not Share.isCanSaveAndDeleteStorage(myLogin, mycls, objcnn) Then
                MsgBox("您没有权限删除库存点。", MsgBoxStyle.Exclamation, "提示窗口")
                Exit Function
            End If
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            sqlstr = "DELETE FROM b_StorageOfBm WHERE (dbo.GetDateYYYYMMDD(Date) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" + _
                        DateStorate.ToString("yyyy-MM-dd") + "'))) AND (BmNo = @BmNo)"
            objadp.DeleteCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.DeleteCommand.Parameters.AddWithValue("@BmNo", StorageBmNo.Trim)
            objadp.DeleteCommand.ExecuteNonQuery()
            DeleteStorageOnThisDate = True
            mycls.WriteSqlLog(myLogin.UserName, Date.Now, _
                              "删除库存点。部门编号为［" + StorageBmNo.Trim + "］，库存点在［" + DateStorate.ToString("D") + "］的库存信息。")
        Catch ex As Exception
            DeleteStorageOnThisDate = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Function


#Region "获取某个产品的本期入库"

    ''' <summary>
    ''' Failures are shown and logged here and then raised, so Start stops instead of counting
    ''' with whatever the table then holds.
    ''' </summary>
    Private Sub GetInBilltb()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            ' Item rows with no matching bill get NULL bill columns and fail the BmNo test, so
            ' only items of this department's bills count, and only bills that carry an
            ' AuditingDate and are dated StartDate through EndDate inclusive. GROUP BY gives one
            ' SumNumber per ProductNo.
            sqlstr = "SELECT dbo.c_InItems.ProductNo, SUM(dbo.c_InItems.Number) AS SumNumber FROM dbo.c_InBill RIGHT OUTER JOIN " + _
                        "dbo.c_InItems ON dbo.c_InBill.No = dbo.c_InItems.InBillNo WHERE (NOT (dbo.c_InBill.AuditingDate IS NULL)) AND " + _
                        "(dbo.c_InBill.BmNo = @BmNo) AND " + _
                        "(dbo.GetDateYYYYMMDD(dbo.c_InBill.Date) >= dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" + StartDateValue.ToString("yyyy-MM-dd") + "')) " + _
                        " AND dbo.GetDateYYYYMMDD(dbo.c_InBill.Date) <= dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" + EndDateValue.ToString("yyyy-MM-dd") + "'))) " + _
                        "GROUP BY dbo.c_InItems.ProductNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
            ' Clear keeps the columns from the first Fill but drops the rows, so a second Start
            ' refills the table rather than appending to it.
            If Not InBillTb Is Nothing Then
                InBillTb.Clear()
            End If
            objadp.Fill(InBillTb)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Filters the grouped table by ProductNo, so at most one row matches, and a product with no
    ''' audited in-bill items in the period gets 0. A DBNull SumNumber makes CDbl fail, which is
    ''' shown and logged and also gives 0.
    ''' </summary>
    Public Function InNumber(ByVal ProductNo As String) As Double
        InNumber = 0
        Try
            Dim drlst() As DataRow = InBillTb.Select("ProductNo='" + ProductNo.Trim + "'")
            If InBillTb.Select("ProductNo='" + ProductNo.Trim + "'").Length > 0 Then
                InNumber = CDbl(drlst(0).Item("SumNumber"))
            Else
                InNumber = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            InNumber = 0
        End Try
    End Function
#End Region


#Region "获取某个产品的本期出库"

    Private Sub GetOutBilltb()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            ' Same shape as the in-bill query, over c_OutBill and c_OutItems, and filtered on the
            ' bill's BmNo.
            sqlstr = "SELECT dbo.c_OutItems.ProductNo, SUM(dbo.c_OutItems.Number) AS SumNumber FROM dbo.c_OutBill RIGHT OUTER JOIN " + _
                        "dbo.c_OutItems ON dbo.c_OutBill.No = dbo.c_OutItems.OutBillNo WHERE (NOT (dbo.c_OutBill.AuditingDate IS NULL)) AND " + _
                        "(dbo.c_OutBill.BmNo = @BmNo) AND " + _
                        "(dbo.GetDateYYYYMMDD(dbo.c_OutBill.Date)  >= dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" + StartDateValue.ToString("yyyy-MM-dd") + "'))" + _
                        " AND dbo.GetDateYYYYMMDD(dbo.c_OutBill.Date)  <= dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" + EndDateValue.ToString("yyyy-MM-dd") + "'))) " + _
                        "GROUP BY dbo.c_OutItems.ProductNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
            If Not OutBillTb Is Nothing Then
                OutBillTb.Clear()
            End If
            objadp.Fill(OutBillTb)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Gives the period's out-bill total for ProductNo, or 0 when the product has no row;
    ''' CurrentStorage subtracts it.
    ''' </summary>
    Public Function OutNumber(ByVal ProductNo As String) As Double
        OutNumber = 0
        Try
            Dim drlst() As DataRow = OutBillTb.Select("ProductNo='" + ProductNo.Trim + "'")
            If OutBillTb.Select("ProductNo='" + ProductNo.Trim + "'").Length > 0 Then
                OutNumber = CDbl(drlst(0).Item("SumNumber"))
            Else
                OutNumber = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            OutNumber = 0
        End Try
    End Function
#End Region

#Region "获取某个产品的本期生产领用"

    Private Sub GetManufatureUsedtb()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            ' Counts items on audited d_ManufactureUsedProduct records whose SenderBmNo is this
            ' department, so the department is the giving side here.
            sqlstr = "SELECT dbo.d_ManufactureUsedItems.ProductNo, SUM(dbo.d_ManufactureUsedItems.Number) AS SumNumber " + _
                        "FROM dbo.d_ManufactureUsedProduct RIGHT OUTER JOIN dbo.d_ManufactureUsedItems ON " + _
                        "dbo.d_ManufactureUsedProduct.No = dbo.d_ManufactureUsedItems.UsedNo WHERE (NOT " + _
                        "(dbo.d_ManufactureUsedProduct.AuditingDate IS NULL)) AND (dbo.d_ManufactureUsedProduct.SenderBmNo = @BmNo) AND  " + _
                        "(dbo.GetDateYYYYMMDD(dbo.d_ManufactureUsedProduct.Date) >= dbo.GetDateYYYYMMDD(CONVERT(DATETIME,'" + StartDateValue.ToString("yyyy-MM-dd") + "')) " + _
                        "AND  dbo.GetDateYYYYMMDD(dbo.d_ManufactureUsedProduct.Date) <= dbo.GetDateYYYYMMDD(CONVERT(DATETIME,  '" + EndDateValue.ToString("yyyy-MM-dd") + "')))" + _
                        " GROUP BY dbo.d_ManufactureUsedItems.ProductNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
            If Not ManufactureUsedTb Is Nothing Then
                ManufactureUsedTb.Clear()
            End If
            objadp.Fill(ManufactureUsedTb)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Gives 0 when the product has no row; CurrentStorage subtracts this amount.
    ''' </summary>
    Public Function ManufactureUsedNumber(ByVal ProductNo As String) As Double
        ManufactureUsedNumber = 0
        Try
            Dim drlst() As DataRow = ManufactureUsedTb.Select("ProductNo='" + ProductNo.Trim + "'")
            If ManufactureUsedTb.Select("ProductNo='" + ProductNo.Trim + "'").Length > 0 Then
                ManufactureUsedNumber = CDbl(drlst(0).Item("SumNumber"))
            Else
                ManufactureUsedNumber = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            ManufactureUsedNumber = 0
        End Try
    End Function
#End Region

#Region "获取某个产品的本期内部调出"

    Private Sub GetToOutBilltb()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            ' Uses the same c_ToBill and c_ToItems tables as GetToInBilltb but matches SenderBmNo.
            ' A transfer between two departments therefore counts as out for the sender and as in
            ' for the receiver.
            sqlstr = "SELECT dbo.c_ToItems.ProductNo, SUM(dbo.c_ToItems.Number) AS SumNumber FROM dbo.c_ToBill RIGHT OUTER JOIN " + _
                        "dbo.c_ToItems ON dbo.c_ToBill.No = dbo.c_ToItems.ToBillNo WHERE (NOT (dbo.c_ToBill.AuditingDate IS NULL)) AND " + _
                        "(dbo.c_ToBill.SenderBmNo = @BmNo) AND " + _
                        "(dbo.GetDateYYYYMMDD(dbo.c_ToBill.Date)  >= dbo.GetDateYYYYMMDD(CONVERT(DATETIME,'" + StartDateValue.ToString("yyyy-MM-dd") + "'))" + _
                        " AND dbo.GetDateYYYYMMDD(dbo.c_ToBill.Date)  <= dbo.GetDateYYYYMMDD(CONVERT(DATETIME,'" + EndDateValue.ToString("yyyy-MM-dd") + "'))) " + _
                        "GROUP BY dbo.c_ToItems.ProductNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
            If Not ToOutBillTb Is Nothing Then
                ToOutBillTb.Clear()
            End If
            objadp.Fill(ToOutBillTb)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Gives 0 when the product has no row; CurrentStorage subtracts this amount.
    ''' </summary>
    Public Function ToOutNumber(ByVal ProductNo As String) As Double
        ToOutNumber = 0
        Try
            Dim drlst() As DataRow = ToOutBillTb.Select("ProductNo='" + ProductNo.Trim + "'")
            If ToOutBillTb.Select("ProductNo='" + ProductNo.Trim + "'").Length > 0 Then
                ToOutNumber = CDbl(drlst(0).Item("SumNumber"))
            Else
                ToOutNumber = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            ToOutNumber = 0
        End Try
    End Function
#End Region

#Region "获取某个产品的本期内部调入"

    Private Sub GetToInBilltb()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            ' Matches ReceiveBmNo, the receiving side of the same transfer bills that
            ' GetToOutBilltb counts for the sender.
            sqlstr = "SELECT dbo.c_ToItems.ProductNo, SUM(dbo.c_ToItems.Number) AS SumNumber FROM dbo.c_ToBill RIGHT OUTER JOIN " + _
                        "dbo.c_ToItems ON dbo.c_ToBill.No = dbo.c_ToItems.ToBillNo WHERE (NOT (dbo.c_ToBill.AuditingDate IS NULL)) AND " + _
                        "(dbo.c_ToBill.ReceiveBmNo = @BmNo) AND " + _
                        "(dbo.GetDateYYYYMMDD(dbo.c_ToBill.Date)  >= dbo.GetDateYYYYMMDD(CONVERT(DATETIME,'" + StartDateValue.ToString("yyyy-MM-dd") + "'))" + _
                        " AND dbo.GetDateYYYYMMDD(dbo.c_ToBill.Date)  <= dbo.GetDateYYYYMMDD(CONVERT(DATETIME,'" + EndDateValue.ToString("yyyy-MM-dd") + "'))) " + _
                        "GROUP BY dbo.c_ToItems.ProductNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
            If Not ToInBillTb Is Nothing Then
                ToInBillTb.Clear()
            End If
            objadp.Fill(ToInBillTb)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Gives 0 when the product has no row; CurrentStorage adds this amount.
    ''' </summary>
    Public Function ToInNumber(ByVal ProductNo As String) As Double
        ToInNumber = 0
        Try
            Dim drlst() As DataRow = ToInBillTb.Select("ProductNo='" + ProductNo.Trim + "'")
            If ToInBillTb.Select("ProductNo='" + ProductNo.Trim + "'").Length > 0 Then
                ToInNumber = CDbl(drlst(0).Item("SumNumber"))
            Else
                ToInNumber = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            ToInNumber = 0
        End Try
    End Function
#End Region

    Private Sub GetProductListtb()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            ' Lists every product regardless of department. The left joins keep products that have
            ' no b_dw or b_ProductClass row, with NULL names, and the ordering by ClassNo then No
            ' keeps each class's products together.
            sqlstr = "SELECT b_Product.No, b_Product.ProductName, b_dw.dwName, b_Product.ClassNo, " + _
                    "b_ProductClass.ClassName FROM b_Product LEFT OUTER JOIN b_dw ON " + _
                    "b_Product.DwNo = b_dw.dwNO LEFT OUTER JOIN b_ProductClass ON " + _
                    "b_Product.ClassNo = b_ProductClass.ClassNo" + _
                    " ORDER BY b_Product.ClassNo, b_Product.No"
            objadp.SelectCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            If Not ProductListtb Is Nothing Then
                ProductListtb.Clear()
            End If
            objadp.Fill(ProductListtb)
            ' Columns are added only when absent, because Clear keeps them and adding a second
            ' column with the same name would throw on the next Start.
            If Not ProductListtb.Columns.Contains("FullClassName") Then
                Dim FullClassNameCol As New DataColumn("FullClassName", GetType(String))
                FullClassNameCol.MaxLength = 500
                ProductListtb.Columns.Add(FullClassNameCol)
            End If
            If Not ProductListtb.Columns.Contains("LastStorage") Then
                Dim LastStorageCol As New DataColumn("LastStorage", GetType(Double))
                ProductListtb.Columns.Add(LastStorageCol)
            End If
            If Not ProductListtb.Columns.Contains("InStorage") Then
                Dim InStorageCol As New DataColumn("InStorage", GetType(Double))
                ProductListtb.Columns.Add(InStorageCol)
            End If
            If Not ProductListtb.Columns.Contains("OutStorage") Then
                Dim OutStorageCol As New DataColumn("OutStorage", GetType(Double))
                ProductListtb.Columns.Add(OutStorageCol)
            End If
            If Not ProductListtb.Columns.Contains("UsedStorage") Then
                Dim UsedStorageCol As New DataColumn("UsedStorage", GetType(Double))
                ProductListtb.Columns.Add(UsedStorageCol)
            End If
            If Not ProductListtb.Columns.Contains("ToInStorage") Then
                Dim ToInStorageCol As New DataColumn("ToInStorage", GetType(Double))
                ProductListtb.Columns.Add(ToInStorageCol)
            End If
            If Not ProductListtb.Columns.Contains("ToOutStorage") Then
                Dim ToOutStorageCol As New DataColumn("ToOutStorage", GetType(Double))
                ProductListtb.Columns.Add(ToOutStorageCol)
            End If
            If Not ProductListtb.Columns.Contains("CurrentStorage") Then
                Dim CurrentStorageCol As New DataColumn("CurrentStorage", GetType(Double))
                ' The DataTable evaluates this expression when the column is read. If any operand
                ' is DBNull the result is DBNull, so all six amounts must be written to a row
                ' before it has a value.
                CurrentStorageCol.Expression = " LastStorage + InStorage - OutStorage - UsedStorage + ToInStorage - ToOutStorage "
                ProductListtb.Columns.Add(CurrentStorageCol)
            End If
        Catch ex As Exception
            ' This failure is not raised, so Start goes on to the product loop with whatever rows
            ' the table then holds.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the computed CurrentStorage by product No from ProductListtb, so it has a value only
    ''' after Start. A product not in the list gives 0.
    ''' </summary>
    Public Function CurrentNumber(ByVal ProductNo As String) As Double
        CurrentNumber = 0
        Try
            Dim drlst() As DataRow = ProductListtb.Select("No='" + ProductNo.Trim + "'")
            If ProductListtb.Select("No='" + ProductNo.Trim + "'").Length > 0 Then
                CurrentNumber = CDbl(drlst(0).Item("CurrentStorage"))
            Else
                CurrentNumber = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            CurrentNumber = 0
        End Try
    End Function
#Region "获取某个产品的上期库存数"
    Private Sub GetLastStorageTb()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            ' Reads the stored point on LastDate's day for this department. Unlike the period
            ' queries, these rows are not grouped.
            sqlstr = "SELECT ProductNo, Storage FROM b_StorageOfBm WHERE (dbo.GetDateYYYYMMDD(Date) = dbo.GetDateYYYYMMDD(CONVERT(DATETIME, '" + _
                       LastDateValue.ToString("yyyy-MM-dd") + "'))) AND (BmNo = @BmNo)"
            objadp.SelectCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
            If Not LastStorageTb Is Nothing Then
                LastStorageTb.Clear()
            End If
            objadp.Fill(LastStorageTb)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the opening amount for CurrentStorage, or 0 when no stored row on LastDate's day
    ''' matches ProductNo.
    ''' </summary>
    Public Function LastNumber(ByVal ProductNo As String) As Double
        LastNumber = 0
        Try
            Dim drlst() As DataRow = LastStorageTb.Select("ProductNo='" + ProductNo.Trim + "'")
            If LastStorageTb.Select("ProductNo='" + ProductNo.Trim + "'").Length > 0 Then
                LastNumber = CDbl(drlst(0).Item("Storage"))
            Else
                LastNumber = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            LastNumber = 0
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Assigns through the LastDate property, so StartDate moves with it. On failure the error is
    ''' shown and logged and LastDate is left unchanged.
    ''' </summary>
    Public Sub GetLastDate()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = Cnntxt
                objcnn.Open()
            End If
            Dim sqlstr As String
            sqlstr = " select max(Date) as Date " + _
                     "From b_StorageOfBm where BmNo=@BmNo"
            objadp.SelectCommand = New SqlClient.SqlCommand(sqlstr, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@BmNo", BmNoValue.Trim)
            Dim Lasttb As New DataTable
            objadp.Fill(Lasttb)
            ' MAX without GROUP BY yields exactly one row, NULL when the department has no stored
            ' point, so Rows(0) exists. In the NULL case LastDate falls back to the fixed date in
            ' the code, and the first count covers bills from the day after it.
            If Lasttb.Rows(0).Item("Date") Is DBNull.Value Then
                LastDate = New Date(2000, 1, 1)
            Else
                LastDate = CDate(Lasttb.Rows(0).Item("Date"))
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
