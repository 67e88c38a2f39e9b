''' <summary>
''' One S-record entry. AddressFile + ByteCountData is the first address after its data, and the
''' erase page uses it as the range end.
''' </summary>
Public Class MotFileData
    Property Id As Integer
    Property Ident As String

    Property RecordType As Integer

    Property ByteCountMot As Integer

    ''' <summary>
    ''' Die aktuelle Anzahl an Datenbytes
    ''' </summary>
    Property ByteCountData As Integer
    ''' <summary>
    ''' Die reale Startadresse
    ''' </summary>
    Property AddressFile As Integer
    ''' <summary>
    ''' Die Hex-Anzeige der Dateiadresse
    ''' </summary>
    Property AddressFileHex As String
    ''' <summary>
    ''' Die reale Startadresse
    ''' </summary>
    Property AddressDevice As Integer
    ''' <summary>
    ''' Die Hex-Anzeige der Geräteadresse
    ''' </summary>
    Property AddressDeviceHex As String

    Property Data As Byte()

    Property CheckSum As Integer

End Class
