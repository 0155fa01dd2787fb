Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' One month's 扣除 of an employee (f_DeductionList).
''' </summary>
Public Class DeductionList
    Inherits MonthList

    ''' <summary>
    ''' Item number written to the DeductionNo column by Save.
    ''' </summary>
    Public DeductionNo As String

    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        MyBase.New(LoginInformation, meClassObj, c, "f_DeductionList", "DeductionNo", "扣除")
    End Sub

    Public Function Save() As Boolean
        ' Returns SaveItem's result for this DeductionNo.
        Return SaveItem(DeductionNo)
    End Function
End Class
End Namespace
