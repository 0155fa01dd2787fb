' Manages deductions taken from employees' base pay, one row per employee and deduction item in
' f_EmployeeBasePayDeduction. Callers set EmployeeNo, DeductionNo, Pay and MonthAll and then call
' Save, or delete and read by keys. All methods share the constructor's connection, open it only
' when it is closed and never close it, and share one data adapter whose commands are swapped per
' call. Save removes any existing row for the same employee and deduction item before inserting,
' so repeated saves of one pair replace rather than accumulate. Errors show a message box, are
' logged through myCls, and come back as False or an empty table.
Namespace DataBaseOp
Public Class EmployeeBasePayDeduction
    Dim myCls As Meclass.MeClass '通用函数
    Dim cnn As SqlClient.SqlConnection '数据连接
    Dim myLogin As Meclass.Share.Login '当前登陆信息
    ''' <summary>
    ''' Holds the last command used; each method sets the slot it needs just before executing it.
    ''' </summary>
    Dim objAdp As New SqlClient.SqlDataAdapter
    Dim txtEmployeeNo As String '员工编号
    Dim txtDeductionNo As String '基本工资扣除项目编号
    Dim dbPay As Double '工资
    Dim blMonthAll As Boolean '每月是否都计入
    Dim txtRowGuid As String '主键

    ''' <summary>
    ''' Stores the login, helper and connection; the connection's state is left untouched until a
    ''' data method runs.
    ''' </summary>
    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection)
        myLogin = LoginInformation
        myCls = meClassObj
        cnn = c
    End Sub

    Public Property MonthAll() As Boolean
        Get
            Return blMonthAll
        End Get
        Set(ByVal Value As Boolean)
            blMonthAll = Value
        End Set
    End Property

    Public Property Pay() As Double
        Get
            Return dbPay
        End Get
        Set(ByVal Value As Double)
            dbPay = Value
        End Set
    End Property

    ''' <summary>
    ''' Value is trimmed when stored and again when read; an unset value is Nothing and makes the
    ''' getter throw.
    ''' </summary>
    Public Property EmployeeNo() As String
        Get
            Return txtEmployeeNo.Trim
        End Get
        Set(ByVal Value As String)
            txtEmployeeNo = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Same trimming rule as EmployeeNo; this is the second half of the key that Save and Delete
    ''' use.
    ''' </summary>
    Public Property DeductionNo() As String
        Get
            Return txtDeductionNo.Trim
        End Get
        Set(ByVal Value As String)
            txtDeductionNo = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Read-only here and not set by Save; the stored key is created by newid() in the insert.
    ''' </summary>
    Public ReadOnly Property RowGuid() As String
        Get
            Return txtRowGuid
        End Get
    End Property

    ''' <summary>
    ''' Removes every deduction row. True means at least one row existed; an empty table or any
    ''' exception gives False.
    ''' </summary>
    Function DeleteAll() As Boolean
        DeleteAll = False
        Try
            ' 0 means closed; opening here lets callers pass a connection that has not been opened
            ' yet.
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            SQLstring = "delete from f_EmployeeBasePayDeduction"
            objAdp.DeleteCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            If objAdp.DeleteCommand.ExecuteNonQuery >= 1 Then
                DeleteAll = True
                myCls.WriteSqlLog(myLogin.UserName, Date.Now, "删除所有员工扣除基本工资条目。")
            Else
                DeleteAll = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            DeleteAll = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE clause from the non-blank trimmed keys, joined with and when both are
    ''' given. Employee E01 alone removes all of E01's deductions, deduction D01 alone removes D01
    ''' for every employee, and both blank remove the whole table. True only if at least one row was
    ''' deleted.
    ''' </summary>
    Function Delete(ByVal EmployeeNoString As String, ByVal DeductionNoString As String) As Boolean
        Delete = False
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            SQLstring = ""

            Dim WhereString As String
            WhereString = ""
            If EmployeeNoString.Trim = String.Empty Then
            ElseIf WhereString.Trim <> String.Empty Then
                WhereString = WhereString + "  and   (f_EmployeeBasePayDeduction.EmployeeNo = @EmployeeNo) "
            Else
                WhereString = " (f_EmployeeBasePayDeduction.EmployeeNo = @EmployeeNo) "
            End If
            If DeductionNoString.Trim = String.Empty Then
            ElseIf WhereString.Trim <> String.Empty Then
                WhereString = WhereString + "  and   (f_EmployeeBasePayDeduction.DeductionNo = @DeductionNo) "
            Else
                WhereString = " (f_EmployeeBasePayDeduction.DeductionNo = @DeductionNo) "
            End If

            ' With no key the statement has no WHERE clause at all.
            If WhereString.Trim = String.Empty Then
                SQLstring = "delete from f_EmployeeBasePayDeduction  "
            Else
                SQLstring = "delete from f_EmployeeBasePayDeduction where " + WhereString
            End If
            objAdp.DeleteCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            ' Parameters are added unconditionally; one that the SQL does not reference is simply
            ' not used.
            objAdp.DeleteCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNoString.Trim)
            objAdp.DeleteCommand.Parameters.AddWithValue("@DeductionNo", DeductionNoString.Trim)
            If objAdp.DeleteCommand.ExecuteNonQuery >= 1 Then
                Delete = True
                myCls.WriteSqlLog(myLogin.UserName, Date.Now, "删除员工基本扣除工资条目。" + "[员工编号：" + EmployeeNoString.Trim + "][扣除工资项目编号：" + DeductionNoString.Trim + "]")
            Else
                Delete = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Delete = False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the current deduction after deleting any row with the same employee and deduction
    ''' keys, returning True only when the insert adds a row. The two statements are not in a
    ''' transaction, so if the insert throws, the earlier row is already gone and False is returned.
    ''' </summary>
    Function Save() As Boolean
        Save = False
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If

            ' Its True or False is not checked; with a blank DeductionNo this delete removes all
            ' of the employee's deductions, and with a blank EmployeeNo all rows for that
            ' deduction item.
            Delete(EmployeeNo, DeductionNo)

            ' The stored flag is the text Yes or No; the initial Yes is always overwritten by the
            ' If below.
            Dim MonthAllString As String = "Yes"

            If MonthAll = True Then
                MonthAllString = "Yes"
            Else
                MonthAllString = "No"
            End If

            Dim SQLstring As String
            ' Pay is passed as a Double parameter; RowGuid is generated on the server for each
            ' insert.
            SQLstring = "insert into f_EmployeeBasePayDeduction (EmployeeNo,DeductionNo,Pay,MonthAll,RowGuid) values (@EmployeeNo,@DeductionNo,@Pay,@MonthAll,newid())"
            objAdp.InsertCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            objAdp.InsertCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@DeductionNo", DeductionNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@Pay", Pay)
            objAdp.InsertCommand.Parameters.AddWithValue("@MonthAll", MonthAllString.Trim)
            If objAdp.InsertCommand.ExecuteNonQuery >= 1 Then
                Save = True
                myCls.WriteSqlLog(myLogin.UserName, Date.Now, "新增员工基本工资扣除项目" + "[员工编号：" + EmployeeNo.Trim + "][工资编号：" + DeductionNo.Trim + "][工资额：" + Pay.ToString.Trim + "]。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Save = False
        End Try
    End Function

    ''' <summary>
    ''' Lists all deduction rows with employee, department, job and deduction item details, or an
    ''' empty table after an error.
    ''' </summary>
    Function ReadAll() As DataTable
        Dim rt As New DataTable
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            ' The deduction table is left-joined to f_DeductionItem and the result right-joined to
            ' the employee side. Deductions whose employee, department, job or item is missing
            ' therefore still appear with nulls in those columns. Aliases name the DataTable
            ' columns, and sorting is by the department alias, then the job alias.
            SQLstring = "SELECT f_EmployeeBasePayDeduction.EmployeeNo AS 员工编号, b_Employee.Name AS 员工姓名, b_Employee.Sex AS 性别, b_bm.BmName AS 部门, " + _
                         " b_Job.JobName AS 岗位名称, b_Employee.Diploma AS 文凭, b_Employee.SkillStep AS 技能职称, f_EmployeeBasePayDeduction.DeductionNo AS 基本工资扣除项目编号, " + _
                         " f_DeductionItem.Name AS 工资扣除项目名称, f_EmployeeBasePayDeduction.Pay AS 工资额, f_EmployeeBasePayDeduction.MonthAll AS 是否每月记入, " + _
                         " f_EmployeeBasePayDeduction.RowGuid FROM b_bm RIGHT OUTER JOIN b_Employee ON b_bm.BmNo = b_Employee.BmNo LEFT OUTER JOIN b_Job ON" + _
                         " b_Employee.JobNo = b_Job.JobNo RIGHT OUTER JOIN f_EmployeeBasePayDeduction LEFT OUTER JOIN f_DeductionItem ON f_EmployeeBasePayDeduction.DeductionNo =" + _
                         " f_DeductionItem.DeductionNo ON b_Employee.No = f_EmployeeBasePayDeduction.EmployeeNo ORDER BY 部门, 岗位名称"
            objAdp.SelectCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            objAdp.Fill(rt)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return rt
    End Function

    ''' <summary>
    ''' ReadAll's query filtered to one trimmed employee number.
    ''' </summary>
    Function Read(ByVal EmployeeNoString As String) As DataTable
        Dim rt As New DataTable
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            SQLstring = "SELECT f_EmployeeBasePayDeduction.EmployeeNo AS 员工编号, b_Employee.Name AS 员工姓名, b_Employee.Sex AS 性别, b_bm.BmName AS 部门, " + _
                    " b_Job.JobName AS 岗位名称, b_Employee.Diploma AS 文凭, b_Employee.SkillStep AS 技能职称, f_EmployeeBasePayDeduction.DeductionNo AS 基本工资扣除项目编号, " + _
                    " f_DeductionItem.Name AS 工资扣除项目名称, f_EmployeeBasePayDeduction.Pay AS 工资额, f_EmployeeBasePayDeduction.MonthAll AS 是否每月记入, " + _
                    " f_EmployeeBasePayDeduction.RowGuid FROM b_bm RIGHT OUTER JOIN b_Employee ON b_bm.BmNo = b_Employee.BmNo LEFT OUTER JOIN b_Job ON" + _
                    " b_Employee.JobNo = b_Job.JobNo RIGHT OUTER JOIN f_EmployeeBasePayDeduction LEFT OUTER JOIN f_DeductionItem ON f_EmployeeBasePayDeduction.DeductionNo =" + _
                    " f_DeductionItem.DeductionNo ON b_Employee.No = f_EmployeeBasePayDeduction.EmployeeNo where f_EmployeeBasePayDeduction.EmployeeNo=@EmployeeNo" + _
                    " ORDER BY 部门, 岗位名称"
            objAdp.SelectCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNoString.Trim)
            objAdp.Fill(rt)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return rt
    End Function

    ''' <summary>
    ''' Looks up a single employee and deduction pair; unlike Delete, blank keys are compared as
    ''' given, so they are not treated as wildcards.
    ''' </summary>
    Function Read(ByVal EmployeeNoString As String, ByVal DeductionNoString As String) As DataTable
        Dim rt As New DataTable
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            SQLstring = "SELECT f_EmployeeBasePayDeduction.EmployeeNo AS 员工编号, b_Employee.Name AS 员工姓名, b_Employee.Sex AS 性别, b_bm.BmName AS 部门, " + _
                    " b_Job.JobName AS 岗位名称, b_Employee.Diploma AS 文凭, b_Employee.SkillStep AS 技能职称, f_EmployeeBasePayDeduction.DeductionNo AS 基本工资扣除项目编号, " + _
                    " f_DeductionItem.Name AS 工资扣除项目名称, f_EmployeeBasePayDeduction.Pay AS 工资额, f_EmployeeBasePayDeduction.MonthAll AS 是否每月记入, " + _
                    " f_EmployeeBasePayDeduction.RowGuid FROM b_bm RIGHT OUTER JOIN b_Employee ON b_bm.BmNo = b_Employee.BmNo LEFT OUTER JOIN b_Job ON" + _
                    " b_Employee.JobNo = b_Job.JobNo RIGHT OUTER JOIN f_EmployeeBasePayDeduction LEFT OUTER JOIN f_DeductionItem ON f_EmployeeBasePayDeduction.DeductionNo =" + _
                    " f_DeductionItem.DeductionNo ON b_Employee.No = f_EmployeeBasePayDeduction.EmployeeNo where (f_EmployeeBasePayDeduction.EmployeeNo=@EmployeeNo)" + _
                    " and (f_EmployeeBasePayDeduction.DeductionNo=@DeductionNo) ORDER BY 部门, 岗位名称"
            objAdp.SelectCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNoString.Trim)
            objAdp.SelectCommand.Parameters.AddWithValue("@DeductionNo", DeductionNoString.Trim)
            ' Fill adds rows to rt; after an exception rt keeps whatever was loaded, usually
            ' nothing.
            objAdp.Fill(rt)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return rt
    End Function
End Class
End Namespace
