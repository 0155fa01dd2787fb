Namespace Share
    ''' <summary>Fills the employee and user combos of a department.</summary>
    Public Class Data
        Private Shared Sub SetCmb(ByVal sql As String, ByVal cmb As ComboBox, ByVal table As DataTable, ByVal bmNo As String, ByRef mc As MeClass)
            Using cn As New SqlConnection(mc.SqlCnnTxt)
                Dim adp As New SqlDataAdapter(sql, cn)
                adp.SelectCommand.Parameters.AddWithValue("@BmNo", If(bmNo, "").Trim)
                table.Clear()
                adp.Fill(table)
            End Using
            cmb.DataSource = Nothing
            cmb.DisplayMember = "Name"
            cmb.ValueMember = "No"
            cmb.DataSource = table
        End Sub

        Public Shared Sub SetCmbEmployeeNo(ByVal cmb As ComboBox, ByVal table As DataTable, ByVal bmNo As String, ByRef mc As MeClass, ByRef c As SqlConnection)
            SetCmb("select No,Name from b_Employee where BmNo=@BmNo order by No", cmb, table, bmNo, mc)
        End Sub

        Public Shared Sub SetCmbUserNo(ByVal cmb As ComboBox, ByVal table As DataTable, ByVal bmNo As String, ByRef mc As MeClass, ByRef c As SqlConnection)
            SetCmb("select UserNo as No,UserName as Name from b_users where BmNo=@BmNo order by UserNo", cmb, table, bmNo, mc)
        End Sub
    End Class

    ''' <summary>Units of b_dw.</summary>
    Public Class Unit
        Public Shared Function GetUnitName(ByVal unitNo As String, ByRef mc As MeClass, ByRef c As SqlConnection) As String
            Using cn As New SqlConnection(mc.SqlCnnTxt)
                Dim adp As New SqlDataAdapter("select dwName from b_dw where dwNO=@dwNO", cn)
                adp.SelectCommand.Parameters.AddWithValue("@dwNO", If(unitNo, "").Trim)
                Dim dt As New DataTable
                adp.Fill(dt)
                If dt.Rows.Count = 0 Then Return ""
                Return dt.Rows(0)(0).ToString.Trim
            End Using
        End Function
    End Class

    ''' <summary>Imported by the production order form; holds nothing it calls.</summary>
    Public NotInheritable Class [String]
    End Class

    ''' <summary>Imported by the production order form; holds nothing it calls.</summary>
    Public NotInheritable Class BillLock
    End Class

    Namespace SystemConfig
        ''' <summary>The switches of b_SystemSet.</summary>
        Public Class SystemSet
            ''' <summary>Whether the switch is on; a missing one is off.</summary>
            Public Shared Function GetSysKey(ByVal key As String, ByRef mc As MeClass, ByRef c As SqlConnection) As Boolean
                Using cn As New SqlConnection(mc.SqlCnnTxt)
                    Dim adp As New SqlDataAdapter("select SetValue from b_SystemSet where SetName=@SetName", cn)
                    adp.SelectCommand.Parameters.AddWithValue("@SetName", key)
                    Dim dt As New DataTable
                    adp.Fill(dt)
                    If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return False
                    Return CBool(dt.Rows(0)(0))
                End Using
            End Function
        End Class
    End Namespace
End Namespace
