' Keeps string settings as key/value entries in an XML file under the documents path. Reads fall
' back to a copy in the application path and to a .bak file beside the documents file.
' StoreSetting writes under FileLock and, after each success, restarts a 100-second timer whose
' Elapsed handler copies the documents file to the backup, so the backup trails the last write.
' Encoded values are stored as Base64 of UTF-16 bytes and decoded the same way when read.
Imports MAINInterface.TB.FileSystem
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Timers
Imports MAINInterface.TB.SystemMain

''' <summary>
''' Stellt die Settings zentral über eine Klasse bereit
''' </summary>
''' <remarks></remarks>
Public Class AppSettings

    Public Shared fiLocal As New FileInfo(modSystem.AppPath & "IsolatedSettings.xml")
    Public Shared fiDocuments As New FileInfo(modSystem.DocumentPath & "IsolatedSettings.xml")


    ''' <summary>
    ''' Created lazily by TmrSaveBackup; code that only needs to stop it reads this field, so no
    ''' timer is created just to be stopped.
    ''' </summary>
    Private Shared WithEvents _TmrSaveBackup As Timer
    Private Shared ReadOnly Property TmrSaveBackup As Timer
        Get
            If _TmrSaveBackup Is Nothing Then
                _TmrSaveBackup = New Timer()
                ' 100000 ms, so the backup copy runs 100 seconds after the timer was last
                ' restarted.
                _TmrSaveBackup.Interval = 100000
            End If

            Return _TmrSaveBackup
        End Get
    End Property
    Private Shared cXml As New clsXmlBuilder
    ''' <summary>
    ''' Serializes settings writes and the backup copy; reads do not take this lock.
    ''' </summary>
    Private Shared ReadOnly FileLock As New Object


    ''' <summary>
    ''' Built anew on each access from the documents file's folder and base name, giving
    ''' IsolatedSettings.bak beside it; if that throws, a relative unnamed.bak is used.
    ''' </summary>
    Private Shared ReadOnly Property fiBackup As FileInfo
        Get
            Try
                Return New FileInfo(System.IO.Path.Combine(fiDocuments.Directory.FullName, System.IO.Path.GetFileNameWithoutExtension(fiDocuments.Name) & ".bak"))

            Catch ex As Exception

                Return New FileInfo("unnamed.bak")

            End Try

        End Get
    End Property

    Public Shared Sub StoreSetting(Key As String, Value As String)
        StoreSetting(Key, Value, False)
    End Sub

    Public Shared Sub StoreSetting(Key As String, Value As String, Encoded As Boolean)
        Dim TryToCreate As Boolean = True
        Dim Worked As Boolean

        ' Runs at most twice: the second attempt follows recreating a file that holds no XML, or
        ' retries an existing one.
        SyncLock FileLock
        Do
            ' A missing folder is created before each attempt so Modify has somewhere to write the
            ' file.
            If fiDocuments.Directory.Exists = False Then CreateDirectories(fiDocuments.Directory)

            Try
                If Value IsNot Nothing AndAlso Encoded Then
                    Value = Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(Value))
                End If

                Worked = cXml.Modify(fiDocuments.FullName, "IsolatedSettings", "Basic", Key, Value)

            Catch ex As Exception
                Worked = False
            End Try

            If Worked Then
                Exit Do

            ElseIf TryToCreate Then
                ' Rewriting the file discards every other stored key, so only a file that is no
                ' XML document is rewritten.
                TryToCreate = False
                fiDocuments.Refresh()

                ' A file that still parses as XML is kept and Modify is tried once more. A parse
                ' failure deletes the file so it can be recreated. Other errors, such as denied
                ' access, retry without deleting.
                If fiDocuments.Exists Then
                    Try
                        Dim LDoc As New XmlDocument
                        LDoc.Load(fiDocuments.FullName)
                        Continue Do
                    Catch ex As XmlException
                        fiDocuments.Delete()
                    Catch ex As Exception
                        Continue Do
                    End Try
                End If


                ' Reached when the file is missing or was just deleted; the builder writes a new
                ' file and the loop then tries Modify again.
                cXml.StartSaveSettings(fiDocuments.FullName, False)
                cXml.EndSaveSettings(fiDocuments.FullName)

            Else
                ' A second failure ends the loop with Worked False.
                Exit Do

            End If


        Loop
        End SyncLock


        ' Restarting rather than only starting means a burst of writes produces one backup, 100 s
        ' after the last of them.
        If Worked Then
            'Backup erzeugen bsp Bakefile
            TmrSaveBackup.Stop()
            TmrSaveBackup.Start()

        Else
            ' On failure any pending backup is cancelled, so the backup is not replaced by a file
            ' whose write failed.
            If _TmrSaveBackup IsNot Nothing Then _TmrSaveBackup.Stop()

        End If


    End Sub

    Public Shared Function TryToRestoreSetting(Key As String, ByRef Value As String) As Boolean
        Return TryToRestoreSetting(Key, Value, False)
    End Function
    Public Shared Function TryToRestoreSetting(Key As String, ByRef Value As String, Encoded As Boolean) As Boolean
        Dim Worked As Boolean

        ' tmp starts as the caller's Value, and Value is assigned only when a read succeeds.
        Dim tmp As String = Value
        Dim fiSource As FileInfo = fiDocuments


        fiLocal.Refresh()
        fiDocuments.Refresh()
        ' The application-path copy is read only when the documents file is missing or shorter
        ' than 10 bytes; a 5-byte file, for example, switches the source.
        If fiLocal.Exists And (fiDocuments.Exists = False OrElse fiDocuments.Length < 10) Then
            fiSource = fiLocal
        End If


        Worked = cXml.ReadSingleValue(fiSource.FullName, "IsolatedSettings", "Basic", Key, tmp)

        ' A failed or empty result falls back to the backup. If the backup read also fails but the
        ' first read succeeded, Worked stays True.
        If Not Worked Or String.IsNullOrEmpty(tmp) Then
            fiBackup.Refresh()

            If fiBackup.Exists Then

                If cXml.ReadSingleValue(fiBackup.FullName, "IsolatedSettings", "Basic", Key, tmp) Then
                    Worked = True
                End If
            End If
        End If


        If Worked Then
            Value = tmp
        End If


        ' Decoding runs even when nothing was read, so the caller's incoming value is decoded too;
        ' invalid Base64 leaves Value unchanged.
        If Value IsNot Nothing AndAlso Encoded Then
            Try
                Value = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(Value))
            Catch ex As Exception

            End Try
        End If

        Return Worked

    End Function

    Public Shared Sub StoreBackup()
        Try
            SyncLock FileLock
                ' Overwrites any older backup; errors such as a missing source file are swallowed.
                My.Computer.FileSystem.CopyFile(fiDocuments.FullName, fiBackup.FullName, True)
            End SyncLock

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Elapsed fires on a thread-pool thread. The timer is stopped first so it fires once per
    ''' restart, and FileLock in StoreBackup keeps the copy from overlapping a write.
    ''' </summary>
    Private Shared Sub _TmrSaveBackup_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _TmrSaveBackup.Elapsed
        Try
            _TmrSaveBackup.Stop()
            StoreBackup()

        Catch ex As Exception

        End Try


    End Sub

End Class
