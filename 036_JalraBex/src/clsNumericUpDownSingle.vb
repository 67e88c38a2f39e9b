' Specialises the shared value for Single, parsing text with myVal from the imported math module
' and trimming through a ValueInfoSingle.
Imports JalraBex.TB.Math

Public Class clsNumericUpDownSingle
    Inherits clsNumericUpDownGeneric(Of Single)

    Protected Overrides Function StringToValue(ByVal Text As String) As Single
        Return myVal(Text, True)
    End Function

    Protected Overrides Function TrimValue(ByVal ValueToTrim As System.Single) As Single
        Dim vi As MAINInterface.TB.Projects.PluginManager.ValueInfoSingle = CType(_ValueInfo, MAINInterface.TB.Projects.PluginManager.ValueInfoSingle)
        ' Without a value-info, the number is kept as given.
        If vi Is Nothing Then Return ValueToTrim
        Return vi.Trimvalue(ValueToTrim)
    End Function

    Protected Overrides Function ValueToString(ByVal Value As Single) As String
        ' ToString follows the current culture's number format.
        Return Value.ToString
    End Function
End Class
