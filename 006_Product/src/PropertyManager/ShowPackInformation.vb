Imports System.Data.SqlClient

Namespace PropertyManager
    ''' <summary>
    ''' Shows the packing totals of a stock quantity of one product, as PackingCount works them out.
    ''' </summary>
    Public Class ShowPackInformation
        Inherits System.Windows.Forms.Form

        Dim myLogin As Meclass.Share.Login
        Dim mycls As Meclass.MeClass
        Dim objcnn As SqlConnection
        Dim PackCount As PackingCount
        Friend WithEvents lvInformation As System.Windows.Forms.ListView
        Friend WithEvents btnClose As System.Windows.Forms.Button

        Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByVal ProductName As String, ByVal Packing As PackingCount, _
                       ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
            InitializeComponent()
            myLogin = LoginInformation
            mycls = meClassObj
            objcnn = c
            PackCount = Packing
            ' The window title shows the product name after the prefix. ProductName must not be
            ' Nothing, since Trim is called on it.
            Me.Text = "包装信息－" & ProductName.Trim
        End Sub

        Private Sub InitializeComponent()
            Me.lvInformation = New System.Windows.Forms.ListView
            Me.btnClose = New System.Windows.Forms.Button
            Me.SuspendLayout()
            Me.lvInformation.Location = New System.Drawing.Point(12, 12)
            Me.lvInformation.Size = New System.Drawing.Size(370, 220)
            Me.lvInformation.View = View.Details
            Me.lvInformation.FullRowSelect = True
            Me.lvInformation.Columns.Add("项目", 100)
            Me.lvInformation.Columns.Add("合计", 150)
            Me.lvInformation.Columns.Add("单位", 100)
            Me.btnClose.Location = New System.Drawing.Point(307, 240)
            Me.btnClose.Size = New System.Drawing.Size(75, 25)
            Me.btnClose.Text = "关闭(&C)"
            Me.btnClose.DialogResult = DialogResult.Cancel
            Me.CancelButton = Me.btnClose
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
            Me.ClientSize = New System.Drawing.Size(395, 275)
            Me.Controls.AddRange(New Control() {Me.lvInformation, Me.btnClose})
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.StartPosition = FormStartPosition.CenterParent
            Me.Name = "ShowPackInformation"
            Me.ResumeLayout(False)
        End Sub

        ''' <summary>
        ''' Clears the list first, so each load starts empty. It then adds eight rows in a fixed
        ''' order. Numeric totals go through the NumberUnit overload, which fills the unit column.
        ''' Text items pass an empty unit. An error shows a message and is logged, and the rows
        ''' added before it stay in the list.
        ''' </summary>
        Private Sub ShowPackInformation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Try
                Me.lvInformation.Items.Clear()
                AddLine("产品编号", PackCount.ProductNo, "")
                AddLine("数量", PackCount.StorageCount.ToString, "")
                AddLine("件数", PackCount.SumPackCount)
                AddLine("净重", PackCount.SumSuttle)
                AddLine("毛重", PackCount.SumGrossWeight)
                AddLine("体积", PackCount.SumCubage)
                AddLine("长×宽×高", PackCount.SumLWH, "")
                AddLine("备注", PackCount.Note, "")
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' Shows a number with at most two decimals using the "0.##" format. For example, 12.345
        ''' shows as 12.35 and 3 shows as 3. The unit name goes in the third column.
        ''' </summary>
        Private Sub AddLine(ByVal ItemName As String, ByVal Value As PackingProperty.NumberUnit)
            AddLine(ItemName, Value.Number.ToString("0.##"), Value.UnitName)
        End Sub

        ''' <summary>
        ''' Each row has three columns: item, total and unit. A Nothing value or unit becomes an
        ''' empty cell, so Trim cannot throw.
        ''' </summary>
        Private Sub AddLine(ByVal ItemName As String, ByVal Value As String, ByVal UnitName As String)
            Dim it As ListViewItem = Me.lvInformation.Items.Add(ItemName)
            it.SubItems.Add(If(Value, "").Trim)
            it.SubItems.Add(If(UnitName, "").Trim)
        End Sub

        Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
            Me.Close()
        End Sub
    End Class
End Namespace
