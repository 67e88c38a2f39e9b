''' <summary>
''' Specialises the shared value for RectangleF, converting to and from text through modControls and
''' trimming through a ValueInfoRectangleF.
''' </summary>
Public Class clsNumericUpDownRectangleF
    Inherits clsNumericUpDownGeneric(Of RectangleF)

    Protected Overrides Function StringToValue(ByVal Text As String) As System.Drawing.RectangleF
        Dim result As RectangleF = RectangleF.Empty
        ' The empty rectangle is handed to StringToType as the conversion target.
        Return TB.Controls.modControls.StringToType(Text, result)
    End Function

    Protected Overrides Function TrimValue(ByVal ValueToTrim As System.Drawing.RectangleF) As System.Drawing.RectangleF
        Dim vi As MAINInterface.TB.Projects.PluginManager.ValueInfoRectangleF = CType(_ValueInfo, MAINInterface.TB.Projects.PluginManager.ValueInfoRectangleF)
        ' Without a value-info, the rectangle passes through untrimmed.
        If vi Is Nothing Then Return ValueToTrim
        Return vi.Trimvalue(ValueToTrim)
    End Function

    Protected Overrides Function ValueToString(ByVal Value As System.Drawing.RectangleF) As String
        Return TB.Controls.modControls.TypeToString(Value)
    End Function
End Class
