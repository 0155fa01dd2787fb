Partial Class ShopSale
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShopSale))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.AuditingTime = New System.Windows.Forms.Label
        Me.txtComp = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.lbRate = New System.Windows.Forms.Label
        Me.txtRate = New System.Windows.Forms.TextBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.txtRealSumPrice = New System.Windows.Forms.TextBox
        Me.cmbAuditingUserNo = New System.Windows.Forms.ComboBox
        Me.pic = New System.Windows.Forms.PictureBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.dtgView = New System.Windows.Forms.DataGridView
        Me.dtgViewMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.新增行ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.删除行ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.选择ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.保存ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.指定到入库单ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.刷新ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.设置已处理ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.反处理ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator
        Me.生成ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator
        Me.全选ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mskNO = New System.Windows.Forms.MaskedTextBox
        Me.cmbOutSortNo = New System.Windows.Forms.ComboBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.txtNote = New System.Windows.Forms.TextBox
        Me.dtpDate = New System.Windows.Forms.DateTimePicker
        Me.txtLinkMan = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.txtClientName = New System.Windows.Forms.TextBox
        Me.mskClientNo = New System.Windows.Forms.MaskedTextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbMoneySortNo = New System.Windows.Forms.ComboBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.cmbUserNo = New System.Windows.Forms.ComboBox
        Me.lbSum = New System.Windows.Forms.Label
        Me.cmbEmployeeNo = New System.Windows.Forms.ComboBox
        Me.cmbBmNo = New System.Windows.Forms.ComboBox
        Me.cmbReceivableNo = New System.Windows.Forms.ComboBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip
        Me.ToolAddRow = New System.Windows.Forms.ToolStripButton
        Me.ToolSelect = New System.Windows.Forms.ToolStripButton
        Me.ToolDelete = New System.Windows.Forms.ToolStripDropDownButton
        Me.删除行ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.废除当前单据ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolSave = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolAuditing = New System.Windows.Forms.ToolStripDropDownButton
        Me.审核ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.反审核ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator
        Me.toolSet = New System.Windows.Forms.ToolStripDropDownButton
        Me.打折率设置ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator
        Me.进行打打折ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator
        Me.手动打折ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator
        Me.汇率设置ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator
        Me.表格样式设置ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator
        Me.默认值设置ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolGoto = New System.Windows.Forms.ToolStripButton
        Me.ToolRefresh = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolPrint = New System.Windows.Forms.ToolStripSplitButton
        Me.打印预览ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolHelp = New System.Windows.Forms.ToolStripButton
        Me.ToolClose = New System.Windows.Forms.ToolStripButton
        Me.ErrPro = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolStripContainer1.BottomToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtgView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.dtgViewMenu.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        CType(Me.ErrPro, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.BottomToolStripPanel
        '
        Me.ToolStripContainer1.BottomToolStripPanel.Controls.Add(Me.StatusStrip1)
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.AuditingTime)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.txtComp)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label7)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.lbRate)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.txtRate)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label17)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.txtRealSumPrice)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.cmbAuditingUserNo)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.pic)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label8)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label9)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label14)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.dtgView)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.mskNO)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.cmbOutSortNo)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label15)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.txtNote)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.dtpDate)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.txtLinkMan)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label12)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.txtClientName)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.mskClientNo)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label11)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label6)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label5)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label4)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label1)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.cmbMoneySortNo)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label16)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.cmbUserNo)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.lbSum)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.cmbEmployeeNo)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.cmbBmNo)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.cmbReceivableNo)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label13)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label10)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label3)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.Label2)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(806, 437)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(806, 484)
        Me.ToolStripContainer1.TabIndex = 0
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip2)
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 0)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(806, 22)
        Me.StatusStrip1.TabIndex = 0
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(131, 17)
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        '
        'AuditingTime
        '
        Me.AuditingTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AuditingTime.AutoSize = True
        Me.AuditingTime.Location = New System.Drawing.Point(81, 415)
        Me.AuditingTime.Name = "AuditingTime"
        Me.AuditingTime.Size = New System.Drawing.Size(11, 12)
        Me.AuditingTime.TabIndex = 95
        Me.AuditingTime.Text = " "
        '
        'txtComp
        '
        Me.txtComp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtComp.Location = New System.Drawing.Point(656, 412)
        Me.txtComp.MaxLength = 20
        Me.txtComp.Name = "txtComp"
        Me.txtComp.ReadOnly = True
        Me.txtComp.Size = New System.Drawing.Size(138, 21)
        Me.txtComp.TabIndex = 94
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(592, 415)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(65, 12)
        Me.Label7.TabIndex = 93
        Me.Label7.Text = "处理情况："
        '
        'lbRate
        '
        Me.lbRate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbRate.AutoSize = True
        Me.lbRate.Location = New System.Drawing.Point(295, 415)
        Me.lbRate.Name = "lbRate"
        Me.lbRate.Size = New System.Drawing.Size(89, 12)
        Me.lbRate.TabIndex = 92
        Me.lbRate.Text = "主币：外币汇率"
        '
        'txtRate
        '
        Me.txtRate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtRate.Location = New System.Drawing.Point(390, 412)
        Me.txtRate.Name = "txtRate"
        Me.txtRate.Size = New System.Drawing.Size(118, 21)
        Me.txtRate.TabIndex = 91
        '
        'Label17
        '
        Me.Label17.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(294, 388)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(65, 12)
        Me.Label17.TabIndex = 90
        Me.Label17.Text = "实收金额："
        '
        'txtRealSumPrice
        '
        Me.txtRealSumPrice.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtRealSumPrice.Location = New System.Drawing.Point(360, 385)
        Me.txtRealSumPrice.Name = "txtRealSumPrice"
        Me.txtRealSumPrice.ReadOnly = True
        Me.txtRealSumPrice.Size = New System.Drawing.Size(148, 21)
        Me.txtRealSumPrice.TabIndex = 89
        Me.txtRealSumPrice.Text = "0.00"
        '
        'cmbAuditingUserNo
        '
        Me.cmbAuditingUserNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbAuditingUserNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAuditingUserNo.FormattingEnabled = True
        Me.cmbAuditingUserNo.Location = New System.Drawing.Point(83, 386)
        Me.cmbAuditingUserNo.MaxLength = 10
        Me.cmbAuditingUserNo.Name = "cmbAuditingUserNo"
        Me.cmbAuditingUserNo.Size = New System.Drawing.Size(148, 20)
        Me.cmbAuditingUserNo.TabIndex = 85
        '
        'pic
        '
        Me.pic.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pic.Image = CType(resources.GetObject("pic.Image"), System.Drawing.Image)
        Me.pic.Location = New System.Drawing.Point(83, 356)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(71, 24)
        Me.pic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pic.TabIndex = 88
        Me.pic.TabStop = False
        '
        'Label8
        '
        Me.Label8.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 389)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(53, 12)
        Me.Label8.TabIndex = 86
        Me.Label8.Text = "审核人："
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 415)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(65, 12)
        Me.Label9.TabIndex = 84
        Me.Label9.Text = "审核时间："
        '
        'Label14
        '
        Me.Label14.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(12, 362)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(65, 12)
        Me.Label14.TabIndex = 83
        Me.Label14.Text = "审核状态："
        '
        'dtgView
        '
        Me.dtgView.AllowDrop = True
        Me.dtgView.AllowUserToAddRows = False
        Me.dtgView.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.dtgView.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dtgView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtgView.BackgroundColor = System.Drawing.Color.White
        Me.dtgView.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.dtgView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dtgView.ContextMenuStrip = Me.dtgViewMenu
        Me.dtgView.Location = New System.Drawing.Point(0, 89)
        Me.dtgView.Name = "dtgView"
        Me.dtgView.RowHeadersWidth = 25
        Me.dtgView.RowTemplate.Height = 23
        Me.dtgView.Size = New System.Drawing.Size(805, 238)
        Me.dtgView.TabIndex = 82
        '
        'dtgViewMenu
        '
        Me.dtgViewMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.新增行ToolStripMenuItem, Me.删除行ToolStripMenuItem1, Me.选择ToolStripMenuItem, Me.ToolStripSeparator4, Me.保存ToolStripMenuItem, Me.ToolStripSeparator6, Me.指定到入库单ToolStripMenuItem, Me.刷新ToolStripMenuItem, Me.ToolStripSeparator5, Me.设置已处理ToolStripMenuItem1, Me.反处理ToolStripMenuItem2, Me.ToolStripSeparator8, Me.生成ToolStripMenuItem1, Me.ToolStripSeparator7, Me.ToolStripMenuItem2, Me.ToolStripSeparator13, Me.全选ToolStripMenuItem})
        Me.dtgViewMenu.Name = "dtgViewMenu"
        Me.dtgViewMenu.Size = New System.Drawing.Size(167, 282)
        '
        '新增行ToolStripMenuItem
        '
        Me.新增行ToolStripMenuItem.Image = CType(resources.GetObject("新增行ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.新增行ToolStripMenuItem.Name = "新增行ToolStripMenuItem"
        Me.新增行ToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.新增行ToolStripMenuItem.Text = "新增行(&A)"
        '
        '删除行ToolStripMenuItem1
        '
        Me.删除行ToolStripMenuItem1.Image = CType(resources.GetObject("删除行ToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.删除行ToolStripMenuItem1.Name = "删除行ToolStripMenuItem1"
        Me.删除行ToolStripMenuItem1.Size = New System.Drawing.Size(166, 22)
        Me.删除行ToolStripMenuItem1.Text = "删除行(&D)"
        '
        '选择ToolStripMenuItem
        '
        Me.选择ToolStripMenuItem.Image = CType(resources.GetObject("选择ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.选择ToolStripMenuItem.Name = "选择ToolStripMenuItem"
        Me.选择ToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.选择ToolStripMenuItem.Text = "选择..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(163, 6)
        '
        '保存ToolStripMenuItem
        '
        Me.保存ToolStripMenuItem.Image = CType(resources.GetObject("保存ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.保存ToolStripMenuItem.Name = "保存ToolStripMenuItem"
        Me.保存ToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.保存ToolStripMenuItem.Text = "保存(&S)"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(163, 6)
        '
        '指定到入库单ToolStripMenuItem
        '
        Me.指定到入库单ToolStripMenuItem.Image = CType(resources.GetObject("指定到入库单ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.指定到入库单ToolStripMenuItem.Name = "指定到入库单ToolStripMenuItem"
        Me.指定到入库单ToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.指定到入库单ToolStripMenuItem.Text = "指定到出库单..."
        '
        '刷新ToolStripMenuItem
        '
        Me.刷新ToolStripMenuItem.Image = CType(resources.GetObject("刷新ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.刷新ToolStripMenuItem.Name = "刷新ToolStripMenuItem"
        Me.刷新ToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.刷新ToolStripMenuItem.Text = "刷新(&R)"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(163, 6)
        '
        '设置已处理ToolStripMenuItem1
        '
        Me.设置已处理ToolStripMenuItem1.Image = CType(resources.GetObject("设置已处理ToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.设置已处理ToolStripMenuItem1.Name = "设置已处理ToolStripMenuItem1"
        Me.设置已处理ToolStripMenuItem1.Size = New System.Drawing.Size(166, 22)
        Me.设置已处理ToolStripMenuItem1.Text = "设置为已处理状态"
        '
        '反处理ToolStripMenuItem2
        '
        Me.反处理ToolStripMenuItem2.Name = "反处理ToolStripMenuItem2"
        Me.反处理ToolStripMenuItem2.Size = New System.Drawing.Size(166, 22)
        Me.反处理ToolStripMenuItem2.Text = "反处理"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(163, 6)
        '
        '生成ToolStripMenuItem1
        '
        Me.生成ToolStripMenuItem1.Name = "生成ToolStripMenuItem1"
        Me.生成ToolStripMenuItem1.Size = New System.Drawing.Size(166, 22)
        Me.生成ToolStripMenuItem1.Text = "生成红字冲帐..."
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(163, 6)
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(166, 22)
        Me.ToolStripMenuItem2.Text = "表格样式设置..."
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(163, 6)
        '
        '全选ToolStripMenuItem
        '
        Me.全选ToolStripMenuItem.Image = CType(resources.GetObject("全选ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.全选ToolStripMenuItem.Name = "全选ToolStripMenuItem"
        Me.全选ToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.全选ToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.全选ToolStripMenuItem.Text = "全选"
        '
        'mskNO
        '
        Me.mskNO.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mskNO.Location = New System.Drawing.Point(681, 7)
        Me.mskNO.Mask = "9000000000"
        Me.mskNO.Name = "mskNO"
        Me.mskNO.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.mskNO.Size = New System.Drawing.Size(113, 21)
        Me.mskNO.TabIndex = 72
        '
        'cmbOutSortNo
        '
        Me.cmbOutSortNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOutSortNo.FormattingEnabled = True
        Me.cmbOutSortNo.Location = New System.Drawing.Point(394, 36)
        Me.cmbOutSortNo.MaxLength = 10
        Me.cmbOutSortNo.Name = "cmbOutSortNo"
        Me.cmbOutSortNo.Size = New System.Drawing.Size(148, 20)
        Me.cmbOutSortNo.TabIndex = 81
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(335, 41)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(65, 12)
        Me.Label15.TabIndex = 80
        Me.Label15.Text = "出库类别："
        '
        'txtNote
        '
        Me.txtNote.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNote.Location = New System.Drawing.Point(394, 62)
        Me.txtNote.MaxLength = 30
        Me.txtNote.Name = "txtNote"
        Me.txtNote.Size = New System.Drawing.Size(400, 21)
        Me.txtNote.TabIndex = 76
        '
        'dtpDate
        '
        Me.dtpDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpDate.Location = New System.Drawing.Point(681, 35)
        Me.dtpDate.Name = "dtpDate"
        Me.dtpDate.Size = New System.Drawing.Size(113, 21)
        Me.dtpDate.TabIndex = 74
        '
        'txtLinkMan
        '
        Me.txtLinkMan.Location = New System.Drawing.Point(83, 62)
        Me.txtLinkMan.Name = "txtLinkMan"
        Me.txtLinkMan.Size = New System.Drawing.Size(184, 21)
        Me.txtLinkMan.TabIndex = 71
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(9, 65)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(53, 12)
        Me.Label12.TabIndex = 79
        Me.Label12.Text = "联系人："
        '
        'txtClientName
        '
        Me.txtClientName.Location = New System.Drawing.Point(83, 35)
        Me.txtClientName.Name = "txtClientName"
        Me.txtClientName.Size = New System.Drawing.Size(184, 21)
        Me.txtClientName.TabIndex = 70
        '
        'mskClientNo
        '
        Me.mskClientNo.Location = New System.Drawing.Point(83, 7)
        Me.mskClientNo.Name = "mskClientNo"
        Me.mskClientNo.Size = New System.Drawing.Size(184, 21)
        Me.mskClientNo.TabIndex = 68
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(9, 10)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(65, 12)
        Me.Label11.TabIndex = 78
        Me.Label11.Text = "客户编号："
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(358, 65)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(41, 12)
        Me.Label6.TabIndex = 77
        Me.Label6.Text = "备注："
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 38)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(65, 12)
        Me.Label5.TabIndex = 75
        Me.Label5.Text = "客户名称："
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(630, 38)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 12)
        Me.Label4.TabIndex = 73
        Me.Label4.Text = "日期："
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(619, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 12)
        Me.Label1.TabIndex = 69
        Me.Label1.Text = "出库单号："
        '
        'cmbMoneySortNo
        '
        Me.cmbMoneySortNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbMoneySortNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMoneySortNo.FormattingEnabled = True
        Me.cmbMoneySortNo.Location = New System.Drawing.Point(360, 333)
        Me.cmbMoneySortNo.MaxLength = 10
        Me.cmbMoneySortNo.Name = "cmbMoneySortNo"
        Me.cmbMoneySortNo.Size = New System.Drawing.Size(148, 20)
        Me.cmbMoneySortNo.TabIndex = 66
        '
        'Label16
        '
        Me.Label16.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(295, 336)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(41, 12)
        Me.Label16.TabIndex = 67
        Me.Label16.Text = "币别："
        '
        'cmbUserNo
        '
        Me.cmbUserNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbUserNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbUserNo.FormattingEnabled = True
        Me.cmbUserNo.Location = New System.Drawing.Point(656, 359)
        Me.cmbUserNo.MaxLength = 10
        Me.cmbUserNo.Name = "cmbUserNo"
        Me.cmbUserNo.Size = New System.Drawing.Size(138, 20)
        Me.cmbUserNo.TabIndex = 65
        '
        'lbSum
        '
        Me.lbSum.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbSum.AutoSize = True
        Me.lbSum.Location = New System.Drawing.Point(294, 362)
        Me.lbSum.Name = "lbSum"
        Me.lbSum.Size = New System.Drawing.Size(89, 12)
        Me.lbSum.TabIndex = 64
        Me.lbSum.Text = "本销售金额合计"
        '
        'cmbEmployeeNo
        '
        Me.cmbEmployeeNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbEmployeeNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEmployeeNo.FormattingEnabled = True
        Me.cmbEmployeeNo.Location = New System.Drawing.Point(656, 386)
        Me.cmbEmployeeNo.MaxLength = 10
        Me.cmbEmployeeNo.Name = "cmbEmployeeNo"
        Me.cmbEmployeeNo.Size = New System.Drawing.Size(138, 20)
        Me.cmbEmployeeNo.TabIndex = 63
        '
        'cmbBmNo
        '
        Me.cmbBmNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbBmNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBmNo.FormattingEnabled = True
        Me.cmbBmNo.Location = New System.Drawing.Point(656, 333)
        Me.cmbBmNo.MaxLength = 10
        Me.cmbBmNo.Name = "cmbBmNo"
        Me.cmbBmNo.Size = New System.Drawing.Size(138, 20)
        Me.cmbBmNo.TabIndex = 61
        '
        'cmbReceivableNo
        '
        Me.cmbReceivableNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbReceivableNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbReceivableNo.FormattingEnabled = True
        Me.cmbReceivableNo.Location = New System.Drawing.Point(83, 333)
        Me.cmbReceivableNo.MaxLength = 10
        Me.cmbReceivableNo.Name = "cmbReceivableNo"
        Me.cmbReceivableNo.Size = New System.Drawing.Size(148, 20)
        Me.cmbReceivableNo.TabIndex = 60
        '
        'Label13
        '
        Me.Label13.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(12, 336)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(65, 12)
        Me.Label13.TabIndex = 62
        Me.Label13.Text = "收款方式："
        '
        'Label10
        '
        Me.Label10.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(592, 389)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(53, 12)
        Me.Label10.TabIndex = 59
        Me.Label10.Text = "出货人："
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(592, 362)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 12)
        Me.Label3.TabIndex = 58
        Me.Label3.Text = "操作员："
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(592, 336)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 12)
        Me.Label2.TabIndex = 57
        Me.Label2.Text = "出库部门："
        '
        'ToolStrip2
        '
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolAddRow, Me.ToolSelect, Me.ToolDelete, Me.ToolSave, Me.ToolStripSeparator1, Me.ToolAuditing, Me.ToolStripSeparator9, Me.toolSet, Me.ToolStripSeparator2, Me.ToolGoto, Me.ToolRefresh, Me.ToolStripSeparator3, Me.ToolPrint, Me.ToolHelp, Me.ToolClose})
        Me.ToolStrip2.Location = New System.Drawing.Point(3, 0)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(674, 25)
        Me.ToolStrip2.TabIndex = 2
        '
        'ToolAddRow
        '
        Me.ToolAddRow.Image = CType(resources.GetObject("ToolAddRow.Image"), System.Drawing.Image)
        Me.ToolAddRow.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolAddRow.Name = "ToolAddRow"
        Me.ToolAddRow.Size = New System.Drawing.Size(61, 22)
        Me.ToolAddRow.Text = "添加行"
        '
        'ToolSelect
        '
        Me.ToolSelect.Image = CType(resources.GetObject("ToolSelect.Image"), System.Drawing.Image)
        Me.ToolSelect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolSelect.Name = "ToolSelect"
        Me.ToolSelect.Size = New System.Drawing.Size(49, 22)
        Me.ToolSelect.Text = "选择"
        '
        'ToolDelete
        '
        Me.ToolDelete.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.删除行ToolStripMenuItem, Me.废除当前单据ToolStripMenuItem})
        Me.ToolDelete.Image = CType(resources.GetObject("ToolDelete.Image"), System.Drawing.Image)
        Me.ToolDelete.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolDelete.Name = "ToolDelete"
        Me.ToolDelete.Size = New System.Drawing.Size(58, 22)
        Me.ToolDelete.Text = "删除"
        '
        '删除行ToolStripMenuItem
        '
        Me.删除行ToolStripMenuItem.Name = "删除行ToolStripMenuItem"
        Me.删除行ToolStripMenuItem.Size = New System.Drawing.Size(142, 22)
        Me.删除行ToolStripMenuItem.Text = "删除行"
        '
        '废除当前单据ToolStripMenuItem
        '
        Me.废除当前单据ToolStripMenuItem.Image = CType(resources.GetObject("废除当前单据ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.废除当前单据ToolStripMenuItem.Name = "废除当前单据ToolStripMenuItem"
        Me.废除当前单据ToolStripMenuItem.Size = New System.Drawing.Size(142, 22)
        Me.废除当前单据ToolStripMenuItem.Text = "废除当前单据"
        '
        'ToolSave
        '
        Me.ToolSave.Image = CType(resources.GetObject("ToolSave.Image"), System.Drawing.Image)
        Me.ToolSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolSave.Name = "ToolSave"
        Me.ToolSave.Size = New System.Drawing.Size(49, 22)
        Me.ToolSave.Text = "保存"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'ToolAuditing
        '
        Me.ToolAuditing.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.审核ToolStripMenuItem, Me.反审核ToolStripMenuItem})
        Me.ToolAuditing.Image = CType(resources.GetObject("ToolAuditing.Image"), System.Drawing.Image)
        Me.ToolAuditing.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolAuditing.Name = "ToolAuditing"
        Me.ToolAuditing.Size = New System.Drawing.Size(58, 22)
        Me.ToolAuditing.Text = "审核"
        '
        '审核ToolStripMenuItem
        '
        Me.审核ToolStripMenuItem.Image = CType(resources.GetObject("审核ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.审核ToolStripMenuItem.Name = "审核ToolStripMenuItem"
        Me.审核ToolStripMenuItem.Size = New System.Drawing.Size(106, 22)
        Me.审核ToolStripMenuItem.Text = "审核"
        '
        '反审核ToolStripMenuItem
        '
        Me.反审核ToolStripMenuItem.Name = "反审核ToolStripMenuItem"
        Me.反审核ToolStripMenuItem.Size = New System.Drawing.Size(106, 22)
        Me.反审核ToolStripMenuItem.Text = "反审核"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(6, 25)
        '
        'toolSet
        '
        Me.toolSet.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.打折率设置ToolStripMenuItem, Me.ToolStripSeparator10, Me.进行打打折ToolStripMenuItem, Me.ToolStripMenuItem1, Me.ToolStripSeparator11, Me.手动打折ToolStripMenuItem, Me.ToolStripSeparator12, Me.汇率设置ToolStripMenuItem, Me.ToolStripSeparator14, Me.表格样式设置ToolStripMenuItem, Me.ToolStripSeparator15, Me.默认值设置ToolStripMenuItem1})
        Me.toolSet.Image = CType(resources.GetObject("toolSet.Image"), System.Drawing.Image)
        Me.toolSet.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolSet.Name = "toolSet"
        Me.toolSet.Size = New System.Drawing.Size(58, 22)
        Me.toolSet.Text = "设置"
        '
        '打折率设置ToolStripMenuItem
        '
        Me.打折率设置ToolStripMenuItem.Name = "打折率设置ToolStripMenuItem"
        Me.打折率设置ToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.打折率设置ToolStripMenuItem.Text = "打折率设置..."
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(157, 6)
        '
        '进行打打折ToolStripMenuItem
        '
        Me.进行打打折ToolStripMenuItem.Name = "进行打打折ToolStripMenuItem"
        Me.进行打打折ToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.进行打打折ToolStripMenuItem.Text = "自动打折"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(160, 22)
        Me.ToolStripMenuItem1.Text = "不打折"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(157, 6)
        '
        '手动打折ToolStripMenuItem
        '
        Me.手动打折ToolStripMenuItem.Name = "手动打折ToolStripMenuItem"
        Me.手动打折ToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.手动打折ToolStripMenuItem.Text = "手动打折"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(157, 6)
        '
        '汇率设置ToolStripMenuItem
        '
        Me.汇率设置ToolStripMenuItem.Name = "汇率设置ToolStripMenuItem"
        Me.汇率设置ToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.汇率设置ToolStripMenuItem.Text = "币别汇率设置..."
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(157, 6)
        '
        '表格样式设置ToolStripMenuItem
        '
        Me.表格样式设置ToolStripMenuItem.Name = "表格样式设置ToolStripMenuItem"
        Me.表格样式设置ToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.表格样式设置ToolStripMenuItem.Text = "表格样式设置..."
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(157, 6)
        '
        '默认值设置ToolStripMenuItem1
        '
        Me.默认值设置ToolStripMenuItem1.Name = "默认值设置ToolStripMenuItem1"
        Me.默认值设置ToolStripMenuItem1.Size = New System.Drawing.Size(160, 22)
        Me.默认值设置ToolStripMenuItem1.Text = "默认值设置..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'ToolGoto
        '
        Me.ToolGoto.Image = CType(resources.GetObject("ToolGoto.Image"), System.Drawing.Image)
        Me.ToolGoto.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolGoto.Name = "ToolGoto"
        Me.ToolGoto.Size = New System.Drawing.Size(97, 22)
        Me.ToolGoto.Text = "指定到出库单"
        '
        'ToolRefresh
        '
        Me.ToolRefresh.Image = CType(resources.GetObject("ToolRefresh.Image"), System.Drawing.Image)
        Me.ToolRefresh.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolRefresh.Name = "ToolRefresh"
        Me.ToolRefresh.Size = New System.Drawing.Size(49, 22)
        Me.ToolRefresh.Text = "刷新"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'ToolPrint
        '
        Me.ToolPrint.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.打印预览ToolStripMenuItem})
        Me.ToolPrint.Image = CType(resources.GetObject("ToolPrint.Image"), System.Drawing.Image)
        Me.ToolPrint.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolPrint.Name = "ToolPrint"
        Me.ToolPrint.Size = New System.Drawing.Size(61, 22)
        Me.ToolPrint.Text = "打印"
        '
        '打印预览ToolStripMenuItem
        '
        Me.打印预览ToolStripMenuItem.Image = CType(resources.GetObject("打印预览ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.打印预览ToolStripMenuItem.Name = "打印预览ToolStripMenuItem"
        Me.打印预览ToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.打印预览ToolStripMenuItem.Text = "打印预览..."
        '
        'ToolHelp
        '
        Me.ToolHelp.Image = CType(resources.GetObject("ToolHelp.Image"), System.Drawing.Image)
        Me.ToolHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolHelp.Name = "ToolHelp"
        Me.ToolHelp.Size = New System.Drawing.Size(49, 22)
        Me.ToolHelp.Text = "帮助"
        '
        'ToolClose
        '
        Me.ToolClose.Image = CType(resources.GetObject("ToolClose.Image"), System.Drawing.Image)
        Me.ToolClose.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolClose.Name = "ToolClose"
        Me.ToolClose.Size = New System.Drawing.Size(49, 22)
        Me.ToolClose.Text = "关闭"
        '
        'ErrPro
        '
        Me.ErrPro.ContainerControl = Me
        '
        'ToolTip
        '
        Me.ToolTip.IsBalloon = True
        Me.ToolTip.ToolTipTitle = "温馨提示："
        '
        'ShopSale
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(806, 484)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ShopSale"
        Me.Text = "门店销售"
        Me.ToolStripContainer1.BottomToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.BottomToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.ContentPanel.PerformLayout()
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtgView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.dtgViewMenu.ResumeLayout(False)
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        CType(Me.ErrPro, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AuditingTime As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolAddRow As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolAuditing As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolClose As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolDelete As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolGoto As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolPrint As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents ToolRefresh As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolSelect As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator14 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator15 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cmbAuditingUserNo As System.Windows.Forms.ComboBox
    Friend WithEvents dtgViewMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents lbRate As System.Windows.Forms.Label
    Friend WithEvents lbSum As System.Windows.Forms.Label
    Friend WithEvents pic As System.Windows.Forms.PictureBox
    Friend WithEvents toolSet As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents 保存ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 全选ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 删除行ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 删除行ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 刷新ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 反处理ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 反审核ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 审核ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 废除当前单据ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 手动打折ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 打印预览ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 打折率设置ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 指定到入库单ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 新增行ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 汇率设置ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 表格样式设置ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 设置已处理ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 进行打打折ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 选择ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 默认值设置ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
End Class
