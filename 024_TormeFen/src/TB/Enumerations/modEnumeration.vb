' Declares a byte-sized initialization state with three values: not initialized, initialized, and
' initialization in progress.
Namespace TB.Enumerations
    Module modEnumeration

        Public Enum InitializeEnum As Byte
            NotInitialized
            Initialized
            IsInitializing
        End Enum


    End Module
End Namespace
