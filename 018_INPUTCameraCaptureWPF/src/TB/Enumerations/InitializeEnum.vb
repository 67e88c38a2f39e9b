Namespace TB.Enumerations

''' <summary>
''' The enum is stored as a Byte. NotInitialized is 0, so a default value reads as not initialized.
''' </summary>
Friend Module modEnumeration

    ''' <summary>
    ''' Initialization state.
    ''' </summary>
    Public Enum InitializeEnum As Byte

        ''' <summary>
        ''' Not initialized.
        ''' </summary>
        NotInitialized
        ''' <summary>
        ''' Initialized.
        ''' </summary>
        Initialized
        ''' <summary>
        ''' In the proccess.
        ''' </summary>
        IsInitializing

    End Enum
End Module


End Namespace
