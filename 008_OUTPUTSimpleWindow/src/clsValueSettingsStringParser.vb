''' <summary>
''' Parses a settings string either into a numeric range or into a list of options. Text containing
''' '|' but no ';' becomes an option list whose indices 0 to n-1 form the range, with the '*'-marked
''' item as the default. Any other text supplies up to five ';'-separated fields: minimum, maximum,
''' interval, default and extra options.
''' </summary>
Public Class clsValueSettingsStringParser
    Public Sub New(ByVal ValueSettingsString As String)
        ' For example, "low|*mid|high" keeps the items as written, including the '*', and gives
        ' Maximum 2 and Default 1; if several items start with '*', the last one wins.
        If ValueSettingsString IsNot Nothing AndAlso Not ValueSettingsString.Contains(";") AndAlso ValueSettingsString.Contains("|") Then
            Dim Defaultindex As Integer = 0
            _IsOptionList = True
            For Each item In ValueSettingsString.Split("|")
                If item.StartsWith("*") Then
                    Defaultindex = OptionList.Count
                End If
                OptionList.Add(item)
            Next
            Minimum = 0
            Maximum = OptionList.Count - 1
            Interval = 1
            [Default] = Defaultindex
            Exit Sub
        End If
        ' Fields that are missing or cannot be parsed keep 0. For example, "0;10;2;5" gives
        ' Minimum 0, Maximum 10, Interval 2 and Default 5, and any fields after the fifth are
        ' ignored.
        If (ValueSettingsString = Nothing) Then ValueSettingsString = ""
        Dim lpos As Integer
        Dim lfparam As Single
        For Each lItem In ValueSettingsString.Split(";")
            Select Case lpos
                Case 0 'Min
                    If Single.TryParse(lItem, lfparam) Then
                        Minimum = lfparam
                    End If
                Case 1 'Max
                    If Single.TryParse(lItem, lfparam) Then
                        Maximum = lfparam
                    End If
                Case 2 ' Intervall
                    If Single.TryParse(lItem, lfparam) Then
                        Interval = lfparam
                    End If
                Case 3 'Default
                    If Single.TryParse(lItem, lfparam) Then
                        [Default] = lfparam
                    End If
                Case 4 'Optionliste
                    'split '|'
                    Dim list = lItem.Split("|")
                    For Each litems In list
                        OptionList.Add(litems)
                    Next
            End Select
            lpos += 1

        Next
    End Sub
    ''' <summary>
    ''' Gives the number of steps, e.g. (10 - 0) / 2 = 5; with an Interval of 0, Single division
    ''' yields Infinity, or NaN when Maximum equals Minimum.
    ''' </summary>
    Public ReadOnly Property Range As Single
        Get
            Return (Maximum - Minimum) / Interval
        End Get
    End Property
    ''' <summary>
    ''' Nothing or unparsable text returns 0; the value is not clamped to Minimum or Maximum.
    ''' </summary>
    Public Function GetValue(ByVal ValueText As String) As Single
        Dim ReturnValue As Single = 0
        If (ValueText = Nothing) Then ValueText = ""
        Single.TryParse(ValueText, ReturnValue)
        Return ReturnValue
    End Function

    Public Minimum As Single
    Public Maximum As Single
    Public Interval As Single
    Public [Default] As Single
    Private _IsOptionList As Boolean
    Public ReadOnly Property IsOptionList As Boolean
        Get
            Return _IsOptionList
        End Get
    End Property
    ''' <summary>
    ''' Enthält für eine Option list die umgewandelten strings ( durch '|' Getrennt, '*' am Anfang gibt Default an)
    ''' </summary>
    Public OptionList As New List(Of String)
End Class
