' Turns lists of FrequencySet into compact text and back. Both exporters write one
' "<INDEX=n;key=value;...>" line per entry and pass the whole text through CompressString.
' CompressString gzips the UTF-8 bytes, prefixes the uncompressed length and encodes the result as
' Base64. ImportFromString reverses this with DecompressString and fills new FrequencySet
' instances by reflection. It accepts the short FRE and MV keys of the measure-value export as
' well as full property names.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports MAINInterface.TB
Imports MAINInterface.TB.String

Namespace Helper
    Public Module ExportImportToString
        ''' <summary>
        ''' Writes only the index, the frequency (through kHzMhzToHz), the measure value and, if the
        ''' Notes hold it, ContactivityValuePercent as CV. MV uses the "00" format, so 7 becomes
        ''' "07" and 7.6 becomes "08".
        ''' </summary>
        Public Function ExportToStringAsSolratix(Col As ObservableCollection(Of FrequencySet)) As String
            Dim sb As New Text.StringBuilder
            Dim c As Integer = 0
            If Not Col Is Nothing Then
                For Each f As FrequencySet In Col
                    sb.Append("<INDEX=" & c.ToString("0") & ";")
                    sb.Append("FRE=" & MAINInterface.TB.Math.modMath.kHzMhzToHz(f.Frequency) & ";")
                    sb.Append("MV=" & f.MeasureValuePercent.ToString("00") & ";")
                    If f.Notes.ContainsKey("ContactivityValuePercent") Then
                        sb.Append("CV=" & String.Format("{0:00}", f.Notes("ContactivityValuePercent")) & ";")
                    End If
                    sb.AppendLine(">")
                    c = c + 1
                Next
            End If
            Dim result As String = sb.ToString
            result = CompressString(result)
            Return result
        End Function

        ''' <summary>
        ''' Writes every public property by name, Notes included, as text from
        ''' Controls.TypeToString. When OnlyDifferentDataToDefault is True, a property is skipped if
        ''' its text equals that of a freshly constructed FrequencySet, so values left at the class
        ''' initializers, such as PowerPercent 60 or IsVisible True, are omitted.
        ''' </summary>
        Public Function ExportToString(Col As ObservableCollection(Of FrequencySet),
                                        OnlyDifferentDataToDefault As Boolean) As String
            Dim sb As New Text.StringBuilder
            Dim f0 As New FrequencySet
            Dim c As Integer = 0
            Dim r As Boolean
            Dim Defaultdic As New Dictionary(Of String, String)
            If OnlyDifferentDataToDefault = True Then
                For Each p As System.Reflection.PropertyInfo In f0.GetType.GetProperties
                    Dim v As Object = p.GetValue(f0, Nothing)
                    Dim s As String = Controls.TypeToString(v)
                    Defaultdic.Add(p.Name, s)
                Next

            End If
            If Not Col Is Nothing Then
                For Each f As FrequencySet In Col
                    sb.Append("<INDEX=" & c.ToString("0") & ";")
                    For Each p As System.Reflection.PropertyInfo In f.GetType.GetProperties
                        Dim v As Object = p.GetValue(f, Nothing)
                        Dim s As String = Controls.TypeToString(v)
                        r = True
                        If OnlyDifferentDataToDefault = True Then
                            If s = Defaultdic(p.Name) Then r = False
                        End If
                        If r = True Then sb.Append(p.Name & "=" & s & ";")
                    Next
                    sb.AppendLine(">")
                    c = c + 1
                Next
            End If
            Dim result As String = sb.ToString
            result = CompressString(result)
            Return result
        End Function

        ''' <summary>
        ''' Invalid Base64 throws before any parsing; an empty or Nothing text gives an empty list.
        ''' Only errors within a single field are swallowed. WasASolratix becomes True as soon as any block has an MV key.
        ''' </summary>
        Public Function ImportFromString(Data As String, ByRef WasASolratix As Boolean) As ObservableCollection(Of FrequencySet)
            Dim result As New ObservableCollection(Of FrequencySet)
            Data = DecompressString(Data)
            WasASolratix = False
            If String.IsNullOrEmpty(Data) = False Then
                Dim chr As Integer
                Do
                    Dim s As String
                    s = modString.ExtractStringFromString(Data, chr, "<INDEX=", ">", False)
                    If String.IsNullOrEmpty(s) Then
                        Exit Do
                    End If
                    Dim flagOK As Boolean = False
                    Dim fs As New FrequencySet
                    ' Only the name is cut at the first "="; the value is the rest of the piece,
                    ' so it may contain "=" but never ";", which separates fields.
                    For Each p As String In s.Split(";"c)
                        Try
                            If p.Contains("=") = True Then
                                Dim spn As String = p.Split("="c)(0)
                                If String.IsNullOrEmpty(spn) = False Then
                                    Dim sp As String = p.Substring(spn.Length + "=".Length)
                                    ' Short keys from the measure-value export are renamed to
                                    ' property names. CV has no matching property, so GetProperty
                                    ' returns Nothing, the call below throws, and the catch drops
                                    ' that field.
                                    If spn = "FRE" Then
                                        spn = "Frequency"
                                    End If
                                    If spn = "MV" Then
                                        spn = "MeasureValuePercent"
                                        WasASolratix = True
                                    End If
                                    ' The property's current value is handed to StringToType in
                                    ' vo, and whatever vo holds afterwards is written back through
                                    ' the setter, so setter rules such as Frequency rounding still
                                    ' apply.
                                    Dim o As Object = fs.GetType.GetProperty(spn).GetValue(fs, Nothing)
                                    Dim vo As Object = o
                                    Controls.StringToType(sp, vo)
                                    fs.GetType.GetProperty(spn).SetValue(fs, vo, Nothing)
                                    flagOK = True
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                    ' A block is kept only if at least one field was applied; a block whose fields
                    ' all failed is discarded rather than added with defaults.
                    If flagOK = True Then
                        result.Add(fs)
                    End If
                Loop
            End If
            Return result
        End Function

        Public Function CompressString(ByVal text As String) As String
            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
            Dim ms = New MemoryStream()
            ' leaveOpen True keeps ms usable after the GZipStream is disposed, and disposing it
            ' before reading flushes the last compressed bytes into ms.
            Using zip = New Compression.GZipStream(ms, Compression.CompressionMode.Compress, True)
                zip.Write(buffer, 0, buffer.Length)
            End Using

            ms.Position = 0

            Dim compressed = New Byte(ms.Length - 1) {}
            ms.Read(compressed, 0, compressed.Length)

            ' Output layout: four bytes holding the uncompressed UTF-8 byte count, in machine byte
            ' order from BitConverter, followed by the gzip data; for "abc" the prefix holds 3.
            Dim gzBuffer = New Byte(compressed.Length + 3) {}
            System.Buffer.BlockCopy(compressed, 0, gzBuffer, 4, compressed.Length)
            System.Buffer.BlockCopy(BitConverter.GetBytes(buffer.Length), 0, gzBuffer, 0, 4)
            Return Convert.ToBase64String(gzBuffer)
        End Function

        Public Function DecompressString(ByVal compressedText As String) As String
            If String.IsNullOrEmpty(compressedText) Then Return ""
            Dim gzBuffer As Byte() = Convert.FromBase64String(compressedText)
            Using ms = New MemoryStream()
                ' The prefix sizes the output buffer; it is a UTF-8 byte count, so for text with
                ' multi-byte characters it exceeds the character count.
                Dim msgLength = BitConverter.ToInt32(gzBuffer, 0)
                ms.Write(gzBuffer, 4, gzBuffer.Length - 4)

                Dim buffer = New Byte(msgLength - 1) {}

                ms.Position = 0
                Using zip = New Compression.GZipStream(ms, Compression.CompressionMode.Decompress)
                    ' Read returns at most one block at a time: read until the buffer is full.
                    Dim done As Integer = 0
                    Do While done < buffer.Length
                        Dim n As Integer = zip.Read(buffer, done, buffer.Length - done)
                        ' If the stream ends before msgLength bytes, the remaining buffer bytes
                        ' stay zero and are still decoded into the returned string.
                        If n <= 0 Then Exit Do
                        done += n
                    Loop
                End Using

                Return System.Text.Encoding.UTF8.GetString(buffer)
            End Using
        End Function

    End Module
End Namespace
