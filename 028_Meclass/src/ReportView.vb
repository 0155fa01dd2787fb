''' <summary>
''' The print preview window: shows a report in the report viewer. The report is rendered when
''' the window is shown, so parameter values set after New appear in the preview.
''' </summary>
Public Class ReportView
    Inherits Form

    Friend WithEvents CrystalReportViewer1 As CrystalDecisions.Windows.Forms.CrystalReportViewer
    Private ReadOnly Flag As Boolean

    ''' <param name="report">the loaded report, with its data and parameters</param>
    ''' <param name="flag">passed False by every caller; nothing reads it</param>
    Public Sub New(ByVal report As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal flag As Boolean)
        InitializeComponent()
        Me.Flag = flag
        CrystalReportViewer1.ReportSource = report
    End Sub

    Private Sub InitializeComponent()
        CrystalReportViewer1 = New CrystalDecisions.Windows.Forms.CrystalReportViewer
        SuspendLayout()
        CrystalReportViewer1.Dock = DockStyle.Fill
        CrystalReportViewer1.Name = "CrystalReportViewer1"
        ClientSize = New Size(800, 600)
        Controls.Add(CrystalReportViewer1)
        Name = "ReportView"
        Text = "打印预览"
        ResumeLayout(False)
    End Sub

End Class
