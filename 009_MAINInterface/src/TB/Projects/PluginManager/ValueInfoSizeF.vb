' Reads SizeF limits, step and default from a semicolon-separated settings string and applies them
' to sizes. ParseSettingsString must populate Minimum, Maximum and Interval before Trimvalue can
' use them. Trimvalue snaps width and height to their own steps, clamps each between the matching
' limits, and stores the result in LastValue.
Imports MAINInterface.TB.Math
Imports MAINInterface.TB.Controls

Namespace TB.Projects.PluginManager
    Public Class ValueInfoSizeF
        Inherits ValueInfoGeneric(Of SizeF)

        Public Sub New()
            MyBase.New
        End Sub

        Public Overrides Sub ParseSettingsString()
            If _IsParsing Then Return
            _IsParsing = True

            Try

                Dim SettingsString As String = ValueSettingsString
                Dim splitter = SettingsString.Split(";")

                ' Fields are positional, and any part past the end of the string leaves its field
                ' unchanged.
                If splitter.Length >= 1 Then Minimum = StringToType(splitter(0), Minimum)
                If splitter.Length >= 2 Then Maximum = StringToType(splitter(1), Maximum)
                If splitter.Length >= 3 Then Interval = StringToType(splitter(2), Interval)
                If splitter.Length >= 4 Then [Default] = StringToType(splitter(3), [Default])
                If splitter.Length >= 5 Then OptionList = splitter(4)

            Catch ex As Exception
                ' An attached debugger pauses here. Fields assigned before the error keep their
                ' values. The flag is still cleared below.
                Debugger.Break()
            End Try

            _IsParsing = False

        End Sub

        Public Overrides Function Range() As SizeF
            ' The difference is taken per component and can be negative. Min (10,5) and Max
            ' (30,20) give (20,15).
            Return SizeF.Subtract(Maximum, Minimum)
        End Function

        Public Overrides Function Trimvalue(Value As SizeF) As SizeF
            If Not SettingsAvailable Then Return Value

            ' Width and height are each snapped with its own step, then clamped independently.
            Value = SnapValueToIntervall(Value)
            Value.Width = myTrim(Value.Width, Minimum.Width, Maximum.Width)
            Value.Height = myTrim(Value.Height, Minimum.Height, Maximum.Height)

            LastValue = Value
            Return Value

        End Function

        Private Function SnapValueToIntervall(Value As SizeF) As SizeF
            ' A zero step skips that dimension. Width 33 with step 10 gives 3.3, which rounds to
            ' 3, so the width becomes 30.
            If Interval.Width <> 0 Then Value.Width = System.Math.Round(Value.Width / Interval.Width, 0) * Interval.Width
            If Interval.Height <> 0 Then Value.Height = System.Math.Round(Value.Height / Interval.Height, 0) * Interval.Height
            Return Value
        End Function

    End Class
End Namespace
