''' <summary>
''' Play state of one script step: not yet run in this pass, running now, or done.
''' </summary>
Public Enum ScriptRunningStateEnum
    [Default] = 0
    Running = 1
    Finished = 2
End Enum
