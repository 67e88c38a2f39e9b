' Treats a text value's Minimum and Maximum as length limits. Parses them from the
' semicolon-separated settings string and pads or cuts strings to fit. Trimvalue reads both limits
' as numbers through myVal. Unlike the other value kinds, it does not check SettingsAvailable and
' does not set LastValue.
Imports MAINInterface.TB.Math
Imports MAINInterface.TB.Controls

Namespace TB.Projects.PluginManager
    Public Class ValueInfoString
        Inherits ValueInfoGeneric(Of String)

        Public Sub New()
            MyBase.New
        End Sub

        Public Overrides Sub ParseSettingsString()
            If _IsParsing Then Return
            _IsParsing = True

            Try

                Dim SettingsString As String = ValueSettingsString
                Dim splitter = SettingsString.Split(";")

                If splitter.Length >= 1 Then Minimum = StringToType(splitter(0), Minimum)
                If splitter.Length >= 2 Then Maximum = StringToType(splitter(1), Maximum)
                ' Interval and Default are parsed, but Trimvalue never uses Interval.
                If splitter.Length >= 3 Then Interval = StringToType(splitter(2), Interval)
                If splitter.Length >= 4 Then [Default] = StringToType(splitter(3), [Default])
                If splitter.Length >= 5 Then OptionList = splitter(4)

            Catch ex As Exception
                Debugger.Break()
            End Try

            _IsParsing = False

        End Sub

        Public Overrides Function Range() As String
            ' Both limits must be empty to get an empty result. Otherwise the numeric difference
            ' is converted back to text.
            If String.IsNullOrEmpty(Minimum) And String.IsNullOrEmpty(Maximum) Then Return String.Empty
            Return myVal(Maximum, True) - myVal(Minimum, True)
        End Function

        Public Overrides Function Trimvalue(Value As String) As String
            Dim MinLength As Integer = myVal(Minimum, True)
            Dim MaxLength As Integer = myVal(Maximum, True)

            ' Padding and cutting happen only when both limits are above zero. If either is zero
            ' or negative, the value is returned as is, even if it is too long.
            If MinLength > 0 And MaxLength > 0 Then
                ' Nothing is turned into an empty string so that Length can be read. A null input
                ' therefore comes back as MinLength spaces.
                If String.IsNullOrEmpty(Value) Then Value = String.Empty
                ' This appends only the shortfall in spaces. "ab" with MinLength 5
                ' becomes 5 characters, then it is cut to MaxLength.
                If Value.Length < MinLength Then Value &= StrDup(MinLength - Value.Length, " ")
                ' If MinLength is larger than MaxLength, padding runs first and then the cut. For
                ' example, with Min 8 and Max 5, "ab" ends up 5 characters long.
                If Value.Length > MaxLength Then Value = Value.Substring(0, MaxLength)
            End If

            Return Value
        End Function

    End Class
End Namespace
