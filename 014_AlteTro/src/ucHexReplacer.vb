''' <summary>
''' Splits queue items at hex markers, turning each marked hex section into an item that carries raw
''' bytes. Parse takes the items from datas, walks them by index, and replaces each item whose text
''' contains KeyStart with up to three kinds of pieces: a clone holding the text before the marker,
''' a clone whose Value holds the bytes HexToByte makes from the section, and the original item
''' holding whatever text follows the last marker. For example, with markers [ and ], "ab[0A0B]cd"
''' becomes "ab", the bytes of "0A0B", and "cd". The rebuilt list is then added back to datas, and
''' AnyItemsFound is set once any section is converted.
''' </summary>
Public Class ucHexReplacer
    Inherits ucKeyword

    Public Overrides Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean)
        Dim NewItems As New List(Of clsQueueItem)

        NewItems = datas.GetAllItems(InOutEnum.Unknown, True)
        Dim i As Integer = 0
        Do While i < NewItems.Count
            Dim line = NewItems.Item(i)
            Dim sCommand As String = line.Text
            If sCommand.Contains(Me.KeyStart) Then
                ' The item is replaced in place by its pieces; i moves past each piece inserted.
                NewItems.RemoveAt(i)
                Do
                    Dim iIndex As Integer = 0
                    Dim Value As String = SELREREX.String.modString.ExtractStringFromString(sCommand, iIndex, Me.KeyStart, Me.KeyEnd, False)

                    ' A negative iIndex or an empty section ends the splitting; any text still in
                    ' sCommand stays as one trailing item.
                    If iIndex < 0 Or String.IsNullOrEmpty(Value) Then Exit Do

                    Dim ByteValue() As Byte = SELREREX.Math.modMath.HexToByte(Value)

                    Dim CommandBefore As String
                    Dim CommandHex As String
                    Dim CommandAfter As String

                    ' Both markers are located without regard to case, and the end marker is
                    ' searched only after the start, so the slice boundaries come from these
                    ' positions and not from iIndex.
                    Dim iStart As Integer = sCommand.ToLower.IndexOf(Me.KeyStart.ToLower)
                    Dim iEnd As Integer = sCommand.ToLower.IndexOf(Me.KeyEnd.ToLower, iStart + 1)

                    CommandBefore = sCommand.Substring(0, iStart)
                    CommandAfter = sCommand.Substring(iEnd + Me.KeyEnd.Length)
                    Dim newBefore As clsQueueItem = line.Clone()
                    newBefore.FromString(CommandBefore, line.Encoding)

                    Dim newHex As clsQueueItem = line.Clone()
                    newHex.Value = ByteValue

                    ' Empty text before a marker produces no item, so adjacent markers yield only
                    ' byte items.
                    If String.IsNullOrEmpty(CommandBefore) = False Then NewItems.Insert(i, newBefore) : i += 1
                    NewItems.Insert(i, newHex) : i += 1
                    ' The search goes on in the text after the marker.
                    sCommand = CommandAfter

                    AnyItemsFound = True
                Loop
                ' The text after the last marker stays as one item.
                If String.IsNullOrEmpty(sCommand) = False Then
                    line.FromString(sCommand, line.Encoding)
                    NewItems.Insert(i, line) : i += 1
                End If
            Else
                i += 1
            End If
        Loop

        ' The whole rebuilt list goes back into datas in order, with both the changed and the
        ' untouched items.
        datas.AddRange(NewItems.ToArray)
    End Sub
End Class
