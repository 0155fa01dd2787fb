''' <summary>
''' The leather attributes of a product, one row per ProductNo in b_ProductLeatherProperty: 规格,
''' 花纹套印, 色号, 颜色, 光度, 贝斯 and 表面处理. Read loads them; a product without a row gives
''' empty strings, so the bill cells are cleared rather than left with another product's values.
''' </summary>
Public Class PropertyLeather
    Private myLogin As Meclass.Share.Login
    Private mycls As Meclass.MeClass
    Private objcnn As SqlConnection
    Private Values(6) As String

    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
    End Sub

    ''' <summary>Returns whether the product has a row of leather attributes.</summary>
    Public Function Read(ByVal ProductNo As String) As Boolean
        For i As Integer = 0 To 6
            Values(i) = ""
        Next
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            Dim adp As New SqlDataAdapter("select Specification,HuaWen,ColorNo,Color,Light,BeiSi,FaceDispose from b_ProductLeatherProperty where ProductNo=@ProductNo", objcnn)
            adp.SelectCommand.Parameters.AddWithValue("@ProductNo", If(ProductNo, "").Trim)
            Dim dt As New DataTable
            adp.Fill(dt)
            If dt.Rows.Count = 0 Then Return False
            For i As Integer = 0 To 6
                Values(i) = dt.Rows(0)(i).ToString.Trim
            Next
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>规格</summary>
    Public ReadOnly Property Specification() As String
        Get
            Return Values(0)
        End Get
    End Property

    ''' <summary>花纹套印</summary>
    Public ReadOnly Property HuaWen() As String
        Get
            Return Values(1)
        End Get
    End Property

    ''' <summary>色号</summary>
    Public ReadOnly Property ColorNo() As String
        Get
            Return Values(2)
        End Get
    End Property

    ''' <summary>颜色</summary>
    Public ReadOnly Property Color() As String
        Get
            Return Values(3)
        End Get
    End Property

    ''' <summary>光度</summary>
    Public ReadOnly Property Light() As String
        Get
            Return Values(4)
        End Get
    End Property

    ''' <summary>贝斯</summary>
    Public ReadOnly Property BeiSi() As String
        Get
            Return Values(5)
        End Get
    End Property

    ''' <summary>表面处理</summary>
    Public ReadOnly Property FaceDispose() As String
        Get
            Return Values(6)
        End Get
    End Property
End Class
