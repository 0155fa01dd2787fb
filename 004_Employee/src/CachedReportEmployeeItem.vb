''' <summary>
''' Supplies the employee item report to the Crystal Reports caching system. CreateReport builds a
''' fresh ReportEmployeeItem and gives it this component's Site. The cache settings are fixed:
''' IsCacheable reads True, ShareDBLogonInfo reads False, and CacheTimeOut reads the library
''' default. Each setter discards what it is given, so configuring these properties in code or in
''' the designer has no effect. GetCustomizedCacheKey returns Nothing, so the cache gets no custom
''' key for any request.
''' </summary>
<ToolboxBitmapAttribute(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedReportEmployeeItem
    Inherits System.ComponentModel.Component
    Implements CrystalDecisions.ReportSource.ICachedReport

    ''' <summary>
    ''' Each call returns a new report object. Copying Site places it in the same container as this
    ''' wrapper component.
    ''' </summary>
    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim reportDoc As New ReportEmployeeItem
        reportDoc.Site = Site
        Return reportDoc
    End Function

    ''' <summary>
    ''' Nothing means no custom key is supplied, so cached copies are not told apart by any detail
    ''' of the request.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim key As String = Nothing
        Return key
    End Function 'GetCustomizedCacheKey

    ''' <summary>
    ''' Setting this property has no effect, so the report can only be made non-cacheable by
    ''' overriding the property.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' To change the timeout, override this property; assigning a value is ignored.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal Value As System.TimeSpan)
        End Set
    End Property

End Class
