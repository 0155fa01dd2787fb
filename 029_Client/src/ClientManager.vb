''' <summary>
''' The client picker of the bills: lists the clients whose number or name holds the text typed,
''' and puts the chosen one into the ClientSet it was given. Closing without a choice leaves the
''' ClientSet empty.
''' </summary>
Public Class ClientManager
    Inherits Meclass.FindRowForm

    Private mySet As Share.ClientSet

    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal ClientInformation As Share.ClientSet, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        MyBase.New(meClassObj, c, "选择客户", "select ClientNo as 客户编号,ClientName as 客户名称,LinkMan as 联系人,Tel1 as 电话,Fax1 as 传真,Address as 地址 " & _
                   "from b_Client where ClientNo like @Key or ClientName like @Key order by ClientNo", "客户编号", "请选择一个客户。")
        mySet = ClientInformation
    End Sub

    ''' <summary>Reads the chosen client into the caller's ClientSet.</summary>
    Protected Overrides Sub Pick(ByVal No As String)
        mySet.Read(No)
    End Sub
End Class
