' Plain holder for one product's ProductNo, SumNumber and SumPrice values.
Namespace Share
Public Class CostListSet
    Public ProductNo As String
    Public SumNumber As Double
    Public SumPrice As Double
End Class
End Namespace
