' Static helpers look up a manufacture work number in SQL Server: whether it exists in
' d_ManufactureWorkBill, its product number, and the summed 当次领料成本 of its ManufactureUsedList
' rows, split by whether 审核时间 is set. Each method takes the caller's SqlConnection and opens it
' with the MeClass connection string only when it is closed. None of them close it, so later calls
' reuse the open connection. On an exception inside the Try, each method shows a message box, logs
' through ErrWriteToFile and returns False, an empty string or 0.0 instead of throwing.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Namespace Share
Public Class Share

    ''' <summary>
    ''' Returns True when at least one bill row matches the trimmed work number. A null WorkNo fails
    ''' at Trim inside the Try, so it is logged and gives False.
    ''' </summary>
    Public Shared Function IsOkWorkNo(ByVal WorkNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim bIsOK As Boolean = False
        Dim meObj As Meclass.MeClass = meClassObj
        Dim sqlCnn As SqlConnection = c
        Dim sqlDa As New SqlDataAdapter
        Dim sqlDt As New DataTable
        Try
            ' Only a closed connection gets its connection string reset, because setting it on an
            ' open connection would throw. An already open caller connection is used as is.
            If sqlCnn.State = ConnectionState.Closed Then
                sqlCnn.ConnectionString = meObj.SqlCnnTxt
                sqlCnn.Open()
            End If
            Dim StrSql As String = "Select WorkNo from d_ManufactureWorkBill where WorkNo=@WorkNo"
            sqlDa.SelectCommand = New SqlClient.SqlCommand(StrSql, sqlCnn)
            ' Binding the trimmed text means padded input such as " W01 " matches a stored W01.
            sqlDa.SelectCommand.Parameters.AddWithValue("@WorkNo", WorkNo.Trim)
            sqlDa.Fill(sqlDt)
            If sqlDt.Rows.Count > 0 Then
                bIsOK = True
                Exit Try
            Else
                bIsOK = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            bIsOK = False
        End Try
        Return bIsOK
    End Function

    ''' <summary>
    ''' If several bill rows share the work number, only the first row returned is used. No match or
    ''' an error gives an empty string.
    ''' </summary>
    Public Shared Function GetProductNoFromWorkNo(ByVal WorkNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim ProductNo As String = String.Empty
        Dim meObj As Meclass.MeClass = meClassObj
        Dim sqlCnn As SqlConnection = c
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Try
            If sqlCnn.State = ConnectionState.Closed Then
                sqlCnn.ConnectionString = meObj.SqlCnnTxt
                sqlCnn.Open()
            End If
            Dim StrSql As String = "select productNo from d_ManufactureWorkBill where WorkNO=@WorkNo"
            da.SelectCommand = New SqlCommand(StrSql, sqlCnn)
            da.SelectCommand.Parameters.AddWithValue("@WorkNo", WorkNo.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' A NULL productNo becomes an empty string through DBNull's ToString.
                ProductNo = dt.Rows(0).Item("productNo").ToString.Trim
                Exit Try
            Else
                ProductNo = String.Empty
            End If
        Catch ex As Exception
            ProductNo = String.Empty
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return ProductNo.Trim
    End Function

    ''' <summary>
    ''' Sums cost only over rows whose 审核时间 is set. WorkNo is trimmed before the Try, so a null
    ''' WorkNo throws to the caller instead of being logged.
    ''' </summary>
    Public Shared Function GetSumCostFromWorkNo(ByVal WorkNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Double
        Dim workNoText As String = WorkNo.Trim
        Dim meObj As Meclass.MeClass = meClassObj
        Dim sqlCnn As SqlConnection = c
        Dim SumCost As Double = 0.0

        Try
            If sqlCnn.State = ConnectionState.Closed Then
                sqlCnn.ConnectionString = meObj.SqlCnnTxt
                sqlCnn.Open()
            End If
            Dim strSql As String = "select sum(当次领料成本) as SumCost from ManufactureUsedList where  工作号=@WorkNo and not(审核时间 is null)"
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = New SqlClient.SqlCommand(strSql, sqlCnn)
            da.SelectCommand.Parameters.AddWithValue("@WorkNo", workNoText.Trim)
            da.Fill(dt)
            ' SUM over no matching rows still yields one row holding NULL, so a work number with
            ' no qualifying rows returns 0.0 rather than failing.
            If dt.Rows.Count > 0 Then
                If dt.Rows(0).Item("SumCost") Is DBNull.Value Then
                    SumCost = 0.0
                Else
                    ' The value is converted implicitly to Double; for example, qualifying rows of
                    ' 12.5 and 7.5 give 20.0.
                    SumCost = dt.Rows(0).Item("SumCost")
                End If
            End If
        Catch ex As Exception
            SumCost = 0.0
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return SumCost
    End Function

    ''' <summary>
    ''' Same query shape, but for rows whose 审核时间 is still null. When both succeed, adding this
    ''' result to GetSumCostFromWorkNo's gives the cost over all rows of the work number.
    ''' </summary>
    Public Shared Function GetSumNoAudtingCostFromWorkNo(ByVal WorkNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Double
        Dim workNoText As String = WorkNo.Trim
        Dim meObj As Meclass.MeClass = meClassObj
        Dim sqlCnn As SqlConnection = c
        Dim SumCost As Double = 0.0

        Try
            If sqlCnn.State = ConnectionState.Closed Then
                sqlCnn.ConnectionString = meObj.SqlCnnTxt
                sqlCnn.Open()
            End If
            Dim strSql As String = "select sum(当次领料成本) as SumCost from ManufactureUsedList where  工作号=@WorkNo and (审核时间 is null)"
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = New SqlClient.SqlCommand(strSql, sqlCnn)
            da.SelectCommand.Parameters.AddWithValue("@WorkNo", workNoText.Trim)
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' A NULL sum means nothing is pending, so it is reported as 0.0.
                If dt.Rows(0).Item("SumCost") Is DBNull.Value Then
                    SumCost = 0.0
                Else
                    SumCost = dt.Rows(0).Item("SumCost")
                End If
            End If
        Catch ex As Exception
            SumCost = 0.0
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return SumCost
    End Function
End Class
End Namespace
