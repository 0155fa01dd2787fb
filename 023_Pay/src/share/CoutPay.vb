' Supplies single pay figures for payroll work: rate lookups by job, by years of service and by
' skill step, an employee's standing amount for a pay or deduction item, and the amount already
' recorded for an item in a given month. Some functions hand the lookup to DataBaseOp reader
' classes, while others query the shared connection directly, opening it from the helper's
' connection text when it is closed and leaving it open. Every function catches its own errors,
' shows and logs them, and returns 0, so a result of 0 can mean a real zero, a missing row or a
' failure.
Namespace share
Public Class CoutPay

    ''' <summary>
    ''' Builds a job pay reader on the shared connection; Read reports whether the trimmed job
    ''' number was found, and only then is its Pay taken. A null job number throws on Trim inside
    ''' the Try and so also yields 0.
    ''' </summary>
    Public Shared Function GetJobPay(ByVal JobNoString As String, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Double
        Dim Money As Double = 0
        Try
            Dim o As New DataBaseOp.JobPay(LoginInformation, meClassObj, c)
            If o.Read(JobNoString.Trim) Then
                Money = o.Pay
            End If
        Catch ex As Exception
            Money = 0
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return Money
    End Function
    ''' <summary>
    ''' Same lookup pattern keyed by a year count, such as the value GetLengthOfService returns; a
    ''' count with no matching row gives 0.
    ''' </summary>
    Public Shared Function GetLengthOfServicePay(ByVal YearInt As Integer, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Double
        Dim Money As Double = 0
        Try
            Dim o As New DataBaseOp.LengthOfServicePay(LoginInformation, meClassObj, c)
            If o.Read(YearInt) Then
                Money = o.Pay
            End If
        Catch ex As Exception
            Money = 0
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return Money
    End Function
    ''' <summary>
    ''' Same lookup pattern keyed by trimmed skill step text, such as the Skillstep values
    ''' SetCmbSkillStep offers.
    ''' </summary>
    Public Shared Function GetSkillStepPay(ByVal SkillStepPayString As String, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Double
        Dim Money As Double = 0
        Try
            Dim o As New DataBaseOp.SkillStepPay(LoginInformation, meClassObj, c)
            If o.Read(SkillStepPayString.Trim) Then
                Money = o.Pay

            End If
        Catch ex As Exception
            Money = 0
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return Money
    End Function
    ''' <summary>
    ''' Counts years since hire using the database server's clock rather than the local one, so the
    ''' result does not depend on the client machine's time. An unknown employee number returns 0,
    ''' the same as someone hired less than a year ago.
    ''' </summary>
    Public Shared Function GetLengthOfService(ByVal EmployeeNoString As String, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Integer
        Dim I As Integer = 0
        Try
            ' Only a closed connection is reopened; an already open one is reused as is and is not
            ' closed afterwards.
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = meClassObj.SqlCnnTxt
                c.Open()
            End If
            Dim sda As New SqlClient.SqlDataAdapter
            Dim ServerNowDate As Date = meClassObj.GetCurrentServerDateTime()
            Dim SqlTxt As String = "select No,HireDate from b_Employee where No=@No"
            Dim dt As New DataTable
            sda.SelectCommand = New SqlClient.SqlCommand(SqlTxt, c)
            sda.SelectCommand.Parameters.AddWithValue("@No", EmployeeNoString.Trim)
            sda.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' A NULL HireDate cannot convert to Date, so it throws and the catch returns 0. A
                ' hire date in the future gives negative days, and integer division truncates
                ' toward zero, so up to 364 days ahead still yields 0.
                Dim HireDate As Date = dt.Rows(0).Item("HireDate")
                ' Whole years of service: 548 days gives 1. Leap days are not counted.
                I = (ServerNowDate - HireDate).Days \ 365

            Else
                I = 0
            End If

        Catch ex As Exception
            I = 0
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
        End Try
        Return I
    End Function
    ''' <summary>
    ''' Reads the employee's standing amount for a pay item through the reader class and takes the
    ''' "工资额" column of the first row; extra rows are ignored and an empty table gives 0. A NULL
    ''' amount fails conversion and also ends in 0.
    ''' </summary>
    Public Shared Function GetEmployeeBasePay(ByVal EmployeeNoString As String, ByVal PayNoString As String, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Double
        Dim Money As Double = 0
        Try
            Dim o As New DataBaseOp.EmployeeBasePay(LoginInformation, meClassObj, c)
            Dim table As DataTable = o.Read(EmployeeNoString.Trim, PayNoString.Trim)
            If table.Rows.Count > 0 Then
                Money = table.Rows(0).Item("工资额")
            Else
                Money = 0
            End If
        Catch ex As Exception
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Money = 0

        End Try
        Return Money
    End Function
    ''' <summary>
    ''' Mirror of GetEmployeeBasePay for deduction items, reading the same "工资额" column from the
    ''' deduction reader's table.
    ''' </summary>
    Public Shared Function GetEmployeeDeductionBasePay(ByVal EmployeeNoString As String, ByVal DeductionNoString As String, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Double
        Dim Money As Double = 0
        Try
            Dim o As New DataBaseOp.EmployeeBasePayDeduction(LoginInformation, meClassObj, c)
            Dim table As DataTable = o.Read(EmployeeNoString.Trim, DeductionNoString.Trim)
            If table.Rows.Count > 0 Then
                Money = table.Rows(0).Item("工资额")
            Else
                Money = 0
            End If
        Catch ex As Exception
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Money = 0

        End Try
        Return Money
    End Function
    ''' <summary>
    ''' Fetches the Pay already recorded in f_PayList for one employee and pay item in the month of
    ''' DatePay.
    ''' </summary>
    Public Shared Function GetPayFromPaylist(ByVal DatePay As Date, ByVal EmployeeNOString As String, ByVal PayNoString As String, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Double
        Dim sum As Double = 0
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = meClassObj.SqlCnnTxt
                c.Open()
            End If
            Dim sda As New SqlClient.SqlDataAdapter
            Dim strSql As String
            Dim dt As New DataTable
            ' Both sides go through dbo.DateToStringYYYYMM, so only year and month are compared,
            ' and any day within a month selects that month's row. The date is sent as fixed
            ' yyyy-MM-dd text, so the client's culture settings do not change it.
            strSql = "select Pay from f_PayList where (Employeeno=@EmployeeNo) and (PayNo=@PayNo) and (dbo.DateToStringYYYYMM(f_PayList.Date) = dbo.DateToStringYYYYMM(CONVERT(DATETIME, @DatePay, 102)))"
            sda.SelectCommand = New SqlClient.SqlCommand(strSql, c)
            sda.SelectCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNOString.Trim)
            sda.SelectCommand.Parameters.AddWithValue("@PayNo", PayNoString.Trim)
            sda.SelectCommand.Parameters.AddWithValue("@DatePay", DatePay.ToString("yyyy-MM-dd"))
            sda.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' If several rows share the month only the first is used; a DBNull Pay throws on
                ' conversion and returns 0.
                sum = dt.Rows(0).Item("Pay")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            sum = 0
        End Try
        Return sum

    End Function
    ''' <summary>
    ''' Same month-matching lookup against f_DeductionList, keyed by deduction item instead of pay
    ''' item.
    ''' </summary>
    Public Shared Function GetDeductionPayFromDeductionlist(ByVal DatePay As Date, ByVal EmployeeNOString As String, ByVal DeductionNoString As String, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Double
        Dim sum As Double = 0
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = meClassObj.SqlCnnTxt
                c.Open()
            End If
            Dim sda As New SqlClient.SqlDataAdapter
            Dim strSql As String
            Dim dt As New DataTable
            strSql = "select Pay from f_DeductionList where (Employeeno=@EmployeeNo) and (DeductionNo=@DeductionNo) and (dbo.DateToStringYYYYMM(f_DeductionList.Date) = dbo.DateToStringYYYYMM(CONVERT(DATETIME, @DatePay, 102)))"
            sda.SelectCommand = New SqlClient.SqlCommand(strSql, c)
            sda.SelectCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNOString.Trim)
            sda.SelectCommand.Parameters.AddWithValue("@DeductionNo", DeductionNoString.Trim)
            sda.SelectCommand.Parameters.AddWithValue("@DatePay", DatePay.ToString("yyyy-MM-dd"))
            sda.Fill(dt)
            If dt.Rows.Count > 0 Then
                sum = dt.Rows(0).Item("Pay")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            sum = 0
        End Try
        Return sum

    End Function
End Class
End Namespace
