''' <summary>Database dialects as passed in Dialect (1 = Microsoft SQL Server, 2 = MySQL; 3 is Access).</summary>
Public Enum DBEngines As Short
    MSSQLServerEngine = 1
    MYSQLEngine = 2
End Enum

''' <summary>The kinds of clsActionLogical, in the order of its ClassName (1 = If ... 8 = ExitLoop).</summary>
Public Enum ActionLogicalType As Short
    IFLogical = 1
    ElseLogical = 2
    EndifLogical = 3
    EndLogical = 4
    LabelLogical = 5
    GotoLogical = 6
    LoopNext = 7
    LoopExit = 8
End Enum
