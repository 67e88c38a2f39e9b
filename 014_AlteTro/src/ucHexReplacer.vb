Public Class ucHexReplacer
    Inherits ucKeyword

    ''' <summary>
    ''' Splits each item at KeyStart...KeyEnd markers. The text before the marker, the bytes decoded
    ''' from the hex inside it, and the text after it become separate clones that keep the original
    ''' item's other properties.
    ''' </summary>
    Public Overrides Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean)
        Dim NewItems As New List(Of clsQueueItem)

        NewItems = datas.GetAllItems(InOutEnum.Unknown, True)
        For i As Integer = 0 To NewItems.Count - 1
            Dim line = NewItems.Item(i)
            Dim sCommand As String = line.Text
            If sCommand.Contains(Me.KeyStart) Then
                Do
                    Dim iIndex As Integer
                    Dim Value As String = SELREREX.String.modString.ExtractStringFromString(sCommand, iIndex, Me.KeyStart, Me.KeyEnd, True)

                    ' Ends when no marker remains or the marker encloses nothing.
                    If iIndex < 0 Or String.IsNullOrEmpty(Value) Then Exit Do

                    Dim ByteValue() As Byte = SELREREX.Math.modMath.HexToByte(Value)

                    Dim CommandBefore As String
                    Dim CommandHex As String
                    Dim CommandAfter As String

                    ' Lower-cased search matches markers regardless of case. The end marker is
                    ' searched only after the start, so an identical start and end marker cannot
                    ' match itself.
                    Dim iStart As Integer = sCommand.ToLower.IndexOf(Me.KeyStart.ToLower)
                    Dim iEnd As Integer = sCommand.ToLower.IndexOf(Me.KeyEnd.ToLower, iStart + 1)

                    CommandBefore = sCommand.Substring(0, iStart)
                    CommandAfter = sCommand.Substring(iEnd + Me.KeyEnd.Length)
                    Dim newBefore As clsQueueItem = line.Clone()
                    newBefore.FromString(CommandBefore, line.Encoding)

                    Dim newHex As clsQueueItem = line.Clone()
                    newHex.Value = ByteValue

                    Dim newAfter As clsQueueItem = line.Clone()
                    newAfter.FromString(CommandAfter, line.Encoding)

                    iIndex = iStart

                    NewItems.RemoveAt(iIndex)
                    If String.IsNullOrEmpty(CommandBefore) = False Then NewItems.Insert(iIndex, newBefore)
                    NewItems.Insert(iIndex, newHex)
                    If String.IsNullOrEmpty(CommandAfter) = False Then NewItems.Insert(iIndex, newAfter)

                    AnyItemsFound = True
                Loop
                line.FromString(sCommand, line.Encoding)
            End If
        Next

        ' The split items are appended to datas. They are not put in place of the originals.
        datas.AddRange(NewItems.ToArray)
    End Sub
End Class
