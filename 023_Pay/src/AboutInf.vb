' Supplies the strings for an about screen: a fixed software name, plus developer, e-mail and
' website values read from the appSettings of Erp.config through ConifgManager. Each configurable
' getter returns a built-in default when the setting is empty or any step throws. The default is
' written back only when the setting is empty, so later calls read the stored value.
Imports Meclass.Config

Public Class AboutInf
    Public Shared Function GetSoftWareName() As String
        Dim resultValue As String = String.Empty
        Try
            ' Both branches assign the same constant, so the Try cannot change the result.
            resultValue = "火炬人事薪酬管理系统"
        Catch ex As Exception
            resultValue = "火炬人事薪酬管理系统"
        End Try
        Return resultValue.Trim
    End Function

    Public Shared Function GetDeveloper() As String
        Dim resultValue As String = String.Empty
        Try
            Dim cof As System.Configuration.Configuration = ConifgManager.OpenConfigFile("Erp.config")
            ' Trimming first means a value of only spaces counts as empty and is replaced by the
            ' default.
            resultValue = ConifgManager.ReadAppSettingsSection(cof, "developer").Trim
            If resultValue = String.Empty Then
                resultValue = "garrorix"
                ConifgManager.WriteAppSettingsSection(cof, "developer", "garrorix")
            End If
        Catch ex As Exception
            ' If opening, reading or writing fails, the default is returned but nothing is saved.
            resultValue = "garrorix"
        End Try
        Return resultValue.Trim
    End Function

    Public Shared Function GetEmailAddress() As String
        Dim resultValue As String = String.Empty
        Try
            Dim cof As System.Configuration.Configuration = ConifgManager.OpenConfigFile("Erp.config")
            ' The key, with its space and hyphen, must match the entry in Erp.config exactly.
            resultValue = ConifgManager.ReadAppSettingsSection(cof, "E-mail Address").Trim
            If resultValue = String.Empty Then
                resultValue = "support@mail.example"
                ConifgManager.WriteAppSettingsSection(cof, "E-mail Address", "support@mail.example")
            End If
        Catch ex As Exception
            resultValue = "support@mail.example"
        End Try
        Return resultValue.Trim
    End Function

    Public Shared Function GetWebsite() As String
        Dim resultValue As String = String.Empty
        Try
            Dim cof As System.Configuration.Configuration = ConifgManager.OpenConfigFile("Erp.config")
            resultValue = ConifgManager.ReadAppSettingsSection(cof, "Website").Trim
            If resultValue = String.Empty Then
                resultValue = "Http://www.hrsoft.example/"
                ConifgManager.WriteAppSettingsSection(cof, "Website", "Http://www.hrsoft.example/")
            End If
        Catch ex As Exception
            resultValue = "Http://www.hrsoft.example/"
        End Try
        Return resultValue.Trim
    End Function
End Class
