' Byte-sized three-state flag: not initialized, initialized, or still initializing.
Namespace TB.Enumerations
Module modEnumeration
    Public Enum InitializeEnum As Byte
        NotInitialized = 0
        Initialized = 1
        IsInitializing = 2
    End Enum
End Module
End Namespace
