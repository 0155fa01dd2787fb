Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' The pay of a job (f_JobPay).
''' </summary>
Public Class JobPay
    Inherits PayRate

    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ' Rates of f_JobPay are looked up by the JobNo column.
        MyBase.New(LoginInformation, meClassObj, c, "f_JobPay", "JobNo")
    End Sub

    Public Function Read(ByVal JobNoString As String) As Boolean
        ' The job number is trimmed before the lookup.
        Return ReadPay(JobNoString.Trim)
    End Function
End Class
End Namespace
