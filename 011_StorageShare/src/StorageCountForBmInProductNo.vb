' Works out the stock on hand of one product for one department, or for every department when the
' department number is "ALL", as of an end date. Five private queries each sum the Number column
' of audited document lines dated on or before EndDate: receipts, issues, production usage, and
' transfers out and in. StorageNumber combines the five sums. All queries share one
' caller-supplied connection, which is opened on first use when closed, and one data adapter, so
' they run one after another. Set the values through the constructor or CountSet before calling
' StorageNumber.
Imports Meclass

Public Class StorageCountForBmInProductNo


    ''' <summary>
    ''' Borrowed from the caller and kept by reference. Each query opens it only when its State is
    ''' Closed. Nothing in this class closes it, so it stays open between calls.
    ''' </summary>
    Private objcnn As SqlClient.SqlConnection
    Private mycls As Meclass.MeClass
    Private myLogin As Meclass.Share.Login
    ''' <summary>
    ''' Shared by all five queries. Each query replaces SelectCommand before calling Fill, so a
    ''' query never reuses another query's command text.
    ''' </summary>
    Private objadp As New SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Holds a department number, or "ALL" in any letter case to drop the department filter. Stored
    ''' already trimmed.
    ''' </summary>
    Private BmNoValue As String
    Private ProductNoValue As String
    Private EndDateValue As Date

    ''' <summary>
    ''' Keeps references to the caller's login, helper and connection, and stores trimmed copies of
    ''' the strings. A Nothing department or product string throws here, because Trim is called on
    ''' it.
    ''' </summary>
    Public Sub New(ByVal BmNoString As String, _
                   ByVal ProductNoString As String, _
                   ByVal EndDatedt As Date, _
                   ByRef LoginInformation As Meclass.Share.Login, _
                   ByRef meClassObj As Meclass.MeClass, _
                   ByRef c As SqlClient.SqlConnection)


        objcnn = c
        mycls = meClassObj
        myLogin = LoginInformation

        BmNoValue = BmNoString.Trim
        ProductNoValue = ProductNoString.Trim
        EndDateValue = EndDatedt
    End Sub

    ''' <summary>
    ''' Points an existing instance at another department, product or date without building a new
    ''' object. The next StorageNumber call reads the new values.
    ''' </summary>
    Public Sub CountSet(ByVal BmNoString As String, _
                        ByVal ProductNoString As String, _
                        ByVal EndDatedt As Date)
        BmNoValue = BmNoString.Trim
        ProductNoValue = ProductNoString.Trim
        EndDateValue = EndDatedt
    End Sub

    ReadOnly Property BmNo() As String
        Get
            Return BmNoValue.Trim

        End Get
    End Property

    ReadOnly Property ProductNo() As String
        Get
            Return ProductNoValue.Trim

        End Get
    End Property

    ReadOnly Property EndDate() As Date
        Get
            Return EndDateValue
        End Get
    End Property

    ''' <summary>
    ''' Receipt total. Sums c_InItems.Number over lines whose c_InBill has a non-null AuditingDate
    ''' and a Date not after EndDate. Both dates are compared after passing through
    ''' dbo.GetDateYYYYMMDD.
    ''' </summary>
    Private Function InNumber() As Double

        Dim dblValue As Double = 0.0
        Try


            ' Any state other than Closed leaves the connection as it is. The connection string is
            ' taken from the helper's SqlCnnTxt just before Open.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If

            Dim strSQL As String = String.Empty


            ' The department is trimmed and upper-cased first, so "all" or " All " also selects
            ' the query without a department condition.
            If BmNo.Trim.ToUpper = "ALL" Then
                ' EndDate is written into the SQL text as a "yyyy-MM-dd" literal and read back
                ' with CONVERT style 102. Only the product and department travel as parameters.
                strSQL = "SELECT SUM(c_InItems.Number) AS SumNumber, " & _
                                "c_InItems.ProductNo FROM c_InItems LEFT " & _
                                "OUTER JOIN c_InBill ON c_InItems.InBillNo = c_InBill.No " & _
                                "WHERE (c_InItems.ProductNo = @ProductNo" & _
                                        ") AND (NOT (c_InBill.AuditingDate IS NULL)) " & _
                                "and (dbo.GetDateYYYYMMDD(c_InBill.Date)<=dbo.GetDateYYYYMMDD( " & _
                                         "CONVERT(DATETIME, '" & EndDate.ToString("yyyy-MM-dd") & "', 102))) " & _
                                         "GROUP BY c_InItems.ProductNo"

            Else
                ' Same query with an extra condition that keeps only bills whose BmNo equals the
                ' department.
                strSQL = "SELECT SUM(c_InItems.Number) AS SumNumber, " & _
                                "c_InItems.ProductNo FROM c_InItems LEFT " & _
                                "OUTER JOIN c_InBill ON c_InItems.InBillNo = c_InBill.No " & _
                                "WHERE (c_InItems.ProductNo = @ProductNo" & _
                                        ") AND (NOT (c_InBill.AuditingDate IS NULL)) " & _
                                "AND (c_InBill.BmNo = @BmNo" & _
                                ") and (dbo.GetDateYYYYMMDD(c_InBill.Date)<=dbo.GetDateYYYYMMDD( " & _
                                        "CONVERT(DATETIME, '" & EndDate.ToString("yyyy-MM-dd") & "', 102))) " & _
                                        "GROUP BY c_InItems.ProductNo"
            End If


            Dim cmd As New SqlClient.SqlCommand(strSQL, objcnn)
            ' AddWithValue infers the SQL type from the .NET value, which here is a trimmed
            ' String.
            cmd.Parameters.AddWithValue("@ProductNo", ProductNo)
            cmd.Parameters.AddWithValue("@BmNo", BmNo)
            objadp.SelectCommand = cmd
            Dim dt As New DataTable
            objadp.Fill(dt)

            ' No matching items gives zero rows and so 0. If every matching Number is NULL, SUM
            ' returns DBNull, which also gives 0.
            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0).Item("SumNumber")) Then
                ' The WHERE clause fixes a single ProductNo and the query groups by ProductNo, so
                ' at most one row comes back. That row's SumNumber is the whole total.
                dblValue = CDbl(dt.Rows(0).Item("SumNumber"))
            Else
                dblValue = 0.0
            End If


        Catch ex As Exception
            ' A failing part returns NaN instead of throwing. StorageNumber then adds it to the
            ' other parts, so its total is NaN too, and the failure is shown in the message box and the log.
            dblValue = Double.NaN
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return dblValue

    End Function

    ''' <summary>
    ''' Issue total, subtracted in StorageNumber. Built like InNumber but over c_OutItems joined to
    ''' c_OutBill through OutBillNo.
    ''' </summary>
    Private Function OutNumber() As Double
        Dim dblValue As Double = 0.0
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If

            Dim strSQL As String = String.Empty


            If BmNo.Trim.ToUpper = "ALL" Then
                strSQL = "SELECT SUM(c_OutItems.Number) AS SumNumber, c_OutItems.ProductNo " & _
                          "FROM c_OutItems LEFT OUTER JOIN c_OutBill ON " & _
                              "c_OutItems.OutBillNo = c_OutBill.No WHERE " & _
                              "(c_OutItems.ProductNo = @ProductNo" & _
                              ") AND (NOT (c_OutBill.AuditingDate IS NULL)) " & _
                                "and (dbo.GetDateYYYYMMDD(c_OutBill.Date)<=dbo.GetDateYYYYMMDD( " & _
                                       "CONVERT(DATETIME, '" & EndDate.ToString("yyyy-MM-dd") & "', 102))) " & _
                                       "GROUP BY c_OutItems.ProductNo"

            Else
                ' The department condition here is on c_OutBill.BmNo, the same column name the
                ' receipt query uses on its own bill table.
                strSQL = "SELECT SUM(c_OutItems.Number) AS SumNumber, c_OutItems.ProductNo " & _
                               "FROM c_OutItems LEFT OUTER JOIN c_OutBill ON " & _
                                   "c_OutItems.OutBillNo = c_OutBill.No WHERE " & _
                                   "(c_OutItems.ProductNo = @ProductNo" & _
                                   ") AND (NOT (c_OutBill.AuditingDate IS NULL)) " & _
                                   "AND (c_OutBill.BmNo = @BmNo" & _
                                   ") and (dbo.GetDateYYYYMMDD(c_OutBill.Date)<=dbo.GetDateYYYYMMDD( " & _
                                        "CONVERT(DATETIME, '" & EndDate.ToString("yyyy-MM-dd") & "', 102))) " & _
                                        "GROUP BY c_OutItems.ProductNo"

            End If

            Dim cmd As New SqlClient.SqlCommand(strSQL, objcnn)
            cmd.Parameters.AddWithValue("@ProductNo", ProductNo)
            cmd.Parameters.AddWithValue("@BmNo", BmNo)
            objadp.SelectCommand = cmd
            Dim dt As New DataTable
            objadp.Fill(dt)

            ' Zero rows or a NULL sum both give 0, as in InNumber.
            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0).Item("SumNumber")) Then
                dblValue = CDbl(dt.Rows(0).Item("SumNumber"))
            Else
                dblValue = 0.0
            End If

        Catch ex As Exception
            ' Same failure handling as InNumber: NaN is returned, a message box is shown and the
            ' error is logged.
            dblValue = Double.NaN
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return dblValue

    End Function

    ''' <summary>
    ''' Production usage total, subtracted in StorageNumber. Lines in d_ManufactureUsedItems join
    ''' their header through UsedNo, and only audited headers dated on or before EndDate count.
    ''' </summary>
    Private Function ManufactureUsedNumber() As Double
        Dim dblValue As Double = 0.0
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If

            Dim strSQL As String = String.Empty


            If BmNo.Trim.ToUpper = "ALL" Then
                strSQL = "SELECT SUM(d_ManufactureUsedItems.Number) AS SumNumber, " & _
                          "d_ManufactureUsedItems.ProductNo FROM " & _
                          "d_ManufactureUsedItems LEFT OUTER JOIN d_ManufactureUsedProduct " & _
                          "ON d_ManufactureUsedItems.UsedNo = d_ManufactureUsedProduct.No " & _
                          "WHERE (NOT (d_ManufactureUsedProduct.AuditingDate IS NULL)) " & _
                          "AND (d_ManufactureUsedItems.ProductNo = @ProductNo" & _
                           ") and (dbo.GetDateYYYYMMDD(d_ManufactureUsedProduct.Date)<=dbo.GetDateYYYYMMDD( " & _
                                        "CONVERT(DATETIME, '" & EndDate.ToString("yyyy-MM-dd") & "', 102))) " & _
                          "GROUP BY d_ManufactureUsedItems.ProductNo"

            Else
                ' Here the department is matched against the header's SenderBmNo, not a BmNo
                ' column.
                strSQL = "SELECT SUM(d_ManufactureUsedItems.Number) AS SumNumber, " & _
                         "d_ManufactureUsedItems.ProductNo FROM " & _
                         "d_ManufactureUsedItems LEFT OUTER JOIN d_ManufactureUsedProduct " & _
                         "ON d_ManufactureUsedItems.UsedNo = d_ManufactureUsedProduct.No " & _
                         "WHERE (NOT (d_ManufactureUsedProduct.AuditingDate IS NULL)) " & _
                         "AND (d_ManufactureUsedItems.ProductNo = @ProductNo" & _
                          ") AND (d_ManufactureUsedProduct.SenderBmNo = @BmNo" & _
                          ") and (dbo.GetDateYYYYMMDD(d_ManufactureUsedProduct.Date)<=dbo.GetDateYYYYMMDD( " & _
                                        "CONVERT(DATETIME, '" & EndDate.ToString("yyyy-MM-dd") & "', 102))) " & _
                               "GROUP BY d_ManufactureUsedItems.ProductNo"
            End If


            Dim cmd As New SqlClient.SqlCommand(strSQL, objcnn)
            cmd.Parameters.AddWithValue("@ProductNo", ProductNo)
            cmd.Parameters.AddWithValue("@BmNo", BmNo)
            objadp.SelectCommand = cmd
            Dim dt As New DataTable
            objadp.Fill(dt)

            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0).Item("SumNumber")) Then
                dblValue = CDbl(dt.Rows(0).Item("SumNumber"))
            Else
                dblValue = 0.0
            End If


        Catch ex As Exception
            ' A failure here makes StorageNumber's total NaN, like the other parts.
            dblValue = Double.NaN
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return dblValue

    End Function

    '调拨出库的数量
    Private Function ToOutNumber() As Double
        ' Issues from transfer documents, subtracted in StorageNumber. Only transfers sent by the
        ' department are counted.
        Dim dblValue As Double = 0.0
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If

            Dim strSQL As String = String.Empty

            '调拨部门为“全部部门”时，不做统计，直接返回0.00
            If BmNo.Trim.ToUpper = "ALL" Then
                ' With every department included, each audited transfer line would be counted once
                ' as sent and once as received. The out and in totals would be equal and cancel in
                ' StorageNumber, so both functions return 0 without querying.
                dblValue = 0.0
                ' Exit Try jumps past the query to the Return below, with dblValue still 0.
                Exit Try
            End If

            ' Reads the same c_ToItems/c_ToBill rows as ToInNumber and differs only in filtering
            ' on SenderBmNo instead of ReceiveBmNo.
            strSQL = "SELECT c_ToItems.ProductNo, " & _
                         "SUM(c_ToItems.Number) AS SumNumber " & _
                          "FROM c_ToItems LEFT OUTER JOIN " & _
                          "c_ToBill ON c_ToItems.ToBillNo = c_ToBill.No " & _
                          "WHERE (c_ToItems.ProductNo = @ProductNo) AND " & _
                                  "(NOT (c_ToBill.AuditingDate IS NULL)) AND " & _
                                  "(c_ToBill.SenderBmNo = @BmNo) " & _
                                   "and (dbo.GetDateYYYYMMDD(c_ToBill.Date)<=dbo.GetDateYYYYMMDD( " & _
                                        "CONVERT(DATETIME, '" & EndDate.ToString("yyyy-MM-dd") & "', 102))) " & _
                                  "GROUP BY c_ToItems.ProductNo"


            Dim cmd As New SqlClient.SqlCommand(strSQL, objcnn)
            cmd.Parameters.AddWithValue("@ProductNo", ProductNo)
            cmd.Parameters.AddWithValue("@BmNo", BmNo)
            objadp.SelectCommand = cmd
            Dim dt As New DataTable
            objadp.Fill(dt)

            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0).Item("SumNumber")) Then
                dblValue = CDbl(dt.Rows(0).Item("SumNumber"))
            Else
                dblValue = 0.0
            End If
        Catch ex As Exception
            dblValue = Double.NaN
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return dblValue
    End Function

    '调拨入库的数量
    Private Function ToInNumber() As Double
        ' Receipts from transfer documents, added in StorageNumber. Counts audited transfer lines
        ' whose ReceiveBmNo is the department, dated on or before EndDate.
        Dim dblValue As Double = 0.0
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If

            Dim strSQL As String = String.Empty

            '调拨部门为“全部部门”时，不做统计，直接返回0.00
            If BmNo.Trim.ToUpper = "ALL" Then
                ' Returns 0 for "ALL", matching ToOutNumber, so the net transfer effect over all
                ' departments is zero.
                dblValue = 0.0
                Exit Try
            End If

            strSQL = "SELECT c_ToItems.ProductNo, " & _
                         "SUM(c_ToItems.Number) AS SumNumber " & _
                          "FROM c_ToItems LEFT OUTER JOIN " & _
                          "c_ToBill ON c_ToItems.ToBillNo = c_ToBill.No " & _
                          "WHERE (c_ToItems.ProductNo = @ProductNo) AND " & _
                                  "(NOT (c_ToBill.AuditingDate IS NULL)) AND " & _
                                  "(c_ToBill.ReceiveBmNo = @BmNo) " & _
                                   "and (dbo.GetDateYYYYMMDD(c_ToBill.Date)<=dbo.GetDateYYYYMMDD( " & _
                                        "CONVERT(DATETIME, '" & EndDate.ToString("yyyy-MM-dd") & "', 102))) " & _
                                  "GROUP BY c_ToItems.ProductNo"


            Dim cmd As New SqlClient.SqlCommand(strSQL, objcnn)
            cmd.Parameters.AddWithValue("@ProductNo", ProductNo)
            cmd.Parameters.AddWithValue("@BmNo", BmNo)
            objadp.SelectCommand = cmd
            Dim dt As New DataTable
            objadp.Fill(dt)

            ' A department that received no audited transfers of the product gets 0, not NaN.
            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0).Item("SumNumber")) Then
                dblValue = CDbl(dt.Rows(0).Item("SumNumber"))
            Else
                dblValue = 0.0
            End If
        Catch ex As Exception
            dblValue = Double.NaN
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return dblValue
    End Function

    '库存数量=入库数量-出库数量-生产耗用数量+调拨入库数量-调拨出库数量
    Public Function StorageNumber() As Double

        ' Worked example: receipts 100, issues 30, production use 20, transfers in 15 and
        ' transfers out 5 give 100 - 30 - 20 + 15 - 5 = 60.
        Dim dblValue As Double = 0.0

        Try

            ' The parts run left to right, each on the shared connection and adapter. Each part
            ' catches its own exceptions and returns NaN, so one failing part shows its own
            ' message box and makes the whole result NaN.
            dblValue = InNumber() - OutNumber() - ManufactureUsedNumber() + ToInNumber() - ToOutNumber()

        Catch ex As Exception
            ' Only an exception that escapes a part's own handler reaches this point, for example
            ' one raised while that part is logging. In that case the result is 0 rather than NaN.
            dblValue = 0.0
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

        Return dblValue
    End Function


End Class
