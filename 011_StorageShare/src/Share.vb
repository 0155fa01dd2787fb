' Shared helpers for stock queries, each taking an application helper object and a SQL connection.
' Every data method opens the connection with the helper's connection text only when it is closed,
' and never closes it. Errors are written through the helper's ErrWriteToFile.
' GetStorageUpperLowTable joins the product limits with current stock and fills the excess and
' shortfall columns from them.
Imports System.Data.SqlClient
Public Class Share
    ''' <summary>
    ''' 取最后编制的库存表
    ''' </summary>
    ''' <param name="BmNo">部门编号</param>
    ''' <param name="meClassObj">打开的数据室</param>
    ''' <param name="c">数据连接窗口</param>
    ''' <returns>返回库存数据表</returns>
    ''' <remarks>创建：2007.10.15.上午.</remarks>
    Public Shared Function GetLastStorageTable(ByVal BmNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As System.Data.SqlClient.SqlConnection) As System.Data.DataTable
        ' The ByRef arguments are only copied to locals. Neither the helper nor the connection is
        ' replaced.
        Dim meclass0 As Meclass.MeClass = meClassObj
        Dim cnn As SqlConnection = c
        Dim scnn As String = meclass0.SqlCnnTxt
        Dim da As New SqlDataAdapter
        Dim dt As New DataTable

        Try
            ' Any state other than Closed leaves the connection as it is, so an already open
            ' connection is reused.
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = scnn
                cnn.Open()
            End If

            ' Dates come back distinct and newest first, so row 0 holds the latest stock point for
            ' the department.
            Dim sss As String = "SELECT DISTINCT Date AS 库存点时间 FROM b_StorageOfBm WHERE (BmNo = @BmNo) order by Date desc "

            da.SelectCommand = New SqlClient.SqlCommand(sss, cnn)
            ' The department number is trimmed before binding, so padded codes still match.
            da.SelectCommand.Parameters.AddWithValue("@BmNo", BmNo.Trim)
            da.Fill(dt)
        Catch ex As Exception
            ' On failure the user sees a message box and the error is logged. The returned table
            ' is then empty or partly filled.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meclass0.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' 取用户是否有盘点库存权限
    ''' </summary>
    ''' <param name="LoginInformation">登录信息实例</param>
    ''' <returns>为真是有权限；否则没有权限</returns>
    ''' <remarks>创建：20090115.</remarks>
    Public Shared Function isCanSaveAndDeleteStorage(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As System.Data.SqlClient.SqlConnection)
        ' The return type is undeclared, so the function returns a Boolean boxed as Object.
        Dim MyPower As Boolean = False
        Dim meclass0 As Meclass.MeClass = meClassObj
        Dim lg As Meclass.Share.Login = LoginInformation
        Dim cnn As SqlConnection = c
        Try
            ' Only the login's "StorageCount" right is checked. meClassObj and c play no part in
            ' the result.
            If lg.Impower("StorageCount") = True Then
                MyPower = True
                Return MyPower
            Else
                MyPower = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ' An exception here counts as no permission. It is shown to the user but not logged.
            MyPower = False
        End Try
        Return MyPower
    End Function

    ''' <summary>
    ''' 产品的库存上限
    ''' </summary>
    ''' <param name="ProductNo">产品编号</param>
    ''' <param name="meClassObj">程序的方法类实例</param>
    ''' <param name="c">数据库连接实例</param>
    ''' <returns>成功返回库存上限，不成功返回负数,如果返回-1，无上限值，-2,程序出错</returns>
    ''' <remarks></remarks>
    Public Shared Function StorageUpper(ByVal ProductNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As System.Data.SqlClient.SqlConnection) As Double
        ' Result codes are -1 when no property row exists and -2 when any error occurs. A stored
        ' limit that is itself negative cannot be told apart from these codes.
        Dim StorageUpperNum As Double = -1
        Dim MeClass0 As Meclass.MeClass = meClassObj
        Dim Cnn0 As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim dt As New DataTable

        Try
            If Cnn0.State = ConnectionState.Closed Then
                Cnn0.ConnectionString = MeClass0.SqlCnnTxt
                Cnn0.Open()
            End If
            Dim sc As String = "select StorageUpper from b_ProductProperty where ProductNo =@ProductNo"
            da.SelectCommand = New SqlCommand(sc, Cnn0)
            da.SelectCommand.Parameters.AddWithValue("@ProductNo", ProductNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' Only the first matching row is used. A NULL StorageUpper makes CDbl throw, which
                ' yields -2 rather than -1.
                StorageUpperNum = CDbl(dt.Rows(0)("StorageUpper"))
            Else
                StorageUpperNum = -1
            End If

        Catch ex As Exception
            StorageUpperNum = -2
            MeClass0.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
        Return StorageUpperNum
    End Function


    ''' <summary>
    ''' 产品的库存下限
    ''' </summary>
    ''' <param name="ProductNo">产品编号</param>
    ''' <param name="meClassObj">程序的方法类实例</param>
    ''' <param name="c">数据库连接实例</param>
    ''' <returns>成功返回库存下限，不成功返回负数,如果返回-1，无下限值，-2,程序出错</returns>
    ''' <remarks></remarks>
    Public Shared Function StorageLow(ByVal ProductNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As System.Data.SqlClient.SqlConnection) As Double
        ' Same codes as StorageUpper: -1 means no row and -2 means an error.
        Dim StorageLowNum As Double = -1
        Dim MeClass0 As Meclass.MeClass = meClassObj
        Dim Cnn0 As SqlConnection = c
        Dim da As New SqlDataAdapter
        Dim dt As New DataTable

        Try
            If Cnn0.State = ConnectionState.Closed Then
                Cnn0.ConnectionString = MeClass0.SqlCnnTxt
                Cnn0.Open()
            End If
            Dim sc As String = "select StorageLow from b_ProductProperty where ProductNo =@ProductNo"
            da.SelectCommand = New SqlCommand(sc, Cnn0)
            da.SelectCommand.Parameters.AddWithValue("@ProductNo", ProductNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' A NULL StorageLow throws in CDbl, so it is reported as -2.
                StorageLowNum = CDbl(dt.Rows(0)("StorageLow"))
            Else
                StorageLowNum = -1
            End If

        Catch ex As Exception
            StorageLowNum = -2
            MeClass0.ErrWriteToFile(ex.Message, ex.StackTrace)

        End Try
        Return StorageLowNum
    End Function

    ''' <summary>
    ''' 返回产品库存上限底限表，外加三列，超出库存上限数量，底于库存下限数量，总仓库存数量
    ''' </summary>
    ''' <param name="meClassObj">程序方法类实例</param>
    ''' <param name="c">数据连接实初</param>
    ''' <returns>数据表</returns>
    ''' <remarks>创建：2010.08.17</remarks>
    Public Shared Function GetStorageUpperLowTable(ByRef meClassObj As Meclass.MeClass, ByRef c As System.Data.SqlClient.SqlConnection) As DataTable
        Dim ProductTable As New DataTable
        Dim meClass0 As Meclass.MeClass = meClassObj
        Dim cnn As SqlConnection = c
        Dim da As New SqlDataAdapter

        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = meClass0.SqlCnnTxt
                cnn.Open()

            End If
            ' The right outer joins keep every b_ProductProperty row even without a matching
            ' product or class, leaving name and class NULL. The full class name column is always
            ' returned as an empty string.
            Dim ss As String = "SELECT b_ProductProperty.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称, " & _
                           "b_Product.ClassNo AS 类别编号,  b_ProductClass.ClassName AS 产品类别,'' as 完整产品类别名称, b_dw.dwName AS 单位, " & _
                           "b_ProductProperty.StorageUpper AS 库存上限,  b_ProductProperty.StorageLow AS 库存下限 " & _
                           "FROM b_ProductClass RIGHT OUTER JOIN" & _
                           " b_Product ON b_ProductClass.ClassNo = b_Product.ClassNo RIGHT OUTER JOIN" & _
                           " b_ProductProperty ON b_Product.No = b_ProductProperty.ProductNo LEFT OUTER JOIN" & _
                            " b_dw ON b_Product.DwNo = b_dw.dwNO"
            da.SelectCommand = New SqlClient.SqlCommand(ss, cnn)
            da.Fill(ProductTable)

            '增加三列数据
            ProductTable.Columns.Add("超出库存上限数量", Type.GetType(" System.Double"))
            ProductTable.Columns.Add("底于库存下限数量", Type.GetType(" System.Double"))
            ProductTable.Columns.Add("总仓库存数量", Type.GetType(" System.Double"))
            ' Current stock is loaded once at the present time and then looked up per product,
            ' rather than queried per row.
            Dim CurrentStorageTable As DataTable = ProductCost.Share.Cost.GetCurrentStorageTable(System.DateTime.Now, meClass0, cnn)
            '计算数据
            For Each myrow As DataRow In ProductTable.Rows
                Dim sProductNo As String = myrow("产品编号").ToString.Trim
                myrow("总仓库存数量") = ProductCost.Share.Cost.GetCurrentStorage(CurrentStorageTable, sProductNo, meClass0)

                ' The comparisons are late-bound on Object values. The excess is positive, for
                ' example total 120 with upper 100 gives 20. When the limit is NULL or not
                ' exceeded, the cell stays DBNull.
                If Not IsDBNull(myrow("库存上限")) AndAlso myrow("总仓库存数量") > myrow("库存上限") Then
                    myrow("超出库存上限数量") = myrow("总仓库存数量") - myrow("库存上限")
                End If
                If Not IsDBNull(myrow("库存下限")) AndAlso myrow("总仓库存数量") < myrow("库存下限") Then
                    ' The shortfall is stored as a negative number, for example total 30 with
                    ' lower 50 gives -20.
                    myrow("底于库存下限数量") = myrow("总仓库存数量") - myrow("库存下限")
                End If
            Next

        Catch ex As Exception
            ' Errors are only logged. The caller receives whatever rows and columns were filled
            ' before the failure.
            meClass0.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return ProductTable

    End Function

End Class
