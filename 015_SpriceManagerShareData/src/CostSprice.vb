' Reads a product's cost history from SQL Server and derives a unit cost for each row.
' GetCostlastOne reuses GetCostTable and takes its first row, which is the newest date. Both
' methods share the injected connection and adapter. The connection is opened on demand and not
' closed here. On errors a message is shown through mycls and the default result is returned: an
' empty table or 0.
Option Strict Off
Option Explicit On
Imports SpriceManager.Share.Func
Imports System.Data.SqlClient
Imports System.Windows.Forms
Public Class CostSprice
    Private mycls As Meclass.MeClass
    Private objcnn As SqlClient.SqlConnection
    Private objadp As New SqlDataAdapter
    Private myLogin As Meclass.Share.Login

    Public Sub New(ByRef loginInformation As Meclass.Share.Login, ByRef meClass As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        myLogin = loginInformation
        mycls = meClass
        objcnn = c
    End Sub

#Region "返回成本表"
    Public Function GetCostTable(ByVal ProductNostr As String) As DataTable
        GetCostTable = New DataTable
        Try

            Dim rt As DataRow
            ' The connection is opened only when closed, so a caller's open connection is reused.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            Dim strSelectCommand As String
            ' Unit cost comes back as a 0.0000 placeholder column, filled in afterwards from total
            ' cost and total quantity.
            strSelectCommand = "SELECT b_CostList.Date AS 核算日期, b_CostList.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称, " & _
            "b_dw.dwName AS 单位, b_ProductClass.ClassName AS 类别, " & _
            "b_CostList.SumNumber AS 总库存数量, b_CostList.SumPrice AS 总库存成本, " & _
            "0.0000 AS 单位成本 FROM " & _
            "b_ProductClass RIGHT OUTER JOIN b_Product ON b_ProductClass.ClassNo = b_Product.ClassNo LEFT OUTER JOIN " & _
            "b_dw ON b_Product.DwNo = b_dw.dwNO RIGHT OUTER JOIN b_CostList ON b_Product.No = b_CostList.ProductNo WHERE " & _
            "(b_CostList.ProductNo = @ProductNo) ORDER BY 核算日期 DESC"
            objadp.SelectCommand = New SqlCommand(strSelectCommand, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@ProductNo", ProductNostr.Trim)
            objadp.Fill(GetCostTable)
            For Each rt In GetCostTable.Rows

                ' Rows with zero quantity keep unit cost 0, which avoids dividing by zero. For
                ' example, a cost of 150 over 30 units gives 5.
                If rt("总库存数量") <> 0 Then
                    rt("单位成本") = rt("总库存成本") / rt("总库存数量")
                End If
            Next
            ' Marks the computed unit costs as unchanged, so the table does not show them as
            ' pending edits.
            GetCostTable.AcceptChanges()
        Catch ex As Exception
            mycls.MsgboxShow("运行错误。", ex.Message + ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
    End Function
#End Region

#Region "返回最后一个单位成本"
    Public Function GetCostlastOne(ByVal ProductNostr As String) As Double
        GetCostlastOne = 0
        Try
            Dim ctb As DataTable
            ctb = GetCostTable(ProductNostr.Trim)
            If ctb.Rows.Count > 0 Then
                ' The descending date sort puts the latest cost record in row 0.
                GetCostlastOne = ctb.Rows(0).Item("单位成本")
            End If
        Catch ex As Exception
            mycls.MsgboxShow("运行错误。", ex.Message + ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
    End Function
#End Region
End Class
