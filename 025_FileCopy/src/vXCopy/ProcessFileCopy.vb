Imports System.IO
Imports System.Threading


Namespace vXCopy
''' <summary>
''' Copies one file on its own background thread and reports each stage through the events below.
''' bAppend and bFileCompleted are only ever set to True, so a second ProcessFile call on the same
''' instance starts with the values left by the first.
''' </summary>
Class ProcessFileCopy
    Inherits CmdLineSettingLib

#Region "Definitions"        'Defines the variable in the class 
    ''' <summary>
    ''' The same object is passed to every event, so handlers see each update made to it during the
    ''' copy.
    ''' </summary>
    Friend fileToProcess As FileToProcess = Nothing    'Defines the new File to to process Object (FileToProcess) 
    'Defines the event variable to communicate a File added to the Copy Queue (FileToProcess) 
    Friend Event EventfileCreatedToProcess As EventHandler(Of FileToProcess)
    'Defines the event variable to communicate the item status (FileToProcess) 
    Friend Event EventfileToProcess As EventHandler(Of FileToProcess)
    'Defines the event variable to communicate an error copy (FileToProcess) 
    Friend Event EventfileErrorToProcess As EventHandler(Of FileToProcess)
    'Defines the event variable to communicate the status copy (FileToProcess) 
    Friend Event EventfileProcessStatusToProcess As EventHandler(Of FileToProcess)
    'Defines the event variable to communicate the completed copy (FileToProcess) 
    Friend Event FileCompleted As EventHandler(Of FileToProcess)

    Friend fileAttributes As FileAttributes
    Private bAppend As Boolean = False
    Private nStartOffset As Long = 0
    Private nbyte As Long = 0
    Private sStatus As String = ""
    ''' <summary>
    ''' nRow is never assigned, so ItemNumber is always set to 0.
    ''' </summary>
    Private nRow As Integer = 0
    Friend copyFileThread As System.Threading.Thread = Nothing
    Private ThreadNumber As Integer = 0
    Private bFileCompleted As Boolean = False
    Private _AllowWriteAttributes As Boolean
    ''' <summary>
    ''' Guards the ProcessStatus and BytesCopied updates made inside the copy loop.
    ''' </summary>
    Private ReadOnly stateLock As Object = New Object
#End Region

#Region "Properties"
    Public Property AllowWriteAttributes() As Boolean
        Get
            Return _AllowWriteAttributes
        End Get
        Set(value As Boolean)
            _AllowWriteAttributes = value
        End Set
    End Property

#End Region

#Region "New"        'Defines the new class (when started) 
    ''' <summary>
    ''' Does not start the thread. StartCopy must be called separately.
    ''' </summary>
    Friend Sub New(ByVal newFileToProcess As FileToProcess, ThreadNumber As Integer)        'Defines the new class (when started) 
        Me.fileToProcess = newFileToProcess        'Set The FileToProcess 
        Me.ThreadNumber = ThreadNumber
    End Sub

    ''' <summary>
    ''' When StartCopy is True, the thread starts before this constructor returns.
    ''' AllowWriteAttributes is still False at that point.
    ''' </summary>
    Friend Sub New(ByVal fiSrc As System.IO.FileInfo, ByVal fiDst As System.IO.FileInfo, StartCopy As Boolean)        'Defines the new class (when started) 
        fileToProcess = New FileToProcess        'Set The FileToProcess 
        fileToProcess.fromFile = fiSrc.FullName
        fileToProcess.fromFolder = fiSrc.DirectoryName
        fileToProcess.destFile = fiDst.FullName
        fileToProcess.destFolder = fiDst.DirectoryName
        If StartCopy Then Me.StartCopy()
    End Sub

#End Region

#Region "Procedures"
    ''' <summary>
    ''' Writes the source's creation and last-write times (UTC) onto the destination. Its attributes
    ''' are first reset to Normal. The source attributes are written back only when bComplete and
    ''' AllowWriteAttributes are both True. Any exception is swallowed, so the steps after a failing
    ''' one are skipped without notice.
    ''' </summary>
    Friend Sub SetFileAttributes(ByVal bComplete As Boolean)
        Dim fiSrc As System.IO.FileInfo = Nothing
        Dim fiDst As System.IO.FileInfo = Nothing
        Try
            fiSrc = New System.IO.FileInfo(fileToProcess.fromFile)
            fiDst = New System.IO.FileInfo(fileToProcess.destFile)
            ' While bComplete is False, the destination's last access time gets this fixed value.
            ' When bComplete is True, it gets the source's last access time instead.
            Dim sourceLastAccessTime As DateTime = New DateTime(1980, 2, 1, 23, 59, 59)
            Dim sourceCreationTime As DateTime = fiSrc.CreationTimeUtc
            Dim sourceWriteTime As DateTime = fiSrc.LastWriteTimeUtc
            ' Read from the source before the destination is reset to Normal. The value is kept in
            ' the field for the final step.
            fileAttributes = File.GetAttributes(fileToProcess.fromFile)    'Read The file Attributes of the Source file 

            File.SetAttributes(fileToProcess.destFile, FileAttributes.Normal)
            ' set the Last Access to 1 February 1980
            If bComplete Then sourceLastAccessTime = fiSrc.LastAccessTimeUtc
            File.SetLastAccessTimeUtc(fiDst.FullName, sourceLastAccessTime)

            File.SetCreationTimeUtc(fiDst.FullName, sourceCreationTime)
            File.SetLastWriteTimeUtc(fiDst.FullName, sourceWriteTime)

            If bComplete And AllowWriteAttributes Then
                File.SetAttributes(fileToProcess.destFile, fileAttributes)
            End If
        Catch ex As Exception
        End Try
    End Sub        'Copy The file Attributes to the Destination file 


    Friend Sub StartCopy()
        ' ProcessFile takes a state argument, so this uses the parameterized thread start. Start()
        ' with no argument passes Nothing.
        copyFileThread = New Thread(AddressOf Me.ProcessFile)        'Start the new Thread to process the file 
        copyFileThread.Name = New FileInfo(fileToProcess.fromFile).Name
        ' A background thread does not keep the process alive, so an unfinished copy stops when
        ' the application exits.
        copyFileThread.IsBackground = True
        copyFileThread.Start()        'Star the new Thread 
    End Sub

    ''' <summary>
    ''' The abort lands in ProcessFile's ThreadAbortException handler, which raises FileCompleted
    ''' even though the copy is unfinished.
    ''' </summary>
    Friend Sub Kill()        'Kill the thread 
        Try
            If copyFileThread.IsAlive Then
                copyFileThread.Abort()
            End If
        Catch ex As Exception

        Finally
            copyFileThread = Nothing
        End Try

    End Sub

#End Region

#Region "Copy file"
    ''' <summary>
    ''' Picks the chunk size from the file length. Examples: 500 bytes gives 500, 1500 gives 1024,
    ''' 5000 and 50,000 give 4096, 500,000 gives 8192, and 2,000,000 gives 16384. An empty file
    ''' gives 0.
    ''' </summary>
    Private Function GetChunkSize(ByVal FileSize As Long) As Integer
        Dim nReturn As Integer = 1024 * 4
        If FileSize >= 0 And FileSize < 1024 Then nReturn = CInt(FileSize)
        If FileSize >= 1024 And FileSize < 1024 * 2 Then nReturn = 1024 * 1
        If FileSize >= 10000 And FileSize < 100000 Then nReturn = 4096 * 1
        If FileSize >= 100000 And FileSize < 1000000 Then nReturn = 4096 * 2
        If FileSize >= 1000000 Then nReturn = 4096 * 4
        Return nReturn
    End Function
    ''' <summary>
    ''' Decides how to write the destination. If it is missing, a new file is created. If write
    ''' time, creation time and length all match, the file is opened for append with nothing left to
    ''' copy. If the times match and the destination is shorter, the copy resumes. If the times
    ''' match but anything else differs, the destination is truncated. If the destination is older
    ''' or newer, it is truncated.
    ''' </summary>
    Friend Sub ProcessFile(ByVal state As Object)
        Dim fsrFile As FileStream = Nothing
        Dim fswFile As FileStream = Nothing
        Dim fiFile As FileInfo = Nothing
        Dim fiFileDest As FileInfo = Nothing
        Dim SrcTime As TimeSpan
        Dim DstTime As TimeSpan
        Dim SrcCTime As TimeSpan
        Dim DstCTime As TimeSpan

        Dim ProcessStatus As Decimal
        Dim ChunkBuffer() As Byte

        Try
            'Open file from source and Dest 
            fsrFile = New FileStream(fileToProcess.fromFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            fiFile = New FileInfo(fileToProcess.fromFile)
            fiFileDest = New FileInfo(fileToProcess.destFile)

            UtilLibrary.CheckCreateFolder(fileToProcess.destFolder, False)
            Thread.Sleep(0)

            If fiFileDest.Exists Then

                SrcTime = New TimeSpan(fiFile.LastWriteTime.Ticks)
                DstTime = New TimeSpan(fiFileDest.LastWriteTime.Ticks)
                SrcCTime = New TimeSpan(fiFile.CreationTime.Ticks)
                DstCTime = New TimeSpan(fiFileDest.CreationTime.Ticks)


                If DstTime = SrcTime Then

                    If DstCTime = SrcCTime AndAlso fiFile.Length() = fiFileDest.Length Then
                        'Files have the same input date 
                        sStatus = "Same version"
                        bAppend = True
                        ' Append mode only allows seeking at or past the current end. Both seeks
                        ' go to the destination length, and the source seek starts reading where
                        ' the destination stops. Example: a 3000-byte destination of a 10,000-byte
                        ' source resumes at source byte 3000.
                        fswFile = New FileStream(fileToProcess.destFile, FileMode.Append, FileAccess.Write)
                        nStartOffset = fswFile.Length
                        ' -- set the position to read and write
                        fsrFile.Seek(fiFileDest.Length, SeekOrigin.Begin)
                        fswFile.Seek(fiFileDest.Length, SeekOrigin.Begin)
                        fileToProcess.ItemNumber = nRow
                        fileToProcess.ThreadID = Thread.CurrentThread.GetHashCode
                        fileToProcess.ItemStatus = sStatus
                        RaiseEvent EventfileToProcess(Me, fileToProcess)

                    ElseIf DstCTime = SrcCTime AndAlso fiFile.Length > fiFileDest.Length Then
                        'Dest file is incomplete 
                        sStatus = "Same Version (resume)"
                        bAppend = True
                        fswFile = New FileStream(fileToProcess.destFile, FileMode.Append, FileAccess.Write)
                        nStartOffset = fswFile.Length
                        fsrFile.Seek(fiFileDest.Length, SeekOrigin.Begin)
                        fswFile.Seek(fiFileDest.Length, SeekOrigin.Begin)
                        fileToProcess.ItemNumber = nRow
                        fileToProcess.ThreadID = Thread.CurrentThread.GetHashCode
                        fileToProcess.ItemStatus = sStatus
                        RaiseEvent EventfileToProcess(Me, fileToProcess)
                    Else
                        'Dest file differs 
                        sStatus = "New Version"
                        fiFileDest = Nothing
                        fswFile = New FileStream(fileToProcess.destFile, FileMode.Create, FileAccess.Write)
                        fileToProcess.ItemNumber = nRow
                        fileToProcess.ThreadID = Thread.CurrentThread.GetHashCode
                        fileToProcess.ItemStatus = sStatus
                        RaiseEvent EventfileToProcess(Me, fileToProcess)

                    End If
                End If

                ' Runs only when the write times differ, since equal times were handled above.
                If Not bAppend AndAlso DstTime <> SrcTime Then
                    'File is newer 
                    If DstTime < SrcTime Then
                        'File is newer 
                        sStatus = "New Version"
                        fiFileDest = Nothing
                        fswFile = New FileStream(fileToProcess.destFile, FileMode.Create, FileAccess.Write)
                        fileToProcess.ItemNumber = nRow
                        fileToProcess.ThreadID = Thread.CurrentThread.GetHashCode

                        fileToProcess.ItemStatus = sStatus
                        RaiseEvent EventfileToProcess(Me, fileToProcess)
                    Else
                        'File is older 
                        sStatus = "Older Version"
                        fswFile = New FileStream(fileToProcess.destFile, FileMode.Create, FileAccess.Write)
                        fileToProcess.ItemNumber = nRow
                        fileToProcess.ThreadID = Thread.CurrentThread.GetHashCode

                        fileToProcess.ItemStatus = sStatus
                        RaiseEvent EventfileToProcess(Me, fileToProcess)
                    End If
                End If
            Else
                'File not exist 
                sStatus = "New File"
                fiFileDest = Nothing
                ' CreateNew throws IOException if the file appeared after the Exists check. That
                ' path reports through the error event.
                fswFile = New FileStream(fileToProcess.destFile, FileMode.CreateNew, FileAccess.Write)
                fileToProcess.ItemNumber = nRow
                fileToProcess.ThreadID = Thread.CurrentThread.GetHashCode

                fileToProcess.ItemStatus = sStatus
            End If

            If fsrFile.CanRead Then
                ' Raised on every path, including "New File", which raises no earlier status
                ' event.
                RaiseEvent EventfileCreatedToProcess(Me, fileToProcess)

                ProcessStatus = 0
                nBufferSize = GetChunkSize(fsrFile.Length)
                ReDim ChunkBuffer(nBufferSize - 1)

                ' Starts at the existing destination length, so a resumed copy counts the bytes
                ' already there.
                fileToProcess.BytesCopied = fswFile.Length
                fileToProcess.StartCopyDateTime = Date.Now
                ' Copies full chunks while more than one chunk remains; the remainder is written
                ' below. Example: 10,000 bytes with 4096-byte chunks copies 8192 here and 1808
                ' after the loop. For an empty file the array is empty and the loop does not run.
                While fswFile.Position < fsrFile.Length - nBufferSize
                    Dim nRead As Integer = fsrFile.Read(ChunkBuffer, 0, nBufferSize)
                    If nRead = 0 Then Exit While
                    fswFile.Write(ChunkBuffer, 0, nRead)
                    nbyte = fsrFile.Length - fswFile.Position
                    ProcessStatus = (CDec(fswFile.Length) / fsrFile.Length) * 100
                    Monitor.Enter(stateLock)          ' this starts a block of code that uses locks
                    fileToProcess.ProcessStatus = ProcessStatus
                    fileToProcess.BytesCopied += nRead
                    Monitor.Exit(stateLock)     ' this ends a block of code that uses locks
                    ' Unlike the other events, this one passes Nothing as the sender.
                    RaiseEvent EventfileProcessStatusToProcess(Nothing, fileToProcess)
                End While
                nbyte = CInt(fsrFile.Length - fsrFile.Position)
                If nbyte <> 0 Then
                    nbyte = fsrFile.Read(ChunkBuffer, 0, nbyte)
                    fswFile.Write(ChunkBuffer, 0, nbyte)
                End If
                fswFile.Flush()
                nbyte = CInt(fsrFile.Length - fsrFile.Position)
                If fsrFile.Length > 0 Then
                    ProcessStatus = (CDec(fswFile.Length) / fsrFile.Length) * 100
                Else
                    ProcessStatus = 100
                End If
                fileToProcess.ItemStatus = "Completing..."
                ' Truncated to a whole percent, so 99.9 is reported as 99.
                fileToProcess.ProcessStatus = Convert.ToInt32(Math.Truncate(ProcessStatus))
                fileToProcess.BytesCopied = fswFile.Length
                RaiseEvent EventfileToProcess(Me, fileToProcess)
                fileToProcess.ItemStatus = "Completed"
                RaiseEvent EventfileToProcess(Me, fileToProcess)
                ' Set only after every byte is written. The Finally block passes it to
                ' SetFileAttributes to decide whether the source attributes are copied.
                bFileCompleted = True
            End If

        Catch ex As System.IO.IOException
            fileToProcess.ErrorStatus = ex.Message
            RaiseEvent EventfileErrorToProcess(Me, fileToProcess)

        Catch ex As Threading.ThreadAbortException
            ' The runtime rethrows the abort after this handler. Finally still runs, but the code
            ' after the Try block does not.
            RaiseEvent FileCompleted(Me, fileToProcess)

        Catch ex As Threading.ThreadInterruptedException
            ' An interrupt raises both FileCompleted and the error event.
            RaiseEvent FileCompleted(Me, fileToProcess)
            fileToProcess.ErrorStatus = ex.Message
            RaiseEvent EventfileErrorToProcess(Me, fileToProcess)

        Catch ex As System.Exception
            ' Swallows exceptions from error handlers so they cannot escape the thread.
            Try
                fileToProcess.ErrorStatus = ex.Message
                RaiseEvent EventfileErrorToProcess(Me, fileToProcess)
            Catch ex2 As Exception
            End Try
        Finally
            Try
                'Close the file 
                Try
                    ' Streams are closed before the timestamps are set, because writing and
                    ' closing the destination would otherwise change its last-write time
                    ' afterwards.
                    If Not fsrFile Is Nothing Then fsrFile.Close()
                    If Not fswFile Is Nothing Then fswFile.Flush()
                    fswFile.Close()
                Catch ex As Exception
                End Try
                Try
                    fiFileDest = New FileInfo(fileToProcess.destFile)
                    If Not fiFileDest Is Nothing Then SetFileAttributes(bFileCompleted)
                Catch ex As Exception

                End Try

            Catch ex As Exception
                fileToProcess.ErrorStatus = ex.Message
                RaiseEvent EventfileErrorToProcess(Me, fileToProcess)
            End Try
        End Try

        Try
            Thread.Sleep(10)
            SetFileAttributes(bFileCompleted)
        Catch ex As Exception
            fileToProcess.ErrorStatus = ex.Message
            RaiseEvent EventfileErrorToProcess(Me, fileToProcess)
        End Try
        ' Raised after the file is closed and its times and attributes are set. The abort and
        ' interrupt handlers raise it too, so it does not prove the file was fully copied.
        If bFileCompleted Then RaiseEvent FileCompleted(Me, fileToProcess)
    End Sub

#End Region
End Class
End Namespace
