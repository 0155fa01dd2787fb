Namespace Share
    ''' <summary>Currencies of b_MoneySort: the base currency, names, signs and exchange rates.</summary>
    Public Class MoneySort
        Private Shared Function GetValue(ByVal sql As String, ByVal no As String, ByRef mc As MeClass) As String
            Using cn As New SqlConnection(mc.SqlCnnTxt)
                Dim adp As New SqlDataAdapter(sql, cn)
                If no IsNot Nothing Then adp.SelectCommand.Parameters.AddWithValue("@No", no.Trim)
                Dim dt As New DataTable
                adp.Fill(dt)
                If dt.Rows.Count = 0 Then Return ""
                Return dt.Rows(0)(0).ToString.Trim
            End Using
        End Function

        ''' <summary>The number of the base currency.</summary>
        Public Shared Function CurrentMoneySortNo(ByRef mc As MeClass, ByRef c As SqlConnection) As String
            Return GetValue("select No from b_MoneySort where IsCurrent=1", Nothing, mc)
        End Function

        Public Shared Function GetMoneySortNameFromMoneySortNo(ByVal moneySortNo As String, ByRef mc As MeClass, ByRef c As SqlConnection) As String
            Return GetValue("select MoneySortName from b_MoneySort where No=@No", moneySortNo, mc)
        End Function

        Public Shared Function GetSignFromMoneySortNo(ByVal moneySortNo As String, ByRef mc As MeClass, ByRef c As SqlConnection) As String
            Return GetValue("select Sign from b_MoneySort where No=@No", moneySortNo, mc)
        End Function

        Public Shared Function GetExchangeRateFromMoneyNo(ByVal moneySortNo As String, ByRef mc As MeClass, ByRef c As SqlConnection) As String
            Return GetValue("select ExchangeRate from b_MoneySort where No=@No", moneySortNo, mc)
        End Function
    End Class
End Namespace
