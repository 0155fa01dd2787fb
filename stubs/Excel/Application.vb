' Stand-in for Excel, which cannot be had here: CreateObject("Excel.Application") makes this
' Application through its ProgId. Workbooks hold sheets of cells in memory; SaveAs writes them as
' an XML Spreadsheet 2003 file (SpreadsheetML), which spreadsheet programs open. Charts keep
' their settings in memory only; the saved file holds the cells.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlChartType
        xlColumnClustered
        xlLine
        xlPie
    End Enum

    Public Enum XlRowCol
        xlRows
        xlColumns
    End Enum

    Public Enum XlChartLocation
        xlLocationAsNewSheet
        xlLocationAsObject
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly mWorkbooks As Workbooks
        Friend Selection As Range
        Private mActiveChart As Chart
        ''' <summary>Nothing here asks the user, so this only keeps what it is set to.</summary>
        Public DisplayAlerts As Boolean = True

        Public Sub New()
            mWorkbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks() As Workbooks
            Get
                Return mWorkbooks
            End Get
        End Property

        ''' <summary>The sheets of the workbook added last.</summary>
        Public ReadOnly Property Sheets(ByVal Index As Object) As Worksheet
            Get
                Return mWorkbooks.Active.Worksheets(Index)
            End Get
        End Property

        Public ReadOnly Property Charts() As Charts
            Get
                Return New Charts(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveChart() As Chart
            Get
                Return mActiveChart
            End Get
        End Property

        Friend Sub Activate(ByVal chart As Chart)
            mActiveChart = chart
        End Sub

        ''' <summary>Closes every workbook without saving.</summary>
        Public Sub Quit()
            mWorkbooks.Clear()
            Selection = Nothing
            mActiveChart = Nothing
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly mApp As Application
        Private ReadOnly mBooks As New List(Of Workbook)

        Friend Sub New(ByVal app As Application)
            mApp = app
        End Sub

        ''' <summary>A new workbook with one empty sheet, Sheet1.</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            Dim book As New Workbook(mApp)
            mBooks.Add(book)
            Return book
        End Function

        Friend ReadOnly Property Active() As Workbook
            Get
                If mBooks.Count = 0 Then Throw New InvalidOperationException("No workbook is open.")
                Return mBooks(mBooks.Count - 1)
            End Get
        End Property

        Friend Sub Clear()
            mBooks.Clear()
        End Sub
    End Class

    Public Class Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly Sheets As New List(Of Worksheet)

        Friend Sub New(ByVal app As Application)
            Me.App = app
            Sheets.Add(New Worksheet(Me, "Sheet1"))
        End Sub

        ''' <summary>A sheet by its number (from 1) or its name.</summary>
        Public ReadOnly Property Worksheets(ByVal Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    For Each s As Worksheet In Sheets
                        If String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return s
                    Next
                    Throw New ArgumentException("No sheet named " & CStr(Index) & ".")
                End If
                Return Sheets(CInt(Index) - 1)
            End Get
        End Property

        Public Sub SaveAs(ByVal Filename As String)
            SpreadsheetWriter.Write(Me, Filename)
        End Sub
    End Class

    Public Class Charts
        Private ReadOnly mApp As Application

        Friend Sub New(ByVal app As Application)
            mApp = app
        End Sub

        ''' <summary>A new chart of the selected cells, which becomes the active chart.</summary>
        Public Function Add() As Chart
            Dim chart As New Chart
            chart.SourceData = mApp.Selection
            mApp.Activate(chart)
            Return chart
        End Function
    End Class

    Public Class Chart
        Public ChartType As XlChartType
        Public HasLegend As Boolean
        Public HasDataTable As Boolean
        Public ReadOnly Legend As New Legend
        Friend SourceData As Range
        Friend PlotBy As XlRowCol
        Friend Sheet As Worksheet

        Public Sub SetSourceData(ByVal Source As Range, Optional ByVal PlotBy As XlRowCol = XlRowCol.xlColumns)
            SourceData = Source
            Me.PlotBy = PlotBy
        End Sub

        ''' <summary>Places the chart on the sheet called Name (as an object there) or on a sheet of
        ''' its own.</summary>
        Public Function Location(ByVal Where As XlChartLocation, Optional ByVal Name As String = Nothing) As Chart
            If Sheet IsNot Nothing Then Sheet.Charts.Remove(Me)
            Sheet = Nothing
            If Where = XlChartLocation.xlLocationAsObject Then
                Sheet = SourceData.Sheet.Book.Worksheets(Name)
                Sheet.Charts.Add(Me)
            End If
            Return Me
        End Function
    End Class

    Public Class Legend
        Public Sub [Select]()
        End Sub
    End Class

End Namespace
