Imports Meclass.Config
Public Class ColumnsManagerClass
    Private dtgValue As DataGridView
    Private Mylogin As Meclass.Share.Login
    Private Mycls As Meclass.MeClass
    Private SetValue As String
    Private FormTitleValue As String
    ''' <summary>
    ''' Settings key built from the user number plus the trimmed form title, so each user and form
    ''' pair gets its own saved entry, e.g. user "U01" on form "Orders" gives "U01Orders".
    ''' </summary>
    Private key As String
    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByVal FormTitle As String, ByRef DataGridViewObj As DataGridView, ByRef meClassObj As Meclass.MeClass)
        Mylogin = LoginInformation
        Mycls = meClassObj
        dtgValue = DataGridViewObj
        FormTitleValue = FormTitle.Trim
        key = Mylogin.UserNo.Trim + FormTitleValue.Trim
        ' Loads the saved string into SetValue once, at construction, so ReadSet can apply it
        ' later without reopening the config file.
        Call Readkey()
    End Sub
    Public Property DataGridViewObj() As DataGridView
        Get
            Return dtgValue
        End Get
        Set(ByVal value As DataGridView)
            dtgValue = value
        End Set
    End Property
    Public Sub SetColumnFm()
        Dim ColumnCls As ColumnsManager
        Try
            ' Passes this instance, the login, the grid and the shared object to the
            ' ColumnsManager window.
            ColumnCls = New ColumnsManager(Mylogin, Me, dtgValue, Mycls)
            ColumnCls.Show()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Public Sub ReadSet()
        Try
            ' With no saved entry for this key, the grid keeps its current layout.
            If SetValue.Trim = String.Empty Then Exit Sub
            Dim FrozenValue As String

            For Each dtgColumnItem As DataGridViewColumn In dtgValue.Columns
                ' Looks up this column's width in the "Name=Width;" pairs that ReadDtgSetValue
                ' writes.
                Dim ColumnWidth As String = ConifgManager.GetStringValue(dtgColumnItem.Name.Trim, SetValue).Trim
                ' Only visible columns are ever saved, so a column missing from the string was
                ' hidden when the layout was saved and is hidden again.
                If ColumnWidth.Trim = String.Empty Then
                    dtgColumnItem.Visible = False
                Else
                    ' Converts through Double first so a stored value such as "120.6" becomes
                    ' width 121 instead of failing an integer parse.
                    dtgColumnItem.Width = CInt(CDbl(ColumnWidth))
                    dtgColumnItem.Visible = True
                End If
            Next
            ' The "Frozen" entry holds the name of the rightmost frozen column, as recorded by
            ' ReadDtgSetValue.
            FrozenValue = ConifgManager.GetStringValue("Frozen", SetValue).Trim
            If FrozenValue.Trim <> String.Empty Then
                Call SetFrozen(FrozenValue)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Freezes every column from the first one up to and including the named column; an empty name
    ''' changes nothing.
    ''' </summary>
    Public Sub SetFrozen(ByVal ColName As String)
        Try
            Select Case ColName.Trim
                Case String.Empty
                Case Else
                    ' Clears all freezing first so a wider frozen range from an earlier call does
                    ' not remain.
                    For Each dtgColumnItem As DataGridViewColumn In dtgValue.Columns
                        dtgColumnItem.Frozen = False
                    Next
                    ' Freezes columns in collection order until the named one is reached; if no
                    ' column matches, every column ends up frozen.
                    For Each dtgColumnItem As DataGridViewColumn In dtgValue.Columns
                        dtgColumnItem.Frozen = True
                        If dtgColumnItem.Name.Trim = ColName.Trim Then
                            Exit For
                        End If
                    Next
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Public Sub SaveSet()
        Dim xConfigFile As System.Configuration.Configuration
        Try
            xConfigFile = Meclass.Config.ConifgManager.OpenConfigFile("Erp.config")
            ' Stores the current layout string under the per-user, per-form key in Erp.config.
            Meclass.Config.ConifgManager.WriteAppSettingsSection(xConfigFile, key, ReadDtgSetValue)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Private Function ReadDtgSetValue() As String
        Dim iValue As String = String.Empty
        Dim i As Integer
        Try
            For Each dtgColumnItem As DataGridViewColumn In dtgValue.Columns
                If dtgColumnItem.Visible Then
                    ' For visible columns A (width 100) and C (width 80), this builds
                    ' "A=100;C=80;".
                    iValue += dtgColumnItem.Name.Trim + "=" + dtgColumnItem.Width.ToString.Trim + ";"
                End If
            Next
            ' Scans from the last column backward, so the first frozen column found is the
            ' rightmost one; with A and B frozen this appends "Frozen=B;".
            For i = dtgValue.Columns.Count - 1 To 0 Step -1
                If dtgValue.Columns.Item(i).Frozen = True Then
                    iValue += "Frozen=" & dtgValue.Columns.Item(i).Name.ToString.Trim & ";"
                    Exit For
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        ' On an error this returns whatever was built before the failure.
        Return iValue.Trim
    End Function

    Private Sub Readkey()
        Try
            Dim xConfigFile As System.Configuration.Configuration
            xConfigFile = Meclass.Config.ConifgManager.OpenConfigFile("Erp.config")
            SetValue = Meclass.Config.ConifgManager.ReadAppSettingsSection(xConfigFile, key)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try

    End Sub
End Class
