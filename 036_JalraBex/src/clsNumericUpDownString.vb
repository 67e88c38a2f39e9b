' Specialises the shared value for plain text, which passes through conversion unchanged. How it
' is trimmed depends on which kind of value-info is attached.
Imports MAINInterface.TB.Projects.PluginManager

Public Class clsNumericUpDownString
    Inherits clsNumericUpDownGeneric(Of String)

    Protected Overrides Function StringToValue(ByVal Text As String) As String
        Return Text
    End Function

    Protected Overrides Function TrimValue(ByVal ValueToTrim As String) As String
        Dim vi As ValueInfoSingle = Nothing
        ' A ValueInfoString limits the length; a ValueInfoSingle trims the text as a number.
        If TypeOf _ValueInfo Is ValueInfoString Then Return CType(_ValueInfo, ValueInfoString).Trimvalue(ValueToTrim)
        If TypeOf _ValueInfo Is ValueInfoSingle Then vi = CType(_ValueInfo, ValueInfoSingle)
        ' Any other value-info type, or none, leaves the text untouched.
        If vi Is Nothing Then Return ValueToTrim
        ' Numeric limits apply by converting to Single and back. Text that is not a number, such
        ' as "abc", makes CSng throw InvalidCastException and is returned as it was.
        Try
            Return CStr(vi.Trimvalue(CSng(ValueToTrim)))
        Catch ex As InvalidCastException
            Return ValueToTrim
        End Try
    End Function

    Protected Overrides Function ValueToString(ByVal Value As String) As String
        Return Value
    End Function

End Class
