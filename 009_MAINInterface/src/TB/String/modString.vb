Namespace TB.String
''' <summary>
''' String helpers of the toolbox, shared by every part through MAINInterface.
''' </summary>
Public Module modString

    ''' <summary>Character sets for TrimToChars.</summary>
    Public Enum TrimToCharsEnum
        ''' <summary>Letters, digits, space, "-", "_" and ".": safe in a file name.</summary>
        FileNameSimple
        ''' <summary>Letters and digits only.</summary>
        LettersAndDigits
    End Enum

    ''' <summary>
    ''' Returns the text between StartMark and EndMark, searching from StartIndex. StartIndex moves
    ''' past the EndMark so a loop reads one item after the other; it is -1 when no StartMark is found.
    ''' Without EndMark the rest of the text is returned when ToEndWithoutEndMark is set, else "".
    ''' </summary>
    Public Function ExtractStringFromString(ByVal Source As String, ByRef StartIndex As Integer, ByVal StartMark As String, ByVal EndMark As String, Optional ByVal ToEndWithoutEndMark As Boolean = False) As String
        If String.IsNullOrEmpty(Source) OrElse StartIndex < 0 OrElse StartIndex >= Source.Length Then
            StartIndex = -1
            Return ""
        End If
        Dim p1 As Integer = If(String.IsNullOrEmpty(StartMark), StartIndex, Source.IndexOf(StartMark, StartIndex, StringComparison.Ordinal))
        If p1 < 0 Then
            StartIndex = -1
            Return ""
        End If
        p1 += If(StartMark, "").Length
        Dim p2 As Integer = If(String.IsNullOrEmpty(EndMark), -1, Source.IndexOf(EndMark, p1, StringComparison.Ordinal))
        If p2 < 0 Then
            If Not ToEndWithoutEndMark Then
                StartIndex = -1
                Return ""
            End If
            StartIndex = Source.Length
            Return Source.Substring(p1)
        End If
        StartIndex = p2 + EndMark.Length
        Return Source.Substring(p1, p2 - p1)
    End Function

    ''' <summary>The text repeated Count times.</summary>
    Public Function StringDub(ByVal Count As Integer, ByVal Text As String) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 1 To Count
            sb.Append(Text)
        Next
        Return sb.ToString
    End Function

    ''' <summary>Keeps only the characters of AllowedChars.</summary>
    Public Function TrimToChars(ByVal Text As String, ByVal AllowedChars As Char()) As String
        If Text Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In Text
            If Array.IndexOf(AllowedChars, c) >= 0 Then sb.Append(c)
        Next
        Return sb.ToString
    End Function
    Public Function TrimToChars(ByVal Text As String, ByVal AllowedChars As String) As String
        Return TrimToChars(Text, AllowedChars.ToCharArray)
    End Function
    Public Function TrimToChars(ByVal Text As String, ByVal Kind As TrimToCharsEnum) As String
        Const Alnum As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        If Kind = TrimToCharsEnum.FileNameSimple Then Return TrimToChars(Text, Alnum & " -_.")
        Return TrimToChars(Text, Alnum)
    End Function
    ''' <summary>Keeps letters and digits only.</summary>
    Public Function TrimToChars(ByVal Text As String) As String
        Return TrimToChars(Text, TrimToCharsEnum.LettersAndDigits)
    End Function

    ''' <summary>True when the value reads as a number in the invariant or the current culture.</summary>
    Public Function IsNumeric(ByVal Value As Object) As Boolean
        If Value Is Nothing Then Return False
        If TypeOf Value Is String Then
            Dim d As Double
            Return Double.TryParse(CStr(Value), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) _
                OrElse Double.TryParse(CStr(Value), d)
        End If
        Return Microsoft.VisualBasic.Information.IsNumeric(Value)
    End Function

    ''' <summary>
    ''' Removes TrimText from the end of Text: once, or as often as it ends with it when TrimAll is set
    ''' ("A - B - " with " - " gives "A - B").
    ''' </summary>
    Public Function TrimEnd(ByVal Text As String, ByVal TrimText As String, ByVal TrimAll As Boolean) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(TrimText) Then Return Text
        Do While Text.EndsWith(TrimText, StringComparison.Ordinal)
            Text = Text.Substring(0, Text.Length - TrimText.Length)
            If Not TrimAll Then Exit Do
        Loop
        Return Text
    End Function

    ''' <summary>The text's bytes in the given encoding (UTF-16 by default) as Base64.</summary>
    Public Function ToBase64String(ByVal Text As String, Optional ByVal Enc As System.Text.Encoding = Nothing) As String
        Return Convert.ToBase64String(If(Enc, System.Text.Encoding.Unicode).GetBytes(If(Text, "")))
    End Function

    ''' <summary>The reverse of ToBase64String.</summary>
    Public Function FromBase64String(ByVal Base64 As String, Optional ByVal Enc As System.Text.Encoding = Nothing) As String
        Return If(Enc, System.Text.Encoding.Unicode).GetString(Convert.FromBase64String(If(Base64, "")))
    End Function

    ''' <summary>
    ''' Reversible text encoding for settings files: the UTF-8 bytes as Base64, applied Level times
    ''' (0 or less returns the text unchanged). The result holds only XML-safe characters.
    ''' </summary>
    Public Function TB_Encode(ByVal Text As String, ByVal Level As Integer) As String
        Dim Result As String = If(Text, "")
        For i As Integer = 1 To Level
            Result = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Result))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The reverse of TB_Encode with the same Level. Text that is not in that form is returned as is.
    ''' </summary>
    Public Function TB_Decode(ByVal Text As String, ByVal Level As Integer) As String
        Dim Result As String = If(Text, "")
        Try
            For i As Integer = 1 To Level
                Result = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Result))
            Next
        Catch ex As FormatException
            Return If(Text, "")
        End Try
        Return Result
    End Function

    ''' <summary>The MD5 hash of the text's UTF-8 bytes as 32 lower-case hex digits.</summary>
    Public Function MD5Hash(ByVal Text As String) As String
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim hash As Byte() = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(Text, "")))
            Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>The bytes as upper-case hex pairs joined by Separator (Nothing or "" joins them directly).</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHex(ByVal Data As Byte(), ByVal Separator As String) As String
        If Data Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(Data.Length * 3)
        For i As Integer = 0 To Data.Length - 1
            If i > 0 AndAlso Not String.IsNullOrEmpty(Separator) Then sb.Append(Separator)
            sb.Append(Data(i).ToString("X2"))
        Next
        Return sb.ToString
    End Function

    ''' <summary>The reverse of ToHex: hex pairs, split at Separator or, without one, read two digits at a time.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function FromHex(ByVal HexText As String, ByVal Separator As String) As Byte()
        If String.IsNullOrEmpty(HexText) Then Return New Byte() {}
        Dim Parts As New List(Of String)
        If String.IsNullOrEmpty(Separator) Then
            For i As Integer = 0 To HexText.Length - 2 Step 2
                Parts.Add(HexText.Substring(i, 2))
            Next
        Else
            For Each p As String In HexText.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
                Parts.Add(p)
            Next
        End If
        Dim Result(Parts.Count - 1) As Byte
        For i As Integer = 0 To Parts.Count - 1
            Result(i) = Convert.ToByte(Parts(i).Trim, 16)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Removes TrimText from the start of Text: once, or as often as it starts with it when TrimAll is
    ''' set ("   x" with " " gives "x").
    ''' </summary>
    Public Function TrimStart(ByVal Text As String, ByVal TrimText As String, ByVal TrimAll As Boolean) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(TrimText) Then Return Text
        Do While Text.StartsWith(TrimText, StringComparison.Ordinal)
            Text = Text.Substring(TrimText.Length)
            If Not TrimAll Then Exit Do
        Loop
        Return Text
    End Function

    Private ReadOnly LoremWords As String() = ("lorem ipsum dolor sit amet consectetur adipiscing elit sed do eiusmod tempor incididunt ut labore et dolore magna aliqua ut enim ad minim veniam quis nostrud exercitation ullamco laboris nisi ut aliquip ex ea commodo consequat").Split(" "c)
    Private ReadOnly LoremRnd As New Random

    ''' <summary>
    ''' Placeholder text of random length between MinLength and MaxLength characters (whole words,
    ''' first letter upper case), for demo data.
    ''' </summary>
    Public Function LoremIpsum(ByVal MinLength As Integer, ByVal MaxLength As Integer) As String
        Dim Length As Integer
        SyncLock LoremRnd
            Length = LoremRnd.Next(System.Math.Max(0, MinLength), System.Math.Max(MinLength, MaxLength) + 1)
        End SyncLock
        Dim sb As New System.Text.StringBuilder
        Do While sb.Length < Length
            Dim w As String
            SyncLock LoremRnd
                w = LoremWords(LoremRnd.Next(LoremWords.Length))
            End SyncLock
            If sb.Length + w.Length + 1 > MaxLength AndAlso sb.Length >= MinLength Then Exit Do
            If sb.Length > 0 Then sb.Append(" ")
            sb.Append(w)
        Loop
        Dim Text As String = sb.ToString
        If Text.Length > MaxLength Then Text = Text.Substring(0, MaxLength)
        If Text.Length > 0 Then Text = Char.ToUpper(Text(0)) & Text.Substring(1)
        Return Text
    End Function

    ''' <summary>
    ''' How alike two texts are, in percent (0 to 100): 100 minus the edit distance (ignoring case)
    ''' relative to the longer text. "Airport" and "Airports" give 87.5; two empty texts give 100.
    ''' </summary>
    Public Function MatchPercent(ByVal Text1 As String, ByVal Text2 As String) As Double
        Dim a As String = If(Text1, "").ToLowerInvariant
        Dim b As String = If(Text2, "").ToLowerInvariant
        Dim MaxLen As Integer = System.Math.Max(a.Length, b.Length)
        If MaxLen = 0 Then Return 100
        Dim Prev(b.Length) As Integer
        Dim Cur(b.Length) As Integer
        For j As Integer = 0 To b.Length
            Prev(j) = j
        Next
        For i As Integer = 1 To a.Length
            Cur(0) = i
            For j As Integer = 1 To b.Length
                Dim Cost As Integer = If(a(i - 1) = b(j - 1), 0, 1)
                Cur(j) = System.Math.Min(System.Math.Min(Prev(j) + 1, Cur(j - 1) + 1), Prev(j - 1) + Cost)
            Next
            Dim t = Prev : Prev = Cur : Cur = t
        Next
        Return (1.0 - Prev(b.Length) / MaxLen) * 100.0
    End Function

End Module
End Namespace
