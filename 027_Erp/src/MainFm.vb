''' <summary>The main window: its menu opens each bill form and the product list.</summary>
Public Class MainFm
    Inherits Form

    Friend WithEvents MainMenu As New MenuStrip
    Friend BillMenu As New ToolStripMenuItem("单据")
    Private myLogin As Meclass.Share.Login
    Private mycls As Meclass.MeClass
    Private objcnn As SqlConnection

    Public Sub New(ByVal login As Meclass.Share.Login, ByRef mc As Meclass.MeClass, ByRef c As SqlConnection)
        myLogin = login
        mycls = mc
        objcnn = c
        ' The window title carries login.UserName and login.BmName.
        Text = "Erp - " & login.UserName & " (" & login.BmName & ")"
        ' Acts as an MDI container, so each opened form becomes a child window inside this one.
        IsMdiContainer = True
        Size = New Size(1024, 740)
        WindowState = FormWindowState.Maximized
        ' Each entry gets a factory rather than a form, so every click builds a new form sharing
        ' the same login, MeClass and connection.
        AddEntry("入库单", Function() New InItem.InBill(myLogin, mycls, objcnn))
        AddEntry("出库单", Function() New OutItem.OutBill(myLogin, mycls, objcnn))
        AddEntry("门店销售", Function() New ShopSale.ShopSale(myLogin, mycls, objcnn))
        AddEntry("报价单", Function() New Quote.QuoteBill(myLogin, mycls, objcnn))
        AddEntry("生产定单", Function() New Manufacture.ManufactureOrderBill(myLogin, mycls, objcnn))
        AddEntry("产品", Function() New Product.ProductManager(myLogin, New Product.ProductSet(mycls, objcnn), mycls, objcnn))
        MainMenu.Items.Add(BillMenu)
        ' The bill menu also lists the open child windows, which lets the user switch between
        ' them.
        MainMenu.MdiWindowListItem = BillMenu
        Controls.Add(MainMenu)
        MainMenuStrip = MainMenu
    End Sub

    ''' <summary>Adds a menu entry that opens the form made by create.</summary>
    Private Sub AddEntry(ByVal text As String, ByVal create As Func(Of Form))
        Dim item As New ToolStripMenuItem(text)
        ' create runs on each click, so clicking an entry twice opens two separate child forms.
        AddHandler item.Click, Sub()
                                   Dim fm As Form = create()
                                   fm.MdiParent = Me
                                   fm.Show()
                               End Sub
        BillMenu.DropDownItems.Add(item)
    End Sub
End Class
