' Reads the approved stock-in records for a product over a shared SQL connection and derives its
' latest unit price in the base currency. GetInlastOne calls GetInTable and takes the last row of
' the date-ordered result. On an error, a message box is shown and an empty table or 0 is
' returned.
Imports System.Data.SqlClient
Imports System.Windows.Forms


Public Class InSprice

    Private mycls As Meclass.MeClass
    Private objcnn As SqlConnection
    Private objadp As New SqlDataAdapter
    Private myLogin As Meclass.Share.Login

    ''' <summary>
    ''' Keeps the caller's connection and helper object rather than creating its own.
    ''' </summary>
    Sub New(ByRef loginInformation As Meclass.Share.Login, ByRef meClass As Meclass.MeClass, ByRef c As SqlConnection)
        myLogin = loginInformation
        mycls = meClass
        objcnn = c
    End Sub
    '获取产品的所有入库记录表。
    Public Function GetInTable(ByVal ProductNostr As String) As DataTable
        Dim InItemListTable As DataTable = New DataTable()
        Try
            ' Only a closed connection is reopened, using the helper's connection string.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If

            Dim InItemListCommand As String
            ' Unit price times exchange rate gives the base-currency price, and rows come back in
            ' ascending date order.
            InItemListCommand = "SELECT 日期,产品编号,产品名称,单位, 入库数量, 单价 * 汇率 AS [单价(主币)]," _
                & "入库部门名称,供货商名称,产品类别名称 FROM InItemList " _
                & "WHERE (审核状态 = N'已审核') and 产品编号=@ProductNo ORDER BY 日期 "
            objadp.SelectCommand = New SqlCommand(InItemListCommand, objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@ProductNo", ProductNostr.Trim())
            objadp.Fill(InItemListTable)

        Catch ex As Exception
            mycls.MsgboxShow("运行错误。", ex.Message & ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
        Return InItemListTable
    End Function
    '获取产品上一次入库单价
    Public Function GetInlastOne(ByVal ProductNostr As String) As Double
        Dim InPrice As Double = 0
        Try
            Dim InItemListTable As DataTable
            InItemListTable = GetInTable(ProductNostr.Trim())
            If InItemListTable.Rows.Count > 0 Then
                ' Because rows ascend by date, the last row is the most recent. With no rows, the
                ' price stays 0.
                InPrice = CDbl(InItemListTable.Rows(InItemListTable.Rows.Count - 1)("单价(主币)"))
            End If
        Catch ex As Exception
            mycls.MsgboxShow("运行错误。", ex.Message & ex.StackTrace, "提示窗口", MessageBoxIcon.Error, True)
        End Try
        Return InPrice
    End Function
End Class
