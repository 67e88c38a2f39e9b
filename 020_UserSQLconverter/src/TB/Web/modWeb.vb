' Gathers network facts for the program: the TCP ports being listened on, the first non-empty MAC
' address, host IPv4 addresses, and web-proxy names scraped from a public list page. It also
' fetches content over HTTP, FTP or the local file system. The MAC address and the proxy list are
' cached in module fields after a successful lookup, so later calls reuse them until the process
' ends. ReadWebSite and ReadExternalIp go through ReadFileFromWebSite, which sends file URIs and
' backslash paths to disk and everything else to WebRequest, while GetProxyIps feeds GetProxyNames
' into IpAddress. Most network failures are swallowed and come back as Nothing, "" or a loopback
' address.
Imports System.IO
Imports User_SQL_converter.TB.String
Imports System.Net.NetworkInformation
Imports System.Net
Imports System.Text

Namespace TB.Web
Public Module modWeb
    ''' <summary>
    ''' Cache filled by GetMacAddress; Nothing means no address has been found yet.
    ''' </summary>
    Private LastMacAddress As String = Nothing
    ''' <summary>
    ''' Cache filled by GetProxyNames; an empty list counts as not cached.
    ''' </summary>
    Private LastProxies As List(Of String) = Nothing

    Function GetOpenPorts() As String

        Dim properties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()
        Dim endpoints As IPEndPoint() = properties.GetActiveTcpListeners()
        Dim li = (From s In endpoints Select s.Port).ToList
        Dim count As Integer = 0

        ' Ports are collected as a semicolon-terminated list, e.g. "80;443;".
        GetOpenPorts = ""
        For Each p As Integer In li
            ' Prefixing ";" lets the first entry match as well: for "80;443;", testing 443
            ' searches ";80;443;" for ";443;". Ports reported by several listeners, such as IPv4
            ' and IPv6, are therefore added once.
            If (";" & GetOpenPorts).Contains(";" & p.ToString("0") & ";") = False Then
                GetOpenPorts = GetOpenPorts & p.ToString("0") & ";"
            End If
        Next
    End Function


    Function GetProxyNames() As List(Of String)

        ' Only a non-empty cached list is reused, so an empty result triggers a new download on
        ' the next call.
        If LastProxies IsNot Nothing Then
            If LastProxies.Count > 0 Then
                Return LastProxies
            End If
        End If

        ' The lazy match captures everything after "<a " up to the first closing tag, so each
        ' anchor is matched separately.
        Dim exp As String = "<a (.+?)</a>"
        Dim reg As New Text.RegularExpressions.Regex(exp)

        GetProxyNames = New List(Of String)
        Dim web As New System.Net.WebClient
        Dim str As String = web.DownloadString("http://www.proxy4free.com/list/webproxy_rating1.html")
        For Each m As Text.RegularExpressions.Match In reg.Matches(str)
            ' Keeps anchors whose whole match contains a dot, "http" and "href", i.e. absolute
            ' links; And evaluates all three tests.
            If m.Groups(0).Value.Contains(".") And m.Groups(0).Value.Contains("http") And m.Groups(0).Value.Contains("href") Then
                Dim s As String = m.Groups(1).Value
                ' Called with the href prefix and the closing quote as delimiters; trailing
                ' slashes are dropped afterwards so names with and without one compare equal.
                s = ExtractStringFromString(s, 0, "href=""", """")
                s = s.TrimEnd("/")
                GetProxyNames.Add(s)
            End If

        Next

        ' The list is stored even when empty, but the check at the top ignores an empty cache.
        LastProxies = GetProxyNames


    End Function


    Function GetProxyIps() As List(Of String)

        GetProxyIps = New List(Of String)
        For Each s As String In GetProxyNames()

            Try
                s = IpAddress(s)
                If String.IsNullOrEmpty(s) = False AndAlso s <> "127.0.0.1" Then
                    GetProxyIps.Add(s)
                End If

            Catch ex As Exception

            End Try

        Next

    End Function

    Function GetMacAddress() As String
        ' After one success the same address is returned for the rest of the process.
        If LastMacAddress IsNot Nothing Then
            Return LastMacAddress
        End If


        Dim properties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()


        Dim nics As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        If nics Is Nothing OrElse nics.Length <= 0 Then
            Return ""

        End If
        Dim sMacAddress As String

        ' Adapters are tried in the order GetAllNetworkInterfaces returns them, and the first with
        ' a non-empty physical address wins; bytes {&H0A, &HFF} become "0AFF". Adapters with no
        ' physical address produce "" and are skipped.
        For Each adapter As Net.NetworkInformation.NetworkInterface In nics
            Dim properties2 As IPInterfaceProperties = adapter.GetIPProperties()
            Dim address As Net.NetworkInformation.PhysicalAddress = adapter.GetPhysicalAddress()
            Dim bytes As Byte() = address.GetAddressBytes()

            sMacAddress = ""
            For i As Integer = 0 To bytes.Length - 1
                sMacAddress = sMacAddress & bytes(i).ToString("X2")
            Next

            ' When no adapter qualifies, nothing is cached and the search repeats on the next
            ' call.
            If String.IsNullOrEmpty(sMacAddress.Trim) = False Then
                LastMacAddress = sMacAddress
                Return sMacAddress
            End If
        Next

        Return ""
    End Function

    Function HtmlUrlEncode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder(s)

        ' "&" must be replaced first, otherwise the ampersands of the entities added later would
        ' be escaped again and "<" would end up as "&amp;lt;".
        sb.Replace("&", "&amp;")
        sb.Replace("<", "&lt;")
        sb.Replace("""", "&quot;")
        sb.Replace("'", "&#39;")

        ' Space becomes the URL form "%20" rather than an HTML entity; HtmlUrlDecode reverses
        ' exactly this set of replacements.
        sb.Replace(" ", "%20")
        sb.Replace("ä", "&auml;")
        sb.Replace("ü", "&uuml;")
        sb.Replace("ö", "&ouml;")
        sb.Replace("ß", "&szlig;")

        sb.Replace("Ä", "&Auml;")
        sb.Replace("Ü", "&Uuml;")
        sb.Replace("Ö", "&Ouml;")
        Return sb.ToString()
    End Function

    Function HtmlUrlDecode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder(s)

        ' Neither this method nor HtmlUrlEncode touches ">".
        sb.Replace("&lt;", "<")
        sb.Replace("&quot;", """")
        sb.Replace("&#39;", "'")

        sb.Replace("%20", " ")
        sb.Replace("&auml;", "ä")
        sb.Replace("&uuml;", "ü")
        sb.Replace("&ouml;", "ö")
        sb.Replace("&szlig;", "ß")

        sb.Replace("&Auml;", "Ä")
        sb.Replace("&Uuml;", "Ü")
        sb.Replace("&Ouml;", "Ö")
        ' "&amp;" is decoded last, so "&amp;lt;" yields "&lt;" rather than "<", mirroring the
        ' order used for encoding.
        sb.Replace("&amp;", "&")
        Return sb.ToString()
    End Function

    Function ReadExternalUserName() As String
        ' The WebBrowser control loads pages through the message loop, so DoEvents is pumped while
        ' waiting for the page.
        Dim wb As New System.Windows.Forms.WebBrowser
        Dim d As Date = Now
        Try
            wb.Navigate("http://www.productsite.example/static/username.aspx")
            System.Windows.Forms.Application.DoEvents()

            ' Polls every 10 ms for about 5 seconds until a URL is set and the browser is idle. On
            ' timeout, whatever document text exists is returned anyway.
            Do Until Now.Subtract(d).TotalSeconds > 5
                If wb.Url IsNot Nothing Then
                    If wb.IsBusy = False Then Exit Do
                End If
                System.Threading.Thread.Sleep(10)
                System.Windows.Forms.Application.DoEvents()
            Loop
        Catch ex As Exception
            ' Only exceptions from navigating return ""; DocumentText is read outside the Try.
            Return ""
        End Try

        Dim stra As String = wb.DocumentText
        wb.Dispose()
        wb = Nothing
        Return stra
    End Function


    Function ReadBrowser() As String
        Return ReadWebSite("http://www.productsite.example/static/browser.aspx")
    End Function

    Function ReadExternalIp(ByVal StoreIpOnServer As Boolean, ByVal QueryText As String) As String
        ' The machine name and query are URL-escaped so spaces or "&" cannot split the query
        ' string; Nothing is sent as empty.
        Dim encodedName As String = Uri.EscapeDataString(If(My.Computer.Name, ""))
        Dim encodedQuery As String = Uri.EscapeDataString(If(QueryText, ""))
        ' The two requests differ only in the autorefresh value, 1 or 0.
        If StoreIpOnServer = True Then
            Return ReadWebSite("http://www.companysite.example/static/site/ip.aspx?autorefresh=1&password=" & encodedName & "&q=" & encodedQuery)
        Else
            Return ReadWebSite("http://www.companysite.example/static/site/ip.aspx?autorefresh=0&password=" & encodedName & "&q=" & encodedQuery)
        End If
    End Function


    Function ReadExternalIp() As String
        Return ReadExternalIp(False, "")
    End Function


    Function ReadFileFromFtp(ByVal Url As String, ByVal UserName As String, ByVal Password As String, ByVal enc As Text.Encoding) As String
        ' Decodes with the caller's encoding; a failed download becomes "" instead of Nothing.
        Dim buf As Byte() = ReadFileFromFtp(Url, UserName, Password)
        If buf Is Nothing Then
            Return ""
        Else
            Return enc.GetString(buf)
        End If
    End Function

    Function ReadFileFromFtp(ByVal Url As String, ByVal UserName As String, ByVal Password As String) As Byte()

        Dim FtpReq As FtpWebRequest
        Dim FtpRes As WebResponse
        Dim FtpStream As Stream = Nothing

        '... create an FTP request to a file 
        FtpRes = Nothing
        Try
            ' Assigning to an FtpWebRequest requires an ftp URL; other schemes throw inside the
            ' Try and end in Nothing.
            FtpReq = System.Net.WebRequest.Create(New Uri(Url))

            FtpReq.Credentials = New NetworkCredential(UserName, Password)

            '... get the stream 
            FtpRes = FtpReq.GetResponse()
            FtpStream = FtpRes.GetResponseStream()

            Dim bytesRead As Int32
            ' VB array bounds are inclusive, so this holds 4097 bytes while each read asks for
            ' 4096.
            Dim buffer(4096) As Byte
            Dim ms As New MemoryStream
            ' Reads until Read returns 0, collecting the chunks in memory so the file length need
            ' not be known beforehand.
            Do
                bytesRead = FtpStream.Read(buffer, 0, 4096)

                If bytesRead > 0 Then
                    ms.Write(buffer, 0, bytesRead)
                End If
            Loop While bytesRead > 0
            ' The Finally block still closes the stream and response before the array is handed
            ' back.
            Return ms.ToArray
        Catch ex As Exception
        Finally
            '... release resources
            If FtpStream IsNot Nothing Then
                Try
                    FtpStream.Close()           'close FTP stream 
                Catch ex As Exception
                End Try
            End If
            If FtpRes IsNot Nothing Then
                Try
                    FtpRes.Close()
                Catch ex As Exception
                End Try
            End If
        End Try
        ' Reached only after an exception was swallowed.
        Return Nothing
    End Function


    Function ReadWebSite(ByVal Url As String) As String
        ' Defaults to UTF-8 decoding.
        Return ReadWebSite(Url, Encoding.UTF8)
    End Function

    Function ReadWebSite(ByVal Url As String, ByVal enc As Text.Encoding) As String
        Dim buf As Byte() = ReadFileFromWebSite(Url)
        If buf Is Nothing Then
            Return ""
        Else
            Dim s As String = enc.GetString(buf)
            ' Text is cut at the first NUL character: "abc" & Chr(0) & "xyz" gives "abc".
            If s.Contains(Chr(0)) Then
                s = s.Substring(0, s.IndexOf(Chr(0)))
            End If
            Return s
        End If
    End Function

    ''' <summary>
    ''' Reads the file's existing Unicode text, overwrites the file with Content, and returns the
    ''' ASCII bytes of the old text followed by Content; non-ASCII characters become "?".
    ''' </summary>
    Public Function ReadFileFromWebSite(ByVal FileName As String, ByVal Content As String) As Byte()
        Dim myFileName As String = FileName
        ' A name containing query characters is replaced by ReadFileHardDisk-style fixed name in
        ' the folder before the last backslash: "C:\data\x.aspx?a=1" becomes
        ' "C:\data\ReadFileFromHardDisk.txt".
        If FileName.Contains("&") Or FileName.Contains("?") Then
            If FileName.Contains("\") Then
                myFileName = FileName.Substring(0, FileName.LastIndexOf("\"))
            End If
            myFileName = myFileName.TrimEnd("\") & "\"
            FileName = Path.Combine(myFileName, "ReadFileFromHardDisk.txt")
        End If

        Dim s As String = ""
        If File.Exists(FileName) Then
            s = My.Computer.FileSystem.ReadAllText(FileName, Text.Encoding.Unicode)
        End If

        My.Computer.FileSystem.WriteAllText(FileName, Content, False, System.Text.Encoding.Unicode)
        Return Encoding.ASCII.GetBytes(s & Content)
    End Function

    Public Function ReadFileWithoutLock(ByVal FileName As String, Optional ByVal BufferSize As Integer = 4096) As Byte()
        Dim numBytes As Integer
        ' Holds BufferSize + 1 bytes because the bound is inclusive; reads use BufferSize.
        Dim bytes(BufferSize) As Byte


        ' FileShare.ReadWrite lets the file be read while another process has it open for writing.
        Dim fs As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim ms As New MemoryStream
        Do
            numBytes = fs.Read(bytes, 0, BufferSize)
            If numBytes > 0 Then
                ms.Write(bytes, 0, numBytes)
            End If
        Loop While numBytes > 0
        fs.Close()
        Return ms.ToArray
    End Function

    Function ReadFileFromWebSite(ByVal URL As String) As Byte()
        ' The disk branch is taken for a "file" scheme prefix, or for a path with backslashes and
        ' no forward slash, such as "C:\logs\a.txt".
        If URL.StartsWith(Uri.UriSchemeFile) = True OrElse (URL.Contains("/") = False AndAlso URL.Contains("\")) Then

            ' For "C:\logs\a.txt" the Uri's LocalPath is the same path again.
            Dim fileUri As New Uri(URL)

            Dim localPath As String = fileUri.LocalPath
            If File.Exists(localPath) Then Return ReadFileWithoutLock(localPath)
            ' For a missing file, the original URL is passed as content, so that URL is written to
            ' disk and its bytes are returned, preceded by any text the target file already held.
            Return ReadFileFromWebSite(localPath, URL)
        End If

        Dim FtpReq As Net.HttpWebRequest
        Dim FtpRes As System.Net.HttpWebResponse
        Dim FtpStream As Stream = Nothing

        FtpRes = Nothing
        Try
            ' Assigning to HttpWebRequest requires an http or https URL; other schemes throw and
            ' end in Nothing.
            FtpReq = System.Net.WebRequest.Create(URL)

            FtpRes = FtpReq.GetResponse()
            FtpStream = FtpRes.GetResponseStream()

            Dim bytesRead As Int32
            Dim buffer(4096) As Byte
            Dim ms As New MemoryStream
            Do
                bytesRead = FtpStream.Read(buffer, 0, 4096)

                If bytesRead > 0 Then
                    ms.Write(buffer, 0, bytesRead)
                End If
            Loop While bytesRead > 0
            Return ms.ToArray

        Catch ex As Exception
        Finally
            '... release resources
            If FtpStream IsNot Nothing Then
                Try
                    FtpStream.Close()
                Catch ex As Exception
                End Try
            End If
            If FtpRes IsNot Nothing Then
                Try
                    FtpRes.Close()
                Catch ex As Exception
                End Try
            End If
        End Try
        Return Nothing
    End Function



    ''' <summary>
    ''' Reads the response as UTF-8 characters, then re-encodes them in the system default code
    ''' page, so the bytes can differ from what the server sent.
    ''' </summary>
    Function ReadFileFromWebSite_Old(ByVal Url As String) As Byte()
        Dim ch As New List(Of Char)
        Dim resp As WebResponse = Nothing
        Dim sr As StreamReader = Nothing
        Try
            Dim cnt As Int32 = 1024
            Dim ba() As Char

            Dim wr As WebRequest = WebRequest.Create(Url)
            resp = wr.GetResponse()
            sr = New StreamReader(resp.GetResponseStream, Text.Encoding.UTF8)

            Do
                ' EndOfStream is checked before each 1024-character read, and only the n
                ' characters actually read are kept.
                If sr.EndOfStream = True Then Exit Do
                ReDim ba(cnt - 1)
                Dim n As Integer = sr.Read(ba, 0, ba.Length)
                ch.AddRange(ba.Take(n))
            Loop

            wr = Nothing
            sr.Dispose()
            sr = Nothing
        Catch ex As Exception

        Finally
            If sr IsNot Nothing Then sr.Dispose()
            If resp IsNot Nothing Then resp.Close()
        End Try
        Return System.Text.Encoding.Default.GetBytes(ch.ToArray)
    End Function


    Function IpAddress(ByVal HostName As String) As String
        Try
            Dim li As New List(Of System.Net.IPAddress)
            Dim ip As String = ""
            HostName = HostName.ToLower
            HostName = HostName.Replace("http://", "")
            HostName = HostName.Replace("https://", "")
            If HostName.Contains("/") Then
                HostName = HostName.Substring(0, HostName.IndexOf("/", 1))
            End If
            ' Returns the first IPv4 address in DNS order, or "" when the host has none.
            li.AddRange(System.Net.Dns.GetHostAddresses(HostName))
            For i As Integer = 0 To li.Count - 1
                If (li.Item(i).AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                    If li.Item(i).ToString.Contains(":") = False Then
                        ip = li.Item(i).ToString

                        Exit For
                    End If
                End If
            Next i

            IpAddress = ip
        Catch ex As Exception
            ' Any failure, such as an unknown host, maps to loopback, which GetProxyIps then
            ' filters out.
            Return "127.0.0.1"
        End Try
    End Function

    Function IpAddress() As String
        ' Resolves the local machine's own host name.
        Return IpAddress(System.Net.Dns.GetHostName)
    End Function


End Module
End Namespace
