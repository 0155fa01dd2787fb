''' <summary>
''' The core object every part receives: the connection string, the error and operation logs,
''' the system settings, bill numbering, the company's details and the rights lookup.
''' </summary>
Public Class MeClass
    Private objcnn As SqlConnection
    Private cnnTxt As String

    Public Sub New(ByVal c As SqlConnection)
        objcnn = c
        cnnTxt = Config.ConifgManager.ReadAppSettingsSection(Config.ConifgManager.OpenConfigFile("Erp.config"), "ConnectionString").Trim
        If cnnTxt = "" AndAlso c IsNot Nothing Then cnnTxt = c.ConnectionString
    End Sub

    ''' <summary>The connection string from Erp.config, readable while the connection is closed.</summary>
    Public ReadOnly Property SqlCnnTxt() As String
        Get
            Return cnnTxt
        End Get
    End Property

    ''' <summary>Runs a query on a connection of its own, so the caller's connection keeps its state.</summary>
    Private Function GetTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(cnnTxt)
            Dim adp As New SqlDataAdapter(sql, cn)
            For i As Integer = 0 To values.Length - 1
                adp.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            adp.Fill(dt)
        End Using
        Return dt
    End Function

    Private Function GetValue(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Dim dt As DataTable = GetTable(sql, values)
        If dt.Rows.Count = 0 Then Return DBNull.Value
        Return dt.Rows(0)(0)
    End Function

    ''' <summary>Appends the message and its detail to Err.log beside the exe.</summary>
    Public Sub ErrWriteToFile(ByVal message As String, ByVal detail As String)
        Try
            IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Err.log"), _
                Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & vbCrLf & detail & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>Writes one row to the operation log.</summary>
    Public Sub WriteSqlLog(ByVal userName As String, ByVal time As Date, ByVal text As String)
        Try
            Using cn As New SqlConnection(cnnTxt)
                cn.Open()
                Dim cmd As New SqlCommand("insert into b_SqlLog (UserName,LogDate,LogText) values (@UserName,@LogDate,@LogText)", cn)
                cmd.Parameters.AddWithValue("@UserName", If(userName, ""))
                cmd.Parameters.AddWithValue("@LogDate", time)
                cmd.Parameters.AddWithValue("@LogText", If(text, ""))
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>Shows the message; with flag set the detail is shown below it.</summary>
    Public Sub MsgboxShow(ByVal message As String, ByVal detail As String, ByVal title As String, ByVal icon As MessageBoxIcon, ByVal flag As Boolean)
        If flag Then message = message & vbCrLf & vbCrLf & detail
        MessageBox.Show(message, title, MessageBoxButtons.OK, icon)
    End Sub

    ''' <summary>A switch of the system settings; a missing one is off.</summary>
    Public Function GetSystemSet(ByVal key As String) As Boolean
        Return Share.SystemConfig.SystemSet.GetSysKey(key, Me, objcnn)
    End Function

    ''' <summary>The code length set under key in b_longset.</summary>
    Public Function GetLongSet(ByVal key As String) As Integer
        Dim v As Object = GetValue("select long from b_longset where name=@p0", key)
        If IsDBNull(v) Then Return 0
        Return CInt(v)
    End Function

    ''' <summary>
    ''' The next bill number after the one the query returns: its trailing digits counted up in the
    ''' same width. With no bill yet, the first number of the given length.
    ''' </summary>
    Public Function GetNO(ByVal sqlMaxNo As String, ByVal length As Integer) As String
        Dim v As Object = GetValue(sqlMaxNo)
        Dim last As String = If(IsDBNull(v), "", v.ToString.Trim)
        If last = "" Then Return "1".PadLeft(Math.Max(length, 3), "0"c)
        Dim i As Integer = last.Length
        Do While i > 0 AndAlso Char.IsDigit(last(i - 1))
            i -= 1
        Loop
        Dim digits As String = last.Substring(i)
        If digits = "" Then Return last & "1".PadLeft(Math.Max(length - last.Length, 1), "0"c)
        Return last.Substring(0, i) & (Decimal.Parse(digits) + 1).ToString.PadLeft(digits.Length, "0"c)
    End Function

    Public Function GetCurrentServerDateTime() As Date
        Return CDate(GetValue("select getdate()"))
    End Function

    Private Function GetLtd(ByVal column As String) As String
        Dim v As Object = GetValue("select " & column & " from b_Ltd")
        Return If(IsDBNull(v), "", v.ToString.Trim)
    End Function

    Public Function GetLtdName() As String
        Return GetLtd("LtdName")
    End Function

    Public Function GetLtdAddress() As String
        Return GetLtd("Address")
    End Function

    Public Function GetLtdTel() As String
        Return GetLtd("Tel")
    End Function

    Public Function GetLtdFax() As String
        Return GetLtd("Fax")
    End Function

    ''' <summary>
    ''' Shows the help file beside the exe in a message box titled with the topic (a form's title):
    ''' the section whose [heading] the topic holds, or the whole file when no heading fits.
    ''' </summary>
    Public Sub Help(ByVal topic As String)
        Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Help.txt")
        If Not IO.File.Exists(file) Then
            MessageBox.Show("没有找到帮助文件：" & file, topic, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim lines() As String = IO.File.ReadAllLines(file)
        Dim shown As String = String.Join(vbCrLf, lines)
        For i As Integer = 0 To lines.Length - 1
            Dim head As String = lines(i).Trim
            If head.Length > 2 AndAlso head.StartsWith("[") AndAlso head.EndsWith("]") AndAlso topic.Contains(head.Substring(1, head.Length - 2)) Then
                Dim body As New List(Of String)
                For j As Integer = i + 1 To lines.Length - 1
                    If lines(j).Trim.StartsWith("[") Then Exit For
                    body.Add(lines(j))
                Next
                shown = String.Join(vbCrLf, body).Trim
                Exit For
            End If
        Next
        MessageBox.Show(shown, topic, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>Sends the report to the printer that Erp.config's Printer setting names.</summary>
    Public Sub PrinterSet(ByVal report As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal reportName As String)
        report.PrintOptions.PrinterName = Config.ConifgManager.ReadAppSettingsSection(Config.ConifgManager.OpenConfigFile("Erp.config"), "Printer").Trim
    End Sub

    ''' <summary>Whether the user holds the right.</summary>
    Public Function ReadImpower(ByVal userNo As String, ByVal right As String) As Boolean
        Return GetTable("select ImpowerName from b_UserImpower where UserNo=@p0 and ImpowerName=@p1", userNo.Trim, right).Rows.Count > 0
    End Function
End Class
