' Runs a Telnet client over an IPv4 TCP socket with Begin/End asynchronous calls; protocol
' handling is inherited from TelnetProtocolHandler. Connect blocks on connectDone until
' ConnectCallback signals or the wait times out, and Write blocks the same way on sendDone, which
' SendCallback sets. Receive starts a loop: each ReceiveCallback passes the bytes through
' InputFeed and Negotiate, raises DataAvailable and issues the next read. Failures are reported
' through ErrorEvent, often after Disconnect.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Windows.Threading
Imports AlteTro.TB.Web

''' <summary>
''' TelnetArgs
''' </summary>
Public Class TelnetArgs

    Public Property Ip() As String
    Public Property Port() As Integer
    Public Property Instance As clsTelnet

End Class

''' <summary>
''' clsTelnet
''' </summary>
Public Class clsTelnet : Inherits TelnetProtocolHandler

    ''' <summary>
    ''' Wait limit in milliseconds for both connect and send: 60 * 100 = 6000 ms, or six seconds.
    ''' </summary>
    Dim MaximumWaitTime As System.Int32 = 60 * 100

#Region "Events"
    Public Event ErrorEvent(ByVal sender As Object, ByVal e As Exception)
    Public Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DataAvailable(ByVal sender As Object, ByVal e As TelnetDataAvailableEventArgs)
#End Region

#Region "Properties"
    ''' <summary>
    ''' Each operation resets its event before it starts, and the callback sets it on success or
    ''' failure, so a wait ends when the current attempt finishes.
    ''' </summary>
    Private connectDone As New ManualResetEvent(False)
    Private sendDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Stays Nothing until Connect runs, and Connected reads it without a check, so Connected
    ''' requires a prior Connect.
    ''' </summary>
    Private socket As System.Net.Sockets.Socket = Nothing
    Protected m_hostname As String
    Protected m_port As Int32

    Public Property Hostname() As String
        Get
            Return m_hostname
        End Get
        Set(ByVal value As String)
            m_hostname = value
        End Set
    End Property

    Public Property Port() As Int32
        Get
            Return m_port
        End Get

        Set(ByVal value As Int32)
            ' A zero or negative port keeps the previous value and is reported through ErrorEvent;
            ' the setter does not throw.
            If value > 0 Then
                m_port = value
            Else
                RaiseEvent ErrorEvent(Me, New ArgumentException("Port number must be greater than 0.", "Port"))
            End If
        End Set
    End Property

    Public WriteOnly Property TerminalWidth As Int32

        Set(ByVal value As Int32)
            windowSize.Width = value
        End Set
    End Property

    Public WriteOnly Property TerminalHeight As Int32
        Set(ByVal value As Int32)
            windowSize.Height = value
        End Set
    End Property

    Public WriteOnly Property TerminalType As String
        Set(ByVal value As String)
            MyBase.terminalType = value
        End Set
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            Return socket.Connected
        End Get
    End Property

#End Region

#Region "Socket"

    ''' <summary>
    ''' Connects to the configured host and port.
    ''' </summary>
    Public Overloads Sub Connect()
        Me.Connect(Me.m_hostname, Me.m_port)
    End Sub

    ''' <summary>
    ''' Connects to the host on the specified port.
    ''' </summary>
    ''' <param name="host">Server to connect to</param>
    ''' <param name="portNumber">Port to connect on</param>
    Public Overloads Sub Connect(ByVal host As String, ByVal portNumber As Int32)

        Try

            ' IPAddress.Parse must accept the text that modWeb.IpAddress returns. Any exception
            ' here reaches the Catch, which disconnects and rethrows.
            Dim Addr As IPAddress = IPAddress.Parse(TB.Web.modWeb.IpAddress(host, True))
            Dim ipe As New IPEndPoint(Addr, portNumber)
            socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Hostname = host
            Port = portNumber

            ' Resetting first stops a Set left over from an earlier attempt from ending this wait
            ' at once.
            connectDone.Reset()
            socket.BeginConnect(ipe, New AsyncCallback(AddressOf ConnectCallback), socket)

            ' ConnectCallback also sets the event on failure, after it has raised ErrorEvent, so
            ' True means only that the attempt finished.
            If connectDone.WaitOne(Me.MaximumWaitTime) Then
                Me.Reset()
            Else

                ' When 6000 ms pass without a callback, the socket is closed and a timeout error
                ' is raised, and Connect returns normally.
                Me.Disconnect()
                RaiseEvent ErrorEvent(Me, New ApplicationException("#Error [1001] Timout while connecting to the device. " & host & ":" & portNumber))

            End If

        Catch

            Disconnect()
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Text becomes one byte per character. Any exception disconnects and is reported through
    ''' ErrorEvent, not thrown.
    ''' </summary>
    Public Overloads Sub Send(ByVal cmd As String, ByVal TransposeDataForProtocol As Boolean)

        Try

            ' ISO-8859-1: one byte per character, as on the serial side.
            Dim b As Byte() = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(cmd)

            If TransposeDataForProtocol = True Then
                Me.Transpose(b)
            Else
                Me.Write(b)
            End If

        Catch ex As Exception

            Me.Disconnect()
            RaiseEvent ErrorEvent(Me, New ApplicationException("#Error [1082] writing to socket.", ex))

        End Try

    End Sub

    ''' <summary>
    ''' Starts reading incoming data
    ''' from the socket.
    ''' </summary>
    Public Overloads Sub Receive()
        ' Requires Connect first; with socket still Nothing, the private Receive fails and reports
        ' error [72].
        Me.Receive(socket)
    End Sub

    ''' <summary>
    ''' Disconnects from the remote host.
    ''' </summary>
    Public Overloads Sub Disconnect()
        ' Disconnected is raised only for a socket that was still connected; an unconnected socket
        ' is just closed, and with no socket nothing happens.
        If (Not (socket Is Nothing)) AndAlso socket.Connected Then
            socket.Shutdown(SocketShutdown.Both)
            socket.Close()
            RaiseEvent Disconnected(Me, New EventArgs)
        ElseIf Not (socket Is Nothing) Then
            socket.Close()
        End If
    End Sub

    ''' <summary>
    ''' When the socket is not connected, nothing is sent and sendDone is not reset, so the wait
    ''' returns at once if an earlier send set it. If none did, it runs the full 6000 ms and raises
    ''' error [182].
    ''' </summary>
    Protected Overrides Sub Write(ByVal b As Byte())
        If socket.Connected Then
            sendDone.Reset()
            Me.Send(socket, b)
        End If

        If Not sendDone.WaitOne(Me.MaximumWaitTime) Then
            RaiseEvent ErrorEvent(Me, New ApplicationException("#Error [182] Timout while writing to the device. "))
        End If
    End Sub

#Region "Async Callback"

    Private Sub ConnectCallback(ByVal ar As IAsyncResult)

        Dim client As System.Net.Sockets.Socket = Nothing

        Try

            client = CType(ar.AsyncState, Socket)
            client.EndConnect(ar)
            connectDone.Set()

        Catch ex As Exception

            Me.Disconnect()
            Dim MsgBoxText As String = "Unable to connect" & vbCrLf
            Try
                If String.IsNullOrEmpty(ex.Message) = False Then
                    MsgBoxText = ex.Message
                End If
            Catch ex2 As Exception
            End Try

            RaiseEvent ErrorEvent(Me, New ApplicationException(MsgBoxText, ex))
            ' Setting the event after reporting lets Connect stop waiting instead of running into
            ' the timeout.
            connectDone.Set()

        End Try

    End Sub

    Private Overloads Sub Receive(ByVal client As System.Net.Sockets.Socket)

        Try

            Dim state As TelnetState = New TelnetState
            state.WorkSocket = client
            client.BeginReceive(state.Buffer, 0, 256, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), state)

        Catch ex As Exception

            Me.Disconnect()
            RaiseEvent ErrorEvent(Me, New ApplicationException("Error [72] reading from socket.", ex))

        End Try

    End Sub

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)

        Try

            Dim state As TelnetState = CType(ar.AsyncState, TelnetState)
            Dim client As Socket = state.WorkSocket
            Dim bytesRead As Int32 = client.EndReceive(ar)

            ' Zero bytes means the remote side closed the connection, so the loop ends with
            ' Disconnect. An exception also ends it, since no new read is issued.
            If (bytesRead > 0) Then

                Me.InputFeed(state.Buffer, bytesRead)
                Dim n As Int32 = Me.Negotiate(state.Buffer)
                ' Raised on the socket thread with the data bytes Negotiate left, one character per byte.
                If n > 0 Then RaiseEvent DataAvailable(Me, New TelnetDataAvailableEventArgs(Encoding.GetEncoding("ISO-8859-1").GetString(state.Buffer, 0, n)))
                ' The next read starts only after the DataAvailable handlers return, so slow
                ' handlers delay reception, and the reused buffer is not overwritten while they
                ' run.
                client.BeginReceive(state.Buffer, 0, 256, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), state)

            Else

                Me.Disconnect()

            End If

        Catch ex As Exception

            RaiseEvent ErrorEvent(Me, New ApplicationException("Error [89] reading from socket.", ex))

        End Try

    End Sub

    Private Overloads Sub Send(ByVal client As Socket, ByVal byteData As Byte())
        client.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, New AsyncCallback(AddressOf SendCallback), client)
    End Sub

    Private Sub SendCallback(ByVal ar As IAsyncResult)

        ' Retrieve the socket from the state object.
        Dim client As Socket = CType(ar.AsyncState, Socket)

        ' Complete sending the data to the remote device.
        Try
            Dim bytesSent As Int32 = client.EndSend(ar)
        Catch ex As Exception
            RaiseEvent ErrorEvent(Me, New ApplicationException("#Error [1082] writing to socket.", ex))
        End Try
        ' sendDone is set even when EndSend fails, so Write returns right after the error is
        ' reported instead of waiting out the timeout.
        sendDone.Set()

    End Sub

#End Region
#End Region

#Region "TelnetProtocolHandler"

    ''' <summary>
    ''' Left empty, so echo changes and end-of-record notices from the protocol handler have no
    ''' effect here.
    ''' </summary>
    Protected Overrides Sub SetLocalEcho(ByVal echo As Boolean)

    End Sub

    Protected Overrides Sub NotifyEndOfRecord()

    End Sub

#End Region

#Region "IDisposable"

    Public Sub Close()
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Closes the connection to the remote host.
    ''' </summary>
    Public Overloads Sub Dispose()
        GC.SuppressFinalize(Me)
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Closes the connection to the remote host.
    ''' </summary>
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Close and Dispose disconnect through this path; the finalizer passes False and so does
        ' nothing.
        If disposing Then
            Me.Disconnect()
        End If
    End Sub

    Protected Overrides Sub Finalize()
        Me.Dispose(False)
    End Sub

#End Region

End Class
