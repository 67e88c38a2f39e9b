''' <summary>
''' Chooses channels: Disabled passes all, Auto the last changed one, and each other value only
''' itself.
''' </summary>
Public Enum SelectorEnum
    Disabled = 0 ' All
    Auto = -1
    Channel1 = 1
    Channel2 = 2
    Channel3 = 3
End Enum
