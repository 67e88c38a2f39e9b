' Reads rectangle limits, step, default and option text from a semicolon-separated settings
' string, then snaps and clamps rectangle values with them. ParseSettingsString fills Minimum,
' Maximum, Interval, Default and OptionList in that order. Trimvalue depends on those fields: it
' rounds each of X, Y, Width and Height to its own step, then clamps it, and stores the result in
' LastValue. A flag makes a nested call to the parser return at once while a parse is running.
Imports MAINInterface.TB.Math
Imports MAINInterface.TB.Controls

Namespace TB.Projects.PluginManager
    Public Class ValueInfoRectangleF
        Inherits ValueInfoGeneric(Of RectangleF)

        Public Sub New()
            MyBase.New
        End Sub

        Public Overrides Sub ParseSettingsString()
            If _IsParsing Then Return
            _IsParsing = True

            Try

                Dim SettingsString As String = ValueSettingsString
                Dim splitter = SettingsString.Split(";")

                ' The parts are read by position, so a string with only two parts sets Minimum and
                ' Maximum and leaves Interval, Default and OptionList as they were.
                If splitter.Length >= 1 Then Minimum = StringToType(splitter(0), Minimum)
                If splitter.Length >= 2 Then Maximum = StringToType(splitter(1), Maximum)
                If splitter.Length >= 3 Then Interval = StringToType(splitter(2), Interval)
                If splitter.Length >= 4 Then [Default] = StringToType(splitter(3), [Default])
                If splitter.Length >= 5 Then OptionList = splitter(4)

            Catch ex As Exception
                ' An attached debugger pauses here. Fields assigned before the failing part keep
                ' their new values.
                Debugger.Break()
            End Try

            _IsParsing = False

        End Sub

        Public Overrides Function Range() As RectangleF
            ' Union gives the smallest rectangle that covers both limits, not a difference. For
            ' example, Min (0,0,10,10) and Max (5,5,20,20) give (0,0,25,25).
            Return RectangleF.Union(Maximum, Minimum)
        End Function

        Public Overrides Function Trimvalue(Value As RectangleF) As RectangleF
            If Not SettingsAvailable Then Return Value

            ' Snap first, then clamp, so no field ends up past its limit. Each field is clamped
            ' between the matching fields of Minimum and Maximum, not to the area they cover.
            Value = SnapValueToIntervall(Value)
            Value.Width = myTrim(Value.Width, Minimum.Width, Maximum.Width)
            Value.Height = myTrim(Value.Height, Minimum.Height, Maximum.Height)
            Value.X = myTrim(Value.X, Minimum.X, Maximum.X)
            Value.Y = myTrim(Value.Y, Minimum.Y, Maximum.Y)

            ' LastValue changes only when settings are available, because the early return skips
            ' this line.
            LastValue = Value
            Return Value

        End Function

        Private Function SnapValueToIntervall(Value As RectangleF) As RectangleF
            ' A zero step leaves that field unsnapped. Math.Round with 0 digits rounds halves to
            ' even, so X 12.5 with step 5 gives 2.5, which rounds to 2, so X becomes 10.
            If Interval.X <> 0 Then Value.X = System.Math.Round(Value.X / Interval.X, 0) * Interval.X
            If Interval.Y <> 0 Then Value.Y = System.Math.Round(Value.Y / Interval.Y, 0) * Interval.Y
            If Interval.Width <> 0 Then Value.Width = System.Math.Round(Value.Width / Interval.Width, 0) * Interval.Width
            If Interval.Height <> 0 Then Value.Height = System.Math.Round(Value.Height / Interval.Height, 0) * Interval.Height
            Return Value
        End Function

    End Class
End Namespace
