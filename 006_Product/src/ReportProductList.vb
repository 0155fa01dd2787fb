''' <summary>
''' Typed report whose layout is ReportProductList.rpt.
''' </summary>
Public Class ReportProductList
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ReportProductList.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

End Class
