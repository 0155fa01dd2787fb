' Stand-in for the Crystal Reports viewer control: shows the report's plain rendering in a
' read-only text box.
Imports CrystalDecisions.CrystalReports.Engine

Namespace CrystalDecisions.Windows.Forms

    Public Class CrystalReportViewer
        Inherits Global.System.Windows.Forms.UserControl

        Private ReadOnly mText As New Global.System.Windows.Forms.TextBox
        Private mReportSource As Object

        Public Sub New()
            mText.Multiline = True
            mText.ReadOnly = True
            mText.WordWrap = False
            mText.ScrollBars = Global.System.Windows.Forms.ScrollBars.Both
            mText.Dock = Global.System.Windows.Forms.DockStyle.Fill
            Controls.Add(mText)
        End Sub

        Public Property ReportSource() As Object
            Get
                Return mReportSource
            End Get
            Set(ByVal value As Object)
                mReportSource = value
                RefreshReport()
            End Set
        End Property

        ''' <summary>Renders the report again, so values set after ReportSource are shown.</summary>
        Public Sub RefreshReport()
            Dim report As ReportDocument = TryCast(mReportSource, ReportDocument)
            If report Is Nothing Then
                mText.Text = ""
            Else
                ' Shows only a plain text rendering in a read-only text box, unlike Crystal
                ' Reports, whose viewer draws the report's pages.
                mText.Text = report.RenderText().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
            End If
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            RefreshReport()
        End Sub

    End Class

End Namespace
