' Three-state initialization flag stored as a Byte, including an in-progress state.
Namespace TB.Enumerations
Friend Module modEnumeration
    Public Enum InitializeEnum As Byte
        NotInitialized = 0
        Initialized = 1
        IsInitializing = 2
    End Enum
End Module
End Namespace 'AlteTro.TB.Enumerations
