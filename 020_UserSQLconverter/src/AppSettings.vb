' Keeps string settings in one XML file under the document path via a shared XML builder. Values
' can be stored as Base64 of their UTF-16 bytes and decoded on read with the same flag. A failed
' write rebuilds the file and retries once.
Imports User_SQL_converter.TB.FileSystem
Imports System.Text

Public Class AppSettings
    Private Shared fi As New IO.FileInfo(TB.SystemMain.DocumentPath & "IsolatedSettings.xml")
    Private Shared cXml As New clsXmlBuilder

    Overloads Shared Sub StoreSetting(ByVal Key As String, ByVal Value As String)
        StoreSetting(Key, Value, False)
    End Sub
    Overloads Shared Sub StoreSetting(ByVal Key As String, ByVal Value As String, ByVal Encoded As Boolean)
        ' If the first write fails or throws, the file is deleted, recreated through
        ' StartSaveSettings and EndSaveSettings, and the write is retried; a second failure exits
        ' silently.
        Dim FirstRun As Boolean = True
        Do
            If Not fi.Directory.Exists Then CreateDirectories(fi.Directory)
            Dim result As Boolean
            Try
                Dim storedValue As String = Value
                If storedValue IsNot Nothing Then
                    If Encoded Then
                        storedValue = Convert.ToBase64String(Encoding.Unicode.GetBytes(storedValue))
                    End If
                End If
                result = cXml.Modify(fi.FullName, "IsolatedSettings", "Basic", Key, storedValue)
            Catch ex As Exception
                result = False
            End Try
            If result OrElse Not FirstRun Then Exit Do
            FirstRun = False
            'Versuchen zu reparieren
            fi.Delete()
            cXml.StartSaveSettings(fi.FullName, False)
            cXml.EndSaveSettings(fi.FullName)
        Loop
    End Sub
    Overloads Shared Function TryToRestoreSetting(ByVal Key As String, ByRef Value As String) As Boolean
        Return TryToRestoreSetting(Key, Value, False)
    End Function
    Overloads Shared Function TryToRestoreSetting(ByVal Key As String, ByRef Value As String, ByVal Encoded As Boolean) As Boolean
        Dim result As Boolean
        ' Value is ByRef, so its incoming content stays as the default when the read fails.
        Dim bOut As String = Value
        result = cXml.ReadSingleValue(fi.FullName, "IsolatedSettings", "Basic", Key, bOut)
        If result Then Value = bOut
        ' Decoding applies even after a failed read; invalid Base64 is swallowed, leaving Value
        ' undecoded.
        If Value IsNot Nothing Then
            If Encoded Then
                Try
                    Value = Encoding.Unicode.GetString(Convert.FromBase64String(Value))
                Catch ex As Exception

                End Try
            End If
        End If
        Return result
    End Function
End Class
