''' <summary>
''' The supplier picker of the in-bill: lists the suppliers whose number or name holds the text typed,
''' and puts the chosen one into the ProvideSet it was given. Closing without a choice leaves the
''' ProvideSet empty.
''' </summary>
Public Class ProvideManager
    Inherits Meclass.FindRowForm

    Private mySet As Share.ProvideSet

    Public Sub New(ByVal LoginInformation As Meclass.Share.Login, ByVal ProvideInformation As Share.ProvideSet, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        MyBase.New(meClassObj, c, "选择供应商", "select No as 供应商编号,Name as 供应商名称,LinkMan as 联系人,Tel1 as 电话,Fax1 as 传真 " & _
                   "from b_Provide where No like @Key or Name like @Key order by No", "供应商编号", "请选择一个供应商。")
        mySet = ProvideInformation
    End Sub

    ''' <summary>Reads the chosen supplier into the caller's ProvideSet.</summary>
    Protected Overrides Sub Pick(ByVal No As String)
        mySet.Read(No)
    End Sub
End Class
