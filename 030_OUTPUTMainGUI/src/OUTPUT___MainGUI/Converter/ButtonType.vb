' Names the kinds of button control, plus an Unknown member.
Namespace OUTPUT___MainGUI.Converter
    Public Enum ButtonType
        DropDownBox
        NummericUpDown
        LEDSegment
        OptionList
        CheckBox
        Unknown
    End Enum
End Namespace
