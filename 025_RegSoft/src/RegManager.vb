Imports System.Data.SqlClient

''' <summary>
''' Licenses an application per machine by storing trial counts and registration codes in the
''' syslogin table, keyed by the hardware code from ReadPhysicalDrive (expname) and the software
''' code (explogin). The constructor seeds a trial count of 800 on first run, and isTry or
''' isTryElseErp then check the remaining count and normally subtract one per call, with isTry also
''' applying usage limits read from business tables. Codes are made by RunCount hashing:
''' ApplicationRegCode hashes hardware, software, company and key, and RegCode hashes the key plus
''' that request code. SaveRegCode and isReg compare user input and stored codes against RegCode.
''' The database methods share one connection and one data adapter, swapping the adapter's commands
''' per query.
''' </summary>
Public Class RegManager

    ''' <summary>
    ''' Connection supplied by the caller; each database method opens it with the stored connection
    ''' string only when it is closed, and none of these methods close it.
    ''' </summary>
    Private objCnn As SqlConnection
    ''' <summary>
    ''' Shared adapter; every query overwrites one of its Select, Insert, Update or Delete commands,
    ''' so calls must not overlap on one instance.
    ''' </summary>
    Private objAdp As New SqlDataAdapter
    Private objDs As New DataSet

    ''' <summary>
    ''' Kept trimmed; reapplied to objCnn whenever a method finds the connection closed.
    ''' </summary>
    Private objConnectionString As String = String.Empty

    ''' <summary>
    ''' Software code, company and key, trimmed at construction; all three feed the hashes in
    ''' ApplicationRegCode, isOk and RegCode, so changing any one changes every code derived from
    ''' them.
    ''' </summary>
    Private SoftCodeValue As String = String.Empty
    Private CompanyValue As String = String.Empty
    Private regKeyValue As String = String.Empty

    '总的构造函数，将连接作为参数传递进来
    Public Sub New(ByRef objConnection As SqlConnection, ByVal ConnectionString As String, ByVal SoftCode As String, ByVal Company As String, ByVal Key As String)
        ' No argument may be Nothing: these Trim calls sit outside any Try, so a Nothing string
        ' throws from the constructor.
        Me.objCnn = objConnection
        Me.objConnectionString = ConnectionString.Trim
        Me.SoftCodeValue = SoftCode.Trim
        Me.CompanyValue = Company.Trim
        Me.regKeyValue = Key.Trim

        ' Runs a database lookup, and possibly an insert, on every construction, so the connection
        ' must be usable by the time the object is created.
        Me.CreateTryFirstTimeRun()
    End Sub

    '如果是第一次使用，直接赋予800天的有效期
    Private Sub CreateTryFirstTimeRun()
        ' Any exception here, including a database failure, is swallowed by the empty Catch,
        ' leaving the object usable without a syslogin row.
        Try
            Dim SQL As String
            Dim regTable As New DataTable

            ' The connection string is set only while closed, since SqlConnection rejects a change
            ' to it while open.
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString.Trim
                objCnn.Open()
            End If

            SQL = "select expt from syslogin where expname=@expname and explogin=@explogin"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@expname", ReadHDDCode.Trim)
            objAdp.SelectCommand.Parameters.AddWithValue("@explogin", ReadSoftCode.Trim)
            objAdp.Fill(regTable)

            ' Any existing row for this machine and software pair, with or without a trial count,
            ' counts as already started, so the 800 seed is written only once per pair.
            If regTable.Rows.Count > 0 Then
                Exit Sub
            Else
                Me.TryRegSaveTable(Me.ReadHDDCode.Trim, Me.ReadSoftCode, "800")
            End If
        Catch ex As Exception

        End Try
    End Sub

    '读硬盘编码
    Public ReadOnly Property ReadHDDCode() As String
        Get
            Try
                ' Calls the native routine on every read rather than caching; any exception from
                ' it yields an empty hardware code, which then keys syslogin rows like any other
                ' value.
                ReadHDDCode = ReadPhysicalDrive()
            Catch ex As Exception
                ReadHDDCode = String.Empty
            End Try
        End Get
    End Property

    '读软件编码
    Public ReadOnly Property ReadSoftCode() As String
        Get
            ReadSoftCode = SoftCodeValue.Trim
        End Get
    End Property

    '读公司名
    Public ReadOnly Property ReadCompany() As String
        Get
            ReadCompany = CompanyValue.Trim
        End Get
    End Property

    '设置公司名
    Public Sub SetCompany(ByVal CompanyName As String)
        CompanyValue = CompanyName.Trim
    End Sub

    '读key
    Private ReadOnly Property ReadKey() As String
        Get
            ReadKey = regKeyValue.Trim
        End Get
    End Property

    '读已经生成的注册编码
    Public Function ReadRegCode(ByVal hddID As String, ByVal SoftKeyString As String) As String
        ' Returns the stored registration code for the given pair, or empty when no row exists,
        ' the column is NULL, or the query fails; isReg compares this against RegCode.
        Dim regCodeStr As String = String.Empty
        Dim SQL As String
        Dim regTable As New DataTable
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString.Trim
                objCnn.Open()
            End If
            SQL = "select ExptoHdd from syslogin where ExpName=@expname and explogin=@explogin"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@expname", hddID.ToString.Trim)
            objAdp.SelectCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
            objAdp.Fill(regTable)
            If regTable.Rows.Count > 0 Then
                ' Only the first matching row is read; a NULL exptohdd becomes an empty string
                ' through DBNull.ToString.
                regCodeStr = regTable.Rows(0).Item("ExptoHdd").ToString.Trim
            Else
                regCodeStr = String.Empty
            End If
        Catch ex As Exception
            regCodeStr = String.Empty
        End Try

        ReadRegCode = regCodeStr.Trim
    End Function

    '已过时，需要用到的话，请使用RegSaveToTable
    <Obsolete("此Function已过时，请使用RegSaveToTable或SaveRegCode(byval regCodeString)")> _
Private Function SaveRegCode(ByVal hddID As String, ByVal SoftKeyString As String, ByVal regCodeStr As String) As Boolean
        ' Replaces the pair's rows by delete then insert; the new row carries no expt value, so
        ' any trial count for the pair is lost.
        Dim andOK As Boolean = False
        Dim SQL As String
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString.Trim
                objCnn.Open()
            End If
            SQL = "delete from syslogin where ExpName=@expname and explogin=@explogin"
            objAdp.DeleteCommand = New SqlCommand(SQL, objCnn)
            objAdp.DeleteCommand.Parameters.AddWithValue("@expname", hddID.Trim)
            objAdp.DeleteCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
            objAdp.DeleteCommand.ExecuteNonQuery()


            SQL = "insert into syslogin (expname,exptohdd,explogin) values (@expname,@exptohdd,@explogin)"
            objAdp.InsertCommand = New SqlCommand(SQL, objCnn)
            objAdp.InsertCommand.Parameters.AddWithValue("@expname", hddID.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@exptohdd", regCodeStr.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
            objAdp.InsertCommand.ExecuteNonQuery()

            andOK = True
        Catch ex As Exception
            andOK = False
        End Try
        Return andOK
    End Function

    '读试用次数
    Private Function ReadTryTime(ByVal hddId As String, ByVal SoftKeyString As String) As Integer
        ' No row, a NULL or non-numeric expt, or any query error all give 0, which isTry treats as
        ' an exhausted trial.
        Dim tryTime As Integer = 0
        Dim SQL As String
        Dim regTable As New DataTable
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString.Trim
                objCnn.Open()
            End If
            SQL = "select expt from syslogin where expname=@expname and explogin=@explogin"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@expname", hddId.Trim)
            objAdp.SelectCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
            objAdp.Fill(regTable)
            If regTable.Rows.Count > 0 Then
                ' expt is stored as text and converted implicitly to Integer, e.g. "800" becomes
                ' 800; an empty string from NULL fails conversion and the Catch returns 0.
                tryTime = regTable.Rows(0).Item("expt").ToString.Trim
            End If
        Catch ex As Exception
            tryTime = 0
        End Try

        Return tryTime
    End Function

    '读总出库量
    Private Function ReadSumOutBill() As Integer
        ' Starts at 100000 so a failed query exceeds the 1000 limit in isTry and denies the trial.
        Dim sumBill As Integer = 100000
        Dim SQL As String
        Dim regTable As New DataTable
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString.Trim
                objCnn.Open()
            End If
            ' count(NO) counts non-null NO values and always returns one row, so the zero-row
            ' branch is not reached on success.
            SQL = "select count(NO) as sumBill from c_outbill"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.Fill(regTable)
            If regTable.Rows.Count > 0 Then
                sumBill = regTable.Rows(0).Item("sumBill")
            End If
        Catch ex As Exception
            sumBill = 100000
        End Try

        Return sumBill
    End Function

    '读最后一次出库单日
    Private Function ReadLastDateOnOutBill() As DateTime
        ' Falls back to the current time when the table is empty, the maximum is NULL, or the
        ' query fails.
        Dim lastDate As DateTime = DateTime.Now
        Dim SQL As String
        Dim regTable As New DataTable
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString.Trim
                objCnn.Open()
            End If
            SQL = "select max(date) as lstDate from c_outbill"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.Fill(regTable)
            If regTable.Rows.Count > 0 Then
                ' Or evaluates both sides; DBNull.ToString gives an empty string, so the second
                ' test is also harmless for NULL.
                If regTable.Rows(0).Item("lstDate") Is DBNull.Value Or regTable.Rows(0).Item("lstDate").ToString.Trim = String.Empty Then
                    lastDate = Now()
                Else
                    lastDate = regTable.Rows(0).Item("lstDate")
                End If
            End If
        Catch ex As Exception
            lastDate = DateTime.Now
        End Try

        Return lastDate
    End Function

    '读最后一次Payroll日
    Private Function ReadLastDateOnPayList() As DateTime
        ' Same pattern as ReadLastDateOnOutBill, reading f_PayList instead.
        Dim lastDate As DateTime = DateTime.Now
        Dim SQL As String
        Dim regTable As New DataTable
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString.Trim
                objCnn.Open()
            End If
            SQL = "select max(date) as lstDate from f_PayList"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.Fill(regTable)
            If regTable.Rows.Count > 0 Then
                If regTable.Rows(0).Item("lstDate") Is DBNull.Value Or regTable.Rows(0).Item("lstDate").ToString.Trim = String.Empty Then
                    lastDate = Now()
                Else
                    lastDate = regTable.Rows(0).Item("lstDate")
                End If
            End If
        Catch ex As Exception
            lastDate = DateTime.Now
        End Try

        Return lastDate
    End Function

    '应用程序产生的申请注册编码
    Public Function ApplicationRegCode() As String
        Dim regCodeString As String = String.Empty
        Try
            Dim regCodeOneString As String = String.Empty
            ' Concatenates hardware code, software code, company and key with no separators before
            ' hashing; the user passes this request code on to obtain a registration code.
            regCodeOneString = ReadHDDCode.Trim & ReadSoftCode.Trim & ReadCompany.Trim & Me.ReadKey
            '处理regCodeString的算法
            regCodeString = RunCount(regCodeOneString)
        Catch ex As Exception
            regCodeString = String.Empty
        End Try
        Return regCodeString.Trim
    End Function

    '判断是否可以注册或者试用
    Public Function isOk(ByVal Hdd As String, ByVal Ltd As String, ByVal Application As String) As String
        Dim andOK As Boolean = False
        Try
            Dim regCodeOneString As String = String.Empty
            ' Recomputes a request code from the supplied hardware code and company, with this
            ' instance's software code and key, for comparison with the supplied application code.
            regCodeOneString = Hdd.Trim & ReadSoftCode.Trim & Ltd.Trim & Me.ReadKey
            If RunCount(regCodeOneString).Trim = Application.Trim Then
                andOK = True
            Else
                andOK = False
            End If
        Catch ex As Exception
            andOK = False
        End Try

        ' The Boolean is converted to the String "True" or "False" to match the String return
        ' type.
        isOk = andOK
    End Function

    '生成注册码
    Private Function RegCode() As String
        Dim regCodeString As String = String.Empty
        Try
            ' Hashes key plus the request code, so the expected registration code depends on
            ' hardware, software, company and key; calling SetCompany changes both the request
            ' code and this result.
            regCodeString = RunCount(Me.ReadKey & ApplicationRegCode)
        Catch ex As Exception
            regCodeString = String.Empty
        End Try
        RegCode = regCodeString
    End Function
    Public Function getCode(ByVal GetCodePassword As String, ByVal ApplicationRegString As String) As String
        Dim regCodeString As String = String.Empty
        ' Without the matching password the result is an empty string.
        If GetCodePassword = "YOUR_GET_CODE_PASSWORD" Then
            ' Same formula as RegCode, so passing a machine's ApplicationRegCode output yields the
            ' code that machine's RegCode expects.
            regCodeString = RunCount(Me.ReadKey & ApplicationRegString)
        End If
        getCode = regCodeString
    End Function

    '保存注册信息到注册表
    Public Function RegSaveToTable(ByVal hddID As String, ByVal SoftKeyString As String, ByVal RegCodeStr As String) As Boolean
        Dim andOK As Boolean = False
        Dim SQL As String
        Dim regTable As New DataTable
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString
                objCnn.Open()
            End If

            ' Checks whether the pair has a row, then updates only exptohdd or inserts a new row;
            ' an existing row keeps its trial count.
            SQL = "select expname from syslogin where expname=@expname and explogin=@explogin"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@expname", hddID.Trim)
            objAdp.SelectCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
            objAdp.Fill(regTable)
            If regTable.Rows.Count > 0 Then
                SQL = "update syslogin set exptohdd=@exptohdd where expname=@expname and explogin=@explogin"
                objAdp.UpdateCommand = New SqlCommand(SQL, objCnn)
                ' Nothing is stored as an empty string rather than NULL; the code itself is not
                ' trimmed, unlike the key columns.
                objAdp.UpdateCommand.Parameters.AddWithValue("@exptohdd", If(RegCodeStr, String.Empty))
                objAdp.UpdateCommand.Parameters.AddWithValue("@expname", hddID.Trim)
                objAdp.UpdateCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
                objAdp.UpdateCommand.ExecuteNonQuery()
            Else
                SQL = "insert into syslogin (expname,exptohdd,explogin) values (@expname,@exptohdd,@explogin)"
                objAdp.InsertCommand = New SqlCommand(SQL, objCnn)
                objAdp.InsertCommand.Parameters.AddWithValue("@expname", hddID.Trim)
                objAdp.InsertCommand.Parameters.AddWithValue("@exptohdd", If(RegCodeStr, String.Empty))
                objAdp.InsertCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
                objAdp.InsertCommand.ExecuteNonQuery()
            End If

            andOK = True
        Catch ex As Exception
            andOK = False
        End Try

        Return andOK
    End Function
    '保存试用次数到注册表
    Public Function TryRegSaveTable(ByVal hddID As String, ByVal SoftKeyString As String, ByVal DayCount As String) As Boolean
        Dim andOK As Boolean = False
        Dim SQL As String
        Dim regTable As New DataTable
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString
                objCnn.Open()
            End If
            ' Same select-then-update-or-insert as RegSaveToTable but for expt; an update leaves
            ' exptohdd untouched.
            SQL = "select expname from syslogin where expname=@expname and explogin=@explogin"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@expname", hddID.Trim)
            objAdp.SelectCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
            objAdp.Fill(regTable)
            If regTable.Rows.Count > 0 Then
                SQL = "update syslogin set expt=@expt where expname=@expname and explogin=@explogin"
                objAdp.UpdateCommand = New SqlCommand(SQL, objCnn)
                ' DayCount is stored as given text; ReadTryTime later converts it back to Integer.
                objAdp.UpdateCommand.Parameters.AddWithValue("@expt", If(DayCount, String.Empty))
                objAdp.UpdateCommand.Parameters.AddWithValue("@expname", hddID.Trim)
                objAdp.UpdateCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
                objAdp.UpdateCommand.ExecuteNonQuery()
            Else
                SQL = "insert into syslogin (expname,expt,explogin) values (@expname,@expt,@explogin)"
                objAdp.InsertCommand = New SqlCommand(SQL, objCnn)
                objAdp.InsertCommand.Parameters.AddWithValue("@expname", hddID.Trim)
                objAdp.InsertCommand.Parameters.AddWithValue("@expt", If(DayCount, String.Empty))
                objAdp.InsertCommand.Parameters.AddWithValue("@explogin", SoftKeyString.Trim)
                objAdp.InsertCommand.ExecuteNonQuery()
            End If
            andOK = True
        Catch ex As Exception
            andOK = False
        End Try

        Return andOK
    End Function

    '读注册码
    Public Sub SaveRegCode(ByVal RegCodeString As String)
        Try
            ' Registration codes are checked first; input that is neither a registration nor a
            ' trial code shows no message and changes nothing.
            If isRegCode(RegCodeString) Then
                If Me.RegSaveToTable(ReadHDDCode, ReadSoftCode, RegCodeString) Then
                    MsgBox("成功注册，感谢您的使用，请保存好您的注册码。", MsgBoxStyle.Information, "提示窗口")
                Else
                    MsgBox("注册信息保存失败，请重试。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
            ElseIf isTryCode(RegCodeString) Then
                ' A valid trial code resets the remaining count to 500 regardless of its current
                ' value.
                If TryRegSaveTable(ReadHDDCode, ReadSoftCode, "500") Then
                    MsgBox("感谢您的试用。", MsgBoxStyle.Information, "提示窗口")
                Else
                    MsgBox("注册信息保存失败，请重试。", MsgBoxStyle.Exclamation, "提示窗口")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    '是否已经注册
    Public Function isReg() As Boolean
        Dim andOK As Boolean = False
        Try
            ' Both sides are trimmed; with no stored row the left side is empty, so the result is
            ' False.
            If ReadRegCode(ReadHDDCode, ReadSoftCode).Trim = RegCode.Trim Then
                andOK = True
            Else
                andOK = False
            End If
        Catch ex As Exception
            andOK = False
        End Try
        Return andOK
    End Function
    '是否是注册码
    Public Function isRegCode(ByVal regString As String) As Boolean
        Dim andOK As Boolean = False
        Try
            ' Exact comparison without trimming, unlike isReg.
            If regString = Me.RegCode Then
                andOK = True
            Else
                andOK = False
            End If
        Catch ex As Exception
            andOK = False
        End Try

        Return andOK
    End Function
    '是否是试用码
    Public Function isTryCode(ByVal regString As String) As Boolean
        Dim andOK As Boolean = False
        Dim str As String
        Try
            ' Integer addition, not concatenation: month 3 day 4 and month 4 day 3 of one year
            ' give the same sum, which is then stored as its decimal text.
            str = Now.Year + Now.Month + Now.Day
            If regString.Trim = str.ToString.Trim Then
                andOK = True
            Else
                andOK = False
            End If
        Catch ex As Exception
            andOK = False
        End Try

        Return andOK
    End Function

    '是否还能试用(并不是每用一次，试用次数减一，而是限制了最大的试用各种尺度)
    Public Function isTry() As Boolean
        Dim andOK As Boolean = True
        Dim regTime As Integer
        Try
            ' The count drops by one on every call that passes the zero test below, even when a
            ' usage limit then returns False.
            regTime = Me.ReadTryTime(Me.ReadHDDCode.Trim, Me.ReadSoftCode)
            ' Exit Function returns the function's own return variable, never assigned here, so
            ' the result is False and nothing is decremented.
            If regTime <= 0 Then
                andOK = False
                Exit Function
            End If

            ' An exact, case-sensitive match on the software code selects the date limit; every
            ' other software code uses the outbill count limit.
            If ReadSoftCode = "Majordomo" Then
                ' ReadLastMajordomoDate falls back to the current time, so with no data the result
                ' depends only on whether the clock is past the fixed cutoff.
                If Me.ReadLastMajordomoDate > #9/1/2010# Then
                    andOK = False
                End If
            Else
                ' More than 1000 outbill records ends the trial; a failed count returns 100000 and
                ' ends it too.
                If Me.ReadSumOutBill > 1000 Then
                    andOK = False
                End If
            End If
            '减去一天试用时间
            Me.tryTimeOne()
        Catch ex As Exception
            andOK = False
        End Try

        Return andOK
    End Function

    '读最后Majordomo日期
    Private Function ReadLastMajordomoDate() As DateTime
        ' Falls back to the current time when Accountlist is empty, its maximum date is NULL, or
        ' the query fails.
        Dim lastDate As DateTime = DateTime.Now
        Dim SQL As String
        Dim regTable As New DataTable
        Try
            If objCnn.State = ConnectionState.Closed Then
                objCnn.ConnectionString = objConnectionString.Trim
                objCnn.Open()
            End If
            SQL = "select max(date) as date from Accountlist"
            objAdp.SelectCommand = New SqlCommand(SQL, objCnn)
            objAdp.Fill(regTable)
            If regTable.Rows.Count > 0 Then
                If regTable.Rows(0).Item("date") Is DBNull.Value Or regTable.Rows(0).Item("date").ToString.Trim = String.Empty Then
                    lastDate = Now()
                Else
                    lastDate = regTable.Rows(0).Item("date")
                End If
            End If
        Catch ex As Exception
            lastDate = DateTime.Now
        End Try

        Return lastDate
    End Function

    '其它软件要看是否可以试用的话，不考虑其限制，只最大的试用各种尺度
    Public Function isTryElseErp() As Boolean
        Dim andOK As Boolean = True
        Dim regTime As Integer
        Try
            regTime = Me.ReadTryTime(Me.ReadHDDCode.Trim, Me.ReadSoftCode)
            ' No early exit here: a count of 0 returns False but is still decremented, so the
            ' stored count can go negative, e.g. 0 becomes -1.
            If regTime <= 0 Then
                andOK = False
            End If
            '减去一天试用时间
            Me.tryTimeOne()
        Catch ex As Exception
            andOK = False
        End Try

        Return andOK
    End Function

    '减去一天试用时间
    Private Sub tryTimeOne()
        Dim tryTime As Integer
        Try
            ' A failed read gives 0, so -1 is saved; the hardware code is read afresh for both the
            ' read and the save.
            tryTime = Me.ReadTryTime(ReadHDDCode, ReadSoftCode)
            ' e.g. a stored 800 becomes 799 and is saved back as text.
            tryTime -= 1
            TryRegSaveTable(ReadHDDCode, ReadSoftCode, tryTime.ToString.Trim)
        Catch ex As Exception

        End Try
    End Sub

    '简单的加密算法
    Private Function RunCount(ByVal Str As String) As String
        Dim StrReturn As String = String.Empty
        Try
            ' String.GetHashCode returns an Integer, implicitly converted to its decimal text,
            ' which may start with a minus sign; Nothing input throws and yields an empty string.
            StrReturn = Str.GetHashCode()
        Catch ex As Exception
            StrReturn = String.Empty
        End Try
        Return StrReturn
    End Function

    Public Sub RunReg()
        Try
            ' Passes this manager to the registration form and shows it modally; any exception,
            ' including one from the form, is swallowed.
            Dim reg As New RegFm(Me)
            reg.ShowDialog()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reverses a string, e.g. "abc" becomes "cba"; Nothing compares equal to String.Empty in
    ''' Visual Basic, so it also returns an empty string.
    ''' </summary>
    Public Function GetBackString(ByVal Str As String) As String
        Dim Rstring As String = String.Empty
        Dim I As Integer
        Try
            If Str = String.Empty Then
                Return Rstring
            End If
            For I = 0 To Str.Length - 1
                ' Prepending each character builds the reversal in one pass.
                Rstring = Str.Substring(I, 1) + Rstring
            Next
        Catch ex As Exception
            Rstring = String.Empty
        End Try
        GetBackString = Rstring
    End Function
    Public Sub About()
        MsgBox("开发者：garrorix。E-mail:gardevik@163.com。", MsgBoxStyle.Information, "提示窗口")
    End Sub

End Class
