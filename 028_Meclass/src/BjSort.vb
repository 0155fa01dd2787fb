''' <summary>Adds, edits and deletes the quote types of b_Bjsort (the editor is SortSetForm, in InSort.vb).</summary>
Public Class BjSort
    Inherits SortSetForm

    Public Sub New(ByRef LoginInformation As Share.Login, ByRef mc As MeClass, ByRef c As SqlConnection)
        MyBase.New(LoginInformation, mc, c, "报价类型设置", "报价类型", "b_Bjsort", "SortNo", "SortName")
    End Sub
End Class
