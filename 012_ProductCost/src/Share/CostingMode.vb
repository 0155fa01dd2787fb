Namespace Share
    ''' <summary>How a costing run averages: No 1 and 2 of b_costingMode.</summary>
    Public Enum CostingMode
        AllAreaAverage = 1
        AllAreaMoveAverage = 2
    End Enum
End Namespace
