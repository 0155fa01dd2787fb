' Shared helpers for BOM structures: they check the login's named rights, delete a BOM's rows in
' one transaction, and print or preview a BOM report. DeleteBomNo calls IsCanDeleteBomNO before it
' does anything else. DeleteBomNo and PrintBill both accept a closed SqlConnection and open it
' with meClassObj.SqlCnnTxt. PrintBill reads the BOM list joined with product and unit data and
' fills in full class names. It then binds that table to a Crystal Reports document. Errors are
' not thrown; they are shown in message boxes and written to the error file.
Imports System.Data.SqlClient
Imports Meclass
Imports Meclass.Share
Public Class Share

    ''' <summary>
    ''' 删除Bom结构，Bom结构没有Domain，只直接删除，有权删除由权限控制
    ''' </summary>
    Public Shared Function DeleteBomNo(ByVal BomNo As String, ByRef LoginInformation As Login, ByVal showNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim Result As Boolean = False
        Dim da As New SqlClient.SqlDataAdapter
        Dim sql As String
        Dim tran As SqlTransaction = Nothing

        Try
            ' Permission is checked before the connection is touched. A denied user gets False,
            ' and the message appears only when showNoImpower is True, so callers can check
            ' silently.
            If IsCanDeleteBomNO(LoginInformation, meClassObj) = False Then
                If showNoImpower = True Then MsgBox("您无权删除产品BOM结构。", MsgBoxStyle.Exclamation, "提示窗口")
                Return False
            End If
            ' Only a closed connection gets its string set and is opened. An open one is reused as
            ' it is, and it is not closed afterwards.
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = meClassObj.SqlCnnTxt
                c.Open()
            End If

            'Bom结构没有Domain，只直接删除
            tran = c.BeginTransaction()
            sql = "delete from d_bomManufacture where NO=@BomNo"
            da.DeleteCommand = New SqlCommand(sql, c, tran)
            da.DeleteCommand.Parameters.AddWithValue("@BomNo", BomNo.Trim)
            da.DeleteCommand.ExecuteNonQuery()

            sql = "delete from d_bomlist where BomNO=@BomNo"
            da.DeleteCommand = New SqlCommand(sql, c, tran)
            da.DeleteCommand.Parameters.AddWithValue("@BomNo", BomNo.Trim)
            da.DeleteCommand.ExecuteNonQuery()
            tran.Commit()
            ' Clearing tran after Commit stops the Catch block from rolling back a transaction
            ' that is already committed.
            tran = Nothing

            Result = True
            meClassObj.WriteSqlLog(LoginInformation.UserName, Date.Now, "删除产品BOM结构［" & BomNo.Trim & "］。")
        Catch ex As Exception
            ' tran is non-Nothing only between BeginTransaction and Commit, so rollback is tried
            ' only for a transaction that is still open. Errors from Rollback itself are swallowed
            ' so that the original message is the one shown.
            If tran IsNot Nothing Then
                Try
                    tran.Rollback()
                Catch
                End Try
            End If
            meClassObj.MsgboxShow("删除产品BOM结构时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Result = False
        End Try
        Return Result
    End Function

    Public Shared Function IsCanCreateBomNO(ByVal LoginInformation As Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        Dim Result As Boolean = False

        Try
            ' Each IsCan function reads a single named right from the login. An exception from
            ' that lookup is reported and counted as no permission.
            If LoginInformation.Impower("CreateBom") = True Then Return True Else Return False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Result = False
        End Try
        Return Result
    End Function

    Public Shared Function IsCanDeleteBomNO(ByVal LoginInformation As Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        Dim Result As Boolean = False

        Try
            If LoginInformation.Impower("DeleteBom") = True Then Return True Else Return False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Result = False
        End Try
        Return Result
    End Function

    Public Shared Function IsCanUpdateBomNO(ByVal LoginInformation As Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        Dim Result As Boolean = False

        Try
            If LoginInformation.Impower("UpdateBom") = True Then Return True Else Return False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Result = False
        End Try
        Return Result
    End Function

    Public Shared Function IsCanPrintBomNO(ByVal LoginInformation As Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        Dim Result As Boolean = False

        Try
            If LoginInformation.Impower("PrintBom") = True Then Return True Else Return False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            Result = False
        End Try
        Return Result
    End Function

    Public Shared Sub PrintBill(ByRef LoginInformation As Login, ByVal ProductNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        Dim vSqlCnnTxt As String = meClassObj.SqlCnnTxt
        Dim Sql As String, ds As DataTable, da As New SqlClient.SqlDataAdapter, rpt As CrystalDecisions.CrystalReports.Engine.ReportDocument = Nothing

        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = vSqlCnnTxt
                c.Open()
            End If
            ' The right outer join keeps every d_BomList row for the BOM even when the ingredient
            ' product or its unit is missing, and gives NULL names for those rows. The two empty
            ' class-name columns are filled in below.
            Sql = "SELECT dbo.d_BomList.BomNo AS 生产产品编号, dbo.b_Product.ProductName AS 生产产品名称, dbo.b_dw.dwName AS 单位,  " & _
                "dbo.b_Product.ClassNo AS 生产产品类别编号, '' AS 生产产品类别名称, dbo.d_BomList.ProductNo AS 配料产品编号,  " & _
                "b_Product_1.ProductName AS 配料产品名称, b_dw_1.dwName AS 配料单位, b_Product_1.ClassNo AS 配料类别编号, '' AS 配料类别名称,  " & _
                "dbo.d_BomList.Number AS 配料数量, dbo.d_BomList.Note AS 行备注 " & _
                "FROM dbo.b_Product AS b_Product_1 LEFT OUTER JOIN dbo.b_dw AS b_dw_1 ON b_Product_1.DwNo = b_dw_1.dwNO RIGHT OUTER JOIN " & _
                "dbo.d_BomList ON b_Product_1.No = dbo.d_BomList.ProductNo LEFT OUTER JOIN dbo.b_Product LEFT OUTER JOIN dbo.b_dw ON dbo.b_Product.DwNo = dbo.b_dw.dwNO ON " & _
                "dbo.d_BomList.BomNo = dbo.b_Product.No WHERE (dbo.d_BomList.BomNo = @BomNo)"
            da.SelectCommand = New SqlCommand(Sql, c)
            da.SelectCommand.Parameters.AddWithValue("@BomNo", ProductNo.Trim)
            ds = New DataTable()
            da.Fill(ds)
            ' No rows means the BOM number has no list entries, and the user is told so instead of
            ' getting an empty report.
            If ds.Rows.Count > 0 Then
                For Each d As DataRow In ds.Rows
                    ' Each row's two class numbers are turned into full class paths joined with
                    ' "\", using the same connection, with two lookups per row.
                    d("生产产品类别名称") = Product.Share.GetFullClassName(d("生产产品类别编号").ToString.Trim, "\", meClassObj, c)
                    d("配料类别名称") = Product.Share.GetFullClassName(d("配料类别编号").ToString.Trim, "\", meClassObj, c)
                Next
                ' AcceptChanges makes the filled-in class names the rows' current values before
                ' the table is bound to the report.
                ds.AcceptChanges()

                rpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                rpt.Load(Application.StartupPath & "\Report\ReportBomList.rpt")
                meClassObj.PrinterSet(rpt, "ReportBomList")
                rpt.SetDataSource(ds)
                ' In preview the document stays open and is handed to ReportView. When printing,
                ' one collated copy with page range 0 to 100 is sent, and then the document is
                ' closed and disposed.
                If PrintToView = True Then
                    Dim rptView As New ReportView(rpt, False)
                    rptView.WindowState = FormWindowState.Maximized
                    rpt.SetParameterValue("CompanyName", meClassObj.GetLtdName())
                    rptView.Show()
                Else
                    rpt.SetParameterValue("CompanyName", meClassObj.GetLtdName())
                    rpt.PrintToPrinter(1, True, 0, 100)
                    rpt.Close()
                    rpt.Dispose()
                    rpt = Nothing
                End If
            Else
                MsgBox("没有找到相关BOM信息[" & ProductNo.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation, "提示窗口")
            End If
        Catch ex As Exception
            ' rpt is closed here only when it was created before the failure. In the print path it
            ' was already set to Nothing once printing succeeded.
            If rpt IsNot Nothing Then
                rpt.Close()
                rpt.Dispose()
            End If
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
End Class
