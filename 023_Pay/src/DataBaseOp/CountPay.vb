' Copies one employee's base-pay amount for a pay item into a dated pay record. CountPayAndSave
' calls the private Read, which asks EmployeeBasePay for the employee and pay-item pair and loads
' PayNo, EmployeeNo and Pay from the first returned row into this object. If a row was found,
' those values plus the given date go into a new PayList, whose Save decides the result. The
' constructor's login, helper object and connection are shared with both collaborators. Any
' exception is shown, logged to file and turned into False.
Imports System.Drawing
Imports System.Data.SqlClient
Imports Pay.Employee
Imports Pay.UserManager

Namespace DataBaseOp
Public Class CountPay

#Region "成员变量定义"

    Dim myCls As Meclass.MeClass
    Dim cnn As SqlConnection
    Dim myLogin As Meclass.Share.Login
    Dim objAdp As New SqlDataAdapter

    Dim dtDate As Date

    Dim txtEmployeeNo As String
    Dim dbPay As Double
    Dim txtPayNo As String


#End Region

#Region "属性定义"
    ' 工资日期
    Public Property DatePay() As Date
        Get
            Return dtDate

        End Get
        Set(ByVal Value As Date)
            dtDate = Value

        End Set
    End Property
    Public Property PayNo() As String
        Get
            ' The field starts as Nothing, so reading this before a set or a successful Read makes
            ' Trim throw.
            Return txtPayNo.Trim

        End Get
        Set(ByVal Value As String)
            txtPayNo = Value.Trim

        End Set
    End Property
    Public Property EmployeeNo() As String
        Get
            Return txtEmployeeNo.Trim

        End Get
        Set(ByVal Value As String)
            txtEmployeeNo = Value.Trim

        End Set
    End Property
    ' 工资额
    Public Property Pay() As Double
        Get
            Return dbPay

        End Get
        Set(ByVal Value As Double)
            dbPay = Value

        End Set
    End Property


#End Region

#Region "方法定义"
    ' Employee中基本工资数据有效性检测
    Private Function Read(ByVal EmployeeNoString As String, ByVal PayNoString As String) As Boolean
        Dim bolRet As Boolean
        bolRet = False
        Try


            Dim dtb As New DataTable
            Dim objEmpPay As EmployeeBasePay
            objEmpPay = New EmployeeBasePay(myLogin, myCls, cnn)
            dtb = objEmpPay.Read(EmployeeNoString.Trim, PayNoString.Trim)
            ' Extra rows are ignored. An empty result leaves the properties unchanged and returns
            ' False.
            If dtb.Rows.Count > 0 Then
                Me.PayNo = dtb.Rows(0).Item("基本工资项目编号").ToString.Trim

                Me.EmployeeNo = dtb.Rows(0).Item("员工编号").ToString.Trim
                ' A DBNull amount makes CDbl throw, which the Catch turns into a message and
                ' False.
                Me.Pay = CDbl(dtb.Rows(0).Item("工资额"))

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
    ' 计算员工的月工资，并保存到工资记录表
    Public Function CountPayAndSave(ByVal PayDatedt As Date, ByVal EmployeeNoString As String, ByVal PayNoString As String) As Boolean
        Dim bolRet As Boolean
        Try
            bolRet = False

            ' The saved values are the ones Read just loaded from the database, not the raw
            ' arguments.
            If Read(EmployeeNoString.Trim, PayNoString.Trim) Then
                Dim objPayDay As PayList
                objPayDay = New PayList(myLogin, myCls, cnn)
                objPayDay.DatePay = PayDatedt
                objPayDay.PayNo = PayNo.Trim
                objPayDay.EmployeeNo = Me.EmployeeNo.Trim
                objPayDay.Pay = Me.Pay

                ' A missing base-pay row or a failed PayList.Save both leave the result False.
                If objPayDay.Save Then
                    bolRet = True

                End If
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
