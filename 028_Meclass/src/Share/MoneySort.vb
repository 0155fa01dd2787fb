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
            ' Takes no parameter and gives "" when no currency has IsCurrent=1.
            Return GetValue("select No from b_MoneySort where IsCurrent=1", Nothing, mc)
        End Function

        ''' <summary>Lists the currencies in the combo; the one chosen before stays, else the base currency.</summary>
        Public Shared Sub SetCmbMoneySortNo(ByVal cmb As ComboBox, ByVal currentNo As String, ByRef mc As MeClass)
            ' Kept before SetCmb rebinds the combo, to tell whether anything was chosen before.
            Dim OldNo As Object = cmb.SelectedValue
            Data.SetCmb(cmb, "select No,MoneySortName from b_MoneySort order by No", "No", "MoneySortName", mc)
            ' Falls back to the base currency when nothing was chosen, or when the old value is no
            ' longer listed and SelectedIndex is -1.
            If OldNo Is Nothing OrElse cmb.SelectedIndex < 0 Then cmb.SelectedValue = currentNo
        End Sub

        Public Shared Function GetMoneySortNameFromMoneySortNo(ByVal moneySortNo As String, ByRef mc As MeClass, ByRef c As SqlConnection) As String
            Return GetValue("select MoneySortName from b_MoneySort where No=@No", moneySortNo, mc)
        End Function

        Public Shared Function GetSignFromMoneySortNo(ByVal moneySortNo As String, ByRef mc As MeClass, ByRef c As SqlConnection) As String
            Return GetValue("select Sign from b_MoneySort where No=@No", moneySortNo, mc)
        End Function

        ''' <summary>
        ''' The rate comes back as text, "" for an unknown number, so callers convert it themselves.
        ''' </summary>
        Public Shared Function GetExchangeRateFromMoneyNo(ByVal moneySortNo As String, ByRef mc As MeClass, ByRef c As SqlConnection) As String
            Return GetValue("select ExchangeRate from b_MoneySort where No=@No", moneySortNo, mc)
        End Function
    End Class
End Namespace
