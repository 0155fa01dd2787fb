' Supplies Crystal Reports cached-report behaviour for the ReportOutBill report as a component
' that can be placed from the toolbox. CreateReport builds a new ReportOutBill each time it is
' called, and the cache properties fix the caching policy: the report is always cacheable, does
' not share database logon information, and uses the default timeout from CachedReportConstants.
' The property setters ignore their values, so callers cannot change that policy.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel

<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> Public Class CachedReportOutBill
    Inherits Component
    Implements ICachedReport

#Region "CachedReportBase Members"

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim newReport As ReportDocument

        newReport = New ReportOutBill
        ' Passing on this component's Site puts the new report under the same container site.
        newReport.Site = Me.Site

        Return newReport

    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim key As String

        ' Returning Nothing adds no request-specific part to the cache key.
        key = Nothing

        Return key
    End Function

    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            ' ' The IsCacheable property is ReadOnly
        End Set
    End Property


    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
            ' ' The ShareDBLogonInfo property is ReadOnly
        End Set
    End Property

    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal Value As System.TimeSpan)
            ' ' The CacheTimeOut property is ReadOnly
        End Set
    End Property

#End Region
End Class
