' Runs one copy of a single source file to a single destination through ProcessFileCopy and
' reports the outcome as Completed or Failed, each carrying the FileInfo pair given to the
' constructor. Copying begins only in StartNow, which the constructor calls or the caller calls
' later.
Imports System.IO

Public Class Copy
    Private WithEvents xCopy As vXCopy.ProcessFileCopy
    Public _fiSrc As System.IO.FileInfo = Nothing
    Public _fiDst As System.IO.FileInfo = Nothing


    Public Event Completed(ByVal sender As Object, ByVal fiSrc As FileInfo, ByVal fiDst As FileInfo)
    Public Event Failed(ByVal sender As Object, ByVal fiSrc As FileInfo, ByVal fiDst As FileInfo)

    Sub New(ByVal fiSrc As System.IO.FileInfo, ByVal fiDst As System.IO.FileInfo, ByVal StartCopy As Boolean)
        _fiSrc = fiSrc
        _fiDst = fiDst
        ' The copy starts only after xCopy is assigned, so its handlers are attached.
        xCopy = New vXCopy.ProcessFileCopy(fiSrc, fiDst, False)
        If StartCopy Then StartNow()
    End Sub
    ''' <summary>
    ''' The worker was built without the flag, so it is passed on here; StartCopy starts a
    ''' background thread and returns at once.
    ''' </summary>
    Public Sub StartNow()
        xCopy.AllowWriteAttributes = _AllowWriteAttributes
        xCopy.StartCopy()
    End Sub

    ''' <summary>
    ''' Runs on the copy thread; Failed may fire more than once for one copy, and together with
    ''' Completed when that thread is interrupted.
    ''' </summary>
    Private Sub xCopy_EventfileErrorToProcess(ByVal sender As Object, ByVal e As vXCopy.FileToProcess) Handles xCopy.EventfileErrorToProcess
        RaiseEvent Failed(Me, _fiSrc, _fiDst)
    End Sub

    Private Sub xCopy_FileCompleted(ByVal sender As Object, ByVal e As vXCopy.FileToProcess) Handles xCopy.FileCompleted
        RaiseEvent Completed(Me, _fiSrc, _fiDst)
    End Sub

    Private _AllowWriteAttributes As Boolean = False
    Public Property AllowWriteAttributes() As Boolean
        Get
            Return _AllowWriteAttributes
        End Get
        Set(value As Boolean)
            If _AllowWriteAttributes <> value Then
                If Not xCopy Is Nothing Then
                    xCopy.AllowWriteAttributes = value
                End If
                _AllowWriteAttributes = value
            End If
        End Set
    End Property


End Class
