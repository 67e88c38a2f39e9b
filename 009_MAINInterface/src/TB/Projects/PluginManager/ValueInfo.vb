' Four descriptors for plugin setting values, for Single, SizeF, RectangleF and String, each fill
' Minimum, Maximum, Interval, Default and OptionList from a settings string of the form
' min;max;interval;default;options. ParseSettingsString sets _IsParsing on entry and clears it at
' the end, so a call made while a parse is running returns at once. Errors while parsing are
' caught and only stop an attached debugger. Trimvalue then uses those fields: the numeric types
' snap a value to the interval grid, clamp it, store it in LastValue and return it, while the
' string type pads and cuts the value to a length range.
Imports MAINInterface.TB.Math
Imports MAINInterface.TB.Controls

Namespace TB.Projects.PluginManager

    Public Class ValueInfoSingle
        Inherits ValueInfoGeneric(Of Single)

        Public Overrides Sub ParseSettingsString()
            ' A call made while a parse is in progress does nothing; the flag is reset after the
            ' Try block, so a caught exception does not leave it set.
            If _IsParsing Then Exit Sub
            _IsParsing = True
            Try
                Dim str As String = ValueSettingsString
                Dim strs() As String = str.Split(";"c)
                ' With at least one semicolon the fields are read by position, e.g. "0;10;1;2"
                ' gives Minimum 0, Maximum 10, Interval 1 and Default 2, and leaves OptionList as
                ' it was.
                If strs.Length > 1 Then
                    If strs.Length >= 1 Then Me.Minimum = MAINInterface.TB.Math.myVal(strs(0), True)
                    If strs.Length >= 2 Then Me.Maximum = MAINInterface.TB.Math.myVal(strs(1), True)
                    If strs.Length >= 3 Then Me.Interval = MAINInterface.TB.Math.myVal(strs(2), True)
                    If strs.Length >= 4 Then Me.Default = MAINInterface.TB.Math.myVal(strs(3), True)
                    If strs.Length >= 5 Then Me.OptionList = strs(4)
                Else

                    ' Without a semicolon the string is not read as numbers: the range becomes 0
                    ' to Short.MaxValue in steps of 1, and an option list below can then replace
                    ' Maximum and Default.
                    Me.Minimum = 0

                    'Max
                    Me.Maximum = Short.MaxValue

                    'Default
                    Me.Default = 0

                    'Step
                    Me.Interval = 1


                    Me.OptionList = ""

                    If str.Contains("|") Then       'Users can define the strings to be assigned to the value by separating them with |, add e.g. * to the string that corresponds to the Default Option
                        ' Options are indexed from 0, so "Low|Mid*|High" gives Maximum 2 and, from
                        ' the loop, Default 1.
                        Me.Maximum = str.Split("|"c).Length - 1
                        Me.OptionList = str

                        ' If several entries carry a *, the last one wins, since each match
                        ' overwrites Default.
                        For i As Integer = 0 To str.Split("|"c).Length - 1
                            If str.Split("|"c)(i).Contains("*") Then Me.Default = i
                        Next

                    End If

                End If

            Catch ex As Exception

                ' The exception is swallowed, and fields assigned before the failure keep their
                ' new values.
                If Debugger.IsAttached Then Debugger.Break()

            End Try
            _IsParsing = False
        End Sub

        Public Overrides Function Range() As Single
            ' Taking the absolute value means swapped bounds such as 10 and 2 still give 8.
            Return System.Math.Abs(Maximum - Minimum)
        End Function

        Public Overrides Function Trimvalue(ByVal Value As Single) As Single
            ' Without settings the value passes through unchanged and LastValue is not updated.
            If Not SettingsAvailable Then Return Value

            ' Snap first, counted from Minimum, then clamp, so the result stays within the range.
            Value = SnapValueToIntervall(Value)

            Value = myTrim(Value, Minimum, Maximum)

            LastValue = Value
            Return Value
        End Function

        Private Function SnapValueToIntervall(ByVal Value As Single) As Single
            ' For Single, Nothing is 0, so a zero interval turns snapping off. Math.Round uses
            ' banker's rounding: with minimum 0 and interval 2, 5 gives Round(2.5) = 2, so 4.
            If Interval <> Nothing Then
                ' Example: with minimum 1, interval 0.5 and value 2.3, the result is 1 +
                ' Round(2.6) * 0.5 = 1 + 3 * 0.5 = 2.5.
                Value = Minimum + System.Math.Round(((Value - Minimum) / Interval), 0) * Interval
            End If
            Return Value
        End Function

    End Class

    Public Class ValueInfoSizeF
        Inherits ValueInfoGeneric(Of SizeF)

        Public Overrides Sub ParseSettingsString()
            If _IsParsing Then Exit Sub
            _IsParsing = True
            Try
                Dim str As String = ValueSettingsString
                Dim strs() As String = str.Split(";"c)

                ' Unlike the Single parser, there is no check for a semicolon: each field that is
                ' present is converted by StringToType, which also receives the current value of
                ' that field.
                If strs.Length >= 1 Then Minimum = StringToType(strs(0), Minimum)
                If strs.Length >= 2 Then Maximum = StringToType(strs(1), Maximum)
                If strs.Length >= 3 Then Interval = StringToType(strs(2), Interval)
                If strs.Length >= 4 Then [Default] = StringToType(strs(3), [Default])
                If strs.Length >= 5 Then OptionList = strs(4)

            Catch ex As Exception

                If Debugger.IsAttached Then Debugger.Break()

            End Try
            _IsParsing = False
        End Sub

        Public Overrides Function Range() As SizeF
            ' The difference is taken per component: a Maximum of 100x50 minus a Minimum of 20x10
            ' gives 80x40.
            Return SizeF.Subtract(Maximum, Minimum)
        End Function

        Public Overrides Function Trimvalue(ByVal Value As SizeF) As SizeF
            If Not SettingsAvailable Then Return Value

            ' Snap first, counted from Minimum, then clamp, as the Single values do.
            Value = SnapValueToIntervall(Value)

            ' Width and Height are clamped on their own against the matching components of Minimum
            ' and Maximum.
            Value.Width = myTrim(Value.Width, Minimum.Width, Maximum.Width)
            Value.Height = myTrim(Value.Height, Minimum.Height, Maximum.Height)

            LastValue = Value
            Return Value
        End Function

        Private Function SnapValueToIntervall(ByVal Value As SizeF) As SizeF
            ' Each axis is snapped only when its own interval component is non-zero, so an
            ' Interval of 5x0 snaps Width and leaves Height free.
            If Interval.Width <> Nothing Then Value.Width = Minimum.Width + System.Math.Round(((Value.Width - Minimum.Width) / Interval.Width), 0) * Interval.Width
            If Interval.Height <> Nothing Then Value.Height = Minimum.Height + System.Math.Round(((Value.Height - Minimum.Height) / Interval.Height), 0) * Interval.Height
            Return Value
        End Function

    End Class

    Public Class ValueInfoRectangleF
        Inherits ValueInfoGeneric(Of RectangleF)

        Public Overrides Sub ParseSettingsString()
            If _IsParsing Then Exit Sub
            _IsParsing = True
            Try
                Dim str As String = ValueSettingsString
                Dim strs() As String = str.Split(";"c)

                If strs.Length >= 1 Then Minimum = StringToType(strs(0), Minimum)
                If strs.Length >= 2 Then Maximum = StringToType(strs(1), Maximum)
                If strs.Length >= 3 Then Interval = StringToType(strs(2), Interval)
                If strs.Length >= 4 Then [Default] = StringToType(strs(3), [Default])
                If strs.Length >= 5 Then OptionList = strs(4)

            Catch ex As Exception

                If Debugger.IsAttached Then Debugger.Break()

            End Try
            _IsParsing = False
        End Sub

        Public Overrides Function Range() As RectangleF
            ' Union returns the smallest rectangle that holds both Minimum and Maximum, rather
            ' than a difference as in the SizeF version.
            Return RectangleF.Union(Maximum, Minimum)
        End Function

        Public Overrides Function Trimvalue(ByVal Value As RectangleF) As RectangleF
            If Not SettingsAvailable Then Return Value

            ' Snap first, counted from Minimum, then clamp X, Y, Width and Height each on its own
            ' against the matching component of Minimum and Maximum, as the Single values do.
            Value = SnapValueToIntervall(Value)

            Value.Width = myTrim(Value.Width, Minimum.Width, Maximum.Width)
            Value.Height = myTrim(Value.Height, Minimum.Height, Maximum.Height)

            Value.X = myTrim(Value.X, Minimum.X, Maximum.X)
            Value.Y = myTrim(Value.Y, Minimum.Y, Maximum.Y)

            LastValue = Value
            Return Value
        End Function

        Private Function SnapValueToIntervall(ByVal Value As RectangleF) As RectangleF
            ' Each of X, Y, Width and Height uses its own interval component, e.g. Minimum.X 0,
            ' Interval.X 10 and Value.X 23 give X 20.
            If Interval.X <> Nothing Then Value.X = Minimum.X + System.Math.Round(((Value.X - Minimum.X) / Interval.X), 0) * Interval.X
            If Interval.Y <> Nothing Then Value.Y = Minimum.Y + System.Math.Round(((Value.Y - Minimum.Y) / Interval.Y), 0) * Interval.Y
            If Interval.Width <> Nothing Then Value.Width = Minimum.Width + System.Math.Round(((Value.Width - Minimum.Width) / Interval.Width), 0) * Interval.Width
            If Interval.Height <> Nothing Then Value.Height = Minimum.Height + System.Math.Round(((Value.Height - Minimum.Height) / Interval.Height), 0) * Interval.Height
            Return Value
        End Function

    End Class


    Public Class ValueInfoString
        Inherits ValueInfoGeneric(Of String)

        Public Overrides Sub ParseSettingsString()
            If _IsParsing Then Exit Sub
            _IsParsing = True
            Try
                Dim str As String = ValueSettingsString
                Dim strs() As String = str.Split(";"c)

                ' The fields are strings already.
                If strs.Length >= 1 Then Minimum = strs(0)
                If strs.Length >= 2 Then Maximum = strs(1)
                If strs.Length >= 3 Then Interval = strs(2)
                If strs.Length >= 4 Then [Default] = strs(3)
                If strs.Length >= 5 Then OptionList = strs(4)

            Catch ex As Exception

                If Debugger.IsAttached Then Debugger.Break()

            End Try
            _IsParsing = False
        End Sub

        Public Overrides Function Range() As String
            ' Both bounds are read as numbers, so "3" and "8" give 5, which is returned as a
            ' string.
            If Not String.IsNullOrEmpty(Minimum) And Not String.IsNullOrEmpty(Maximum) Then
                Return myVal(Maximum, True) - myVal(Minimum, True)
            Else
                Return String.Empty
            End If
        End Function

        Public Overrides Function Trimvalue(ByVal Value As String) As String
            ' Here Minimum and Maximum act as length limits for the text, not as limits on its
            ' value.
            Dim Min As Integer = myVal(Minimum, True)
            Dim Max As Integer = myVal(Maximum, True)

            ' The limits apply only when both are positive, so a zero or non-numeric bound leaves
            ' the value unchanged.
            If Min > 0 And Max > 0 Then
                ' This turns Nothing into an empty string, so the Length checks below can run on
                ' it.
                If String.IsNullOrEmpty(Value) Then Value = String.Empty
                ' Pads with spaces up to Min: "ab" with Min 5 becomes "ab   "; then Max cuts it.
                If Value.Length < Min Then Value = Value.PadRight(Min)
                If Value.Length > Max Then Value = Value.Substring(0, Max)
            End If
            Return Value
        End Function

    End Class

End Namespace
