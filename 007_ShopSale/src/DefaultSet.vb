Imports System.Data.SqlClient
Imports Meclass.Config

''' <summary>
''' 门店销售的默认值设置：新开的门店销售单预先填入的客户、出库类别和收款方式。
''' Kept per user in Erp.config under the user number followed by "门店销售默认值", as
''' "ClientNo=…;OutSortNo=…;ReceivableNo=…;".
''' </summary>
Public Class DefaultSet
    Inherits Form

    ''' <summary>
    ''' The client number is checked against the clients when the box loses focus and again on OK.
    ''' The name of a found client goes in the read-only box beside it.
    ''' </summary>
    Friend WithEvents mskClientNo As New MaskedTextBox
    Friend WithEvents txtClientName As New TextBox With {.ReadOnly = True}
    Friend WithEvents cmbOutSortNo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents cmbReceivableNo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button
    ''' <summary>
    ''' Marks the client box when its number names no client. IsClientOK clears the mark once the
    ''' number is blank or valid.
    ''' </summary>
    Friend WithEvents ErrPro As New ErrorProvider
    Private MyLogin As Meclass.Share.Login
    Private mycls As Meclass.MeClass
    Private objcnn As SqlConnection

    Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        MyLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
        Text = "门店销售默认值设置"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(330, 150)
        ' The three labels start at y 12 and step 30 pixels. The inputs placed at y 12, 42 and 72
        ' below therefore line up with them, with a 3-pixel offset for the label text.
        Dim y As Integer = 12
        For Each LabelText As String In New String() {"客户编号：", "出库类别：", "收款方式："}
            Controls.Add(New Label With {.Text = LabelText, .Location = New Point(12, y + 3), .AutoSize = True})
            y += 30
        Next
        mskClientNo.SetBounds(90, 12, 90, 21)
        txtClientName.SetBounds(185, 12, 130, 21)
        cmbOutSortNo.SetBounds(90, 42, 225, 21)
        cmbReceivableNo.SetBounds(90, 72, 225, 21)
        btnOK.Text = "确定"
        btnOK.SetBounds(160, 112, 75, 25)
        btnCancel.Text = "取消"
        btnCancel.SetBounds(240, 112, 75, 25)
        btnCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {mskClientNo, txtClientName, cmbOutSortNo, cmbReceivableNo, btnOK, btnCancel})
        ' Enter runs btnOK_Click. Esc or the cancel button closes the dialog with Cancel and
        ' writes nothing.
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>The saved defaults of the user, "" when none.</summary>
    Public Shared Function ReadSet(ByVal LoginInformation As Meclass.Share.Login) As String
        ' The key is the trimmed user number followed by the fixed suffix. For example, user "007
        ' " reads the key "007门店销售默认值". The method is Shared, so ShopSale can read the defaults
        ' without opening this form.
        Return ConifgManager.ReadAppSettingsSection(ConifgManager.OpenConfigFile("Erp.config"), LoginInformation.UserNo.Trim & "门店销售默认值")
    End Function

    Private Sub DefaultSet_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The connection is opened if it is closed, before the client lookups run.
            If objcnn.State = ConnectionState.Closed Then objcnn.ConnectionString = mycls.SqlCnnTxt : objcnn.Open()
            ' Both lists are filled before the saved values are selected below, so the saved
            ' numbers have items to match.
            Meclass.Share.Data.SetCmb(cmbOutSortNo, "select OutSortNo,OutSortName from b_OutSort order by OutSortNo", "OutSortNo", "OutSortName", mycls)
            Meclass.Share.Data.SetCmb(cmbReceivableNo, "select No,ReceivableName from b_ReceivableSet order by No", "No", "ReceivableName", mycls)
            Dim SetValue As String = ReadSet(MyLogin)
            mskClientNo.Text = ConifgManager.GetStringValue("ClientNo", SetValue).Trim
            ' The focus handler is called directly. This shows the saved client's name, or marks
            ' the number if that client no longer exists.
            mskClientNo_LostFocus(mskClientNo, EventArgs.Empty)
            cmbOutSortNo.SelectedValue = ConifgManager.GetStringValue("OutSortNo", SetValue).Trim
            cmbReceivableNo.SelectedValue = ConifgManager.GetStringValue("ReceivableNo", SetValue).Trim
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>True when the client number is blank or names a client; shows its name.</summary>
    Private Function IsClientOK() As Boolean
        ' The name is cleared first, so a failed lookup leaves it blank. A blank number counts as
        ' valid, which lets the default client stay empty.
        txtClientName.Text = String.Empty
        If mskClientNo.Text.Trim = String.Empty Then
            ErrPro.SetError(mskClientNo, "")
            Return True
        End If
        Dim c As New Client.Share.ClientSet(mskClientNo.Text.Trim, mycls, objcnn)
        If c.isOK Then
            txtClientName.Text = c.ClientName
            ErrPro.SetError(mskClientNo, "")
        Else
            ErrPro.SetError(mskClientNo, "此客户编号无效。")
        End If
        Return c.isOK
    End Function

    Private Sub mskClientNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskClientNo.LostFocus
        IsClientOK()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            ' An invalid client stops the save. The dialog stays open with the error mark shown.
            If Not IsClientOK() Then Exit Sub
            ' The whole setting string is rewritten on each save. A combo with no selection is
            ' stored as an empty value. For example, client C001, out sort 01 and no receivable
            ' give "ClientNo=C001;OutSortNo=01;ReceivableNo=;".
            ConifgManager.WriteAppSettingsSection(ConifgManager.OpenConfigFile("Erp.config"), MyLogin.UserNo.Trim & "门店销售默认值", _
                "ClientNo=" & mskClientNo.Text.Trim & ";OutSortNo=" & If(cmbOutSortNo.SelectedValue, "").ToString.Trim & _
                ";ReceivableNo=" & If(cmbReceivableNo.SelectedValue, "").ToString.Trim & ";")
            ' Setting DialogResult to OK closes the modal dialog and reports the save to its
            ' caller.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub
End Class
