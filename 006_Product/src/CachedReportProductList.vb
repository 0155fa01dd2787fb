' Wraps the product list report for a report cache. CreateReport returns a new ReportProductList
' on each call and carries over this component's Site. The cache settings are fixed: the timeout
' is always CachedReportConstants.DEFAULT_TIMEOUT, the report is always cacheable, and logon info
' is never shared. Each setter discards its value.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel

<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")> _
Public Class CachedReportProductList
    Inherits Component
    Implements ICachedReport

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim report As New ReportProductList
        report.Site = Me.Site
        Return report
    End Function

    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal value As System.TimeSpan)
        End Set
    End Property

    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            'ignore
        End Set
    End Property

    ''' <summary>
    ''' No customized key is built, so the function always returns Nothing.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim key As String = Nothing

        Return key
    End Function

End Class
