Imports System.Data.SqlClient
Namespace DataBaseOp
''' <summary>
''' The pay of a skill step (f_SkillStepPay).
''' </summary>
Public Class SkillStepPay
    Inherits PayRate

    Sub New(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ' Binds the rate lookup to f_SkillStepPay, keyed by SkillStep.
        MyBase.New(LoginInformation, meClassObj, c, "f_SkillStepPay", "SkillStep")
    End Sub

    Public Function Read(ByVal SkillStepString As String) As Boolean
        ' The step is trimmed before the lookup. A Nothing argument throws here, before ReadPay
        ' runs.
        Return ReadPay(SkillStepString.Trim)
    End Function
End Class
End Namespace
