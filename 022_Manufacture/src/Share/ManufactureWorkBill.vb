' Checks a user's rights on manufacture work bills and carries out delete, mark-handled,
' clear-handled and print actions on table d_ManufactureWorkBill. Six shared checks each ask the
' login object whether one named right is granted. Each action calls one of those checks first.
' Each action then borrows the caller's SqlConnection, sets its connection string from
' meClassObj.SqlCnnTxt only while it is closed, and runs one parameterised statement keyed by the
' trimmed bill number. Changes are recorded through WriteSqlLog, and exceptions are shown to the
' user and passed to ErrWriteToFile instead of reaching the caller. No method closes the
' connection, so it stays open for the caller.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Meclass.MeClass


Namespace Share
''' <summary>
''' Holds only Shared members and keeps no state of its own; every member gets the login and the
''' helper object from its caller.
''' </summary>
Public Class ManufactureWorkBill
    '是否可删除生产工作单
    Public Shared Function IsCanDeleteBill(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        ' Starts at False, so the right counts as granted only when Impower returns True for the
        ' key "DeleteManufacutureWorkBill".
        IsCanDeleteBill = False
        ' The With block gives the Catch access to ErrWriteToFile on the helper object.
        With meClassObj
            Try
                If LoginInformation.Impower("DeleteManufacutureWorkBill") = True Then
                    IsCanDeleteBill = True
                Else
                    IsCanDeleteBill = False
                End If
            Catch ex As Exception
                ' An exception raised during the check is shown, logged, and treated as no right,
                ' so a failing check denies rather than allows.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                IsCanDeleteBill = False
            End Try
        End With
    End Function

    '是否可新建生产定单
    Public Shared Function IsCanCreateBill(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        ' Same pattern as the delete check, keyed on "CreateManufacutureWorkBill"; no routine in
        ' this class calls it.
        IsCanCreateBill = False
        With meClassObj
            Try
                If LoginInformation.Impower("CreateManufacutureWorkBill") = True Then
                    IsCanCreateBill = True
                Else
                    IsCanCreateBill = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                IsCanCreateBill = False
            End Try
        End With
    End Function
    '是否可修改生产定单
    Public Shared Function IsCanUpdateBill(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        ' Same pattern, keyed on "UpdateManufacutureWorkBill".
        IsCanUpdateBill = False
        With meClassObj
            Try
                If LoginInformation.Impower("UpdateManufacutureWorkBill") = True Then
                    IsCanUpdateBill = True
                Else
                    IsCanUpdateBill = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                IsCanUpdateBill = False
            End Try
        End With
    End Function

    '是否可打印生产定单权限
    Public Shared Function IsCanPrintBill(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        ' Same pattern, keyed on "PrintManufacutureWorkBill"; PrintBill calls it before building
        ' the report.
        IsCanPrintBill = False
        With meClassObj
            Try
                If LoginInformation.Impower("PrintManufacutureWorkBill") = True Then
                    IsCanPrintBill = True
                Else
                    IsCanPrintBill = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                IsCanPrintBill = False
            End Try
        End With
    End Function
    '是否可处理生产定单
    Public Shared Function IsCanDisposeBill(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        ' Both DisposalBill and CancelDisposalBill are guarded by this one right, so a user who
        ' can mark a bill as handled can also clear that mark.
        IsCanDisposeBill = False
        With meClassObj
            Try
                If LoginInformation.Impower("DisposeManufacutureWorkBill") = True Then
                    IsCanDisposeBill = True
                Else
                    IsCanDisposeBill = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                IsCanDisposeBill = False
            End Try
        End With
    End Function
    '是否可浏览列表
    Public Shared Function IsCanListBill(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass) As Boolean
        ' Same pattern, keyed on "ListManufacutureWorkBill".
        IsCanListBill = False
        With meClassObj
            Try
                If LoginInformation.Impower("ListManufacutureWorkBill") = True Then
                    IsCanListBill = True
                Else
                    IsCanListBill = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
                IsCanListBill = False
            End Try
        End With
    End Function

    '删除一个单据
    Public Shared Function DeleteBill(ByRef LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowNoDeleteImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        ' Starts as True, but every exit sets it again: False on a missing right or an exception,
        ' True after the delete and the log entry.
        DeleteBill = True
        Dim SqlCnn As SqlClient.SqlConnection
        Dim meObj As Meclass.MeClass
        Dim SqlAdp As SqlClient.SqlDataAdapter

        Dim sql As String
        Dim CnnStr As String

        ' These locals refer to the same connection and helper objects as the arguments, so
        ' opening SqlCnn opens the caller's connection.
        SqlCnn = c
        meObj = meClassObj
        ' The adapter only holds the command; no Fill or Update is called on it, and the command
        ' is executed directly.
        SqlAdp = New SqlClient.SqlDataAdapter
        CnnStr = meObj.SqlCnnTxt
        With meObj
            Try
                ' The right is checked before any connection work. ShowNoDeleteImpower only
                ' decides whether the refusal is shown; the result is False either way.
                If IsCanDeleteBill(LoginInformation, meObj) = False Then
                    DeleteBill = False
                    If ShowNoDeleteImpower = True Then
                        MsgBox("您没有删除工作单的权限。", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                    End If
                    Exit Function
                End If

                ' ConnectionString is replaced only while the connection is closed, because
                ' SqlConnection rejects that change on an open connection. A connection that is
                ' already open is used as it is.
                If SqlCnn.State = ConnectionState.Closed Then
                    SqlCnn.ConnectionString = CnnStr
                    '连接并打开数据库
                    SqlCnn.Open()
                End If
                ' Removes every row whose WorkNo equals the bill number. If no row matches, the
                ' statement still succeeds and the function returns True.
                sql = " delete from d_ManufactureWorkBill where WorkNo =@WorkNo"

                SqlAdp.DeleteCommand = New SqlClient.SqlCommand(sql, SqlCnn)
                ' The bill number is trimmed both here and in the log text, so " W001 " and "W001"
                ' address the same bill.
                SqlAdp.DeleteCommand.Parameters.AddWithValue("@WorkNo", BillNo.Trim)
                SqlAdp.DeleteCommand.ExecuteNonQuery()
                ' The log entry is written only after the delete returns. If logging throws, the
                ' row is already gone but the function returns False.
                .WriteSqlLog(LoginInformation.UserName, Now, "删除生产工作单［" & BillNo.Trim & "］。")
                DeleteBill = True
            Catch ex As Exception
                DeleteBill = False
                ' Unlike the other actions, errors here are reported through MsgboxShow with a
                ' fixed caption text plus the exception message.
                .MsgboxShow("删除单据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With


    End Function

    '处理一个单据
    Public Shared Function DisposalBill(ByRef LoginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        ' Follows the same order as DeleteBill: check the right, open the connection if it is
        ' closed, run one update, then write the log.
        DisposalBill = True
        Dim SqlCnn As SqlClient.SqlConnection
        Dim meObj As Meclass.MeClass
        Dim SqlAdp As SqlClient.SqlDataAdapter

        Dim sql As String
        Dim CnnStr As String

        SqlCnn = c
        meObj = meClassObj
        SqlAdp = New SqlClient.SqlDataAdapter
        CnnStr = meObj.SqlCnnTxt
        With meObj
            Try
                If IsCanDisposeBill(LoginInformation, meObj) = False Then
                    DisposalBill = False
                    If ShowNoImpower = True Then
                        MsgBox("您没有权限处理生产工作单。", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                    End If
                    Exit Function
                End If

                If SqlCnn.State = ConnectionState.Closed Then
                    SqlCnn.ConnectionString = CnnStr
                    '连接并打开数据库
                    SqlCnn.Open()
                End If

                ' Builds the handled marker on the server from the user name and getdate().
                ' CONVERT to nchar without a length pads to 30 characters, and style 20 fills 19
                ' of them, so rtrim removes the 11 trailing spaces before the closing bracket.
                sql = "Update d_ManufactureWorkBill " & "set Complete='已处理［' + @UserName + '｜' + rtrim(Convert(nchar,getdate() ,20)) + '］' " & "where WorkNo=@WorkNo"
                SqlAdp.UpdateCommand = New SqlClient.SqlCommand(sql, SqlCnn)
                ' The user name goes in as a trimmed parameter and is joined inside SQL, not
                ' written into the statement text.
                SqlAdp.UpdateCommand.Parameters.AddWithValue("@UserName", LoginInformation.UserName.Trim)
                SqlAdp.UpdateCommand.Parameters.AddWithValue("@WorkNo", BillNo.Trim)
                ' Running this again overwrites an existing marker with the new user and time,
                ' because the current Complete value is not checked.
                SqlAdp.UpdateCommand.ExecuteNonQuery()
                .WriteSqlLog(LoginInformation.UserName, Now, "处理生产工作单［" & BillNo.Trim & "］。")
                DisposalBill = True
            Catch ex As Exception
                DisposalBill = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
    End Function

    '反处理一个单据
    Public Shared Function CancelDisposalBill(ByVal loginInformation As Meclass.Share.Login, ByVal BillNo As String, ByVal ShowNoImpower As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        CancelDisposalBill = True
        Dim SqlCnn As SqlClient.SqlConnection
        Dim meObj As Meclass.MeClass
        Dim SqlAdp As SqlClient.SqlDataAdapter

        Dim sql As String
        Dim CnnStr As String

        SqlCnn = c
        meObj = meClassObj
        SqlAdp = New SqlClient.SqlDataAdapter
        CnnStr = meObj.SqlCnnTxt
        With meObj
            Try
                ' Reversal uses the same dispose right as DisposalBill; there is no separate right
                ' for undoing.
                If IsCanDisposeBill(loginInformation, meObj) = False Then
                    CancelDisposalBill = False
                    If ShowNoImpower = True Then
                        MsgBox("您没有权限反处理生产工作单。", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                    End If
                    Exit Function
                End If

                If SqlCnn.State = ConnectionState.Closed Then
                    SqlCnn.ConnectionString = CnnStr
                    '连接并打开数据库
                    SqlCnn.Open()
                End If

                ' An empty Complete marks the bill as unhandled. Any earlier marker text is lost,
                ' not restored.
                sql = "Update d_ManufactureWorkBill " & "set Complete='' " & "where WorkNo=@WorkNo"
                SqlAdp.UpdateCommand = New SqlClient.SqlCommand(sql, SqlCnn)
                SqlAdp.UpdateCommand.Parameters.AddWithValue("@WorkNo", BillNo.Trim)
                SqlAdp.UpdateCommand.ExecuteNonQuery()
                .WriteSqlLog(loginInformation.UserName, Now, "反处理生产工作单［" & BillNo.Trim & "］。")
                CancelDisposalBill = True
            Catch ex As Exception
                CancelDisposalBill = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
    End Function

    '打印一张单据
    Public Shared Sub PrintBill(ByRef LoginInformation As Meclass.Share.Login, ByVal WorkBillNo As String, ByVal PrintToView As Boolean, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        ' Has no return value, so success, refusal and errors reach the user only through the
        ' report view, the printer or a message box.
        Dim SqlCnn As SqlClient.SqlConnection
        Dim meObj As Meclass.MeClass

        Dim no As String
        Dim LoginInformationObj As Meclass.Share.Login
        Dim CnnStr As String
        Dim sql As String
        Dim sqlAdp As SqlClient.SqlDataAdapter


        SqlCnn = c
        meObj = meClassObj
        no = WorkBillNo.Trim
        LoginInformationObj = LoginInformation

        CnnStr = meObj.SqlCnnTxt

        sqlAdp = New SqlClient.SqlDataAdapter

        With meObj

            Try
                If SqlCnn.State = ConnectionState.Closed Then
                    SqlCnn.ConnectionString = CnnStr
                    '连接并打开数据库
                    SqlCnn.Open()
                End If

                ' Unlike the other actions, this one has no flag to suppress the refusal message.
                If IsCanPrintBill(LoginInformationObj, meObj) = False Then
                    MsgBox("您没有权限打印生产工作单。", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                    Exit Sub
                End If


                ' The outer joins keep the work bill row even when its order, user, product, unit
                ' or sort is missing; those fields then come back as DBNull. b_dw is right-joined
                ' to b_Product inside the nested ON clause. The class name column starts as an
                ' empty string and is filled in below.
                sql = "SELECT dbo.d_ManufactureWorkBill.WorkNo AS 工作号, dbo.d_ManufatureWorkBillSort.SortName AS 工作单类别,  dbo.d_ManufactureWorkBill.ManufactureOrderNO AS 生产定单号, dbo.d_ManufactureOrderBill.ClientOrderNo AS 客户定单号, " & _
                        " dbo.d_ManufactureOrderBill.DeliveryDate AS 交货日期, " & _
                     "dbo.d_ManufactureWorkBill.Date AS 日期, dbo.d_ManufactureWorkBill.ProductNo AS 产品编号, dbo.b_Product.ProductName AS 产品名称, " & _
                     "dbo.b_dw.dwName AS 单位, dbo.b_Product.ClassNo AS 类别编号, '' " & "AS 类别名称,  " & _
                     "dbo.d_ManufactureWorkBill.Number AS 数量, dbo.d_ManufactureWorkBill.Note AS 备注, dbo.d_ManufactureWorkBill.Complete AS 处理情况, " & _
                     " dbo.b_users.UserName AS 操作员, dbo.d_ManufactureWorkBill.PrincipalName AS 负责人,  dbo.d_ManufactureWorkBill.WorkShopName AS 生产车间 FROM dbo.d_ManufactureOrderBill RIGHT OUTER JOIN" & _
                      " dbo.d_ManufactureWorkBill ON dbo.d_ManufactureOrderBill.No = dbo.d_ManufactureWorkBill.ManufactureOrderNO LEFT OUTER JOIN" & _
                      " dbo.b_users ON dbo.d_ManufactureWorkBill.UserNo = dbo.b_users.UserNo LEFT OUTER JOIN" & _
                      " dbo.b_dw RIGHT OUTER JOIN" & _
                      " dbo.b_Product ON dbo.b_dw.dwNO = dbo.b_Product.DwNo ON dbo.d_ManufactureWorkBill.ProductNo = dbo.b_Product.No LEFT OUTER JOIN" & _
                      " dbo.d_ManufatureWorkBillSort ON dbo.d_ManufactureWorkBill.ManufacutureWorkBillSortNo = dbo.d_ManufatureWorkBillSort.SortNo Where dbo.d_ManufactureWorkBill.WorkNo=@WorkNo"

                sqlAdp.SelectCommand = New SqlClient.SqlCommand(sql, SqlCnn)
                sqlAdp.SelectCommand.Parameters.AddWithValue("@WorkNo", no.Trim)
                Dim dtm As New DataTable

                '-------------------------------------------------------------
                '读取数据 
                sqlAdp.Fill(dtm)

                '-------------------------------------------------------------

                If dtm.Rows.Count > 0 Then


                    For Each drr As DataRow In dtm.Rows
                        ' Replaces the empty class name with the full class path from
                        ' Product.Share.GetFullClassName, using "\" as the separator and the same
                        ' connection.
                        drr("类别名称") = Product.Share.GetFullClassName(drr("类别编号").ToString.Trim, "\", meObj, SqlCnn)
                    Next
                    ' Marks the filled-in rows as unchanged before the table is handed to the
                    ' report.
                    dtm.AcceptChanges()
                    '-------------------------------------------------------------

                    '-------------------------------------------------------------
                    Dim objRpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    ' The report layout is loaded from a Report folder under the start-up
                    ' directory; a missing file raises an exception, which the Catch below
                    ' handles.
                    objRpt.Load(Application.StartupPath & "\Report\ReportManufactureWorkBill.rpt")
                    ' PrinterSet is given the report and its name before the data is bound.
                    meObj.PrinterSet(objRpt, "ReportManufactureWorkBill")
                    objRpt.SetDataSource(dtm)

                    '------------------------------------------------------------

                    If PrintToView = True Then
                        ' The preview form receives the loaded report and is shown maximised, not
                        ' modal, so this Sub returns while the preview stays open.
                        Dim frm As New Meclass.ReportView(objRpt, False)
                        frm.WindowState = FormWindowState.Maximized
                        ' The CompanyName parameter is set in both branches; in this branch it is
                        ' set before the form is shown.
                        objRpt.SetParameterValue("CompanyName", .GetLtdName())
                        frm.Show()
                    Else
                        objRpt.SetParameterValue("CompanyName", .GetLtdName)
                        ' Sends one collated copy straight to the printer with page bounds 0 and
                        ' 100 as passed, without a preview.
                        objRpt.PrintToPrinter(1, True, 0, 100)

                    End If
                    '-------------------------------------------------------------
                Else
                    ' An empty result means no bill has that number, and the message names the
                    ' trimmed number.
                    MsgBox("没有找到相关单据[" & no.Trim & "]，有可能没有保存，或已删除。", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                End If
            Catch ex As Exception
                ' Errors from the query, the class lookup, report loading or printing end up here
                ' and are shown and logged; the caller is not told of the failure.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "提示窗口")
                .ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End With
    End Sub

End Class
End Namespace
