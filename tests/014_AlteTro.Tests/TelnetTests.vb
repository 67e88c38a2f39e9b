' Drives clsTelnet against a TcpListener on the loopback address, with the test acting as the
' server by writing raw telnet bytes and reading the client's replies. Connect runs before
' AcceptTcpClient, and Receive is started after the accept so that negotiation replies and
' DataAvailable events flow. Each test ends with Disconnect and Stop in a Finally block, so the
' socket and port are released even when an assertion fails.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' clsTelnet against a telnet server on 127.0.0.1: it answers the server's option negotiation
''' (TERMINAL-TYPE), delivers plain data and sends typed text.
''' </summary>
Public Class TelnetTests

    ''' <summary>
    ''' A network read may return fewer bytes than asked for, so it loops until n bytes have
    ''' arrived; if the peer closes first, the rest of the buffer stays zero and the caller's
    ''' comparison fails.
    ''' </summary>
    Private Shared Function ReadExactly(s As NetworkStream, n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got As Integer = 0
        Do While got < n
            Dim r As Integer = s.Read(buf, got, n - got)
            If r = 0 Then Exit Do
            got += r
        Loop
        Return buf
    End Function

    <Fact>
    Public Sub Telnet_NegotiatesTerminalType_ReceivesAndSends()
        ' Port 0 lets the system choose a free port, which is then read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim received As New Text.StringBuilder
        Dim gotHello As New Threading.ManualResetEvent(False)
        Dim t As New clsTelnet
        ' DataAvailable may fire on another thread and in pieces, so text is gathered under a lock
        ' and the event is set only once the whole word is in.
        AddHandler t.DataAvailable, Sub(sender, e)
                                        SyncLock received
                                            received.Append(e.Data)
                                            If received.ToString.Contains("hello") Then gotHello.Set()
                                        End SyncLock
                                    End Sub
        Try
            t.TerminalType = "vt100"
            t.Connect("127.0.0.1", port)
            Using server As TcpClient = listener.AcceptTcpClient()
                ' Without the timeout, a missing reply would block ReadExactly forever instead of
                ' failing the test.
                server.ReceiveTimeout = 5000
                Dim s As NetworkStream = server.GetStream
                t.Receive()

                ' IAC DO TERMINAL-TYPE -> IAC WILL TERMINAL-TYPE
                s.Write(New Byte() {255, 253, 24}, 0, 3)
                Assert.Equal(New Byte() {255, 251, 24}, ReadExactly(s, 3))

                ' IAC SB TERMINAL-TYPE SEND IAC SE -> IAC SB TERMINAL-TYPE IS "vt100" IAC SE
                s.Write(New Byte() {255, 250, 24, 1, 255, 240}, 0, 6)
                Dim expected As New List(Of Byte) From {255, 250, 24, 0}
                expected.AddRange(Encoding.ASCII.GetBytes("vt100"))
                expected.AddRange({255, 240})
                Assert.Equal(expected.ToArray, ReadExactly(s, expected.Count))

                ' An option the client does not support is refused: IAC DO 99 -> IAC WONT 99
                s.Write(New Byte() {255, 253, 99}, 0, 3)
                Assert.Equal(New Byte() {255, 252, 99}, ReadExactly(s, 3))

                s.Write(Encoding.ASCII.GetBytes("hello"), 0, 5)
                Assert.True(gotHello.WaitOne(5000), "no data from the server")

                ' One byte per character; Transpose doubles the IAC byte.
                t.Send("ab" & ChrW(255), True)
                Assert.Equal(New Byte() {97, 98, 255, 255}, ReadExactly(s, 4))
            End Using
        Finally
            t.Disconnect()
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Telnet_NegotiationAndTextInOnePacket_OnlyTextArrives()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim received As New Text.StringBuilder
        Dim gotText As New Threading.ManualResetEvent(False)
        Dim t As New clsTelnet
        AddHandler t.DataAvailable, Sub(sender, e)
                                        SyncLock received
                                            received.Append(e.Data)
                                            ' Seven characters are expected, "login:" plus one
                                            ' more; the three negotiation bytes written with them
                                            ' must not reach the event.
                                            If received.Length >= 7 Then gotText.Set()
                                        End SyncLock
                                    End Sub
        Try
            t.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
            Using server As TcpClient = listener.AcceptTcpClient()
                t.Receive()
                ' IAC DO TERMINAL-TYPE, "login:" and 0xE9 (é) in one write
                Dim b As Byte() = {255, 253, 24, 108, 111, 103, 105, 110, 58, 233}
                server.GetStream.Write(b, 0, b.Length)
                Assert.True(gotText.WaitOne(5000), "no data from the server")
                ' The byte 233 arrives as the character with code 233, so bytes above 127 map one
                ' to one to characters rather than being decoded as UTF-8.
                Assert.Equal("login:" & ChrW(233), received.ToString)
            End Using
        Finally
            t.Disconnect()
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Telnet_ConnectRefused_ReturnsAtOnceWithoutTimeoutError()
        ' A port that was just free: nothing listens there, so the connect is refused.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        ' Starting and stopping a listener yields a port that was free a moment ago and now
        ' refuses connections.
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim errors As New List(Of String)
        Dim t As New clsTelnet
        AddHandler t.ErrorEvent, Sub(sender, e)
                                     SyncLock errors
                                         errors.Add(e.Message)
                                     End SyncLock
                                 End Sub
        Dim sw = Stopwatch.StartNew
        Try
            t.Connect("127.0.0.1", port)
        Finally
            t.Disconnect()
        End Try
        sw.Stop()
        ' A refused connect must report at least one error and return within 3 s, and none of the
        ' reported messages may carry the [1001] tag.
        Assert.True(sw.ElapsedMilliseconds < 3000, "Connect blocked " & sw.ElapsedMilliseconds & " ms")
        SyncLock errors
            Assert.NotEmpty(errors)
            Assert.DoesNotContain(errors, Function(m) m.Contains("[1001]"))
        End SyncLock
    End Sub

End Class
