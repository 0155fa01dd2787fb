Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' The pay items (f_PayItem).
''' </summary>
Public Class PayItem

#Region "成员变量定义"
    ''' <summary>
    ''' The caller supplies these shared objects. The connection is opened here only when it is
    ''' found closed.
    ''' </summary>
    Dim myCls As Meclass.MeClass
    Dim cnn As SqlConnection
    Dim myLogin As Meclass.Share.Login
    Dim objAdp As New SqlDataAdapter
#End Region

    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        myLogin = LoginInformation
        myCls = meClassObj
        cnn = c
    End Sub

    ' 读取所有的工资项目记录
    Public Function ReadAll() As DataTable
        Dim dtb As New DataTable
        Try
            ' A closed connection is given myCls.SqlCnnTxt and opened. An already open connection
            ' is reused as it is.
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            ' Column headings are aliased for display while RowGuid keeps its own name, and rows
            ' come ordered by PayNo.
            objAdp.SelectCommand = New SqlCommand("select PayNo as 工资项目编号,PayName as 工资项目名称,RowGuid from f_PayItem order by PayNo asc", cnn)
            objAdp.Fill(dtb)
        Catch ex As Exception
            ' On any failure the user is warned and the error is logged. The function still
            ' returns a table, empty or partly filled, never Nothing.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            myCls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return dtb
    End Function
End Class
End Namespace
