' Names three initialization states as byte values, starting at 0 for NotInitialized.
Namespace TB.Enumerations

    Friend Module modEnumeration

        Public Enum InitializeEnum As Byte
            NotInitialized = 0
            Initialized
            IsInitializing
        End Enum

    End Module

End Namespace
