' Permission checks for the costing screens; each function asks the logged-in user's Login object
' whether it holds one named right. Any exception from that check is shown in a message box,
' logged through ErrWriteToFile and treated as no permission. Callers therefore only ever receive
' True or False.
Imports Meclass.Share

Namespace Share
Public Class Impower

#Region "是否成本查看权限"
    ''' <summary>
    ''' Checks the CostList right and returns the Impower result unchanged.
    ''' </summary>
    Public Shared Function isCanListView(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim LoginToThis As Login = LoginInformation
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlClient.SqlConnection = c
        Try
            If LoginToThis.Impower("CostList") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Checks the CostPrint right, with the same error handling as the other checks.
    ''' </summary>
    Public Shared Function isCanPrint(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim LoginToThis As Login = LoginInformation
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlClient.SqlConnection = c
        Try
            If LoginToThis.Impower("CostPrint") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Return False
        End Try
    End Function

#Region "是否可以做成本核算"
    ''' <summary>
    ''' Checks the Costing right, the same key that DeleteCostAfterAndThisDate in Cost requires
    ''' before it deletes cost rows.
    ''' </summary>
    Public Shared Function isCanCosting(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim LoginToThis As Login = LoginInformation
        Dim ThisMeClass As Meclass.MeClass = meClassObj
        Dim SqlCnn As SqlClient.SqlConnection = c
        Try
            If LoginToThis.Impower("Costing") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            ThisMeClass.ErrWriteToFile(ex.Message, ex.StackTrace)
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
