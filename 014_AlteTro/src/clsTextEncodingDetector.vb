' Detects a text file's encoding from its byte order mark and checks whether later 4-byte chunks
' that look like marks agree with the first. It also copies a file's lines into a new file in a
' chosen encoding. All members are Shared and work on paths or a FileInfo, and files opened for
' reading let others read at the same time.
Imports System.IO
Imports System.Text

Class clsTextEncodingDetector

#Region "" ' get file encoding

    Public Shared Function GetFileEncoding(fi As FileInfo) As Encoding
        ' Encoding.Default is returned for a missing file, a stream that cannot seek, an
        ' unrecognised mark, or a read error.
        Dim TextEncoding As Encoding = Encoding.Default

        If fi Is Nothing Then Return TextEncoding
        If fi.Exists = False Then Return TextEncoding

        ' The file is opened outside the Try, so a file that cannot be opened throws to the
        ' caller; only read errors are logged.
        Dim fs As New FileStream(fi.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
        Try
            If fs.CanSeek Then
                Dim bom As Byte() = New Byte(3) {}
                ' Up to four bytes are read; positions past the end of a shorter file stay zero.
                fs.Read(bom, 0, 4)
                If bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then
                    TextEncoding = Encoding.UTF8
                ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = 0 AndAlso bom(3) = 0 Then
                    TextEncoding = Encoding.UTF32
                ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE Then
                    TextEncoding = Encoding.Unicode
                ElseIf bom(0) = &HFE AndAlso bom(1) = &HFF Then
                    TextEncoding = Encoding.BigEndianUnicode
                ElseIf bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then
                    ' Big-endian UTF-32 that also emits a byte order mark when writing.
                    TextEncoding = New UTF32Encoding(True, True)
                Else
                    TextEncoding = Encoding.Default
                End If
            End If
        Catch ex As Exception
            Console.[Error].WriteLine("ERROR: " + ex.Message)
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try

        Return TextEncoding
    End Function

#End Region ' get file encoding

#Region "" ' convert encoding 

    Public Shared Function ConsistantEncoding(filePath As String) As Boolean

        Dim fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim DetectedEncoding As String = Nothing
        Dim Consistant As Boolean = True
        Try
            ' Read the BOM
            If fs.CanSeek Then
                Dim bom As Byte() = New Byte(3) {}
                ' The file is walked in 4-byte chunks: the first chunk fixes the label, and each
                ' later chunk matching a mark pattern must carry the same label. For example, a
                ' file starting EF BB BF is labelled UTF-8, and a later chunk beginning FE FF
                ' makes the result False. An empty file returns True.
                While fs.Read(bom, 0, 4) <> 0
                    If DetectedEncoding Is Nothing Then
                        If bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then
                            DetectedEncoding = "UTF-8"
                        ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE Then
                            DetectedEncoding = "UCS-21e, UCS-41e, and UCS-161e"
                        ElseIf bom(0) = &HFE AndAlso bom(1) = &HFF Then
                            DetectedEncoding = "UTF-16 and UCS-2"
                        ElseIf bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then
                            DetectedEncoding = "UCS-4"
                        Else
                            ' Any first chunk without a recognised mark is labelled ASCII.
                            DetectedEncoding = "ASCII"
                        End If
                    Else
                        If bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then
                            If Not DetectedEncoding = "UTF-8" Then Consistant = False
                        ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE Then
                            If Not DetectedEncoding = "UCS-21e, UCS-41e, and UCS-161e" Then Consistant = False
                        ElseIf bom(0) = &HFE AndAlso bom(1) = &HFF Then
                            If Not DetectedEncoding = "UTF-16 and UCS-2" Then Consistant = False
                        ElseIf bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then
                            If Not DetectedEncoding = "UCS-4" Then Consistant = False
                        Else
                            ' A chunk without a byte order mark fits every encoding.
                        End If
                    End If
                End While
            End If
        Catch ex As Exception
            Console.[Error].WriteLine("ERROR: " + ex.Message)
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
        Return Consistant
    End Function

    Public Shared Sub ConvertEncoding(filePath As String, enc As Encoding)

        Dim sr As New StreamReader(filePath)
        ' The target drops the last four characters of the path, such as .txt, then adds an
        ' underscore, enc.EncodingName and .txt, so notes.txt becomes notes_ followed by the name
        ' and .txt. True appends to an existing file instead of replacing it.
        Dim sw As New StreamWriter(filePath.Substring(0, filePath.Length - 4) & "_" + enc.EncodingName & ".txt", True, enc)
        Dim line As [String] = ""
        Using sw
            ' Lines are rewritten one by one, so the output always ends with a newline and uses
            ' the writer's line ending in place of the source's.
            While InlineAssignHelper(line, sr.ReadLine()) IsNot Nothing
                sw.WriteLine(line)
            End While
        End Using
        sr.Close()

    End Sub

    ''' <summary>
    ''' Assigns and returns the value, so the loop can read a line and test it for Nothing in one
    ''' condition.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

#End Region ' convert encoding 

End Class
