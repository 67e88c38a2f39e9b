' Stand-in for the telnet protocol handler base class that 014_AlteTro's clsTelnet inherits; written
' from clsTelnet's calls (InputFeed, Negotiate, Transpose, Reset, windowSize, terminalType and the
' overridable Write / SetLocalEcho / NotifyEndOfRecord). A small working telnet option negotiation
' (RFC 854/855): ECHO, SUPPRESS-GO-AHEAD, TERMINAL-TYPE (RFC 1091), END-OF-RECORD and NAWS (RFC 1073);
' every other option is refused.

Imports System.Net.Sockets

''' <summary>Receive state of one socket read: the socket and its buffer.</summary>
Public Class TelnetState
    Public Const BufferSize As Integer = 256
    Public WorkSocket As Socket = Nothing
    Public Buffer(BufferSize - 1) As Byte
End Class

''' <summary>
''' Telnet protocol filter. Received bytes go in with InputFeed; Negotiate answers the commands among
''' them through Write and copies the plain data bytes into the caller's buffer. Transpose escapes
''' outgoing data (IAC doubled) and writes it.
''' </summary>
Public MustInherit Class TelnetProtocolHandler

    Public Const IAC As Byte = 255, DONT As Byte = 254, [DO] As Byte = 253, WONT As Byte = 252, WILL As Byte = 251
    Public Const SB As Byte = 250, SE As Byte = 240, EOR As Byte = 239
    Public Const OPT_ECHO As Byte = 1, OPT_SGA As Byte = 3, OPT_TTYPE As Byte = 24, OPT_EOR As Byte = 25, OPT_NAWS As Byte = 31
    Public Const TTYPE_IS As Byte = 0, TTYPE_SEND As Byte = 1

    ''' <summary>Window size sent for NAWS (columns x rows).</summary>
    Protected windowSize As New System.Drawing.Size(80, 24)
    ''' <summary>Terminal type sent for TERMINAL-TYPE.</summary>
    Protected terminalType As String = "dumb"

    Private Enum ParseState
        Data
        Iac
        Command
        SubOption
        SubData
        SubIac
    End Enum

    Private ReadOnly _Input As New List(Of Byte)
    Private _State As ParseState = ParseState.Data
    Private _Command As Byte
    Private _SubOption As Byte
    Private ReadOnly _SubData As New List(Of Byte)
    ''' <summary>Options this side has agreed to do (WILL sent) and the remote side to do (DO sent).</summary>
    Private ReadOnly _LocalOn As New HashSet(Of Byte)
    Private ReadOnly _RemoteOn As New HashSet(Of Byte)

    Protected MustOverride Sub Write(ByVal b As Byte())
    Protected MustOverride Sub SetLocalEcho(ByVal echo As Boolean)
    Protected MustOverride Sub NotifyEndOfRecord()

    ''' <summary>Forgets buffered input and every negotiated option.</summary>
    Public Sub Reset()
        SyncLock _Input
            _Input.Clear()
            _State = ParseState.Data
            _SubData.Clear()
            _LocalOn.Clear()
            _RemoteOn.Clear()
        End SyncLock
    End Sub

    ''' <summary>Adds the first Count received bytes to the input waiting for Negotiate.</summary>
    Public Sub InputFeed(ByVal b As Byte(), ByVal Count As Integer)
        SyncLock _Input
            For i As Integer = 0 To Count - 1
                _Input.Add(b(i))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Works through the fed input: answers telnet commands and copies data bytes into nbuf.
    ''' Returns the number of data bytes copied, or -1 when no input was waiting.
    ''' </summary>
    Public Function Negotiate(ByVal nbuf As Byte()) As Integer
        SyncLock _Input
            If _Input.Count = 0 Then Return -1
            Dim n As Integer = 0
            Dim used As Integer = 0
            Do While used < _Input.Count AndAlso n < nbuf.Length
                Dim b As Byte = _Input(used)
                used += 1
                Select Case _State
                    Case ParseState.Data
                        If b = IAC Then _State = ParseState.Iac Else nbuf(n) = b : n += 1
                    Case ParseState.Iac
                        Select Case b
                            Case IAC
                                nbuf(n) = b : n += 1
                                _State = ParseState.Data
                            Case WILL, WONT, [DO], DONT
                                _Command = b
                                _State = ParseState.Command
                            Case SB
                                _State = ParseState.SubOption
                            Case EOR
                                NotifyEndOfRecord()
                                _State = ParseState.Data
                            Case Else
                                _State = ParseState.Data
                        End Select
                    Case ParseState.Command
                        HandleOption(_Command, b)
                        _State = ParseState.Data
                    Case ParseState.SubOption
                        _SubOption = b
                        _SubData.Clear()
                        _State = ParseState.SubData
                    Case ParseState.SubData
                        If b = IAC Then _State = ParseState.SubIac Else _SubData.Add(b)
                    Case ParseState.SubIac
                        If b = SE Then
                            HandleSubOption(_SubOption, _SubData.ToArray)
                            _State = ParseState.Data
                        Else
                            _SubData.Add(b)
                            _State = ParseState.SubData
                        End If
                End Select
            Loop
            _Input.RemoveRange(0, used)
            Return n
        End SyncLock
    End Function

    ''' <summary>Escapes the data for the telnet stream (IAC doubled) and writes it.</summary>
    Public Sub Transpose(ByVal buf As Byte())
        Dim o As New List(Of Byte)(buf.Length)
        For Each b As Byte In buf
            o.Add(b)
            If b = IAC Then o.Add(IAC)
        Next
        Write(o.ToArray)
    End Sub

    Private Sub SendCommand(ByVal Command As Byte, ByVal [Option] As Byte)
        Write(New Byte() {IAC, Command, [Option]})
    End Sub

    Private Sub HandleOption(ByVal Command As Byte, ByVal [Option] As Byte)
        Select Case Command
            Case WILL
                If [Option] = OPT_ECHO OrElse [Option] = OPT_SGA OrElse [Option] = OPT_EOR Then
                    If _RemoteOn.Add([Option]) Then
                        SendCommand([DO], [Option])
                        If [Option] = OPT_ECHO Then SetLocalEcho(False)
                    End If
                Else
                    SendCommand(DONT, [Option])
                End If
            Case WONT
                If _RemoteOn.Remove([Option]) Then
                    SendCommand(DONT, [Option])
                    If [Option] = OPT_ECHO Then SetLocalEcho(True)
                End If
            Case [DO]
                If [Option] = OPT_TTYPE OrElse [Option] = OPT_NAWS OrElse [Option] = OPT_SGA Then
                    If _LocalOn.Add([Option]) Then SendCommand(WILL, [Option])
                    If [Option] = OPT_NAWS Then SendWindowSize()
                Else
                    SendCommand(WONT, [Option])
                End If
            Case DONT
                If _LocalOn.Remove([Option]) Then SendCommand(WONT, [Option])
        End Select
    End Sub

    Private Sub HandleSubOption(ByVal [Option] As Byte, ByVal Data As Byte())
        If [Option] = OPT_TTYPE AndAlso Data.Length > 0 AndAlso Data(0) = TTYPE_SEND Then
            Dim o As New List(Of Byte) From {IAC, SB, OPT_TTYPE, TTYPE_IS}
            o.AddRange(System.Text.Encoding.ASCII.GetBytes(If(terminalType, "dumb")))
            o.AddRange(New Byte() {IAC, SE})
            Write(o.ToArray)
        End If
    End Sub

    Private Sub SendWindowSize()
        Dim o As New List(Of Byte) From {IAC, SB, OPT_NAWS}
        For Each v As Integer In {windowSize.Width, windowSize.Height}
            Dim hi As Byte = CByte((v >> 8) And &HFF), lo As Byte = CByte(v And &HFF)
            o.Add(hi) : If hi = IAC Then o.Add(IAC)
            o.Add(lo) : If lo = IAC Then o.Add(IAC)
        Next
        o.AddRange(New Byte() {IAC, SE})
        Write(o.ToArray)
    End Sub

End Class
