Namespace Share
    ''' <summary>Fills the combos of a department; deletes the lines of a bill form's grid.</summary>
    Public Class Data
        ''' <summary>
        ''' Fills the combo from sql (values @BmNo = bmNo), value and display members set before the
        ''' source; a value chosen before stays chosen while it is still listed.
        ''' </summary>
        Public Shared Sub SetCmb(ByVal cmb As ComboBox, ByVal sql As String, ByVal ValueMember As String, ByVal DisplayMember As String, ByRef mc As MeClass, Optional ByVal bmNo As String = Nothing, Optional ByVal table As DataTable = Nothing)
            Dim OldValue As Object = cmb.SelectedValue
            If table Is Nothing Then table = New DataTable
            Using cn As New SqlConnection(mc.SqlCnnTxt)
                Dim adp As New SqlDataAdapter(sql, cn)
                If bmNo IsNot Nothing Then adp.SelectCommand.Parameters.AddWithValue("@BmNo", bmNo.Trim)
                table.Clear()
                adp.Fill(table)
            End Using
            cmb.DisplayMember = DisplayMember
            cmb.ValueMember = ValueMember
            cmb.DataSource = table
            If OldValue IsNot Nothing Then cmb.SelectedValue = OldValue
        End Sub

        Public Shared Sub SetCmbEmployeeNo(ByVal cmb As ComboBox, ByVal table As DataTable, ByVal bmNo As String, ByRef mc As MeClass, ByRef c As SqlConnection)
            SetCmb(cmb, "select No,Name from b_Employee where BmNo=@BmNo order by No", "No", "Name", mc, If(bmNo, ""), table)
        End Sub

        Public Shared Sub SetCmbUserNo(ByVal cmb As ComboBox, ByVal table As DataTable, ByVal bmNo As String, ByRef mc As MeClass, ByRef c As SqlConnection)
            SetCmb(cmb, "select UserNo as No,UserName as Name from b_users where BmNo=@BmNo order by UserNo", "No", "Name", mc, If(bmNo, ""), table)
        End Sub

        ''' <summary>
        ''' The lines of the bound table under the grid rows. A bill form takes them before it asks
        ''' whether to delete, as the question's focus change can reset the grid and its selection.
        ''' </summary>
        Public Shared Function BoundLines(ByVal rows As IEnumerable) As List(Of DataRow)
            Dim lines As New List(Of DataRow)
            For Each r As DataGridViewRow In rows
                lines.Add(CType(r.DataBoundItem, DataRowView).Row)
            Next
            Return lines
        End Function

        ''' <summary>
        ''' Deletes the lines from the grid's bound table once the edit is ended and the current cell
        ''' left, so the grid neither writes back into nor keeps a row that is gone. Mono's grid then
        ''' opens an empty editor on a row after the removed one: that edit is dropped, not saved.
        ''' </summary>
        Public Shared Sub DeleteLines(ByVal g As DataGridView, ByVal lines As List(Of DataRow))
            g.EndEdit()
            For Each line As DataRow In lines
                g.CurrentCell = Nothing
                line.Delete()
                g.CancelEdit()
            Next
            g.CurrentCell = Nothing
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
