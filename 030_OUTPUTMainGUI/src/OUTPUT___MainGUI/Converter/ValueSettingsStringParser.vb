' Parses a string that describes a value's allowed input, then picks an input button kind from the
' result. Two formats are read. The first is a '|'-separated option list with no ';', where a
' leading '*' marks the default item. The second is ';'-separated fields for minimum, maximum,
' interval and default, followed by a '|'-separated option list. GetButtonType builds a parser
' from a clsGuiInfo's settings string. It chooses a numeric up-down, LED segment, option list or
' check box from IsOptionList, Range and the bounds.
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Collections.Generic
Namespace OUTPUT___MainGUI.Converter
Public Class ValueSettingsStringParser
    Public Minimum As Single
    Public Maximum As Single
    Public Interval As Single
    Public [Default] As Single
    Public OptionList As List(Of String)
    Public Sub New(ValueSettingsString As String)
        valueString = ValueSettingsString
        Dim SettingsPart As Integer = 0
        Dim TempSingle As Single = 0
        OptionList = New List(Of String)
        ' Null is treated as empty, which takes the ';' branch and leaves every number at zero.
        If ValueSettingsString Is Nothing Then ValueSettingsString = ""
        ' Any ';' forces the field format even when '|' appears, because options then come from
        ' the fifth field.
        If Not ValueSettingsString.Contains(";") AndAlso ValueSettingsString.Contains("|") Then
            Dim DefaultLocation As Integer = 0
            _IsOptionList = True
            Dim AllItems As String() = ValueSettingsString.Split("|")
            For Each Str As String In AllItems
                ' A later '*' item replaces an earlier one as default, and the '*' stays in the
                ' stored text; "a|*b|c" gives Default 1, Maximum 2, Interval 1.
                If Str.StartsWith("*") Then DefaultLocation = OptionList.Count
                OptionList.Add(Str)
            Next

            Minimum = 0
            Maximum = OptionList.Count - 1
            Interval = 1
            [Default] = DefaultLocation

        Else
            Dim MainList As String() = ValueSettingsString.Split(";")
            For Each Str As String In MainList
                ' Fields map by position. An unparsable field keeps the prior value, zero at
                ' first, and fields after the fifth are ignored. Single.TryParse reads numbers
                ' with the current culture.
                Select Case SettingsPart
                    Case 0
                        'Minimum
                        If Single.TryParse(Str, TempSingle) Then
                            Minimum = TempSingle
                        End If
                    Case 1
                        'Maximum
                        If Single.TryParse(Str, TempSingle) Then
                            Maximum = TempSingle
                        End If
                    Case 2
                        'Interval
                        If Single.TryParse(Str, TempSingle) Then
                            Interval = TempSingle
                        End If
                    Case 3
                        'Default
                        If Single.TryParse(Str, TempSingle) Then
                            [Default] = TempSingle
                        End If
                    Case 4
                        Dim OptionListString As String() = Str.Split("|")
                        For Each Str1 As String In OptionListString
                            OptionList.Add(Str1)
                        Next

                End Select
                SettingsPart += 1
            Next
        End If
    End Sub
    Public ReadOnly Property Range As Single
        Get
            ' Number of interval steps between the bounds: "0;10;2" gives 5. An interval of zero
            ' gives Infinity, or NaN when the bounds are equal.
            Return (Maximum - Minimum) / Interval
        End Get
    End Property
    Private valueString As String
    Public Function GetValue(ValueText As String) As Single
        Dim Result As Single = 0
        If ValueText Is Nothing Then ValueText = ""
        ' Empty or unparsable text yields 0, since TryParse sets the result to 0 when it fails.
        Single.TryParse(ValueText, Result)
        Return Result
    End Function
    Private _IsOptionList As Boolean

    Public ReadOnly Property IsOptionList As Boolean
        Get
            Return _IsOptionList
        End Get

    End Property

    Public Shared Function GetButtonType(ByVal gObject As clsGuiInfo) As ButtonType
        Dim di As IBase = TryCast(gObject.Parent, IBase)
        If gObject.ValueInfo IsNot Nothing AndAlso gObject.ValueInfo.SettingsAvailable Then
            Dim parser As Converter.ValueSettingsStringParser = New Converter.ValueSettingsStringParser(gObject.ValueInfo.ValueSettingsString)

            ' A positive interval gives up-down. The LED segment is reached when the range still
            ' exceeds 1 without one: "0;10;0" gives an Infinity range, and "10;0;-1" gives 10.
            If Not parser.IsOptionList AndAlso parser.Range > 1 Then
                If parser.Interval > 0 Then
                    Return ButtonType.NummericUpDown
                Else
                    Return ButtonType.LEDSegment
                End If
            ElseIf parser.IsOptionList Then
                Return ButtonType.OptionList
            ElseIf Not parser.IsOptionList AndAlso parser.Minimum = 0 AndAlso parser.Maximum = 1 AndAlso parser.Range = 1 Then
                Return ButtonType.CheckBox
            End If
        End If
        Return ButtonType.Unknown
    End Function
End Class
End Namespace
