''' <summary>
''' Typed report whose layout is ReportEmployeeList.rpt.
''' </summary>
Public Class ReportEmployeeList
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ReportEmployeeList.rpt"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

End Class
