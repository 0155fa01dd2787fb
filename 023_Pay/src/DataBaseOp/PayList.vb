Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' One month's 工资 of an employee (f_PayList).
''' </summary>
Public Class PayList
    Inherits MonthList

    Public PayNo As String

    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ' MonthList is handed the table f_PayList, its key column PayNo and the label 工资.
        MyBase.New(LoginInformation, meClassObj, c, "f_PayList", "PayNo", "工资")
    End Sub

    Public Function Save() As Boolean
        ' Passes the current PayNo to MonthList.SaveItem and returns that call's result unchanged.
        Return SaveItem(PayNo)
    End Function
End Class
End Namespace
