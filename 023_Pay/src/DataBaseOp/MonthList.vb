Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' One month's pay or deduction of an employee under an item number. Saving replaces the
''' record of that month.
''' </summary>
Public MustInherit Class MonthList

#Region "成员变量定义"
    Dim myCls As Meclass.MeClass
    Dim cnn As SqlConnection
    Dim myLogin As Meclass.Share.Login
    Dim objAdp As New SqlDataAdapter
    ''' <summary>
    ''' Set by each subclass: the table, the column holding the item number, and a name used only in
    ''' the log text.
    ''' </summary>
    Dim strTable, strColumn, strName As String
#End Region

    ''' <summary>
    ''' Written as given, and compared through dbo.DateToStringYYYYMM when finding the record to
    ''' replace.
    ''' </summary>
    Public DatePay As Date
    Public EmployeeNo As String
    Public Pay As Double

    Protected Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection, ByVal TableName As String, ByVal ColumnName As String, ByVal ItemName As String)
        myLogin = LoginInformation
        myCls = meClassObj
        cnn = c
        strTable = TableName
        strColumn = ColumnName
        strName = ItemName
    End Sub

    ' 保存员工当月的记录
    Protected Function SaveItem(ByVal ItemNo As String) As Boolean
        ' Stays False unless the insert adds a row.
        Dim bolRet As Boolean
        Try
            ' An open connection is reused; a closed one is given myCls's connection string first.
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            ' Deleting first means a second save for the same employee, item and month leaves one
            ' row; both sides of the date pass through the same function.
            objAdp.DeleteCommand = New SqlCommand("delete from " & strTable & " where EmployeeNo=@EmployeeNo and " & strColumn & "=@ItemNo and dbo.DateToStringYYYYMM(Date)=dbo.DateToStringYYYYMM(@Date)", cnn)
            objAdp.DeleteCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNo.Trim)
            objAdp.DeleteCommand.Parameters.AddWithValue("@ItemNo", ItemNo.Trim)
            objAdp.DeleteCommand.Parameters.AddWithValue("@Date", DatePay)
            objAdp.DeleteCommand.ExecuteNonQuery()
            ' Each insert gets a new RowGuid from newid().
            objAdp.InsertCommand = New SqlCommand("insert into " & strTable & " (Date,EmployeeNo," & strColumn & ",Pay,RowGuid) values (@Date,@EmployeeNo,@ItemNo,@Pay,newid())", cnn)
            objAdp.InsertCommand.Parameters.AddWithValue("@Date", DatePay)
            objAdp.InsertCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@ItemNo", ItemNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@Pay", Pay)
            ' True when the insert reports at least one row.
            bolRet = objAdp.InsertCommand.ExecuteNonQuery >= 1
            ' The month in the log is DatePay formatted as year-month.
            If bolRet Then myCls.WriteSqlLog(myLogin.UserName, Now, "保存员工[" & EmployeeNo.Trim & "]" & DatePay.ToString("yyyy-MM") & "的" & strName & "[" & ItemNo.Trim & "]。")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            ' Any exception is shown and logged, and the function returns False.
            bolRet = False
        End Try
        Return bolRet
    End Function
End Class
End Namespace
