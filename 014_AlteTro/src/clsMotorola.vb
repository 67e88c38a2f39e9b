' Converts Motorola S-record text into an ordered list of MotFileData items for sending to a
' device, and also extracts checksum-verified data hex from such text. InterpreterToMotFile parses
' the S1–S3 lines and lays their data into one contiguous image padded with 0xFF. It then cuts
' that image into fixed-size blocks and wraps each block with ADDRESS, WAITER and READBACK control
' items built by the helper functions. InterpreterToString uses the same field layout and
' GetCheckSum, but only joins the data hex. AddressLength sets the width of the address field, and
' AddressToHex formats addresses for the control commands.
Imports System.Collections.ObjectModel
Imports AlteTro.TB.Math

Public Class clsMotorola

#Region "Interpreter to MotFile"

    ''' <summary>
    ''' Returns an empty list when no S1–S3 line is found. BlockFillerCount is the block size in
    ''' bytes and must be positive, because a zero step would never advance the block loop.
    ''' </summary>
    Public Function InterpreterToMotFile(value As String, BlockFillerCount As Integer) As ObservableCollection(Of MotFileData)
        Dim ComputedItemList As New ObservableCollection(Of MotFileData)
        Dim ItemList As New ObservableCollection(Of MotFileData)
        Dim FillerBytes As New MotFileData
        Dim WithFillerBytes As Boolean = True
        Dim NewDataItem As New MotFileData
        Dim ReferenceBytecountData As Integer = 0

        Dim DataStartAddress, DataEndAddress As Integer
        Dim ComputedBytes() As Byte
        Dim BlockFillerFirstElementAddress, CurrentAddress As Integer

        ' Splitting on LF and then removing CR accepts both LF and CRLF input. Lines that do not
        ' start with "S", such as blank ones, are ignored.
        Dim aLines() As String = value.Split(Chr(10))
        For Each aLine As String In aLines
            aLine = aLine.Replace(Chr(13), "")
            Dim newMotItem As New MotFileData
            Dim LineTemp As String = aLine

            'S
            If LineTemp.StartsWith("S") Then
                newMotItem.Ident = LineTemp.Substring(0, 1)
                LineTemp = LineTemp.Substring(1)

                'Record Type
                Dim newIdent As String = LineTemp.Substring(0, 1)
                ' The digit after "S" selects the record type. A non-digit here makes
                ' Convert.ToInt32 throw.
                newMotItem.RecordType = Convert.ToInt32(newIdent)
                LineTemp = LineTemp.Substring(1)

                ' Only the data records S1, S2 and S3 are kept. Header, count and termination
                ' records are skipped.
                If newMotItem.RecordType >= 1 AndAlso newMotItem.RecordType <= 3 Then

                    Dim ByteCountTempStr As String = LineTemp
                    ' Dropping the two trailing checksum digits leaves the byte count, address and
                    ' data, which is exactly the span the checksum covers.
                    ByteCountTempStr = ByteCountTempStr.Substring(0, ByteCountTempStr.Length - 2)

                    'Byte count
                    Dim newByteCountStr As String = LineTemp.Substring(0, 2)
                    Dim newByteCountInt As Integer = Convert.ToInt32(newByteCountStr, 16)
                    LineTemp = LineTemp.Substring(2)
                    newMotItem.ByteCountMot = newByteCountInt


                    ' AddressLength returns 4, 6 or 8 hex digits for S1, S2 or S3, so an S2 line
                    ' whose address field is 012000 yields address 0x012000.
                    Dim newAddressStr As String = LineTemp.Substring(0, AddressLength(newMotItem.RecordType))
                    Dim newAddressInt As Integer = Convert.ToInt32(newAddressStr, 16)
                    LineTemp = LineTemp.Substring(newAddressStr.Length)

                    'Data
                    newMotItem.AddressFile = newAddressInt

                    ' The data is everything between the address and the checksum. Its length
                    ' comes from the line length, not from the byte count field stored above.
                    Dim DataStarLen As Integer = LineTemp.Length - 2
                    Dim DataHexStr As String = LineTemp.Substring(0, DataStarLen)
                    LineTemp = LineTemp.Substring(DataStarLen)
                    newMotItem.Data() = modMath.HexToByte(DataHexStr)
                    If newMotItem.Data IsNot Nothing Then
                        newMotItem.ByteCountData = newMotItem.Data.Length
                    End If

                    'Checksum
                    Dim FileChekSumStr As String = LineTemp
                    Dim FileChekSumInt As Integer = Convert.ToInt32(FileChekSumStr, 16)

                    Dim ComputedCheckSumStr = GetCheckSum(ByteCountTempStr)

                    newMotItem.CheckSum = FileChekSumInt
                    If (FileChekSumStr = ComputedCheckSumStr) Then
                    Else
                    End If

                    ReferenceBytecountData = Math.Max(ReferenceBytecountData, newMotItem.ByteCountData)

                    newMotItem.Id = ItemList.Count
                    ItemList.Add(newMotItem)
                End If
            End If
        Next
        If ReferenceBytecountData < 1 Then
            ReferenceBytecountData = 1
        End If

        ' Finds the lowest start address and the highest exclusive end address, with 0 in either
        ' variable meaning not yet set. Example: 16 bytes at 0x1000 and 16 bytes at 0x1020 give a
        ' start of 0x1000 and an end of 0x1030.
        For DetectAddress As Integer = 0 To ItemList.Count - 1
            If (DataStartAddress = 0 Or DataStartAddress > ItemList(DetectAddress).AddressFile) Then
                DataStartAddress = ItemList(DetectAddress).AddressFile
            End If

            If (DataEndAddress = 0 Or DataEndAddress < (ItemList(DetectAddress).AddressFile + ItemList(DetectAddress).ByteCountData)) Then
                DataEndAddress = ItemList(DetectAddress).AddressFile + ItemList(DetectAddress).ByteCountData
            End If
        Next

        ComputedItemList = New ObservableCollection(Of MotFileData)
        CurrentAddress = DataStartAddress
        While (CurrentAddress <= DataEndAddress)
            ComputedItemList.Add(GetCleanItem(CurrentAddress, ReferenceBytecountData))
            CurrentAddress += ReferenceBytecountData
        End While

        ' Holds one byte per address in the covered range, which is 0x30 = 48 bytes in the example
        ' above. Empty input leaves both addresses at 0 and gives an empty array.
        ReDim ComputedBytes(0 To (DataEndAddress - DataStartAddress) - 1)


        ' Prefilling with 0xFF makes any gap between records read as empty, such as 0x1010 to
        ' 0x101F in the example.
        For LoopInitializeComputedBytes As Integer = 0 To ComputedBytes.Length - 1
            ComputedBytes(LoopInitializeComputedBytes) = 255
        Next
        For PasteValues As Integer = 0 To ItemList.Count - 1
            BlockFillerFirstElementAddress = ItemList(PasteValues).AddressFile - DataStartAddress

            ' Each record's data is placed at its offset from the start address. Where records
            ' overlap, the later line in the file overwrites the earlier one.
            Array.Copy(ItemList(PasteValues).Data, 0, ComputedBytes, BlockFillerFirstElementAddress, ItemList(PasteValues).Data.Length)
        Next

        ComputedItemList = New ObservableCollection(Of MotFileData)
        ' Cuts the image into blocks of BlockFillerCount bytes, each addressed at its offset plus
        ' the start address.
        For CreateItem As Integer = 0 To ComputedBytes.Length - 1 Step BlockFillerCount
            Dim newItem As New MotFileData
            Dim DataRead(0 To BlockFillerCount - 1) As Byte
            ' A final short block copies only the remaining bytes. The rest of DataRead keeps its
            ' default value of 0, so the block stays full length and IsEmptyData never treats it
            ' as empty.
            If ((CreateItem + DataRead.Length) <= ComputedBytes.Length) Then
                Array.Copy(ComputedBytes, CreateItem, DataRead, 0, DataRead.Length)
            Else
                Array.Copy(ComputedBytes, CreateItem, DataRead, 0, ComputedBytes.Length - CreateItem)
            End If
            newItem.Data = DataRead
            newItem.ByteCountData = newItem.Data.Length

            ' Blocks that are all 0xFF become EMPTY with record type 0. All others become DATA
            ' with record type 2, whatever S type the source lines used.
            If IsEmptyData(newItem.Data) Then
                newItem.RecordType = 0
                newItem.Ident = "EMPTY"
            Else
                newItem.RecordType = 2
                newItem.Ident = "DATA"
            End If
            newItem.AddressFile = CreateItem + DataStartAddress
            newItem.AddressFileHex = newItem.AddressFile.ToString("X")
            newItem.AddressDeviceHex = newItem.AddressDevice.ToString("X")

            ComputedItemList.Add(newItem)
        Next

        ItemList = ComputedItemList
        ComputedItemList = New ObservableCollection(Of MotFileData)

        Dim FeedInterpreterBytesCount As Integer = 0
        Dim LastTargetedAddress As Integer = DataStartAddress

        ' Builds the send sequence: an ADDRESS item before the first block, then the blocks
        ' themselves. Once a group reaches BlockFillerCount bytes, it is closed by a WAITER, a
        ' READBACK of the address last set, another WAITER and a new ADDRESS for the next block.
        For PrepareFinalList As Integer = 0 To ItemList.Count - 1
            If (PrepareFinalList = 0) Then
                ComputedItemList.Add(GetAddresserItem(ItemList(0).AddressFile))
            End If

            ' Every block is BlockFillerCount bytes long, so this condition fires for each block
            ' after the first. Example with 16-byte blocks at 0x1000 and 0x1010: ADDRESS 1000,
            ' DATA 1000, WAITER, READBACK 1000, WAITER, ADDRESS 1010, DATA 1010, and then the
            ' closing group below reads back 1010.
            If ((FeedInterpreterBytesCount + ItemList(PrepareFinalList).ByteCountData) > BlockFillerCount Or PrepareFinalList = ItemList.Count) Then


                'Read Bytes and register them
                ComputedItemList.Add(GetWaiterItem(1, 1))
                ComputedItemList.Add(GetReadBackItem(LastTargetedAddress))
                ComputedItemList.Add(GetWaiterItem(1, 256))
                'Jump to next address
                If (PrepareFinalList <= ItemList.Count - 1) Then
                    ComputedItemList.Add(GetAddresserItem(ItemList(PrepareFinalList).AddressFile))
                End If
                ' Recording the address that opened the new group makes the next READBACK match
                ' that ADDRESS.
                LastTargetedAddress = ItemList(PrepareFinalList).AddressFile
                FeedInterpreterBytesCount = 0
            End If

            ComputedItemList.Add(ItemList(PrepareFinalList))
            FeedInterpreterBytesCount += ItemList(PrepareFinalList).ByteCountData
        Next
        ' The last block is read back as well.
        If FeedInterpreterBytesCount > 0 Then
            ComputedItemList.Add(GetWaiterItem(1, 1))
            ComputedItemList.Add(GetReadBackItem(LastTargetedAddress))
            ComputedItemList.Add(GetWaiterItem(1, 256))
        End If

        ItemList = ComputedItemList

        ' Control items were inserted between the blocks, so Id is renumbered to each item's
        ' position in the returned list. The hex address strings are filled in for the inserted
        ' items as well.
        For LoopAddAddress As Integer = 0 To ItemList.Count - 1
            ItemList(LoopAddAddress).AddressFileHex = ItemList(LoopAddAddress).AddressFile.ToString("X")
            ItemList(LoopAddAddress).AddressDeviceHex = ItemList(LoopAddAddress).AddressDevice.ToString("X")
            ItemList(LoopAddAddress).Id = LoopAddAddress
        Next

        Return ItemList
    End Function

    ''' <summary>
    ''' True when every byte is the 0xFF filler value. An empty array also counts as empty.
    ''' </summary>
    Private Function IsEmptyData(value() As Byte) As Boolean
        Dim ret As Boolean = True

        For DetectEfaceByte As Integer = 0 To value.Length - 1
            If value(DetectEfaceByte) <> 255 Then
                ret = False
                Exit For
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Writes Src into Dst in place starting at DstOffset and returns that same Dst array.
    ''' Array.Copy throws if Src does not fit.
    ''' </summary>
    Private Function MergedByteArray(Dst() As Byte, Src() As Byte, DstOffset As Integer) As Byte()
        Array.Copy(Src, 0, Dst, DstOffset, Src.Length)
        Return Dst
    End Function

    Public Shared Function WaiterString(WaitForChars As Integer) As Byte()
        Return WaiterString(0, WaitForChars)
    End Function
    ''' <summary>
    ''' Builds an ASCII command string, adding the PAUSE tag only when PauseMs is positive. Example:
    ''' (1, 256) gives "[PAUSE=1][WAITLOOP=p|256|500]", and (0, 1) gives "[WAITLOOP=p|1|500]".
    ''' </summary>
    Public Shared Function WaiterString(PauseMs As Integer, WaitForChars As Integer) As Byte()
        If PauseMs > 0 Then
            Return Text.Encoding.ASCII.GetBytes("[PAUSE=" & PauseMs.ToString("0") & "][WAITLOOP=p|" & WaitForChars.ToString("0") & "|500]")
        Else
            Return Text.Encoding.ASCII.GetBytes("[WAITLOOP=p|" & WaitForChars.ToString("0") & "|500]")
        End If
    End Function

    Public Shared Function GetWaiterItem(WaitForChars As Integer) As MotFileData
        Return GetWaiterItem(0, WaitForChars)
    End Function
    ''' <summary>
    ''' Record type -1 marks items that carry commands rather than S-record data, and ADDRESS and
    ''' READBACK items use it too. The payload is the command text from WaiterString.
    ''' </summary>
    Public Shared Function GetWaiterItem(PauseMs As Integer, WaitForChars As Integer) As MotFileData
        Dim newItem As New MotFileData
        newItem.Ident = "WAITER"
        newItem.RecordType = -1
        newItem.Data = WaiterString(PauseMs, WaitForChars)
        newItem.ByteCountData = newItem.Data.Length
        newItem.AddressFile = 0
        Return newItem
    End Function
    ''' <summary>
    ''' The payload is byte 0x41 followed by the address bytes from AddressToHex, passed to
    ''' modMath.HexToByte as one dash-separated hex string. AddressDevice holds the same address.
    ''' </summary>
    Private Function GetAddresserItem(AddressToRead As Integer) As MotFileData
        Dim AddressHex As String = AddressToHex(AddressToRead)
        Dim newItem As New MotFileData
        newItem.Ident = "ADDRESS"
        newItem.RecordType = -1
        newItem.Data = modMath.HexToByte("41-" & AddressHex)
        newItem.ByteCountData = newItem.Data.Length
        newItem.AddressDevice = AddressToRead
        Return newItem
    End Function
    ''' <summary>
    ''' Uses the same layout as the ADDRESS item, but with leading byte 0x52.
    ''' </summary>
    Private Function GetReadBackItem(AddressToRead As Integer) As MotFileData
        Dim AddressHex As String = AddressToHex(AddressToRead)
        Dim newItem As New MotFileData
        newItem.Ident = "READBACK"
        newItem.RecordType = -1
        newItem.Data = modMath.HexToByte("52-" & AddressHex)
        newItem.ByteCountData = newItem.Data.Length
        newItem.AddressDevice = AddressToRead
        Return newItem
    End Function
    ''' <summary>
    ''' Creates an EMPTY placeholder block of 0xFF bytes at the given address.
    ''' </summary>
    Private Function GetCleanItem(itemAddress As Integer, BlockFillerCount As Integer) As MotFileData
        Dim newItem As New MotFileData
        newItem.AddressFile = itemAddress
        newItem.Data = GetFillerBytes(BlockFillerCount, 255)
        newItem.Ident = "EMPTY"
        newItem.ByteCountData = newItem.Data.Length
        newItem.RecordType = 0
        Return newItem
    End Function
    ''' <summary>
    ''' Returns BlockFillerCount copies of DefaultValue. A count of 0 gives an empty array.
    ''' </summary>
    Private Function GetFillerBytes(BlockFillerCount As Integer, DefaultValue As Byte) As Byte()
        Dim ret(0 To BlockFillerCount - 1) As Byte
        For retIndex As Integer = 0 To ret.Length - 1
            ret(retIndex) = DefaultValue
        Next
        Return ret
    End Function

#End Region

#Region "Interpreter to String (MotFile to string)"

    ''' <summary>
    ''' Returns the data hex of every S line whose checksum matches, joined in file order. Unlike
    ''' InterpreterToMotFile, it does not filter by record type, so S0 header data is included too,
    ''' while lines with a wrong checksum are dropped without notice.
    ''' </summary>
    Public Function InterpreterToString(value As String) As String
        Dim ret As String = ""

        Dim aLines() As String = value.Split(Chr(10))
        For Each aLine As String In aLines
            aLine = aLine.Replace(Chr(13), "")
            Dim LineTemp As String = aLine

            'S
            If LineTemp.StartsWith("S") Then
                LineTemp = LineTemp.Substring(1)

                'Record Type
                Dim newIdent As String = LineTemp.Substring(0, 1)
                LineTemp = LineTemp.Substring(1)

                Dim ByteCountTempStr As String = LineTemp
                ByteCountTempStr = ByteCountTempStr.Substring(0, ByteCountTempStr.Length - 2)

                'Byte count
                Dim newByteCountStr As String = LineTemp.Substring(0, 2)
                Dim newByteCountInt As Integer = Convert.ToInt32(newByteCountStr, 16)

                LineTemp = LineTemp.Substring(2)

                ' The address width follows the record type digit, so S1 skips 4 digits and S3
                ' skips 8 before the data begins.
                Dim newAddressStr As String = LineTemp.Substring(0, AddressLength(Convert.ToInt32(newIdent)))
                LineTemp = LineTemp.Substring(newAddressStr.Length)

                'Data
                Dim DataStarLen As Integer = LineTemp.Length - 2
                Dim DataHexStr As String = LineTemp.Substring(0, DataStarLen)
                LineTemp = LineTemp.Substring(DataStarLen)

                'Checksum
                Dim FileChekSumStr As String = LineTemp
                Dim FileChekSumInt As Integer = Convert.ToInt32(FileChekSumStr, 16)
                Dim ComputedCheckSumStr = GetCheckSum(ByteCountTempStr)

                ' The comparison is a plain string match, and GetCheckSum returns upper-case
                ' digits. A lower-case checksum in the file therefore never matches.
                If (FileChekSumStr = ComputedCheckSumStr) Then
                    ret &= DataHexStr
                Else
                End If
            End If
        Next

        Return ret
    End Function
    ''' <summary>
    ''' Sums the hex pairs, so the input must have an even length. Example: "030000" sums to 3, and
    ''' complementing the low byte 0x03 gives "FC", which is the checksum of the line S9030000FC.
    ''' </summary>
    Private Function GetCheckSum(value As String) As String
        Dim ret As String = ""

        Dim accum As Integer = 0

        For val As Integer = 0 To value.Length - 1 Step 2
            Dim accumStr As String = value.Substring(val, 2)
            Dim accumInt As Integer = Convert.ToInt32(accumStr, 16)
            accum += accumInt
        Next

        ' The S-record checksum is the one's complement of the low byte of the sum.
        ret = ((Not accum) And &HFF).ToString("X2")

        Return ret
    End Function

    ''' <summary>The address as hex bytes for the device commands: 2 bytes, or 3/4 above 0xFFFF/0xFFFFFF.</summary>
    Private Shared Function AddressToHex(Address As Integer) As String
        ' The high bytes use format X without padding, so 0x012345 becomes "1-" followed by the
        ' ValueToHex output for 0x2345. Addresses up to 0xFFFF produce only the ValueToHex part.
        Return If(Address > &HFFFFFF, (Address >> 24 And &HFF).ToString("X") & "-", "") &
               If(Address > &HFFFF, (Address >> 16 And &HFF).ToString("X") & "-", "") &
               modMath.ValueToHex(Convert.ToUInt16(Address And &HFFFF), "-")
    End Function
    ''' <summary>Hex digits of the address field: 4 for S0/S1/S5/S9, 6 for S2/S6/S8, 8 for S3/S7.</summary>
    Private Shared Function AddressLength(RecordType As Integer) As Integer
        ' Any other value, including an unexpected digit, also falls through to 4.
        Select Case RecordType
            Case 2, 6, 8 : Return 6
            Case 3, 7 : Return 8
            Case Else : Return 4
        End Select
    End Function

#End Region

End Class
