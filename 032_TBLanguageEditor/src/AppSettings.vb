' Keeps string settings as key/value pairs under the "IsolatedSettings"/"Basic" section of one XML
' file in the document path, read and written through a shared clsXmlBuilder. Values can be stored
' as Base64 of their UTF-16 bytes and are decoded again on read.
Option Compare Text

Public Class AppSettings
    Private Shared fi As New IO.FileInfo(String.Concat(TB.SystemMain.modSystem.DocumentPath, "IsolatedSettings.xml"))
    Private Shared cXml As New clsXmlBuilder

    Public Shared Sub StoreSetting(ByVal Key As String, ByVal Value As String)
        StoreSetting(Key, Value, False)
    End Sub

    Public Shared Sub StoreSetting(ByVal Key As String, ByVal Value As String, ByVal Encoded As Boolean)
        ' On a failed or throwing write, the file is deleted, recreated empty and the write tried
        ' once more; a second failure is dropped silently.
        Dim _Retry As Boolean = True
TryToSaveSetting:
        If fi.Directory.Exists = False Then TB.FileSystem.modFileSystem.CreateDirectories(fi.Directory)
        Dim _Result As Boolean
        Try
            ' Checking _Retry stops the second attempt from encoding the already encoded value
            ' again.
            If Value IsNot Nothing AndAlso Encoded AndAlso _Retry Then Value = Convert.ToBase64String(Text.Encoding.Unicode.GetBytes(Value))
            _Result = cXml.Modify(fi.FullName, "IsolatedSettings", "Basic", Key, Value)
        Catch ex As Exception
            _Result = False
        End Try
        If _Result = False Then
            If _Retry = True Then
                _Retry = False
                fi.Delete()
                cXml.StartSaveSettings(fi.FullName, False)
                cXml.EndSaveSettings(fi.FullName)
                GoTo TryToSaveSetting
            End If
        End If
    End Sub

    Public Shared Function TryToRestoreSetting(ByVal Key As String, ByRef Value As String) As Boolean
        Return TryToRestoreSetting(Key, Value, False)
    End Function

    Public Shared Function TryToRestoreSetting(ByVal Key As String, ByRef Value As String, ByVal Encoded As Boolean) As Boolean
        ' Value on entry acts as the default and is kept when the key cannot be read. With Encoded
        ' it is still decoded, and text that is not valid Base64 stays unchanged because the
        ' exception is swallowed.
        Dim _Readvalue As String = Value
        Dim _Result = cXml.ReadSingleValue(fi.FullName, "IsolatedSettings", "Basic", Key, _Readvalue)
        If _Result = True Then
            Value = _Readvalue
        End If
        If Value IsNot Nothing AndAlso Encoded Then
            Try
                Value = Text.Encoding.Unicode.GetString(Convert.FromBase64String(Value))
            Catch ex As Exception
            End Try
        End If
        Return _Result
    End Function

End Class
