''' <summary>
''' The program's start: Erp.config, the connection, the licence check of RegSoft, the login and
''' the main window.
''' </summary>
Public Module Start

    ''' <summary>A setting of Erp.config beside the exe.</summary>
    Public Function Setting(ByVal key As String) As String
        Return Meclass.Config.ConifgManager.ReadAppSettingsSection(Meclass.Config.ConifgManager.OpenConfigFile("Erp.config"), key).Trim
    End Function

    ''' <summary>Opens the connection that Erp.config names.</summary>
    Public Function Connect() As SqlConnection
        Dim cnn As New SqlConnection(Setting("ConnectionString"))
        cnn.Open()
        Return cnn
    End Function

    ''' <summary>
    ''' The licence check: registered or still in the trial. Otherwise the registration window
    ''' opens, and only a code entered there that registers the program lets it run.
    ''' </summary>
    Public Function Licensed(ByVal cnn As SqlConnection) As Boolean
        Dim reg As New RegSoft.RegManager(cnn, Setting("ConnectionString"), Setting("SoftCode"), Setting("Company"), Setting("Key"))
        If reg.isReg() OrElse reg.isTry() Then Return True
        reg.RunReg()
        Return reg.isReg()
    End Function

    Public Sub Main()
        Application.EnableVisualStyles()
        Dim cnn As SqlConnection
        Try
            cnn = Connect()
        Catch ex As Exception
            MessageBox.Show("不能连接数据库：" & ex.Message, "提示窗口", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        If Not Licensed(cnn) Then Exit Sub
        Dim mc As New Meclass.MeClass(cnn)
        Dim fm As New LoginFm(mc, cnn)
        If fm.ShowDialog() <> DialogResult.OK Then Exit Sub
        Application.Run(New MainFm(fm.UserLogin, mc, cnn))
    End Sub
End Module
