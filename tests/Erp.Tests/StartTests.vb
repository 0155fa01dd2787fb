''' <summary>The start: Erp.config, connection, licence check, login and main window.</summary>
Public Class StartTests
    Inherits ErpTest

    Private Function Reg() As RegSoft.RegManager
        Return New RegSoft.RegManager(Cnn, Erp.Start.Setting("ConnectionString"), Erp.Start.Setting("SoftCode"), Erp.Start.Setting("Company"), Erp.Start.Setting("Key"))
    End Function

    <Fact>
    Public Sub StartOpensMainWindowAfterLicenceAndLogin()
        ' Opens its own connection rather than using the shared one, so the connect step is tested
        ' as well.
        Dim c As SqlConnection = Erp.Start.Connect()
        Assert.Equal(ConnectionState.Open, c.State)
        Assert.True(Erp.Start.Licensed(c))
        Dim mc As New Meclass.MeClass(c)
        Dim fm As New Erp.LoginFm(mc, c)
        fm.Show()
        fm.txtUserNo.Text = "admin"
        fm.txtPassword.Text = "admin"
        fm.btnOK.PerformClick()
        Assert.Equal(DialogResult.OK, fm.DialogResult)
        Dim main As New Erp.MainFm(fm.UserLogin, mc, c)
        main.Show()
        Pump()
        Assert.True(main.Visible)
        ' The user number typed at login must appear in the title; case is ignored.
        Assert.Contains("admin", main.Text, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim fm As New Erp.LoginFm(Mc, Cnn)
        fm.Show()
        fm.txtUserNo.Text = "admin"
        fm.txtPassword.Text = "wrong"
        fm.btnOK.PerformClick()
        Assert.Null(fm.UserLogin)
        Assert.NotEqual(DialogResult.OK, fm.DialogResult)
        ' A refused login must leave exactly one entry in Messages.
        Assert.Single(Messages)
    End Sub

    <Fact>
    Public Sub TrialRunsOutAndRefusesToStart()
        Dim r As RegSoft.RegManager = Reg()
        ' Saves this machine's trial counter, keyed by the disk code and the software code, so the
        ' finally block can put it back.
        Dim before As String = Sql("select expt from syslogin where expname=@p0 and explogin=@p1", r.ReadHDDCode, r.ReadSoftCode).Rows(0)(0).ToString
        ' A trial that is already exhausted would make the forced-zero check prove nothing.
        Assert.True(CInt(before) > 0)
        Try
            Sql("update syslogin set expt='0' where expname=@p0 and explogin=@p1", r.ReadHDDCode, r.ReadSoftCode)
            Assert.False(Reg().isTry())
            ' The registration window opens, and closing it without a code ends the start.
            OnForm(Of RegSoft.RegFm)(Sub(f) f.btnClose.PerformClick())
            Assert.False(Erp.Start.Licensed(Cnn))
        Finally
            ' Restores the saved counter even when an assertion fails.
            Sql("update syslogin set expt=@p2 where expname=@p0 and explogin=@p1", r.ReadHDDCode, r.ReadSoftCode, before)
        End Try
    End Sub

    <Fact>
    Public Sub WrongRegistrationCodeDoesNotRegister()
        Dim r As RegSoft.RegManager = Reg()
        Dim fm As New RegSoft.RegFm(r)
        fm.Show()
        ' The form must show the manager's application code.
        Assert.Equal(r.ApplicationRegCode, fm.txtApplicationCode.Text)
        fm.txtRegCode.Text = "123456"
        fm.btnReg.PerformClick()
        Assert.False(r.isReg())
        Assert.NotEqual(DialogResult.OK, fm.DialogResult)
    End Sub
End Class
