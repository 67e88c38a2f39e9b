Imports DrasaTix.TB.Enumerations.modEnumeration.InitializeEnum

Namespace TB.Enumerations
''' <summary>
''' Enthält Standard- und Spezialenumerations im TB-Sind
''' </summary>
''' <remarks>
''' Letzte Änderung:   28.09.2016
''' </remarks>
Module modEnumeration

    ''' <summary>
    ''' Enthält Initialisierungs Status (Object / Class)
    ''' </summary>
    Public Enum InitializeEnum As Byte
        ''' <summary>
        ''' NotInitialized has the value 0, so a field of this type that is never assigned reads as
        ''' not initialized.
        ''' </summary>
        NotInitialized
        Initialized
        IsInitializing
    End Enum

End Module
End Namespace
