''' <summary>
''' Specialises the shared value for SizeF, converting to and from text through modControls and
''' trimming through a ValueInfoSizeF.
''' </summary>
Public Class clsNumericUpDownSizeF
    Inherits clsNumericUpDownGeneric(Of SizeF)

    Protected Overrides Function StringToValue(ByVal Text As String) As System.Drawing.SizeF
        Dim result As SizeF = SizeF.Empty
        ' The empty size is handed to StringToType as the conversion target.
        Return TB.Controls.modControls.StringToType(Text, result)
    End Function

    Protected Overrides Function TrimValue(ByVal ValueToTrim As System.Drawing.SizeF) As System.Drawing.SizeF
        Dim vi As MAINInterface.TB.Projects.PluginManager.ValueInfoSizeF = CType(_ValueInfo, MAINInterface.TB.Projects.PluginManager.ValueInfoSizeF)
        ' Without a value-info, the size passes through untrimmed.
        If vi Is Nothing Then Return ValueToTrim
        Return vi.Trimvalue(ValueToTrim)
    End Function

    Protected Overrides Function ValueToString(ByVal Value As System.Drawing.SizeF) As String
        Return TB.Controls.modControls.TypeToString(Value)
    End Function


End Class
