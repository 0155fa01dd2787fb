Imports System.Data.SqlClient

''' <summary>
''' 红字冲帐出库单的成本：每个负数量的行退回的数量与单位成本，存于c_RedOutBillCostList。
''' Editable, it lists the red lines of the bill's items with the costs saved before; read-only,
''' it shows the saved costs.
''' </summary>
Public Class RedBillCostSet
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Connection passed in by the caller; the form opens it only when it is closed and never
    ''' closes it itself.
    ''' </summary>
    Private objcnn As SqlConnection
    Private objadp As New SqlDataAdapter
    Private mycls As Meclass.MeClass
    Private myLogin As Meclass.Share.Login
    Private IsEditable As Boolean
    Private BillNo As String
    ''' <summary>
    ''' The bill's item lines, read through the columns 产品编号, 产品名称 and 数量; only lines with a
    ''' negative 数量 become cost rows.
    ''' </summary>
    Private Items As DataTable
    ''' <summary>
    ''' The grid's source, holding the columns 产品编号, 产品名称, 数量 and 单位成本 named by the query's aliases,
    ''' in both modes.
    ''' </summary>
    Private CostTable As DataTable

    Public Sub New(ByVal Editable As Boolean, ByVal RedBillNo As String, ByVal ItemsDataSource As Object, ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        InitializeComponent()
        IsEditable = Editable
        ' Trimmed once here, so the query, the inserts and the log all use the same bill number.
        BillNo = RedBillNo.Trim
        Items = ItemsDataSource
        myLogin = LoginInformation
        mycls = meClassObj
        objcnn = c
    End Sub

    Private Sub RedBillCostSet_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' An open connection is reused as it is; a closed one gets its connection string from
            ' mycls before opening.
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            lbBillNo.Text = "红字冲帐出库单号：" & BillNo
            Dim Saved As New DataTable
            objadp.SelectCommand = New SqlCommand("SELECT c_RedOutBillCostList.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称," & _
                " c_RedOutBillCostList.Number AS 数量, c_RedOutBillCostList.UnitCost AS 单位成本" & _
                " FROM c_RedOutBillCostList LEFT OUTER JOIN b_Product ON c_RedOutBillCostList.ProductNo = b_Product.No" & _
                " WHERE c_RedOutBillCostList.OutBillNo=@OutBillNo", objcnn)
            objadp.SelectCommand.Parameters.AddWithValue("@OutBillNo", BillNo)
            ' Saved receives the costs stored for this bill, which are the rows shown in read-only
            ' mode and the source of the earlier unit costs in edit mode.
            objadp.Fill(Saved)

            If IsEditable Then
                ' One row for each line with a negative quantity, the returned number made
                ' positive, with the unit cost saved before for that product.
                CostTable = Saved.Clone
                ' CostTable starts as an empty copy of Saved's columns, so the grid gets the same
                ' columns in both modes.
                For Each r As DataRow In Items.Rows
                    ' Deleted rows are skipped before any field is read, since reading a deleted
                    ' row's field throws; empty and zero or positive quantities are skipped too.
                    If r.RowState = DataRowState.Deleted OrElse r("数量") Is DBNull.Value OrElse r("数量") >= 0 Then Continue For
                    Dim nr As DataRow = CostTable.NewRow
                    nr("产品编号") = r("产品编号").ToString.Trim
                    nr("产品名称") = r("产品名称")
                    ' A red line of -3 becomes a cost row of 3.
                    nr("数量") = -r("数量")
                    For Each s As DataRow In Saved.Rows
                        ' The first saved row with the same trimmed product number gives the cost;
                        ' with no match 单位成本 stays DBNull, and saving then stops on this row until
                        ' a cost is typed.
                        If s("产品编号").ToString.Trim = r("产品编号").ToString.Trim Then nr("单位成本") = s("单位成本") : Exit For
                    Next
                    CostTable.Rows.Add(nr)
                Next
                Me.Text = "红字冲帐成本设置"
            Else
                ' Read-only mode binds the saved rows directly, with no filtering.
                CostTable = Saved
                Me.Text = "查看红字冲帐成本"
            End If
            dtgView.DataSource = CostTable
            For Each col As DataGridViewColumn In dtgView.Columns
                ' The grid builds its columns from CostTable, so the names here are the aliases;
                ' in edit mode only 单位成本 can be typed into, and in read-only mode no column can.
                col.ReadOnly = Not IsEditable OrElse col.Name <> "单位成本"
            Next
            btnSave.Enabled = IsEditable
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' Commits the cell still being edited, so its value is in CostTable before the checks
            ' below.
            dtgView.EndEdit()
            ' Every row is checked before anything is written, so an empty cost stops the save
            ' with no changes to the database.
            For Each r As DataRow In CostTable.Rows
                If r("单位成本") Is DBNull.Value Then
                    MsgBox("请输入产品［" & r("产品编号").ToString.Trim & "］的单位成本。", MsgBoxStyle.Exclamation, "提示窗口")
                    Exit Sub
                End If
            Next
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            ' The bill's earlier costs are replaced as a whole.
            Dim uCost As New RedOutBillCost(myLogin, mycls, objcnn)
            uCost.DeleteRedCostItem(BillNo)
            For Each r As DataRow In CostTable.Rows
                ' A new command is built for each row and run at once; any exception jumps to the
                ' Catch, and the form stays open.
                objadp.InsertCommand = New SqlCommand("INSERT INTO c_RedOutBillCostList (OutBillNo, ProductNo, Number, UnitCost) VALUES (@OutBillNo, @ProductNo, @Number, @UnitCost)", objcnn)
                objadp.InsertCommand.Parameters.AddWithValue("@OutBillNo", BillNo)
                objadp.InsertCommand.Parameters.AddWithValue("@ProductNo", r("产品编号").ToString.Trim)
                ' 数量 holds the positive returned number made at load.
                objadp.InsertCommand.Parameters.AddWithValue("@Number", CDbl(r("数量")))
                objadp.InsertCommand.Parameters.AddWithValue("@UnitCost", CDbl(r("单位成本")))
                objadp.InsertCommand.ExecuteNonQuery()
            Next
            ' The log line is written only after every insert has run.
            mycls.WriteSqlLog(myLogin.UserName, Date.Now, "设置红字冲帐出库单［" & BillNo & "］的成本。")
            MsgBox("保存完成。", MsgBoxStyle.Information, "提示窗口")
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The handler replaces the grid's default error dialog; the bad value stays in the cell until
    ''' Esc cancels it.
    ''' </summary>
    Private Sub dtgView_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dtgView.DataError
        MsgBox("输入了无效数据。在输入数字的地方输入了非数字字符，如：空格、字母等。" & vbCr & vbCr & "按Esc取消。", MsgBoxStyle.Exclamation, "提示窗口")
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
