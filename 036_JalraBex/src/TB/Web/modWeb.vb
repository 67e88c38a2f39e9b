' Web and network helpers: entity-style escaping, readers that fetch a page or file over HTTP, FTP
' or from disk, and lookups of the MAC address, DNS addresses and a downloaded proxy list.
' ReadWebSite, ReadBrowser and ReadExternalIp all rely on ReadFileFromWebSite. That method routes
' file URIs and backslash paths to disk and other input to an HTTP request, so each text result is
' decoded from those bytes. GetProxyIps chains GetProxyNames into IpAddress. LastMacAddress and
' LastProxies hold the first non-empty MAC address and proxy list for all later calls.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading.Thread
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports JalraBex.TB.String

Namespace TB.Web
Public Module modWeb
    ''' <summary>
    ''' Stays Nothing until an adapter with a hardware address is found. After that, GetMacAddress
    ''' returns it without scanning again.
    ''' </summary>
    Private LastMacAddress As String = Nothing
    ''' <summary>
    ''' Only a non-empty list counts as cached, so an empty result makes GetProxyNames download the
    ''' page again.
    ''' </summary>
    Private LastProxies As List(Of String) = Nothing
    ''' <summary>
    ''' translates all html string to http readable text
    ''' </summary>
    ''' <param name="s">Text to convert</param>
    Public Function HtmlUrlEncode(ByVal s As String) As String
        ' & is replaced first, so the entity ampersands that later lines insert are not escaped
        ' twice: "a<b" becomes "a&lt;b". Spaces become "%20", while ">" is left unchanged.
        Dim ret As New System.Text.StringBuilder(s)
        ret = ret.Replace("&", "&amp;")
        ret = ret.Replace("<", "&lt;")
        ret = ret.Replace("""", "&quot;")
        ret = ret.Replace("'", "&#39;")
        ret = ret.Replace(" ", "%20")
        ret = ret.Replace("ä", "&auml;")
        ret = ret.Replace("ü", "&uuml;")
        ret = ret.Replace("ö", "&ouml;")
        ret = ret.Replace("ß", "&szlig;")
        ret = ret.Replace("Ä", "&Auml;")
        ret = ret.Replace("Ü", "&Uuml;")
        ret = ret.Replace("Ö", "&Ouml;")
        Return ret.ToString
    End Function

    ''' <summary>
    ''' translates http text to normal string again ;)
    ''' </summary>
    Public Function HtmlUrlDecode(ByVal s As String) As String
        ' "&amp;" is handled last, so "&amp;lt;" becomes "&lt;" rather than "<".
        Dim ret As New System.Text.StringBuilder(s)
        ret = ret.Replace("&lt;", "<")
        ret = ret.Replace("&quot;", """")
        ret = ret.Replace("&#39;", "'")
        ret = ret.Replace("%20", " ")
        ret = ret.Replace("&auml;", "ä")
        ret = ret.Replace("&uuml;", "ü")
        ret = ret.Replace("&ouml;", "ö")
        ret = ret.Replace("&szlig;", "ß")
        ret = ret.Replace("&Auml;", "Ä")
        ret = ret.Replace("&Uuml;", "Ü")
        ret = ret.Replace("&Ouml;", "Ö")
        ret = ret.Replace("&amp;", "&")
        Return ret.ToString
    End Function

    ''' <summary>
    ''' Liest den aktuellen Benutzernamen from www.sample-host.example
    ''' </summary>	
    Function ReadExternalUserName() As String
        Dim ret As String
        ' The WinForms WebBrowser control has to be created on an STA thread. The page's
        ' DocumentText is the result, and an exception during loading returns "".
        Dim wb As New System.Windows.Forms.WebBrowser
        Dim start As DateTime = Now

        Try
            wb.Navigate("http://www.sample-host.example/static/username.aspx")
            Application.DoEvents()
            ' Pumps messages until the control reports a URL and is no longer busy, or until 5
            ' seconds pass. On a timeout, the partial DocumentText is returned.
            While True
                If Now.Subtract(start).TotalSeconds > 5 Then Exit While
                If Not (wb.Url Is Nothing OrElse wb.IsBusy) Then Exit While
                System.Threading.Thread.Sleep(10)
                Application.DoEvents()
            End While
        Catch ex As Exception
            Return ""
        End Try

        ret = wb.DocumentText
        wb.Dispose()
        wb = Nothing

        Return ret
    End Function
    ''' <summary>
    ''' Liest den UserAgent from http://www.sample-host.example/static/browser.aspx
    ''' </summary>	
    Function ReadBrowser() As String
        ' Returns the page body, or "" when the download fails, as ReadWebSite does.
        Return ReadWebSite("http://www.sample-host.example/static/browser.aspx")
    End Function
    ''' <summary>
    ''' Liest die aktuelle externe IP von http://www.device-portal.example/static/site/ip.aspx aus
    ''' </summary>
    Public Function ReadExternalIp(ByVal StoreIpOnServer As Boolean, ByVal QueryText As String) As String
        ' StoreIpOnServer only chooses autorefresh=1 or 0, and the computer name is sent as the
        ' password value. QueryText is appended as given, so it must already be valid query-string
        ' text.
        If StoreIpOnServer Then
            Return ReadWebSite("http://www.device-portal.example/static/site/ip.aspx?autorefresh=1&password=" & My.Computer.Name & "&q=" & QueryText)
        Else
            Return ReadWebSite("http://www.device-portal.example/static/site/ip.aspx?autorefresh=0&password=" & My.Computer.Name & "&q=" & QueryText)
        End If
    End Function
    ''' <summary>
    ''' Liest die aktuelle externe IP von http://www.device-portal.example/static/site/ip.aspx aus
    ''' </summary>
    Public Function ReadExternalIp() As String
        Return ReadExternalIp(False, "")
    End Function

    ''' <summary>
    ''' Liest eine Site from einem Ftp-Server (als Text)
    ''' </summary>
	Public Function ReadFileFromFtp(ByVal Url As String, ByVal UserName As String, ByVal Password As String, ByVal enc As System.Text.Encoding) As String
		' A failed transfer gives "" instead of Nothing.
		Dim ret = ReadFileFromFtp(Url, UserName, Password)
		If ret Is Nothing Then Return ""
		Return enc.GetString(ret)
	End Function

    ''' <summary>
    ''' Liest eine Site from einem Ftp-Server (als Bytes)
    ''' </summary>
    Public Function ReadFileFromFtp(ByVal Url As String, ByVal UserName As String, ByVal Password As String) As Byte()
        Dim ftpRequest As FtpWebRequest
        Dim ftpResponse As System.Net.WebResponse = Nothing
        Dim tr As Stream = Nothing  'System.IO.Stream
        Dim i_BytesRead As Integer
        Try

            ' The result of WebRequest.Create is assigned to an FtpWebRequest, so a URL with
            ' another scheme throws here. That exception is caught, written to the Debug output
            ' and ends in Nothing.
            ftpRequest = WebRequest.Create(New Uri(Url))
            ftpRequest.Credentials = New System.Net.NetworkCredential(UserName, Password)
            ftpResponse = ftpRequest.GetResponse()
            tr = ftpResponse.GetResponseStream()

            Dim buffer(4096) As Byte
            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream()
            ' Loops until Read returns 0, because a single Read can return fewer than 4096 bytes.
            Do
                i_BytesRead = tr.Read(buffer, 0, 4096)
                If i_BytesRead > 0 Then
                    ms.Write(buffer, 0, i_BytesRead)
                End If
            Loop While i_BytesRead > 0
            Return ms.ToArray()
        Catch Err As Exception
            System.Diagnostics.Debug.WriteLine("modTb:modWeb:ReadFileFromFtp:" & Err.Message & " url=" & Url)
        Finally
            ' The stream and the response are closed in separate Try blocks, so one failing close
            ' does not skip the other.
            Try
                If Not tr Is Nothing Then
                    tr.Close()
                End If
            Catch ex As Exception

            End Try
            Try
                If Not ftpResponse Is Nothing Then
                    ftpResponse.Close()
                End If
            Catch ex As Exception

            End Try
        End Try
		Return Nothing
    End Function


    ''' <summary>
    ''' Ließt eine Webseite aus
    ''' </summary>
    ''' <param name="Url">Die Adresse der Webseite</param>
    ''' <returns>Der Quellcode der Seite</returns>
    Public Function ReadWebSite(ByVal Url As String) As String
        Return ReadWebSite(Url, System.Text.Encoding.UTF8)
    End Function
    ''' <summary>
    ''' Ließt eine Webseite aus
    ''' </summary>
    ''' <param name="Url">Die Adresse der Webseite</param>
    ''' <returns>Der Quellcode der Seite</returns>
	Public Function ReadWebSite(ByVal Url As String, ByVal enc As System.Text.Encoding) As String
		Dim bytes = ReadFileFromWebSite(Url)
		If bytes Is Nothing Then Return ""
		Dim ret = enc.GetString(bytes)
		' Everything from the first NUL character on is dropped: "ab" & NUL & "cd" gives "ab".
		If ret.Contains(vbNullChar) Then ret = ret.Substring(0, ret.IndexOf(ControlChars.NullChar))
		Return ret
	End Function

    ''' <summary>
    ''' Schreibt die Inhalte in die Datei und gibt den bisherigen und den neuen Inhalt zurück
    ''' </summary>
    ''' <param name="FileName">Dateiname</param>
    ''' <param name="Content">Inhalt</param>
    ''' <returns>Bisheriger und neuer Inhalt als ASCII-Bytes</returns>
    Public Function ReadFileFromWebSite(ByVal FileName As String, ByVal Content As String) As Byte()
        Dim StrPath As String = FileName
        ' A name containing "&" or "?" is redirected to ReadFileFromHardDisk.txt beside it. For
        ' example, "C:\data\q?a=1" uses "C:\data\ReadFileFromHardDisk.txt".
        If FileName.Contains("&") Or FileName.Contains("?") Then
            If FileName.Contains("\") Then StrPath = FileName.Substring(0, FileName.LastIndexOf("\"))
            StrPath = StrPath.TrimEnd("\"c) & "\"
            FileName = IO.Path.Combine(StrPath, "ReadFileFromHardDisk.txt")
        End If

        Dim oldcontent As String = ""
        ' The old text is read as UTF-16 and then overwritten with Content. The return holds old
        ' followed by new as ASCII: old "abc" with Content "x" returns the bytes of "abcx", and
        ' non-ASCII characters become "?".
        If IO.File.Exists(FileName) Then oldcontent = My.Computer.FileSystem.ReadAllText(FileName, System.Text.Encoding.Unicode)
        My.Computer.FileSystem.WriteAllText(FileName, Content, False, System.Text.Encoding.Unicode)

        Return System.Text.Encoding.ASCII.GetBytes(oldcontent & Content)
    End Function

    ''' <summary>
    ''' Liest eine FileContentStr From der Festplatte
    ''' </summary>
    ''' <param name="FileName">Pfad der Url</param>
    ''' <returns>ByteArray der Datei</returns>
    Public Function ReadFileWithoutLock(ByVal FileName As String, Optional ByVal BufferSize As Integer = 4096) As Byte()
        Dim btBuffer(BufferSize) As Byte
        ' FileShare.ReadWrite allows reading a file another process is writing. A missing file
        ' throws to the caller, because nothing here catches it.
        Dim fs As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim btByteRead As Integer
        Do
            btByteRead = fs.Read(btBuffer, 0, BufferSize)
            If btByteRead > 0 Then ms.Write(btBuffer, 0, btByteRead)
        Loop While btByteRead > 0
        fs.Close()
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Liest eine Datei from dem Netz oder from der Festplatte aus
    ''' </summary>
    ''' <param name="URL">Pfad oder Url der Datei</param>
    ''' <returns>ByteArray der Datei</returns>
    Public Function ReadFileFromWebSite(ByVal URL As String) As Byte()
        ' Taken for file URIs and for strings that contain a backslash but no forward slash. An
        ' existing local file is read without locking it; otherwise the URL itself is passed as
        ' Content to the overload above.
        If URL.StartsWith(System.Uri.UriSchemeFile) OrElse (URL.Contains("/") OrElse Not URL.Contains("\")) = False Then
            Dim localpath As String = New System.Uri(URL).LocalPath
            If IO.File.Exists(localpath) Then Return ReadFileWithoutLock(localpath)
            Return ReadFileFromWebSite(localpath, URL)
        End If
        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim responseStream As Stream = Nothing  'System.IO.Stream
        Dim i_BytesRead As Integer
        Try
            ' Non-HTTP URLs fail the conversion to HttpWebRequest, and HTTP error statuses throw
            ' from GetResponse. Both are caught and logged, and the method returns Nothing.
            httpRequest = WebRequest.Create(URL)
            httpResponse = CType(httpRequest.GetResponse, HttpWebResponse)
            responseStream = httpResponse.GetResponseStream()

            Dim buffer(4096) As Byte
            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream()
            Do
                i_BytesRead = responseStream.Read(buffer, 0, 4096)
                If i_BytesRead > 0 Then ms.Write(buffer, 0, i_BytesRead)
            Loop While i_BytesRead > 0
            Return ms.ToArray()
        Catch Err As Exception
            System.Diagnostics.Debug.WriteLine("modTb:modWeb:ReadFileFromWebSite:" & Err.Message & " url=" & URL)
        Finally
            Try
                If Not responseStream Is Nothing Then responseStream.Close()
            Catch ex As Exception

            End Try
            Try
                If Not httpResponse Is Nothing Then httpResponse.Close()
            Catch ex As Exception

            End Try
        End Try
		Return Nothing
    End Function

    Public Function ReadFileFromWebSite_Old(ByVal Url As String) As Byte()
        Dim ret As New List(Of Char)
        Dim response As WebResponse = Nothing
        Dim reader As StreamReader = Nothing
        Try
            ' Characters are decoded as UTF-8 and re-encoded with Encoding.Default at the end.
            ' After an error, the characters gathered so far are still returned, as an empty array
            ' at worst.
            Dim BufferLength = 1024
            Dim request As WebRequest = WebRequest.Create(Url)
            response = request.GetResponse
            reader = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)

            While True
                If reader.EndOfStream Then Exit While
                Dim buffer(BufferLength - 1) As Char
                Dim count As Integer = reader.Read(buffer, 0, buffer.Length)
                ' Only count characters are copied, so a short last read adds no NUL padding.
                For i = 0 To count - 1
                    ret.Add(buffer(i))
                Next
            End While

            request = Nothing
            reader.Dispose()
            reader = Nothing
        Catch ex As Exception
            Debug.WriteLine("error in modTB:ReadWebSite: " & ex.Message & " url=" & Url)
        Finally
            If reader IsNot Nothing Then reader.Dispose()
            If response IsNot Nothing Then response.Close()
        End Try
        Dim enc = System.Text.Encoding.Default
        Return enc.GetBytes(ret.ToArray)
    End Function

    ''' <summary>
    ''' Ermittelt die Mac-Adresse der ersten Netzwerkkarte (meist WLan)
    ''' </summary>
    Public Function GetMacAddress() As String
        ' The first adapter, in GetAllNetworkInterfaces order, with a non-empty physical address
        ' wins and is cached. If none has one, "" is returned uncached.
        If LastMacAddress IsNot Nothing Then Return LastMacAddress
        Dim computerProperties = IPGlobalProperties.GetIPGlobalProperties()
        Dim nics = NetworkInterface.GetAllNetworkInterfaces()
        If nics Is Nothing OrElse nics.Length <= 0 Then Return ""
        For Each adapter As NetworkInterface In nics
            Dim properties = adapter.GetIPProperties()
            Dim p = adapter.GetPhysicalAddress
            Dim bys() As Byte = p.GetAddressBytes
            Dim strMac As String = ""
            For i = 0 To bys.Length - 1
                ' "X2" pads each byte to two digits, so bytes 00 1A 2B give "001A2B" and different
                ' addresses produce different strings.
                strMac &= bys(i).ToString("X2")
            Next
            If Not String.IsNullOrEmpty(strMac.Trim) Then
                LastMacAddress = strMac
                Return strMac
            End If
        Next
        Return ""
    End Function

    Public Function GetProxyNames() As List(Of String)
        If LastProxies IsNot Nothing AndAlso LastProxies.Count > 0 Then Return LastProxies
        ' Non-greedy, so each match ends at the first "</a>". Without Singleline, anchors that
        ' span line breaks are not matched.
        Dim smarty As String = "<a (.+?)</a>"
        Dim objRegEx As New Regex(smarty)
        Dim ret As New List(Of String)()
        Dim client As New WebClient()
        Dim page = client.DownloadString("http://www.proxy4free.com/list/webproxy_rating1.html")
        For Each foundMatch As Match In objRegEx.Matches(page)
            If foundMatch.Groups(0).Value.Contains(".") And foundMatch.Groups(0).Value.Contains("http") And foundMatch.Groups(0).Value.Contains("href") Then
                Dim strProxy As String = foundMatch.Groups(1).Value
                ' The anchor text is narrowed with ExtractStringFromString using the href=" and
                ' closing quote markers. Trailing slashes are then removed before the name is
                ' stored.
                strProxy = ExtractStringFromString(strProxy, 0, "href=""", """")
                strProxy = strProxy.TrimEnd("/".ToCharArray)
                ret.Add(strProxy)
            End If
        Next
        LastProxies = ret
        Return ret
    End Function

    Public Function GetProxyIps() As List(Of String)
        Dim ret As New List(Of String)
        For Each proxy In GetProxyNames()
            Try
                proxy = IpAddress(proxy)
                If (Not String.IsNullOrEmpty(proxy)) AndAlso proxy <> "127.0.0.1" Then ret.Add(proxy)
            Catch ex As Exception

            End Try
        Next
        Return ret
    End Function

    Public Function IpAddress(ByVal HostName As String) As String
        Try
            Dim AllIps As New List(Of IPAddress)
            Dim ret As String = ""
            HostName = HostName.ToLower
            HostName = HostName.Replace("http://", "")
            HostName = HostName.Replace("https://", "")
            ' The search for "/" starts at index 1 and cuts the path off, so "host.example/x/y"
            ' resolves "host.example".
            If HostName.Contains("/") Then HostName = HostName.Substring(0, HostName.IndexOf("/", 1))
            AllIps.AddRange(Dns.GetHostAddresses(HostName))
            For i = 0 To AllIps.Count - 1
                If Not AllIps(i).ToString.Contains(":") Then
                    ret = AllIps(i).ToString
                    Exit For
                End If
            Next
            Return ret
        Catch ex As Exception
            Return "127.0.0.1"
        End Try
    End Function

    ''' <summary>
    ''' Resolves this computer's own host name and returns its first address without ":".
    ''' </summary>
    Public Function IpAddress() As String
        Return IpAddress(Dns.GetHostName)
    End Function

End Module
End Namespace
