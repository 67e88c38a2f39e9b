Imports MAINInterface.TB.Projects.PluginManager
Namespace OUTPUT___MainGUI

    Public Delegate Sub GuiDelegate(sender As clsGuiInfo, NewValue As String)

    '''<summary>
    '''GuiObjectButtonLocation specifies the Button of the /graphical/ object and gives an custom reference text
    ''' </summary> 

    ''' <remarks>i.e. define the button where the task is tied to</remarks>
    Public Enum GuiObjectButtonLocation
        ''' <summary>
        ''' Explicit values keep the numbers stable if members are reordered.
        ''' </summary>
        Top = 0
        Bottom = 1
        Right = 2
        Left = 3
        Title = 4
    End Enum

End Namespace
