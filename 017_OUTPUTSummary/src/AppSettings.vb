' Stores and reads string settings as key/value entries in an XML file under the documents path,
' with a copy beside the application and a .bak copy as fallbacks for reading. Writes go through
' clsXmlBuilder under one shared lock. Each successful write restarts a 100-second timer, and when
' it fires the documents file is copied to the backup, so a burst of writes leads to a single
' backup. Values can be stored as Base64 of their UTF-16 bytes.
Imports System.Timers
Imports System.Runtime.CompilerServices
Imports OUTPUT___Summary.TB.SystemMain
Imports OUTPUT___Summary.TB.FileSystem

Public Class AppSettings

    Public Shared fiLocal As IO.FileInfo = New IO.FileInfo(String.Concat(AppPath(), "IsolatedSettings.xml"))
    Public Shared fiDocuments As IO.FileInfo = New IO.FileInfo(String.Concat(DocumentPath(), "IsolatedSettings.xml"))

    Private Shared WithEvents _TmrSaveBackup As Timers.Timer

    Private Shared cXml As clsXmlBuilder = New clsXmlBuilder

    Private Shared ReadOnly FileLock As New Object

    Private Shared ReadOnly Property TmrSaveBackup As Timers.Timer
        Get
            If _TmrSaveBackup Is Nothing Then
                _TmrSaveBackup = New Timers.Timer
                ' The interval is in milliseconds, so this is 100 seconds.
                _TmrSaveBackup.Interval = 100 * 1000
            End If
            Return _TmrSaveBackup
        End Get
    End Property

    Private Shared ReadOnly Property fiBackup As IO.FileInfo
        Get
            Try
                ' This gives the same folder and base name with a .bak extension. If the documents
                ' path cannot be resolved, the fallback is a relative file in the current
                ' directory.
                Return New IO.FileInfo(IO.Path.Combine(AppSettings.fiDocuments.Directory.FullName, IO.Path.GetFileNameWithoutExtension(AppSettings.fiDocuments.Name) & ".bak"))
            Catch ex As Exception
                Return New IO.FileInfo("unnamed.bak")
            End Try
        End Get
    End Property

    Public Shared Sub StoreSetting(Key As String, Value As String)
        StoreSetting(Key, Value, False)
    End Sub
    ''' <summary>
    ''' A failed write is retried once. The documents file is first deleted and recreated empty,
    ''' then control jumps back. That jump leaves the SyncLock, which releases the lock until the
    ''' next pass takes it again.
    ''' </summary>
    Public Shared Sub StoreSetting(Key As String, Value As String, Encoded As Boolean)
        Dim RepeatIfFails As Boolean = True

repeat:
        If fiDocuments.Directory.Exists = False Then
            CreateDirectories(fiDocuments.Directory)
        End If
        Dim Success As Boolean
        SyncLock FileLock
        Try
            Dim StoredValue As String = Value
            If Value IsNot Nothing AndAlso Encoded Then
                ' A Nothing value is passed on as is, even when Encoded is set.
                StoredValue = Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(Value))
            End If
            Success = cXml.Modify(fiDocuments.FullName, "IsolatedSettings", "Basic", Key, StoredValue)
        Catch ex As Exception
            Success = False
        End Try

        If Success = False Then
            If RepeatIfFails Then
                RepeatIfFails = False
                fiDocuments.Refresh()
                If fiDocuments.Exists Then
                    fiDocuments.Delete()
                End If
                cXml.StartSaveSettings(fiDocuments.FullName, False)
                cXml.EndSaveSettings(fiDocuments.FullName)
                GoTo repeat
            End If
        End If
        End SyncLock

        If Success Then
            ' Stopping and then starting resets the countdown, so the backup runs 100 s after the
            ' last successful write.
            TmrSaveBackup.Stop()
            TmrSaveBackup.Start()
        Else
            ' The pending backup is cancelled, so the .bak is not refreshed from a file that just
            ' failed to take the write.
            If _TmrSaveBackup IsNot Nothing Then _TmrSaveBackup.Stop()
        End If
    End Sub

    Public Shared Function TryToRestoreSetting(Key As String, ByRef Value As String) As Boolean
        Return TryToRestoreSetting(Key, Value, False)
    End Function
    ''' <summary>
    ''' Value is both the default and the result. If no store defines the key, Value keeps its
    ''' incoming content, and that content is still Base64-decoded when Encoded is set. The return
    ''' value tells whether any store defined the key.
    ''' </summary>
    Public Shared Function TryToRestoreSetting(Key As String, ByRef Value As String, Encoded As Boolean) As Boolean
        Dim Defined As Boolean
        Dim Result As String = Value

        Dim Document As IO.FileInfo = fiDocuments

        fiLocal.Refresh()
        fiDocuments.Refresh()
        ' For example, a 5-byte documents file counts as empty, so the local file is read instead.
        If fiLocal.Exists And (Not fiDocuments.Exists OrElse fiDocuments.Length < 10) Then
            Document = fiLocal
        End If

        Defined = cXml.ReadSingleValue(Document.FullName, "IsolatedSettings", "Basic", Key, Result)

        ' A key that is defined but empty also falls through to the backup.
        If Defined = False Or String.IsNullOrEmpty(Result) Then
            fiBackup.Refresh()
            If fiBackup.Exists Then
                If cXml.ReadSingleValue(fiBackup.FullName, "IsolatedSettings", "Basic", Key, Result) Then
                    Defined = True
                End If
            End If
        End If

        If Defined Then Value = Result
        If Value IsNot Nothing Then
            If Encoded Then
                Try
                    ' If the text is not valid Base64, the exception is swallowed and Value stays
                    ' undecoded.
                    Value = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(Value))
                Catch ex As Exception

                End Try
            End If
        End If

        Return Defined
    End Function

    Public Shared Sub StoreBackup()
        Try
            SyncLock FileLock
                ' The copy holds the same lock as StoreSetting, so it never copies a half-written
                ' file. Any copy failure is ignored.
                My.Computer.FileSystem.CopyFile(fiDocuments.FullName, fiBackup.FullName, True)
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub _TmrSaveBackup_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _TmrSaveBackup.Elapsed
        Try
            _TmrSaveBackup.Stop()
            StoreBackup()
        Catch ex As Exception

        End Try
    End Sub
End Class
