''' <summary>
''' Typed report whose layout is ReportEmployeeItem.rpt.
''' </summary>
Public Class ReportEmployeeItem
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ReportEmployeeItem.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

End Class
