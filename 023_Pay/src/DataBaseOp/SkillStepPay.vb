Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' The pay of a skill step (f_SkillStepPay).
''' </summary>
Public Class SkillStepPay

#Region "成员变量定义"
    Dim myCls As Meclass.MeClass
    Dim cnn As SqlConnection
    Dim myLogin As Meclass.Share.Login
    Dim objAdp As New SqlDataAdapter
    Dim dblPay As Double
#End Region

    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        myLogin = LoginInformation
        myCls = meClassObj
        cnn = c
    End Sub

    Public ReadOnly Property Pay() As Double
        Get
            Return dblPay
        End Get
    End Property

    ' 读取技能职称的工资额，返回true表示有该记录
    Public Function Read(ByVal SkillStepString As String) As Boolean
        Dim bolRet As Boolean
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = myCls.SqlCnnTxt
                cnn.Open()
            End If
            objAdp.SelectCommand = New SqlCommand("select Pay from f_SkillStepPay where SkillStep=@SkillStep", cnn)
            objAdp.SelectCommand.Parameters.AddWithValue("@SkillStep", SkillStepString.Trim)
            Dim dtb As New DataTable
            objAdp.Fill(dtb)
            If dtb.Rows.Count > 0 Then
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
