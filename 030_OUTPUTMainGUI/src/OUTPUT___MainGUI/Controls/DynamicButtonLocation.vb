' Placement slots for dynamic buttons; the explicit values fix each member's integer.
Namespace OUTPUT___MainGUI.Controls
    Public Enum DynamicButtonLocation
        Top = 0
        Right = 1
        Bottom1 = 2
        Bottom2 = 3
        Left = 4
        TopToolbar = 5
        BottomMiddle = 6
    End Enum
End Namespace
