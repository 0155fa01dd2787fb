' Stand-in for Excel (see Application.vb): sheets, cell ranges and the file SaveAs writes.
Imports System.Globalization
Imports System.Xml

Namespace Microsoft.Office.Interop.Excel

    Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Public Name As String
        Friend ReadOnly CellRows As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, Cell))
        Friend ReadOnly Charts As New List(Of Chart)

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            Me.Book = book
            Me.Name = name
        End Sub

        ''' <summary>Row RowIndex (from 1).</summary>
        Public ReadOnly Property Rows(ByVal RowIndex As Integer) As Range
            Get
                Return New Range(Me, RowIndex, 1, RowIndex, Integer.MaxValue)
            End Get
        End Property

        ''' <summary>The cells of an address such as "A1:C5" or "B2".</summary>
        Public ReadOnly Property Range(ByVal Cell1 As String) As Range
            Get
                Dim parts() As String = Cell1.Split(":"c)
                Dim first() As Integer = ParseCell(parts(0))
                Dim last() As Integer = ParseCell(parts(parts.Length - 1))
                Return New Range(Me, first(0), first(1), last(0), last(1))
            End Get
        End Property

        Private Shared Function ParseCell(ByVal address As String) As Integer()
            Dim a As String = address.Trim.Replace("$", "").ToUpperInvariant
            Dim col As Integer = 0, i As Integer = 0
            While i < a.Length AndAlso Char.IsLetter(a(i))
                col = col * 26 + (AscW(a(i)) - AscW("A"c) + 1)
                i += 1
            End While
            Dim row As Integer
            If col = 0 OrElse Not Integer.TryParse(a.Substring(i), row) OrElse row < 1 Then
                Throw New ArgumentException("Bad cell address " & address & ".")
            End If
            Return New Integer() {row, col}
        End Function

        Friend Function GetCell(ByVal row As Integer, ByVal col As Integer, ByVal create As Boolean) As Cell
            Dim r As SortedDictionary(Of Integer, Cell) = Nothing
            If Not CellRows.TryGetValue(row, r) Then
                If Not create Then Return Nothing
                r = New SortedDictionary(Of Integer, Cell)
                CellRows.Add(row, r)
            End If
            Dim c As Cell = Nothing
            If Not r.TryGetValue(col, c) AndAlso create Then
                c = New Cell
                r.Add(col, c)
            End If
            Return c
        End Function
    End Class

    Friend Class Cell
        Public Value As Object
        Public FontName As String
    End Class

    ''' <summary>A block of cells, rows FirstRow to LastRow and columns FirstColumn to LastColumn.</summary>
    Public Class Range
        Friend ReadOnly Sheet As Worksheet
        Private ReadOnly FirstRow, FirstColumn, LastRow, LastColumn As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer)
            Me.Sheet = sheet
            FirstRow = Math.Min(row1, row2) : LastRow = Math.Max(row1, row2)
            FirstColumn = Math.Min(col1, col2) : LastColumn = Math.Max(col1, col2)
        End Sub

        ''' <summary>The Index-th cell of the range, counted along its first row (from 1).</summary>
        Public ReadOnly Property Cells(ByVal Index As Integer) As Range
            Get
                ' Counts along the first row without wrapping, unlike Excel, which goes on row by
                ' row within the range's width.
                Dim col As Integer = FirstColumn + Index - 1
                Return New Range(Sheet, FirstRow, col, FirstRow, col)
            End Get
        End Property

        ''' <summary>The value of the first cell; setting it fills every cell of the range.</summary>
        Public Property Value2() As Object
            Get
                ' Gives only the first cell's value, unlike Excel, which gives a two-dimensional
                ' array for a range of several cells.
                Dim c As Cell = Sheet.GetCell(FirstRow, FirstColumn, False)
                If c Is Nothing Then Return Nothing
                Return c.Value
            End Get
            Set(ByVal value As Object)
                ' Every cell gets the same object, even an array, unlike Excel, which spreads an
                ' array's items over the cells.
                ForEachCell(Sub(c) c.Value = value)
            End Set
        End Property

        Public ReadOnly Property Font() As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public Sub [Select]()
            Sheet.Book.App.Selection = Me
        End Sub

        Friend Sub ForEachCell(ByVal action As Action(Of Cell))
            ' A whole row takes no value or font here, unlike Excel, which sets every cell of the
            ' row.
            If LastColumn = Integer.MaxValue OrElse LastRow - FirstRow > 1048576 Then
                Throw New NotSupportedException("Whole rows or columns take no values here.")
            End If
            For r As Integer = FirstRow To LastRow
                For c As Integer = FirstColumn To LastColumn
                    action(Sheet.GetCell(r, c, True))
                Next
            Next
        End Sub

        Friend ReadOnly Property FirstCell() As Cell
            Get
                Return Sheet.GetCell(FirstRow, FirstColumn, False)
            End Get
        End Property
    End Class

    Public Class Font
        Private ReadOnly mRange As Range

        Friend Sub New(ByVal range As Range)
            mRange = range
        End Sub

        Public Property Name() As String
            Get
                ' A cell never set gives Nothing, unlike Excel, which gives the default font name,
                ' and mixed fonts give the first cell's, where Excel gives Null.
                Dim c As Cell = mRange.FirstCell
                If c Is Nothing Then Return Nothing
                Return c.FontName
            End Get
            Set(ByVal value As String)
                mRange.ForEachCell(Sub(c) c.FontName = value)
            End Set
        End Property
    End Class

    ''' <summary>Writes a workbook as XML Spreadsheet 2003: one Worksheet element a sheet, one Row
    ''' a used row, one Cell a used cell, with a style for each font name set.</summary>
    Friend Class SpreadsheetWriter
        Private Const Ns As String = "urn:schemas-microsoft-com:office:spreadsheet"

        ''' <summary>
        ''' Always writes XML Spreadsheet 2003 and leaves charts out, unlike Excel's SaveAs, which
        ''' with no format given saves in the workbook's default format.
        ''' </summary>
        Public Shared Sub Write(ByVal book As Workbook, ByVal fileName As String)
            Dim fonts As New List(Of String)
            For Each s As Worksheet In book.Sheets
                For Each r In s.CellRows.Values
                    For Each c As Cell In r.Values
                        If c.FontName IsNot Nothing AndAlso Not fonts.Contains(c.FontName) Then fonts.Add(c.FontName)
                    Next
                Next
            Next
            Dim settings As New XmlWriterSettings
            settings.Indent = True
            settings.Encoding = New System.Text.UTF8Encoding(False)
            Using w As XmlWriter = XmlWriter.Create(fileName, settings)
                w.WriteStartDocument()
                w.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
                w.WriteStartElement("", "Workbook", Ns)
                w.WriteAttributeString("xmlns", "ss", Nothing, Ns)
                w.WriteStartElement("", "Styles", Ns)
                For i As Integer = 0 To fonts.Count - 1
                    w.WriteStartElement("", "Style", Ns)
                    w.WriteAttributeString("ss", "ID", Ns, "s" & (i + 1))
                    w.WriteStartElement("", "Font", Ns)
                    w.WriteAttributeString("ss", "FontName", Ns, fonts(i))
                    w.WriteEndElement()
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                For Each s As Worksheet In book.Sheets
                    w.WriteStartElement("", "Worksheet", Ns)
                    w.WriteAttributeString("ss", "Name", Ns, s.Name)
                    w.WriteStartElement("", "Table", Ns)
                    For Each r In s.CellRows
                        w.WriteStartElement("", "Row", Ns)
                        w.WriteAttributeString("ss", "Index", Ns, r.Key.ToString(CultureInfo.InvariantCulture))
                        For Each c In r.Value
                            w.WriteStartElement("", "Cell", Ns)
                            w.WriteAttributeString("ss", "Index", Ns, c.Key.ToString(CultureInfo.InvariantCulture))
                            If c.Value.FontName IsNot Nothing Then
                                w.WriteAttributeString("ss", "StyleID", Ns, "s" & (fonts.IndexOf(c.Value.FontName) + 1))
                            End If
                            If c.Value.Value IsNot Nothing Then WriteData(w, c.Value.Value)
                            w.WriteEndElement()
                        Next
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                w.WriteEndDocument()
            End Using
        End Sub

        Private Shared Sub WriteData(ByVal w As XmlWriter, ByVal value As Object)
            w.WriteStartElement("", "Data", Ns)
            Select Case Type.GetTypeCode(value.GetType)
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    w.WriteAttributeString("ss", "Type", Ns, "Number")
                    w.WriteString(Convert.ToString(value, CultureInfo.InvariantCulture))
                Case TypeCode.Boolean
                    w.WriteAttributeString("ss", "Type", Ns, "Boolean")
                    w.WriteString(If(CBool(value), "1", "0"))
                Case Else
                    w.WriteAttributeString("ss", "Type", Ns, "String")
                    w.WriteString(Convert.ToString(value, CultureInfo.InvariantCulture))
            End Select
            w.WriteEndElement()
        End Sub
    End Class

End Namespace
