' Reads Single limits from the settings string and snaps and clamps values to them. A string with
' two or more semicolon parts fills Minimum, Maximum, Interval, Default and OptionList by
' position. Any other string resets the fields to 0..32767 with step 1. If it contains "|", it is
' taken as an option list, so the valid values become the item indices. Trimvalue rounds to
' Interval, clamps, and records LastValue.
Imports MAINInterface.TB.Math
Imports MAINInterface.TB.Controls

Namespace TB.Projects.PluginManager
    Public Class ValueInfoSingle
        Inherits ValueInfoGeneric(Of Single)

        Public Sub New()
            MyBase.New
        End Sub

        Public Overrides Sub ParseSettingsString()
            If _IsParsing Then Return
            _IsParsing = True

            Try

                Dim SettingsString As String = ValueSettingsString
                Dim splitter = SettingsString.Split(";")
                ' A single part without ";" is not read as a minimum. It falls to the default
                ' branch, so the inner checks for one and two parts always pass here.
                If splitter.Length > 1 Then
                    If splitter.Length >= 1 Then Minimum = myVal(splitter(0))
                    If splitter.Length >= 2 Then Maximum = myVal(splitter(1))
                    If splitter.Length >= 3 Then Interval = myVal(splitter(2))
                    If splitter.Length >= 4 Then [Default] = myVal(splitter(3))
                    If splitter.Length >= 5 Then OptionList = splitter(4)

                Else
                    ' Alles auf Standardwerte festlegen, und versuchen, SettingsString als OptionList zu verstehen:

                    Minimum = 0
                    Maximum = 32767
                    [Default] = 0
                    Interval = 1
                    OptionList = ""

                    ' Text without "|" is discarded, and the reset defaults stay.
                    If SettingsString.Contains("|") Then
                        ' Einfache Strings als OptionList verstehen

                        Maximum = SettingsString.Split("|").Length - 1
                        OptionList = SettingsString
                        ' Each item that contains "*" overwrites Default, so the last marked item
                        ' wins. For "a|b*|c", Maximum is 2 and Default is 1.
                        For i = 0 To SettingsString.Split("|").Length - 1
                            If SettingsString.Split("|")(i).Contains("*") Then [Default] = i
                        Next

                    End If

                End If

            Catch ex As Exception
                Debugger.Break()
            End Try

            _IsParsing = False

        End Sub

        Public Overrides Function Range() As Single
            ' The absolute value makes the result independent of order. Minimum 10 and Maximum -5
            ' give 15.
            Return System.Math.Abs(Maximum - Minimum)
        End Function

        Public Overrides Function Trimvalue(Value As Single) As Single
            If Not SettingsAvailable Then Return Value

            ' Snapping comes before clamping, so the result stays within Minimum..Maximum even when
            ' the limits are not multiples of Interval.
            Value = SnapValueToIntervall(Value)
            Value = myTrim(Value, Minimum, Maximum)

            LastValue = Value
            Return Value

        End Function

        Private Function SnapValueToIntervall(Value As Single) As Single
            ' A zero Interval disables snapping. With Interval 0.25, the value 1.3 gives 5.2,
            ' which rounds to 5, so the result is 1.25.
            If Interval <> 0 Then Value = System.Math.Round(Value / Interval, 0) * Interval
            Return Value
        End Function

    End Class
End Namespace
