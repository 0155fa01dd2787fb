''' <summary>
''' Typed report whose layout is ReportQuoteBill.rpt.
''' </summary>
Public Class ReportQuoteBill
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ReportQuoteBill.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

End Class
