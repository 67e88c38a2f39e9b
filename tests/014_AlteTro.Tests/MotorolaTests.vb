''' <summary>
''' clsMotorola: S-record decoding (S19/S28/S37), checksum, and the device command stream with its
''' ADDRESS/READBACK records.
''' </summary>
Public Class MotorolaTests

    ''' <summary>
    ''' S19 holds a header record, two four-byte data records at 0x100 and 0x104, and an end record;
    ''' InterpreterToString keeps the header's data as well, while InterpreterToMotFile starts with
    ''' the block at 0x100.
    ''' </summary>
    Private Const S19 As String = "S00600004844521B" & vbCrLf & "S107010001020304ED" & vbCrLf & "S107010405060708D9" & vbCrLf & "S9030100FB" & vbCrLf
    Private Const S28 As String = "S208012340A1A2A3A409" & vbCrLf & "S80401234097" & vbCrLf
    Private Const S37 As String = "S30712345678B1B281" & vbCrLf & "S70500000000FA" & vbCrLf

    <Theory>
    <InlineData(S19, "4844520102030405060708")>
    <InlineData(S28, "A1A2A3A4")>
    <InlineData(S37, "B1B2")>
    Public Sub InterpreterToString_DecodesDataOfValidRecords(Text As String, Expected As String)
        Assert.Equal(Expected, New clsMotorola().InterpreterToString(Text))
    End Sub

    <Fact>
    Public Sub InterpreterToString_DropsRecordWithWrongChecksum()
        ' The first record differs from the valid S19 record only in its last checksum byte, so it
        ' alone is dropped and the second record's data remains.
        Assert.Equal("05060708", New clsMotorola().InterpreterToString("S107010001020304EE" & vbLf & "S107010405060708D9"))
    End Sub

    <Fact>
    Public Sub InterpreterToMotFile_S19_AddressesDataAndReadBackOfEveryBlock()
        Dim items = New clsMotorola().InterpreterToMotFile(S19, 4)
        Assert.Equal({"ADDRESS", "DATA", "WAITER", "READBACK", "WAITER", "ADDRESS", "DATA", "WAITER", "READBACK", "WAITER"},
                     items.Select(Function(i) i.Ident).ToArray)
        Assert.Equal(&H100, items(1).AddressFile)
        Assert.Equal(New Byte() {1, 2, 3, 4}, items(1).Data)
        ' The address and readback commands put the block address after the command byte, high
        ' byte first: 0x100 gives 1, 0 and 0x104 gives 1, 4.
        Assert.Equal(New Byte() {&H41, 1, 0}, items(0).Data)
        Assert.Equal(New Byte() {&H52, 1, 4}, items(8).Data)
    End Sub

    <Theory>
    <InlineData(S28, &H12340, New Byte() {&H41, 1, &H23, &H40})>
    <InlineData(S37, &H12345678, New Byte() {&H41, &H12, &H34, &H56, &H78})>
    Public Sub InterpreterToMotFile_WideAddresses(Text As String, Address As Integer, AddressCommand As Byte())
        Dim items = New clsMotorola().InterpreterToMotFile(Text, 16)
        ' Address width follows the record type, three bytes for S2 and four for S3, and the
        ' single data block is the requested 16 bytes long although the records hold fewer.
        Assert.Equal(AddressCommand, items(0).Data)
        Dim data = items.Single(Function(i) i.Ident = "DATA")
        Assert.Equal(Address, data.AddressFile)
        Assert.Equal(16, data.Data.Length)
    End Sub

End Class
