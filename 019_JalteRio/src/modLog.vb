' Gives the whole assembly one shared logger instance.
Imports JalteRio.TB.SystemMain

Friend Module modLog
    Public cLog As New clsLog(-1)
End Module
