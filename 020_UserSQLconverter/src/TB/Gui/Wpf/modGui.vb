' Declares one parameterless delegate type in a module whose helper region is still empty.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace TB.Gui.Wpf
Public Module modGui

    Public Delegate Sub Zarust()

#Region "Helper functions for controls and window"


#End Region

End Module
End Namespace
