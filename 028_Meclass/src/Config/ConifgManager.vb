Imports System.Configuration

Namespace Config
    ''' <summary>Reads and writes the appSettings of a config file beside the exe.</summary>
    Public Class ConifgManager
        Public Shared Function OpenConfigFile(ByVal fileName As String) As System.Configuration.Configuration
            Dim map As New ExeConfigurationFileMap
            ' The file name is resolved against the application's base directory, not the current
            ' working directory.
            map.ExeConfigFilename = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
            ' The mapped file is opened at application level, with no per-user configuration
            ' layered over it.
            Return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
        End Function

        ''' <summary>The value of key; "" when the key is missing.</summary>
        Public Shared Function ReadAppSettingsSection(ByVal config As System.Configuration.Configuration, ByVal key As String) As String
            Dim item As KeyValueConfigurationElement = config.AppSettings.Settings(key)
            ' Returns an empty string instead of Nothing, so callers can call Trim on the result
            ' without checking.
            If item Is Nothing OrElse item.Value Is Nothing Then Return ""
            Return item.Value
        End Function

        Public Shared Sub WriteAppSettingsSection(ByVal config As System.Configuration.Configuration, ByVal key As String, ByVal value As String)
            ' A missing key is added and an existing one is overwritten. Saving with Modified
            ' writes the change back to the file.
            If config.AppSettings.Settings(key) Is Nothing Then
                config.AppSettings.Settings.Add(key, value)
            Else
                config.AppSettings.Settings(key).Value = value
            End If
            config.Save(ConfigurationSaveMode.Modified)
        End Sub

        ''' <summary>The value of name within a "name=value;name=value" setting; "" when missing.</summary>
        Public Shared Function GetStringValue(ByVal name As String, ByVal settingValue As String) As String
            ' A Nothing setting is treated as empty. Example: name Server in "Server=db1;
            ' Database=x" gives "db1". Names match ignoring case and padding, and the value is
            ' returned untrimmed.
            For Each part As String In If(settingValue, "").Split(";"c)
                Dim i As Integer = part.IndexOf("="c)
                ' i > 0 skips parts with no '=' or an empty name. Only the first '=' splits, so a
                ' value may contain '='. The first matching part wins.
                If i > 0 AndAlso part.Substring(0, i).Trim.Equals(name.Trim, StringComparison.OrdinalIgnoreCase) Then Return part.Substring(i + 1)
            Next
            Return ""
        End Function
    End Class
End Namespace
