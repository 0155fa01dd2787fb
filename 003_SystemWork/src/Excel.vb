' Exports a DataTable to a new Excel workbook through COM automation, with a header row of column
' names followed by one sheet row per table row. The three public exporters repeat the same
' sequence: start Excel, fill the first worksheet, save, quit, then optionally open the file. They
' differ only in whether a character is appended to each value and whether a chart is added. On
' failure, each exporter hands its Excel instance to QuitExcel so the process is shut down, and
' returns False.
Imports Microsoft.Office.Interop

Public Class Excel
    ''' DataTable数据导出到指定Execel文件
    ''' DataTable数据表
    ''' Excel工作表名称
    ''' 文件保存名称
    ''' 是否打开文件
    Public Shared Function DataTableToExcel(ByVal DataTable As DataTable, ByVal SheetName As String, ByVal FileName As String, ByVal IsOpen As Boolean) As Boolean
        Dim Result As Boolean = False
        Dim MyApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Try
            Dim MyDataTable As DataTable = DataTable
            ' Starts a separate Excel instance through late binding, so MyApp stays Nothing until
            ' this succeeds, and the Catch block can test for that.
            MyApp = CreateObject("Excel.Application")
            Dim MyBook As Microsoft.Office.Interop.Excel.Workbook = MyApp.Workbooks.Add
            ' Only the first worksheet of the new workbook is used and renamed; other default
            ' sheets are left as they are.
            Dim MySheet As Microsoft.Office.Interop.Excel.Worksheet = MyBook.Worksheets(1)
            MySheet.Name = SheetName
            Dim MyColumnCount As Integer = 0
            Dim MyRowCount As Integer = 0
            For MyColumnCount = 0 To MyDataTable.Columns.Count - 1
                Dim MyCell = MySheet.Rows(1).cells(MyColumnCount + 1)
                MyCell.value2 = MyDataTable.Columns(MyColumnCount).ColumnName.ToString().Trim()
                MyCell.Font.Name = "黑体"
            Next
            MyColumnCount = 0
            For MyRowCount = 0 To MyDataTable.Rows.Count - 1
                For MyColumnCount = 0 To MyDataTable.Columns.Count - 1
                    ' Data row r goes to sheet row r + 2 because row 1 holds the headers and Excel
                    ' rows are 1-based, so table row 0 lands in sheet row 2.
                    Dim MyCell = MySheet.Rows(MyRowCount + 2).cells(MyColumnCount + 1)
                    MyCell.value2 = MyDataTable.Rows(MyRowCount)(MyColumnCount).ToString().Trim() + Chr(255)
                Next
            Next
            MyBook.SaveAs(FileName)
            ' Quits Excel right after saving; the file is only launched further down, once this
            ' instance is gone.
            MyApp.Quit()
            MySheet = Nothing
            MyBook = Nothing
            MyApp = Nothing
            Result = True
            If IsOpen = True Then
                ' Opens the saved file with whatever program the shell associates with it.
                System.Diagnostics.Process.Start(FileName)
            End If
        Catch ex As Exception
            ' Quits any Excel instance already started, so a failure partway through does not
            ' leave an Excel process running.
            QuitExcel(MyApp)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Result = False
        End Try
        Return Result
    End Function
    ''' DataTable数据导出到指定Execel文件（不添加空格字符）
    ''' DataTable数据表
    ''' Excel工作表名称
    ''' 文件保存名称
    ''' 是否打开文件
    Public Shared Function DataTableToExcelNoAddSpace(ByVal DataTable As DataTable, ByVal SheetName As String, ByVal FileName As String, ByVal IsOpen As Boolean) As Boolean
        Dim Result As Boolean = False
        Dim MyApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Try
            Dim MyDataTable As DataTable = DataTable
            MyApp = CreateObject("Excel.Application")
            Dim MyBook As Microsoft.Office.Interop.Excel.Workbook = MyApp.Workbooks.Add
            Dim MySheet As Microsoft.Office.Interop.Excel.Worksheet = MyBook.Worksheets(1)
            MySheet.Name = SheetName
            Dim MyColumnCount As Integer = 0
            Dim MyRowCount As Integer = 0
            For MyColumnCount = 0 To MyDataTable.Columns.Count - 1
                Dim MyCell = MySheet.Rows(1).cells(MyColumnCount + 1)
                MyCell.value2 = MyDataTable.Columns(MyColumnCount).ColumnName.ToString().Trim()
                MyCell.Font.Name = "黑体"
            Next
            MyColumnCount = 0
            For MyRowCount = 0 To MyDataTable.Rows.Count - 1
                For MyColumnCount = 0 To MyDataTable.Columns.Count - 1
                    Dim MyCell = MySheet.Rows(MyRowCount + 2).cells(MyColumnCount + 1)
                    MyCell.value2 = MyDataTable.Rows(MyRowCount)(MyColumnCount).ToString().Trim()
                Next
            Next
            MyBook.SaveAs(FileName)
            MyApp.Quit()
            MySheet = Nothing
            MyBook = Nothing
            MyApp = Nothing
            Result = True
            If IsOpen = True Then
                System.Diagnostics.Process.Start(FileName)
            End If
        Catch ex As Exception
            QuitExcel(MyApp)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Result = False
        End Try
        Return Result
    End Function
    ''' DataTable数据导出到指定Execel文件中并生成报表
    ''' DataTable数据表
    ''' Excel工作表名称
    ''' Execel文件中的报表名称
    ''' 图表类型
    ''' 绘图方式
    ''' 文件保存名称
    ''' 是否打开文件
    Public Shared Function DataTableToExcelReport(ByVal DataTable As DataTable, ByVal SheetName As String, ByVal ReportName As String, ByVal Style As Microsoft.Office.Interop.Excel.XlChartType, ByVal RowOrCol As Microsoft.Office.Interop.Excel.XlRowCol, ByVal FileName As String, ByVal IsOpen As Boolean) As Boolean
        Dim Result As Boolean = False
        Dim MyApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Try
            Dim MyDataTable As DataTable = DataTable
            MyApp = CreateObject("Excel.Application")
            Dim MyBook As Microsoft.Office.Interop.Excel.Workbook = MyApp.Workbooks.Add
            Dim MySheet As Microsoft.Office.Interop.Excel.Worksheet = MyBook.Worksheets(1)
            MySheet.Name = SheetName
            Dim MyColumnCount As Integer = 0
            Dim MyRowCount As Integer = 0
            For MyColumnCount = 0 To MyDataTable.Columns.Count - 1
                Dim MyCell = MySheet.Rows(1).cells(MyColumnCount + 1)
                MyCell.value2 = MyDataTable.Columns(MyColumnCount).ColumnName.ToString().Trim()
                MyCell.Font.Name = "黑体"
            Next
            MyColumnCount = 0
            For MyRowCount = 0 To MyDataTable.Rows.Count - 1
                For MyColumnCount = 0 To MyDataTable.Columns.Count - 1
                    Dim MyCell = MySheet.Rows(MyRowCount + 2).cells(MyColumnCount + 1)
                    MyCell.value2 = MyDataTable.Rows(MyRowCount)(MyColumnCount).ToString().Trim()
                Next
            Next
            ' The range covers the header row plus all data rows; for 3 columns and 5 rows this
            ' gives "A1:C6".
            Dim MyColumnTotal As String = ColumnLetter(MyDataTable.Columns.Count)
            Dim MyRowTotal As String = (MyDataTable.Rows.Count + 1).ToString
            Dim MyDrawGrap As String = "A1:" + MyColumnTotal.Trim + MyRowTotal.Trim
            MySheet.Range(MyDrawGrap).Select()
            ' Charts.Add makes the new chart active, and the lines below configure it through
            ' ActiveChart.
            MyApp.Charts.Add()
            MyApp.ActiveChart.ChartType = Style
            MyApp.ActiveChart.SetSourceData(Source:=MyApp.Sheets(SheetName).Range(MyDrawGrap), PlotBy:=RowOrCol)
            ' Moves the chart from its own chart sheet onto the named worksheet as an embedded
            ' object, so SheetName must match the name set earlier.
            MyApp.ActiveChart.Location(Where:=Microsoft.Office.Interop.Excel.XlChartLocation.xlLocationAsObject, Name:=SheetName)
            MyApp.ActiveChart.HasLegend = True
            MyApp.ActiveChart.Legend.Select()
            MyApp.ActiveChart.HasDataTable = False
            MyBook.SaveAs(FileName)
            MyApp.Quit()
            MySheet = Nothing
            MyBook = Nothing
            MyApp = Nothing
            Result = True
            If IsOpen = True Then
                System.Diagnostics.Process.Start(FileName)
            End If
        Catch ex As Exception
            QuitExcel(MyApp)
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Turns alerts off before quitting so Excel does not stop on a save prompt for the unsaved
    ''' workbook. Any error is swallowed so the caller's error handling still runs.
    ''' </summary>
    Private Shared Sub QuitExcel(ByVal MyApp As Microsoft.Office.Interop.Excel.Application)
        If MyApp Is Nothing Then Return
        Try
            MyApp.DisplayAlerts = False
            MyApp.Quit()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Converts a 1-based column number to Excel letters using base 26 with no zero digit. For 28,
    ''' (27 Mod 26) = 1 gives "B" and 27 \ 26 leaves 1; then 0 Mod 26 gives "A", producing "AB".
    ''' Zero or a negative number returns an empty string.
    ''' </summary>
    Private Shared Function ColumnLetter(ByVal ColumnNumber As Integer) As String
        Dim Letters As String = ""
        Do While ColumnNumber > 0
            ' Subtracting 1 before Mod maps 26 to "Z" rather than to a carry, and the new letter
            ' is prepended because lower digits come out first.
            Letters = Chr(Asc("A") + (ColumnNumber - 1) Mod 26) + Letters
            ColumnNumber = (ColumnNumber - 1) \ 26
        Loop
        Return Letters
    End Function
    ''' <summary>
    ''' 关于程序
    ''' </summary>
    Public Sub About()
        MsgBox("开发者：李明。Email:dev@mail.example。", MsgBoxStyle.Information, "提示窗口")
    End Sub
End Class
