Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' The pay for a number of years of service (f_LengthOfServicePay).
''' </summary>
Public Class LengthOfServicePay
    Inherits PayRate

    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        MyBase.New(LoginInformation, meClassObj, c, "f_LengthOfServicePay", "Years")
    End Sub

    Public Function Read(ByVal YearInt As Integer) As Boolean
        Return ReadPay(YearInt)
    End Function
End Class
End Namespace
