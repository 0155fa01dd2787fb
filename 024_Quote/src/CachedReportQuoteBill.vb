' Exposes the ReportQuoteBill report to Crystal Reports' report caching through ICachedReport.
' CreateReport builds a new report instance, and the properties report fixed settings: cacheable,
' no shared database logon info, and the default timeout from CachedReportConstants.
Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared


<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedReportQuoteBill
Inherits Component
    Implements ICachedReport

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The getter returns True regardless of any value assigned.
    ''' </summary>
    Public Overloads Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' The getter returns False regardless of any value assigned.
    ''' </summary>
    Public Overloads Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Overloads Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal value As System.TimeSpan)

        End Set
    End Property

    Public Overloads Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim report As ReportDocument
        Dim rpt As ReportQuoteBill = New ReportQuoteBill()
        ' Passes this component's Site on to the new report so it shares the same container
        ' context.
        rpt.Site = Site
        report = rpt

        Return report
    End Function

    Public Overloads Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        ' Returns Nothing, so no custom key is supplied for any request.
        Dim key As String = Nothing

        Return key
    End Function


End Class
