' Downloads one URL over HTTP into memory in 4096-byte reads. It raises Progress as the percentage
' grows and raises FileDownloaded once at the end with the bytes gathered. A caller may set Abort
' during the loop, for example from a Progress handler, to stop reading early.
Imports System.IO
Imports System.Net


Public Class clsFileDownloader

    ' ##### Events #####

    Public Event Progress(ByVal Index As Integer, ByVal Url As String, ByVal Value As Single)
    Public Event FileDownloaded(ByVal Index As Integer, ByVal Url As String, ByVal Data() As Byte)

    ' ##### Properties #####

    Private _Abort As Boolean
    Public Property Abort() As Boolean
        Get
            Return _Abort
        End Get
        Set(ByVal value As Boolean)
            _Abort = value
        End Set
    End Property

    ' ##### Functions #####

    Public Sub ReadFileFromWebSite(ByVal Index As Integer, ByVal Url As String, ByVal FileSize As Long)
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse = Nothing
        Dim readStream As Stream = Nothing
        Dim Buffer() As Byte
        Dim BytesRead As Integer
        Dim CurPrcent As Integer
        Dim LastPrcent As Integer
        Dim wData As New MemoryStream
        ' Cleared on entry, so an Abort set before the call has no effect; only a set made while
        ' the loop runs stops it.
        _Abort = False
        Try
            request = CType(HttpWebRequest.Create(Url), HttpWebRequest)
            response = CType(request.GetResponse(), HttpWebResponse)
            readStream = response.GetResponseStream()
            ReDim Buffer(4096)
            Do
                If _Abort Then Exit Do
                BytesRead = readStream.Read(Buffer, 0, 4096)
                If BytesRead > 0 Then
                    wData.Write(Buffer, 0, BytesRead)
                End If

                ' The percentage of the expected size, rounded to Integer: 2048 of 8192 bytes
                ' gives 25. A FileSize of zero or less reports a fixed 50.
                If FileSize > 0 Then
                    CurPrcent = wData.Length / FileSize * 100
                Else
                    CurPrcent = 50
                End If

                ' Reports 0 and 100, and otherwise only jumps of two points or more since the last
                ' report; exceptions from handlers are ignored.
                If (CurPrcent = 0 Or CurPrcent = 100) Or (CurPrcent - LastPrcent > 1) Then
                    Try
                        RaiseEvent Progress(Index, Url, CurPrcent)
                    Catch ex As Exception
                    End Try
                    LastPrcent = CurPrcent
                End If
            Loop While BytesRead > 0
        Catch ex As Exception
        Finally
            If readStream IsNot Nothing Then readStream.Close()
            If response IsNot Nothing Then response.Close()
        End Try
        ' Raised after the Finally whether reading ended normally, by Abort or by a swallowed
        ' error, with whatever bytes were read.
        RaiseEvent FileDownloaded(Index, Url, wData.ToArray)
    End Sub

End Class
