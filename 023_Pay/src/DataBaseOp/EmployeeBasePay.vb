' Keeps per-employee base pay items in the f_EmployeeBasePay table: callers fill the properties
' and call Save, or call Delete, DeleteAll, ReadAll or Read with key strings. Every method reuses
' the connection handed to the constructor, opening it on demand with the connection text from
' myCls and leaving it open afterwards. They also reuse one data adapter whose command slots are
' overwritten per call. Save replaces rather than only inserts, since it first deletes any row
' with the same employee and pay item keys. Failures are shown in a message box, written to the
' error file, and returned as False or an empty table rather than thrown.
Namespace DataBaseOp
Public Class EmployeeBasePay
    Dim myCls As Meclass.MeClass '通用函数
    Dim cnn As SqlClient.SqlConnection '数据连接
    Dim myLogin As Meclass.Share.Login '当前登陆信息
    ''' <summary>
    ''' Shared by every method; only its DeleteCommand, InsertCommand or SelectCommand slot is
    ''' replaced before each use, so the adapter holds whatever command ran last.
    ''' </summary>
    Dim objAdp As New SqlClient.SqlDataAdapter
    Dim txtEmployeeNo As String '员工编号
    Dim txtPayNo As String '基本工资项目编号
    Dim dbPay As Double '工资
    Dim blMonthAll As Boolean '每月是否都计入
    Dim txtRowGuid As String '主键

    ''' <summary>
    ''' The connection is kept by reference and not opened here; the first data method to run opens
    ''' it if it is closed.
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
    ''' Trims on both set and get, so keys passed to SQL carry no surrounding spaces; reading it
    ''' before it was set calls Trim on Nothing and throws, which Save turns into a False result.
    ''' </summary>
    Public Property EmployeeNo() As String
        Get
            Return txtEmployeeNo.Trim
        End Get
        Set(ByVal Value As String)
            txtEmployeeNo = Value.Trim
        End Set
    End Property

    Public Property PayNo() As String
        Get
            Return txtPayNo.Trim
        End Get
        Set(ByVal Value As String)
            txtPayNo = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Not filled by Save, since the row key is generated by newid() in the insert statement.
    ''' </summary>
    Public Property RowGuid() As String
        Get
            Return txtRowGuid
        End Get
        Set(ByVal Value As String)
            txtRowGuid = Value
        End Set
    End Property
    ''' <summary>
    ''' Empties the whole table; returns True only when at least one row went away, so an already
    ''' empty table gives False even though nothing failed.
    ''' </summary>
    Function DeleteAll() As Boolean
        DeleteAll = False
        Try
            ' State 0 is ConnectionState.Closed; an already open connection is reused as is, and
            ' no method here closes it.
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            SQLstring = "delete from f_EmployeeBasePay"
            objAdp.DeleteCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            If objAdp.DeleteCommand.ExecuteNonQuery >= 1 Then
                DeleteAll = True
                myCls.WriteSqlLog(myLogin.UserName, Date.Now, "删除所有员工基本工资条目。")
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
    ''' Deletes rows matching whichever keys are non-blank after trimming, returning True only if at
    ''' least one row was removed. For example, employee E01 with a blank pay item removes every pay
    ''' item of E01, both keys remove only that pair, and two blank keys remove every row in the
    ''' table. A Nothing argument makes Trim throw, which is caught and gives False.
    ''' </summary>
    Function Delete(ByVal EmployeeNoString As String, ByVal PayNoString As String) As Boolean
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
                WhereString = WhereString + "  and   (f_EmployeeBasePay.EmployeeNo = @EmployeeNo) "
            Else
                WhereString = " (f_EmployeeBasePay.EmployeeNo = @EmployeeNo) "
            End If
            If PayNoString.Trim = String.Empty Then
            ElseIf WhereString.Trim <> String.Empty Then
                WhereString = WhereString + "  and   (f_EmployeeBasePay.PayNo = @PayNo) "
            Else
                WhereString = " (f_EmployeeBasePay.PayNo = @PayNo) "
            End If

            ' No non-blank key leaves the statement without a WHERE clause, which deletes all rows
            ' just like DeleteAll.
            If WhereString.Trim = String.Empty Then
                SQLstring = "delete from f_EmployeeBasePay  "
            Else
                SQLstring = "delete from f_EmployeeBasePay where " + WhereString
            End If
            objAdp.DeleteCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            ' Both parameters are always added, even when the WHERE clause does not mention one of
            ' them.
            objAdp.DeleteCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNoString.Trim)
            objAdp.DeleteCommand.Parameters.AddWithValue("@PayNo", PayNoString.Trim)
            If objAdp.DeleteCommand.ExecuteNonQuery >= 1 Then
                Delete = True
                myCls.WriteSqlLog(myLogin.UserName, Date.Now, "删除员工基本工资条目。" + "[员工编号：" + EmployeeNoString.Trim + "][工资项目编号：" + PayNoString.Trim + "]")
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
    ''' Writes the current property values as one row, replacing any row with the same employee and
    ''' pay item keys, and returns True when the insert added a row. The delete and insert run as
    ''' separate statements with no transaction, so a failing insert leaves the old row already
    ''' removed. A blank EmployeeNo makes the preceding delete match every row for that pay item.
    ''' </summary>
    Function Save() As Boolean
        Save = False
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If

            ' Result ignored: finding no earlier row is the normal case for a new item.
            Delete(EmployeeNo, PayNo)

            ' MonthAll is stored as the text Yes or No, not as a bit.
            Dim MonthAllString As String = "Yes"

            If MonthAll = True Then
                MonthAllString = "Yes"
            Else
                MonthAllString = "No"
            End If

            Dim SQLstring As String
            ' RowGuid comes from newid() on the server, so each save gives the row a new key even
            ' when it replaces an existing one.
            SQLstring = "insert into f_EmployeeBasePay (EmployeeNo,PayNo,Pay,MonthAll,RowGuid) values (@EmployeeNo,@PayNo,@Pay,@MonthAll,newid())"
            objAdp.InsertCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            objAdp.InsertCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@PayNo", PayNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@Pay", Pay)
            objAdp.InsertCommand.Parameters.AddWithValue("@MonthAll", MonthAllString.ToString.Trim)
            If objAdp.InsertCommand.ExecuteNonQuery >= 1 Then
                Save = True
                myCls.WriteSqlLog(myLogin.UserName, Date.Now, "新增员工基本工资项目" + "[员工编号：" + EmployeeNo.Trim + "][工资编号：" + PayNo.Trim + "][工资额：" + Pay.ToString.Trim + "]。")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Save = False
        End Try
    End Function

    ''' <summary>
    ''' Returns every base pay row with employee, department, job and pay item details; on error the
    ''' message is shown and an empty or partly filled table is returned.
    ''' </summary>
    Function ReadAll() As DataTable
        Dim rt As New DataTable
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            ' f_EmployeeBasePay is first left-joined to f_PayItem, and that result is right-joined
            ' to the employee, department and job rows. Each pay row therefore appears even when
            ' the employee, department, job or pay item is missing, with those columns left null.
            ' The Chinese aliases become the DataTable column names, and ORDER BY sorts on the
            ' department and job aliases.
            SQLstring = "SELECT f_EmployeeBasePay.EmployeeNo AS 员工编号, b_Employee.Name AS 员工姓名, b_Employee.Sex AS 性别, b_bm.BmName AS 部门, " + _
            " b_Job.JobName AS 岗位名称, b_Employee.Diploma AS 文凭, b_Employee.SkillStep AS 技能职称, f_EmployeeBasePay.PayNo AS 基本工资项目编号, " + _
            " f_PayItem.PayName AS 工资项目名称, f_EmployeeBasePay.Pay AS 工资额, f_EmployeeBasePay.MonthAll AS 是否每月记入, " + _
            " f_EmployeeBasePay.RowGuid FROM b_bm RIGHT OUTER JOIN b_Employee ON b_bm.BmNo = b_Employee.BmNo LEFT OUTER JOIN b_Job ON" + _
            " b_Employee.JobNo = b_Job.JobNo RIGHT OUTER JOIN f_EmployeeBasePay LEFT OUTER JOIN f_PayItem ON f_EmployeeBasePay.PayNo =" + _
            " f_PayItem.PayNo ON b_Employee.No = f_EmployeeBasePay.EmployeeNo ORDER BY 部门, 岗位名称"

            objAdp.SelectCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            objAdp.Fill(rt)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return rt
    End Function

    ''' <summary>
    ''' Same columns and ordering as ReadAll, restricted to one trimmed employee number; an unknown
    ''' number gives an empty table.
    ''' </summary>
    Function Read(ByVal EmployeeNoString As String) As DataTable
        Dim rt As New DataTable
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            SQLstring = "SELECT f_EmployeeBasePay.EmployeeNo AS 员工编号, b_Employee.Name AS 员工姓名, b_Employee.Sex AS 性别, b_bm.BmName AS 部门, " + _
                   " b_Job.JobName AS 岗位名称, b_Employee.Diploma AS 文凭, b_Employee.SkillStep AS 技能职称, f_EmployeeBasePay.PayNo AS 基本工资项目编号, " + _
                   " f_PayItem.PayName AS 工资项目名称, f_EmployeeBasePay.Pay AS 工资额, f_EmployeeBasePay.MonthAll AS 是否每月记入, " + _
                   " f_EmployeeBasePay.RowGuid FROM b_bm RIGHT OUTER JOIN b_Employee ON b_bm.BmNo = b_Employee.BmNo LEFT OUTER JOIN b_Job ON" + _
                   " b_Employee.JobNo = b_Job.JobNo RIGHT OUTER JOIN f_EmployeeBasePay LEFT OUTER JOIN f_PayItem ON f_EmployeeBasePay.PayNo =" + _
                   " f_PayItem.PayNo ON b_Employee.No = f_EmployeeBasePay.EmployeeNo where f_EmployeeBasePay.EmployeeNo=@EmployeeNo" + _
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
    ''' Restricts the ReadAll query to one employee and one pay item; a blank key is matched
    ''' literally rather than ignored as in Delete, so it normally returns no rows.
    ''' </summary>
    Function Read(ByVal EmployeeNoString As String, ByVal PayNoString As String) As DataTable
        Dim rt As New DataTable
        Try
            If cnn.State = 0 Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim SQLstring As String
            SQLstring = "SELECT f_EmployeeBasePay.EmployeeNo AS 员工编号, b_Employee.Name AS 员工姓名, b_Employee.Sex AS 性别, b_bm.BmName AS 部门, " + _
                   " b_Job.JobName AS 岗位名称, b_Employee.Diploma AS 文凭, b_Employee.SkillStep AS 技能职称, f_EmployeeBasePay.PayNo AS 基本工资项目编号, " + _
                   " f_PayItem.PayName AS 工资项目名称, f_EmployeeBasePay.Pay AS 工资额, f_EmployeeBasePay.MonthAll AS 是否每月记入, " + _
                   " f_EmployeeBasePay.RowGuid FROM b_bm RIGHT OUTER JOIN b_Employee ON b_bm.BmNo = b_Employee.BmNo LEFT OUTER JOIN b_Job ON" + _
                   " b_Employee.JobNo = b_Job.JobNo RIGHT OUTER JOIN f_EmployeeBasePay LEFT OUTER JOIN f_PayItem ON f_EmployeeBasePay.PayNo =" + _
                   " f_PayItem.PayNo ON b_Employee.No = f_EmployeeBasePay.EmployeeNo where (f_EmployeeBasePay.EmployeeNo=@EmployeeNo)" + _
                   " and (f_EmployeeBasePay.PayNo=@PayNo) ORDER BY 部门, 岗位名称"
            objAdp.SelectCommand = New SqlClient.SqlCommand(SQLstring, cnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@EmployeeNo", EmployeeNoString.Trim)
            objAdp.SelectCommand.Parameters.AddWithValue("@PayNo", PayNoString.Trim)
            objAdp.Fill(rt)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return rt
    End Function
End Class
End Namespace
