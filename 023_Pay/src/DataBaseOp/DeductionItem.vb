' Manages rows of the f_DeductionItem table (item number, name and a generated RowGuid) over a
' SqlConnection shared with the caller. Each database method opens the connection only if it is
' closed, using the helper object's connection string, and leaves it open afterwards. The
' properties carry the current item: Read fills them, Insert and Update write them back, and Save
' chooses between those two by asking IsHave. Successful changes are logged with the user name
' through WriteSqlLog; exceptions show a message box, go to the error file and yield False or an
' empty result.
Imports System.Drawing
Imports System.Data.SqlClient
Imports Pay.UserManager
Namespace DataBaseOp
Public Class DeductionItem

#Region "成员变量定义"

    Dim myCls As Meclass.MeClass
    Dim cnn As SqlConnection
    Dim myLogin As Meclass.Share.Login
    ''' <summary>
    ''' One adapter is shared by all methods; each call replaces the command it needs before
    ''' executing it.
    ''' </summary>
    Dim objAdp As New SqlDataAdapter

    Dim txtDeductionNo As String
    Dim txtDeductionName As String
    ''' <summary>
    ''' Filled only by Read; the database creates the value with newid() on insert, so the property
    ''' has no setter.
    ''' </summary>
    Dim txtRowGuid As String

#End Region

#Region "属性定义"
    Public Property DeductionNo() As String
        Get
            Return txtDeductionNo.Trim

        End Get
        Set(ByVal Value As String)
            txtDeductionNo = Value.Trim

        End Set
    End Property
    Public Property DeductionName() As String
        Get
            Return txtDeductionName.Trim

        End Get
        Set(ByVal Value As String)
            txtDeductionName = Value.Trim

        End Set
    End Property
    Public ReadOnly Property RowGuid() As String
        Get
            ' Unlike the other getters this one does not trim, and it returns Nothing until Read
            ' has found a row.
            Return txtRowGuid
        End Get

    End Property

#End Region

#Region "方法定义"

    ' 从工资扣除项目表中删除一条记录
    Public Function Delete(ByVal DeductionNoString As String) As Boolean
        Dim bolRet As Boolean
        Try
            ' Opening only when Closed lets callers pass an already open connection; nothing here
            ' closes it again.
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If

            Dim strSqlCommand As String
            strSqlCommand = "delete from f_DeductionItem where DeductionNo=@DeductionNo"
            objAdp.DeleteCommand = New SqlCommand(strSqlCommand, cnn)
            objAdp.DeleteCommand.Parameters.AddWithValue("@DeductionNo", DeductionNoString.Trim)

            ' Zero affected rows, for example an unknown item number, returns False and writes no
            ' log entry.
            If objAdp.DeleteCommand.ExecuteNonQuery >= 1 Then
                bolRet = True

                myCls.WriteSqlLog(myLogin.UserName, Now, "删除工资扣除项目[" & DeductionNoString.Trim & "]。")
            Else
                bolRet = False

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            bolRet = False

        End Try
        Return bolRet
    End Function

    ' 从工资扣除项目表中删除所有记录
    Public Function DeleteAll() As Boolean
        Dim bolRet As Boolean
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If

            Dim strSqlCommand As String
            strSqlCommand = "delete from f_DeductionItem "
            objAdp.DeleteCommand = New SqlCommand(strSqlCommand, cnn)

            ' On a table that is already empty the delete affects zero rows, so this returns False
            ' although no error occurred.
            If objAdp.DeleteCommand.ExecuteNonQuery >= 1 Then
                bolRet = True

                myCls.WriteSqlLog(myLogin.UserName, Now, "删除所有工资扣除项目。")
            Else
                bolRet = False

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            bolRet = False

        End Try
        Return bolRet
    End Function

    ' 向工资扣除项目表中插入一条记录
    Public Function Insert() As Boolean
        Dim bolRet As Boolean
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If

            Dim strSqlCommand As String
            ' DeductionNo and DeductionName must be set first: their getters call Trim, so an
            ' unset value throws and the Catch returns False. The RowGuid comes from newid() on
            ' the server.
            strSqlCommand = "insert into f_DeductionItem (DeductionNo,Name,RowGuid) " & _
                "values (@DeductionNo,@Name,newid())"
            objAdp.InsertCommand = New SqlCommand(strSqlCommand, cnn)
            objAdp.InsertCommand.Parameters.AddWithValue("@DeductionNo", DeductionNo.Trim)
            objAdp.InsertCommand.Parameters.AddWithValue("@Name", DeductionName.Trim)

            If objAdp.InsertCommand.ExecuteNonQuery >= 1 Then
                bolRet = True

                myCls.WriteSqlLog(myLogin.UserName, Now, "新增工资扣除项目[" & DeductionNo.Trim & "]。")
            Else
                bolRet = False
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            bolRet = False

        End Try
        Return bolRet
    End Function

    ' 从工资扣除项目表中读取一条记录
    ' 返回ture表示已经从数据库工资扣除项目表中读到记录，false表示工资扣除项目表中没有该记录
    Public Function Read(ByVal DeductionNoString As String) As Boolean
        Dim bolRet As Boolean
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If

            Dim strSqlCommand As String
            strSqlCommand = "select DeductionNo,Name,RowGuid from f_DeductionItem " & _
                "where DeductionNo=@DeductionNo"
            objAdp.SelectCommand = New SqlCommand(strSqlCommand, cnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@DeductionNo", DeductionNoString.Trim)
            Dim dtb As New DataTable
            objAdp.Fill(dtb)
            ' Only the first matching row is loaded. When none matches, the properties keep
            ' whatever values they had before.
            If dtb.Rows.Count > 0 Then
                DeductionNo = dtb.Rows(0).Item("DeductionNo").ToString.Trim

                DeductionName = dtb.Rows(0).Item("Name").ToString.Trim

                txtRowGuid = dtb.Rows(0).Item("RowGuid").ToString.Trim

                bolRet = True
            Else
                bolRet = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            bolRet = False
        End Try
        Return bolRet
    End Function

    ' 判断工资扣除项目表中是否存在指定编号的记录
    Public Function IsHave(ByVal DeductionNoString As String) As Boolean
        Dim bolRet As Boolean
        Try

            Dim objDeductionItem As DeductionItem
            ' A separate instance does the lookup so that Read does not overwrite this object's
            ' DeductionNo, DeductionName and RowGuid before Save writes them. It shares the same
            ' connection.
            objDeductionItem = New DeductionItem(myLogin, myCls, cnn)
            If objDeductionItem.Read(DeductionNoString.Trim) Then

                bolRet = True
            Else

                bolRet = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            bolRet = False
        End Try
        Return bolRet
    End Function

    Public Function Save() As Boolean
        Dim bolRet As Boolean
        Try

            ' Example: if item number K01 is already in the table, Update changes only its Name; a
            ' new number goes to Insert. A lookup error inside Read makes IsHave return False, so
            ' Insert is then attempted.
            If IsHave(Me.DeductionNo.Trim) Then
                bolRet = Update(Me.DeductionNo.Trim)
            Else
                bolRet = Insert()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            bolRet = False

        End Try


        Return bolRet
    End Function

    ' 读取所有的工资扣除项目记录
    Public Function ReadAll() As DataTable
        Dim dtb As New DataTable
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If

            Dim strSqlCommand As String
            ' Columns get Chinese display headings and are sorted by item number. On error, the
            ' table is returned with whatever it holds at that point.
            strSqlCommand = "select DeductionNo as 扣除项目编号,Name as 扣除项目名称,RowGuid from f_DeductionItem " & _
                "order by DeductionNo asc"
            objAdp.SelectCommand = New SqlCommand(strSqlCommand, cnn)

            objAdp.Fill(dtb)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return dtb
    End Function

    ' 更新工资扣除项目表的一条记录
    Public Function Update(ByVal DeductionNoString As String) As Boolean
        Dim bolRet As Boolean
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            Dim strSqlCommand As String
            ' Only Name changes. The WHERE key comes from the argument, not from the DeductionNo
            ' property, so this method cannot renumber an item.
            strSqlCommand = "update f_DeductionItem set Name=@Name" & _
                " where DeductionNo=@DeductionNo"
            objAdp.UpdateCommand = New SqlCommand(strSqlCommand, cnn)
            objAdp.UpdateCommand.Parameters.AddWithValue("@Name", DeductionName.Trim)
            objAdp.UpdateCommand.Parameters.AddWithValue("@DeductionNo", DeductionNoString.Trim)

            ' Returns False when no row has the given number, and then writes no log entry.
            If objAdp.UpdateCommand.ExecuteNonQuery >= 1 Then
                bolRet = True

                myCls.WriteSqlLog(myLogin.UserName, Now, "修改扣除工资项目[" & DeductionNoString.Trim & "]。")
            Else
                bolRet = False

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
            bolRet = False

        End Try
        Return bolRet
    End Function

#End Region

#Region "构造函数定义"
    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        MyBase.New()
        myLogin = LoginInformation
        myCls = meClassObj
        cnn = c

    End Sub

#End Region

End Class
End Namespace
