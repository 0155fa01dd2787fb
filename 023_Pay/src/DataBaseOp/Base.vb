' Holds the login record, the shared helper object and the SQL connection handed to its
' constructor, the same three collaborators each class shown here receives.
Imports System.Drawing
Imports System.Data.SqlClient
Imports Pay.Employee
Imports Pay.UserManager
Namespace DataBaseOp
Public Class Base
#Region "成员变量定义"

    Dim myCls As Meclass.MeClass
    Dim cnn As SqlConnection
    Dim myLogin As Meclass.Share.Login
#End Region
    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        MyBase.New()
        myLogin = LoginInformation
        myCls = meClassObj
        cnn = c
    End Sub
End Class
End Namespace
