' Three-state initialization flag stored in one byte: not started, done, or in progress.
Namespace TB.Enumerations
Friend Module modEnumeration

    Public Enum InitializeEnum As Byte
        NotInitialized = 0
        Initialized = 1
        IsInitializing = 2
    End Enum
End Module
End Namespace
