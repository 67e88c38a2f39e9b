Namespace TB.Enumerations
Module modEnumeration

    ''' <summary>
    ''' Control the State of a Singleton Element (Object etc)
    ''' </summary>
    Public Enum InitializeEnum As Byte
        NotInitialized = 0
        Initialized = 1
        ''' <summary>
        ''' Numeric order differs from lifecycle order; compare by name, not magnitude.
        ''' </summary>
        IsInitializing = 2
    End Enum
End Module
End Namespace
