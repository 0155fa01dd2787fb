Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' One month's 工资 of an employee. Save replaces the record of that month.
''' </summary>
Public Class PayList

#Region "成员变量定义"
    Dim myCls As Meclass.MeClass
    Dim cnn As SqlConnection
    Dim myLogin As Meclass.Share.Login
    Dim objAdp As New SqlDataAdapter
#End Region

    Public DatePay As Date
    Public PayNo As String
    Public EmployeeNo As String
    Public Pay As Double

    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        myLogin = LoginInformation
        myCls = meClassObj
        cnn = c
    End Sub

    ' 保存员工当月的工资记录
    Public Function Save() As Boolean
        Dim bolRet As Boolean
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            objAdp.DeleteCommand = New SqlCommand("delete from f_PayList where EmployeeNo=@EmployeeNo and PayNo=@PayNo and dbo.DateToStringYYYYMM(Date)=dbo.DateToStringYYYYMM(@Date)", cnn)
            objAdp.DeleteCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNo.Trim)
            objAdp.DeleteCommand.Parameters.AddWithValue("@PayNo", PayNo.Trim)
            objAdp.DeleteCommand.Parameters.AddWithValue("@Date", DatePay)
            objAdp.DeleteCommand.ExecuteNonQuery()
            objAdp.InsertCommand = New SqlCommand("insert into f_PayList (Date,EmployeeNo,PayNo,Pay,RowGuid) values (@Date,@EmployeeNo,@PayNo,@Pay,newid())", cnn)
            objAdp.InsertCommand.Parameters.AddWithValue("@Date", DatePay)
            objAdp.InsertCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@PayNo", PayNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@Pay", Pay)
            bolRet = objAdp.InsertCommand.ExecuteNonQuery >= 1
            If bolRet Then myCls.WriteSqlLog(myLogin.UserName, Now, "保存员工[" & EmployeeNo.Trim & "]" & DatePay.ToString("yyyy-MM") & "的工资[" & PayNo.Trim & "]。")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            bolRet = False
        End Try
        Return bolRet
    End Function
End Class
End Namespace
