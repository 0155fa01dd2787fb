' Stand-in for the Crystal Reports engine: no layout is read or drawn. A report holds the
' parameter values and the data rows it is given and renders them as plain text; printing
' writes that text into the folder that the PrintOutput setting of Erp.config names.
Imports System.ComponentModel
Imports System.Configuration
Imports System.IO
Imports System.Text

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Inherits Component

        Private mFileName As String = ""
        Public ReadOnly PrintOptions As New PrintOptions
        Private mData As New DataSet
        Private ReadOnly mParameterNames As New List(Of String)
        Private ReadOnly mParameterValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Takes the report file; a file that is not there cannot be loaded.</summary>
        Public Overridable Sub Load(ByVal filename As String)
            If Not File.Exists(filename) Then
                Throw New FileNotFoundException("Load report failed: " & filename & " not found.", filename)
            End If
            mFileName = filename
        End Sub

        ''' <summary>The report's file name, as loaded.</summary>
        Protected Overridable Function ReportFileName() As String
            Return mFileName
        End Function

        ''' <summary>The report's name: its file name without folder and extension.</summary>
        Public ReadOnly Property Name() As String
            Get
                Dim n As String = ReportFileName()
                If n Is Nothing Then Return ""
                n = n.Substring(Math.Max(n.LastIndexOf("\"c), n.LastIndexOf("/"c)) + 1)
                If n.LastIndexOf("."c) > 0 Then n = n.Substring(0, n.LastIndexOf("."c))
                Return n
            End Get
        End Property

        ''' <summary>The rows are copied as they are at this call.</summary>
        Public Sub SetDataSource(ByVal dataTable As DataTable)
            mData = New DataSet
            mData.Tables.Add(dataTable.Copy())
        End Sub

        Public Sub SetDataSource(ByVal dataSet As DataSet)
            mData = dataSet.Copy()
        End Sub

        ''' <summary>A name set again keeps its place and takes the new value.</summary>
        Public Sub SetParameterValue(ByVal name As String, ByVal val As Object)
            If Not mParameterValues.ContainsKey(name) Then mParameterNames.Add(name)
            mParameterValues(name) = val
        End Sub

        ''' <summary>The plain rendering: the report's name, each parameter as name = value, then
        ''' each table's column names and rows, tab separated.</summary>
        Public Function RenderText() As String
            Dim sb As New StringBuilder
            sb.AppendLine(Name)
            For Each p As String In mParameterNames
                sb.AppendLine(p & " = " & Convert.ToString(mParameterValues(p)))
            Next
            For Each t As DataTable In mData.Tables
                sb.AppendLine()
                Dim cells As New List(Of String)
                For Each c As DataColumn In t.Columns
                    cells.Add(c.ColumnName)
                Next
                sb.AppendLine(String.Join(vbTab, cells))
                For Each r As DataRow In t.Rows
                    If r.RowState = DataRowState.Deleted Then Continue For
                    cells.Clear()
                    For Each v As Object In r.ItemArray
                        cells.Add(Convert.ToString(v))
                    Next
                    sb.AppendLine(String.Join(vbTab, cells))
                Next
            Next
            Return sb.ToString()
        End Function

        ''' <summary>There is no printer: each copy of the rendering goes into one new text file,
        ''' named after the report, in the PrintOutput folder. The page range does not apply to a
        ''' plain rendering.</summary>
        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal collated As Boolean, ByVal startPageN As Integer, ByVal endPageN As Integer)
            Dim folder As String = PrintFolder()
            Directory.CreateDirectory(folder)
            Dim stem As String = Path.Combine(folder, If(PrintOptions.PrinterName = "", "", PrintOptions.PrinterName & "_") & Name & "_" & DateTime.Now.ToString("yyyyMMddHHmmssfff"))
            Dim fileName As String = stem & ".txt"
            Dim i As Integer = 1
            While File.Exists(fileName)
                i += 1
                fileName = stem & "_" & i & ".txt"
            End While
            Dim text As String = RenderText()
            Dim sb As New StringBuilder
            For c As Integer = 1 To Math.Max(nCopies, 1)
                sb.Append(text)
            Next
            File.WriteAllText(fileName, sb.ToString(), New UTF8Encoding(False))
        End Sub

        ''' <summary>Lets go of the loaded report, its data and its parameter values.</summary>
        Public Sub Close()
            mFileName = ""
            mData = New DataSet
            mParameterNames.Clear()
            mParameterValues.Clear()
        End Sub

        ''' <summary>PrintOutput of Erp.config beside the program, or the folder Print there.</summary>
        Private Shared Function PrintFolder() As String
            Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
            Dim map As New ExeConfigurationFileMap
            map.ExeConfigFilename = Path.Combine(baseDir, "Erp.config")
            Dim cfg As Configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
            Dim setting As KeyValueConfigurationElement = cfg.AppSettings.Settings("PrintOutput")
            Dim folder As String = "Print"
            If setting IsNot Nothing AndAlso setting.Value.Trim <> "" Then folder = setting.Value.Trim
            Return Path.Combine(baseDir, folder)
        End Function

    End Class

    ''' <summary>The printer a report goes to; its name leads the printed file's name.</summary>
    Public Class PrintOptions
        Public PrinterName As String = ""
    End Class

    ''' <summary>Base of the typed reports, which name their layout by ResourceName instead of
    ''' loading a file.</summary>
    Public Class ReportClass
        Inherits ReportDocument

        Private mResourceName As String = ""

        Public Overridable Property ResourceName() As String
            Get
                Return mResourceName
            End Get
            Set(ByVal value As String)
                mResourceName = value
            End Set
        End Property

        Protected Overrides Function ReportFileName() As String
            Return ResourceName
        End Function

    End Class

End Namespace
