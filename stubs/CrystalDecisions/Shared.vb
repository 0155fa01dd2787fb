' Stand-in for the Crystal Reports engine: the shared types the project names (no members are used).
Namespace CrystalDecisions.[Shared]

    Public Class ExportOptions
    End Class

    Public Class RequestContext
    End Class

End Namespace
