''' <summary>
''' Two Integer-backed choices, InEnd (0) and InCursor (1); an unassigned InsertMode variable
''' defaults to InEnd.
''' </summary>
Public Enum InsertMode As Integer
    InEnd = 0
    InCursor = 1
End Enum
