' Deletes the cost rows of a red-reversal outbound bill from c_RedOutBillCostList. The class works
' through a connection supplied by the caller. It opens that connection itself, using the
' connection string from mycls, whenever it finds it closed. An optional transaction lets the
' delete run inside the caller's larger unit of work. Errors are written to a file and shown in a
' message box, and the method then returns False.
Imports System.Data.SqlClient
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data
Public Class RedOutBillCost
    Private cnn As SqlConnection
    Private sqladp As New SqlDataAdapter
    Private mylogin As Meclass.Share.Login '操作员信息类
    Private mycls As Meclass.MeClass '自定义类


    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        mylogin = LoginInformation
        mycls = meClassObj
        cnn = c
    End Sub

  

    '功能：删除红冲出库单
    Public Function DeleteRedCostItem(ByVal RedBillNoString As String, Optional ByVal tran As SqlTransaction = Nothing) As Boolean
        DeleteRedCostItem = False
        Try
            If cnn.State = ConnectionState.Closed Then
                cnn.ConnectionString = mycls.SqlCnnTxt
                cnn.Open()
            End If
            Dim myDeleteStr As String
            myDeleteStr = "delete from c_RedOutBillCostList where OutBillNo=@OutBillNo"
            sqladp.DeleteCommand = New SqlCommand(myDeleteStr, cnn, tran)
            ' The bill number is trimmed before matching, so surrounding spaces do not stop a row
            ' from being found.
            sqladp.DeleteCommand.Parameters.AddWithValue("@OutBillNo", RedBillNoString.ToString.Trim)
            ' The result is True only when at least one row matched. An unknown bill number
            ' deletes nothing and returns False, the same result an error gives.
            If (sqladp.DeleteCommand.ExecuteNonQuery() >= 1) Then
                DeleteRedCostItem = True
            Else
                DeleteRedCostItem = False
            End If
        Catch ex As Exception
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            DeleteRedCostItem = False
        End Try
    End Function
End Class
