' Replaces numeric character markers between KeyStart and KeyEnd in queued text with the character
' of that code. Items are fetched from the queue, rewritten in place and all put back, and
' AnyItemsFound is set when at least one marker was replaced.
Imports AlteTro.TB.String

''' <summary>
''' Replace any expression ($(43)) by the corresponding character in the expression (+).
''' </summary>
Public Class ucCharReplacer
    Inherits ucKeyword
   
    Public Sub New()
         

    End Sub

    Public Overrides Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean)
        Dim lstItems As New List(Of clsQueueItem)
            lstItems = datas.GetAllItems(InOutEnum.Unknown, True)

        For j = 0 To lstItems.Count - 1
            With lstItems(j)
                Dim sIn = .Text
                If sIn.Contains(KeyStart) Then

                    Dim position As Integer = 0
                    Do
                        Dim result As String = ExtractStringFromString(sIn, position, KeyStart, KeyEnd, False)
                        If position < 0 Or String.IsNullOrEmpty(result) Then Exit Do

                        Dim c As Integer
                        ' ChrW accepts -32768 to 65535, and a negative code maps to code + 65536.
                        If Integer.TryParse(result, c) AndAlso c >= -32768 AndAlso c <= 65535 Then
                            ' rebuild string and parsing from it
                            Dim p1 = sIn.ToLower.IndexOf((KeyStart & result & KeyEnd).ToLower)
                            Dim p2 = sIn.ToLower.IndexOf(KeyEnd.ToLower, p1 + 1)
                            Dim newChar As String = ChrW(c)
                            sIn = sIn.Substring(0, p1) & newChar & sIn.Substring(p2 + KeyEnd.Length)
                            ' If KeyStart is "$(" and KeyEnd is ")", then "ab$(43)c" gives p1 2
                            ' and p2 6, yielding "ab+c", and the search resumes at index 2.
                            position = p1

                            AnyItemsFound = True
                        End If

                    Loop
                    .FromString(sIn, .Encoding)

                End If
            End With
        Next

        ' Every fetched item goes back, changed or not.
        datas.AddRange(lstItems.ToArray)

    End Sub
End Class
