Namespace TB.Enumerations
''' <summary>
''' Enumeration Module for initialization states.
''' </summary>
Friend Module modEnumeration

        ''' <summary>
        ''' Enumeration which holds the current initialization state for 
        ''' various objects.
        ''' </summary>
        Public Enum InitializeEnum As Byte
            ''' <summary>
            ''' Zero is the default for a new field, so objects start as NotInitialized. Initialized
            ''' is 1 and IsInitializing is 2.
            ''' </summary>
            NotInitialized = 0
            Initialized
            IsInitializing
        End Enum

End Module
End Namespace
