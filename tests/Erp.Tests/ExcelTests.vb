''' <summary>Excel export of 003_SystemWork, through the Excel stand-in.</summary>
Public Class ExcelTests
    Inherits ErpTest

    Private Shared Function Export(ByVal noSpace As Boolean) As List(Of String)
        ' Two rows, a text column and a Double column, exported under a unique file name in the
        ' temp folder so runs don't overwrite each other.
        Dim dt As New DataTable
        dt.Columns.Add("编号")
        dt.Columns.Add("数量", GetType(Double))
        dt.Rows.Add("P01", 2.5)
        dt.Rows.Add("P02", 4)
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath, Unique("x") & ".xls")
        If noSpace Then
            Assert.True(SystemWork.Excel.DataTableToExcelNoAddSpace(dt, "产品", file, False))
        Else
            Assert.True(SystemWork.Excel.DataTableToExcel(dt, "产品", file, False))
        End If
        ' The file is read as spreadsheet XML: each Data element's text is one cell, with the
        ' header cells first and then each row's cells.
        Dim ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
        Return XDocument.Load(file).Descendants(ss + "Data").Select(Function(d) d.Value).ToList
    End Function

    <Fact>
    Public Sub ExportWritesHeaderAndRowsWithTheMark()
        Dim cells As List(Of String) = Export(False)
        ' Header cells are plain while every body cell ends in Chr(255). The Double 4 is written
        ' as "4".
        Assert.Equal(New String() {"编号", "数量", "P01" & Chr(255), "2.5" & Chr(255), "P02" & Chr(255), "4" & Chr(255)}, cells.ToArray)
    End Sub

    <Fact>
    Public Sub NoSpaceExportWritesNoMark()
        Assert.Equal(New String() {"编号", "数量", "P01", "2.5", "P02", "4"}, Export(True).ToArray)
    End Sub
End Class
