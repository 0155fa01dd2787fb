Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' A pay rate table: the pay of one key (a job, a number of years, a skill step).
''' </summary>
Public MustInherit Class PayRate

#Region "成员变量定义"
    Dim myCls As Meclass.MeClass
    Dim cnn As SqlConnection
    Dim myLogin As Meclass.Share.Login
    Dim objAdp As New SqlDataAdapter
    ''' <summary>
    ''' Holds the pay of the last ReadPay that found a row. It keeps its old value when a read finds
    ''' nothing or fails, so check ReadPay's result before reading Pay.
    ''' </summary>
    Dim dblPay As Double
    ''' <summary>
    ''' Table and column names are joined into the query text. Only the key value is sent as a
    ''' parameter.
    ''' </summary>
    Dim strTable, strColumn As String
#End Region

    Protected Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection, ByVal TableName As String, ByVal ColumnName As String)
        myLogin = LoginInformation
        myCls = meClassObj
        cnn = c
        strTable = TableName
        strColumn = ColumnName
    End Sub

    Public ReadOnly Property Pay() As Double
        Get
            Return dblPay
        End Get
    End Property

    ' 读取该键的工资额，返回true表示有该记录
    Protected Function ReadPay(ByVal KeyValue As Object) As Boolean
        Dim bolRet As Boolean
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            ' With f_SkillStepPay and SkillStep, for example, the text becomes: select Pay from
            ' f_SkillStepPay where SkillStep=@Key.
            objAdp.SelectCommand = New SqlCommand("select Pay from " & strTable & " where " & strColumn & "=@Key", cnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@Key", KeyValue)
            Dim dtb As New DataTable
            objAdp.Fill(dtb)
            If dtb.Rows.Count > 0 Then
                ' Only the first row counts if several match. A DBNull Pay makes CDbl throw, which
                ' the Catch turns into a warning and a False result.
                dblPay = CDbl(dtb.Rows(0).Item("Pay"))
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
End Class
End Namespace
