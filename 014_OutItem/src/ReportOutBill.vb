''' <summary>
''' Typed report whose layout is ReportOutBill.rpt.
''' </summary>
Public Class ReportOutBill
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ReportOutBill.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

End Class
