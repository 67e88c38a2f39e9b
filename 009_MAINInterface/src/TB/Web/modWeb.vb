' Network helpers: reachability checks, lookups of local addresses, listening ports, the MAC
' address and DNS results, and readers that fetch bytes or text over HTTP, FTP or from disk. Text
' readers such as ReadWebSite and ReadExternalIp go through ReadFileFromWebSite. That method sends
' file URIs and backslash paths to the disk helpers and everything else to an HTTP request, and
' the caller then decodes the returned bytes. GetProxyIps builds on GetProxyNames and IpAddress.
' Two module fields keep the first non-empty MAC address and proxy list, so later calls skip the
' network work.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports MAINInterface.TB.String
Imports System.Threading
Imports System.Linq

Namespace TB.Web
Public Module modWeb

    ''' <summary>
    ''' Cache for GetMacAddress. Nothing means no adapter address has been found yet. Once set, the
    ''' value is returned to every caller for the rest of the process.
    ''' </summary>
    Dim LastMacAddress As String = Nothing
    ''' <summary>
    ''' Cache for GetProxyNames. Only a non-empty list counts as a hit, so an empty result lets the
    ''' next call download the page again.
    ''' </summary>
    Dim LastProxies As List(Of String) = Nothing

    Public Function Ping(Host As String) As Boolean
        Dim ret As Boolean = False
        Dim wc As Net.WebClient = Nothing
        Try
            wc = New Net.WebClient()
            Dim Reply = wc.DownloadString(Host)
            ret = True
        Catch ex As Exception

        Finally
            If wc IsNot Nothing Then wc.Dispose()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Sends a single ICMP echo with a 32-byte payload, TTL 64, no fragmentation and a 5500 ms
    ''' timeout. Only IPStatus.Success returns True; exceptions such as an unresolvable host return
    ''' False.
    ''' </summary>
    Public Function PingOriginal(Host As String) As Boolean
        Dim ret As Boolean = False
        Try
            Using pingSender As New Net.NetworkInformation.Ping()

            ' Create a buffer of 32 bytes of data to be transmitted.
            Dim data = System.Text.Encoding.ASCII.GetBytes("aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa")

            ' Ttl of 64, fragmentation not allowed.
            Dim options As New Net.NetworkInformation.PingOptions(64, True)

            Dim reply As Net.NetworkInformation.PingReply = pingSender.Send(Host, 5500, data, options)

            If (reply.Status = Net.NetworkInformation.IPStatus.Success) Then
                ret = True
            End If
            End Using

        Catch ex As Exception

        Finally

        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns one comma-separated string of top-level domain labels that ends with a comma, so
    ''' splitting it on "," leaves an empty last element that callers must skip.
    ''' </summary>
    Public Function GetDomainExtensions() As String
        Return "ac,ad,ae,aero,af,ag,ai,al,am,an,ao,aq,ar,arpa,as,asia,at,au,aw,ax,az,ba,bb,bd,be,bf,bg,bh,bi,biz,bj,bl,bm,bn,bo,bq,br,bs,bt,bv,bw,by,bz,ca,cat,cc,cd,cf,cg,ch,ci,ck,cl,cm,cn,co,com,coop,cr,cs,cu,cv,cw,cx,cy,cz,dd,de,dj,dk,dm,do,dz,ec,edu,ee,eg,eh,er,es,et,eu,fi,fj,fk,fm,fo,fr,ga,gb,gd,ge,gf,gg,gh,gi,gl,gm,gn,gov,gp,gq,gr,gs,gt,gu,gw,gy,hk,hm,hn,hr,ht,hu,id,ie,il,im,in,info,int,io,iq,ir,is,it,je,jm,jo,jobs,jp,ke,kg,kh,ki,km,kn,kp,kr,kw,ky,kz,la,lb,lc,li,lk,local,lr,ls,lt,lu,lv,ly,ma,mc,md,me,mf,mg,mh,mil,mk,ml,mm,mn,mo,mobi,mp,mq,mr,ms,mt,mu,museum,mv,mw,mx,my,mz,na,name,nato,nc,ne,net,nf,ng,ni,nl,no,np,nr,nu,nz,om,onion,org,pa,pe,pf,pg,ph,pk,pl,pm,pn,pr,pro,ps,pt,pw,py,qa,re,ro,rs,ru,rw,sa,sb,sc,sd,se,sg,sh,si,sj,sk,sl,sm,sn,so,sr,ss,st,su,sv,sx,sy,sz,tc,td,tel,tf,tg,th,tj,tk,tl,tm,tn,to,tp,tr,travel,tt,tv,tw,tz,ua,ug,uk,um,us,uy,uz,va,vc,ve,vg,vi,vn,vu,wf,ws,xxx,ye,yt,yu,za,zm,zr,zw,"
    End Function

    ''' <summary>
    ''' Returns the distinct local TCP listening ports as "port;" entries, for example "80;443;".
    ''' With no listeners the result is "".
    ''' </summary>
    Public Function GetOpenPorts() As String
        Dim ipGlobalProperties As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
        Dim tcpConnInfoArray As Net.IPEndPoint() = ipGlobalProperties.GetActiveTcpListeners()

        Dim l = tcpConnInfoArray.Select(Function(p) p.Port).ToList()

        Dim i As Integer = 0
        Dim ret As String = ""
        For Each p In l
            ' Prefixing ret with ";" puts delimiters on both sides of every entry. With ret
            ' "8080;", port 80 searches ";8080;" for ";80;", finds nothing and is added; a second
            ' 80 later finds ";80;" and is skipped.
            If (";" & ret).Contains(";" & p.ToString("0") & ";") = False Then
                ret &= p.ToString("0") & ";"
            End If
        Next

        Return ret

    End Function

    ''' <summary>
    ''' Downloads a fixed list page and returns the link targets of anchors whose whole match
    ''' contains ".", "http" and "href".
    ''' </summary>
    Public Function GetProxyNames() As List(Of String)
        ' The cached list itself is returned, so a caller that changes it also changes what later
        ' calls receive.
        If LastProxies IsNot Nothing AndAlso LastProxies.Count > 0 Then Return LastProxies

        ' The non-greedy match stops at the first "</a>". Because "." does not match a newline
        ' without RegexOptions.Singleline, an anchor that spans lines is not found.
        Dim reg As String = "<a (.+?)</a>"
        Dim regex As Regex = New Regex(reg)

        Dim ret As New List(Of String)
        Dim content As String
        Using web As New Net.WebClient
            content = web.DownloadString("http://www.proxy4free.com/list/webproxy_rating1.html")
        End Using
        Dim matches As MatchCollection = regex.Matches(content)
        For Each m As Match In matches
            ' Group 0 is the whole anchor, and group 1 is everything between "<a " and "</a>".
            ' And, unlike AndAlso, evaluates all three Contains calls.
            If m.Groups(0).Value.Contains(".") = True And m.Groups(0).Value.Contains("http") = True And m.Groups(0).Value.Contains("href") = True Then
                Dim server As String = m.Groups(1).Value
                ' Group 1 is narrowed with ExtractStringFromString using the href=" and closing
                ' quote markers. Trailing slashes are then trimmed, so none reach the host part
                ' that IpAddress cuts out later.
                server = modString.ExtractStringFromString(server, 0, "href=""", """")
                server = server.TrimEnd("/".ToCharArray())

                ret.Add(server)
            End If
        Next

        LastProxies = ret
        Return ret
    End Function

    Public Function GetProxyIps() As List(Of String)
        Dim ret As New List(Of String)
        For Each Proxy In GetProxyNames()
            Try
                Proxy = IpAddress(Proxy, True)
                If String.IsNullOrEmpty(Proxy) = False AndAlso Proxy <> "127.0.0.1" Then
                    ret.Add(Proxy)
                End If
            Catch ex As Exception

            End Try
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Pairs an address with the label that GetConnectedIpsV4 prints after it.
    ''' </summary>
    Private Class IpAddressInfoClass
        Public IpAddress As Net.IPAddress
        Public Title As String
    End Class

    Public Function GetConnectedIpsV4() As List(Of String)
        Dim ret As New List(Of String)
        Dim ips As New List(Of IpAddressInfoClass)

        Dim interfaces As Net.NetworkInformation.NetworkInterface() = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        For Each networkInterface As Net.NetworkInformation.NetworkInterface In interfaces
            Dim name As String = networkInterface.Name
            Dim properties = networkInterface.GetIPProperties()
            Dim LocalIpAddresses As New List(Of Net.NetworkInformation.UnicastIPAddressInformation)
            LocalIpAddresses.AddRange(properties.UnicastAddresses)

            'gateways
            For Each item In properties.GatewayAddresses
                If item.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    ips.Add(New IpAddressInfoClass With {.Title = name & " [G]", .IpAddress = item.Address})
                End If
            Next
            For Each ni As Net.NetworkInformation.UnicastIPAddressInformation In LocalIpAddresses
                If ni.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    ips.Add(New IpAddressInfoClass With {.Title = name, .IpAddress = ni.Address})
                End If
            Next

        Next

        ips = ips.OrderBy(Function(it) IpV4AddressToInt(it.IpAddress.ToString())).ToList()
        For Each it In ips
            Dim s = String.Format("{0}, {1}", it.IpAddress.ToString(), it.Title)
            ret.Add(s)
        Next

        Return ret
    End Function

    Public Function IpV4AddressToInt(IpAddress As String) As UInt32
        Try
            Dim bytes As Byte() = Net.IPAddress.Parse(IpAddress).GetAddressBytes()

            ' Each byte is widened with CUInt before shifting. A shift on a Byte uses only the low
            ' three bits of the count, so Byte << 24 would be a shift by 0.
            Return (CUInt(bytes(0)) << 24) Or (CUInt(bytes(1)) << 16) Or (CUInt(bytes(2)) << 8) Or CUInt(bytes(3))
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the uppercase hex MAC of the first adapter, in GetAllNetworkInterfaces order, that
    ''' has a non-empty physical address, and caches it. If no adapter has one, "" is returned and
    ''' nothing is cached, so the next call scans again.
    ''' </summary>
    Public Function GetMacAddress() As String
        If LastMacAddress IsNot Nothing Then Return LastMacAddress

        Dim bytes As Byte()
        Dim ret As String

        Dim computerProperties As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
        Dim nics As Net.NetworkInformation.NetworkInterface() = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

        If nics Is Nothing OrElse nics.Length < 1 Then Return ""

        For Each adapter As Net.NetworkInformation.NetworkInterface In nics
            Dim properties As Net.NetworkInformation.IPInterfaceProperties = adapter.GetIPProperties()
            Dim address As Net.NetworkInformation.PhysicalAddress = adapter.GetPhysicalAddress()
            ' An adapter without a hardware address gives an empty byte array. ret then stays ""
            ' and the loop moves on to the next adapter.
            bytes = address.GetAddressBytes()
            ret = ""

            For i As Integer = 0 To bytes.Length - 1
                ' "X2" pads each byte, so bytes 00-1A-2B-03-04-05 give "001A2B030405".
                ret += bytes(i).ToString("X2")
            Next

            If String.IsNullOrEmpty(ret.Trim()) = False Then
                LastMacAddress = ret
                Return ret
            End If
        Next


        Return ""
    End Function

    ''' <summary>
    ''' &amp; is escaped first, so the ampersands that later replacements insert are not escaped
    ''' again: "a&lt;b" becomes "a&amp;lt;b", not "a&amp;amp;lt;b". Spaces become "%20" and German
    ''' umlauts and ß become named entities, while "&gt;" is left as it is.
    ''' </summary>
    Public Function HtmlUrlEncode(s As String) As String
        Dim builder As New StringBuilder(s)

        builder.Replace("&", "&amp;")
        builder.Replace("<", "&lt;")
        builder.Replace("""", "&quot;")
        builder.Replace("'", "&#39;")
        builder.Replace(" ", "%20")
        builder.Replace("ä", "&auml;")
        builder.Replace("ü", "&uuml;")
        builder.Replace("ö", "&ouml;")
        builder.Replace("ß", "&szlig;")
        builder.Replace("Ä", "&Auml;")
        builder.Replace("Ü", "&Uuml;")
        builder.Replace("Ö", "&Ouml;")

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Reverses HtmlUrlEncode's replacements and also turns "&amp;#8211;" into "-".
    ''' </summary>
    Public Function HtmlUrlDecode(s As String) As String
        Dim builder As New StringBuilder(s)

        builder.Replace("&lt;", "<")
        builder.Replace("&quot;", """")
        builder.Replace("&#39;", "'")
        builder.Replace("%20", " ")
        builder.Replace("&auml;", "ä")
        builder.Replace("&uuml;", "ü")
        builder.Replace("&ouml;", "ö")
        builder.Replace("&szlig;", "ß")
        builder.Replace("&Auml;", "Ä")
        builder.Replace("&Uuml;", "Ü")
        builder.Replace("&Ouml;", "Ö")
        builder.Replace("&#8211;", "-")
        ' "&amp;" is decoded last so that escaped entity text survives one pass. "&amp;lt;"
        ' becomes "&lt;" rather than "<".
        builder.Replace("&amp;", "&")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Loads the username page under My.Settings.WebInfoUrl in a WinForms WebBrowser control and
    ''' returns its DocumentText. The control has to be created on an STA thread. If an exception
    ''' occurs, the control is disposed and "" is returned.
    ''' </summary>
    Public Function ReadExternalUserName() As String
        Dim bro As New System.Windows.Forms.WebBrowser()
        Dim start As DateTime = Now
        Try

            bro.Navigate(My.Settings.WebInfoUrl & "static/username.aspx")
            System.Windows.Forms.Application.DoEvents()
            ' Pumps messages with DoEvents until the control reports a URL and is no longer busy,
            ' or until 5 seconds have passed. On a timeout, whatever DocumentText holds at that
            ' moment is returned.
            Do While True
                If Now.Subtract(start).TotalSeconds > 5 Then Exit Do
                If bro.Url IsNot Nothing AndAlso bro.IsBusy = False Then Exit Do

                Thread.Sleep(10)
                System.Windows.Forms.Application.DoEvents()

            Loop

        Catch ex As Exception
            bro.Dispose()
            Return ""
        End Try
        Dim ret As String = bro.DocumentText
        bro.Dispose()
        bro = Nothing
        Return ret

    End Function

    Public Function ReadBrowser() As String
        Return ReadWebSite(My.Settings.WebInfoUrl & "static/browser.aspx")
    End Function


    ''' <summary>
    ''' Requests the IP page under My.Settings.IpServiceUrl. StoreIpOnServer only switches
    ''' autorefresh between 1 and 0, and the computer name goes into the password parameter.
    ''' QueryText is appended as given, so it must already be valid query-string text. A failed
    ''' request gives "" through ReadWebSite.
    ''' </summary>
    Public Function ReadExternalIp(StoreIpOnServer As Boolean, QueryText As String) As String
        If StoreIpOnServer = True Then
            Return ReadWebSite(My.Settings.IpServiceUrl & "static/site/ip.aspx?autorefresh=1&password=" & My.Computer.Name & "&q=" & QueryText)
        Else
            Return ReadWebSite(My.Settings.IpServiceUrl & "static/site/ip.aspx?autorefresh=0&password=" & My.Computer.Name & "&q=" & QueryText)
        End If
    End Function

    Public Function ReadExternalIp() As String
        Return ReadExternalIp(False, "")
    End Function

    ''' <summary>
    ''' Decodes the bytes from the overload below with enc. A failed transfer gives "" rather than
    ''' Nothing.
    ''' </summary>
    Public Function ReadFileFromFtp(Url As String, UserName As String, Password As String, enc As Text.Encoding) As String
        Dim Data As Byte() = ReadFileFromFtp(Url, UserName, Password)
        If Data Is Nothing Then Return ""
        Return enc.GetString(Data)
    End Function
    ''' <summary>
    ''' Downloads Url with the given credentials. Any exception ends in Return Nothing, after the
    ''' Finally block has closed whatever was opened.
    ''' </summary>
    Public Function ReadFileFromFtp(Url As String, UserName As String, Password As String) As Byte()

        Dim stream As IO.Stream = Nothing
        Dim wr As WebResponse = Nothing

        Try
            Dim request As System.Net.FtpWebRequest = Nothing
            request = DirectCast(Net.WebRequest.Create(New Uri(Url)), System.Net.FtpWebRequest)
            request.Credentials = New System.Net.NetworkCredential(UserName, Password)
            wr = request.GetResponse()
            stream = wr.GetResponseStream()
            Dim buffer As Byte() = New Byte(4096) {}
            Dim byteCount As Integer
            Dim ms As New MemoryStream()

            ' Read may return fewer than 4096 bytes before the end, so the loop continues until
            ' Read returns 0.
            Do
                byteCount = stream.Read(buffer, 0, 4096)
                If byteCount > 0 Then
                    ms.Write(buffer, 0, byteCount)
                End If
            Loop While byteCount > 0

            Return ms.ToArray()
        Catch ex As Exception

        Finally
            ' Each close has its own Try, so a failing stream close does not stop the response
            ' from being closed.
            Try
                If stream IsNot Nothing Then stream.Close()
            Catch ex As Exception
            End Try
            Try
                If wr IsNot Nothing Then wr.Close()
            Catch ex As Exception
            End Try
        End Try
        Return Nothing
    End Function

    Public Function ReadWebSite(Url As String) As String
        Return ReadWebSite(Url, Encoding.UTF8)
    End Function
    ''' <summary>
    ''' Text after the first NUL character is dropped: decoded "ab" &amp; NUL &amp; "cd" gives "ab".
    ''' If ReadFileFromWebSite returns Nothing, the result is "".
    ''' </summary>
    Public Function ReadWebSite(Url As String, enc As Text.Encoding) As String
        Dim Data As Byte() = ReadFileFromWebSite(Url)
        If Data Is Nothing Then Return ""
        Dim ret As String = enc.GetString(Data)

        If ret.Contains(Chr(0)) Then
            ret = ret.Substring(0, ret.IndexOf(Chr(0)))
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Called by ReadFileFromWebSite for local paths that do not exist. It replaces the file's
    ''' content with Content in UTF-16 and returns the old content followed by Content as ASCII
    ''' bytes. For example, a file holding "abc" with Content "x" ends up holding "x" and the call
    ''' returns the bytes of "abcx". Characters outside ASCII become "?".
    ''' </summary>
    Public Function ReadFileFromWebSite(FileName As String, Content As String) As Byte()

        Dim Directory As String = FileName
        ' A name containing "&" or "?" is redirected to ReadFileFromHardDisk.txt in the folder
        ' before its last backslash. For example, "C:\data\q?a=1" writes
        ' "C:\data\ReadFileFromHardDisk.txt".
        If FileName.Contains("&") = True Or FileName.Contains("?") = True Then
            If FileName.Contains("\") = True Then Directory = FileName.Substring(0, FileName.LastIndexOf("\"))

            Directory = Directory.TrimEnd("\"c) & "\"
            FileName = Path.Combine(Directory, "ReadFileFromHardDisk.txt")
        End If
        Dim text As String = ""
        If File.Exists(FileName) Then
            text = My.Computer.FileSystem.ReadAllText(FileName, System.Text.Encoding.Unicode)
        End If
        My.Computer.FileSystem.WriteAllText(FileName, Content, False, System.Text.Encoding.Unicode)
        Return System.Text.Encoding.ASCII.GetBytes(text & Content)
    End Function

    ''' <summary>
    ''' FileShare.ReadWrite lets the file be read while another process has it open for writing.
    ''' Errors such as a missing file are not caught and reach the caller.
    ''' </summary>
    Public Function ReadFileWithoutLock(FileName As String, Optional BufferSize As Integer = 4096) As Byte()

        Dim bytes As Byte() = New Byte(BufferSize) {}
        Dim rd As Integer

        Dim fileStream As FileStream = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim ms As New MemoryStream()
        Do
            rd = fileStream.Read(bytes, 0, BufferSize)
            If rd > 0 Then ms.Write(bytes, 0, rd)
        Loop While rd > 0
        fileStream.Close()
        Return ms.ToArray()
    End Function

    Public Function ReadFileFromWebSite(URL As String) As Byte()
        ' OrElse binds looser than AndAlso. Either the text starts with "file", or it has a
        ' backslash and no slash. In both cases it is handled on disk: an existing file is read,
        ' otherwise the URL text goes to the overload above as Content.
        If URL.StartsWith(Uri.UriSchemeFile) = True OrElse URL.Contains("/") = False AndAlso URL.Contains("\") = True Then
            Dim Requested As New Uri(URL)
            Dim localpath As String = Requested.LocalPath()
            If File.Exists(localpath) Then Return ReadFileWithoutLock(localpath)
            Return ReadFileFromWebSite(localpath, URL)
        End If

        Dim stream As IO.Stream = Nothing
        Dim wr As Net.HttpWebResponse = Nothing
        Try
            ' Every other input is treated as an HTTP request. If WebRequest.Create returns
            ' another request type, such as for ftp, the conversion to HttpWebRequest throws, and
            ' this is caught like an HTTP error status, giving Nothing.
            Dim requestPic As Net.HttpWebRequest = Net.WebRequest.Create(URL)
            wr = requestPic.GetResponse()
            stream = wr.GetResponseStream
            Dim bytes As Byte() = New Byte(4096) {}
            Dim rd As Integer
            Dim ms As New MemoryStream()
            Do
                rd = stream.Read(bytes, 0, 4096)
                If rd > 0 Then ms.Write(bytes, 0, rd)
            Loop While rd > 0
            Return ms.ToArray()
        Catch ex As Exception

        Finally
            Try
                If stream IsNot Nothing Then stream.Close()
            Catch ex As Exception
            End Try
            Try
                If wr IsNot Nothing Then wr.Close()
            Catch ex As Exception
            End Try
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the response as UTF-8 characters and re-encodes them with Encoding.Default. On an
    ''' error, it returns the bytes of whatever was read so far, which may be an empty array but
    ''' never Nothing.
    ''' </summary>
    Public Function ReadFileFromWebSite_Old(Url As String) As Byte()
        Dim l As New List(Of Char)
        Dim response As WebResponse = Nothing
        Dim reader As IO.StreamReader = Nothing

        Try

            Dim bufferSize As Integer = 1024

            Dim wRequest As WebRequest = WebRequest.Create(Url)

            response = wRequest.GetResponse()

            reader = New IO.StreamReader(response.GetResponseStream(), Encoding.UTF8)

            Dim c() As Char
            While Not reader.EndOfStream
                ReDim c(bufferSize - 1)
                Dim count As Integer = reader.Read(c, 0, c.Length)
                ' The chunk is shrunk to the characters actually read, so a short last chunk adds
                ' no NUL padding.
                ReDim Preserve c(count - 1)
                l.AddRange(c)
            End While

            wRequest = Nothing

            reader.Dispose()
            reader = Nothing

        Catch ex As Exception

        Finally
            If reader IsNot Nothing Then reader.Dispose()
            If response IsNot Nothing Then response.Close()
        End Try
        Return Encoding.Default.GetBytes(l.ToArray())

    End Function

    Public Function IpAddress(HostName As String, FirstOnly As Boolean) As String
        Try
            Dim ips As New List(Of Net.IPAddress)
            Dim ret As String = ""
            HostName = HostName.ToLower()
            HostName = HostName.Replace("http://", "")
            HostName = HostName.Replace("https://", "")
            If HostName.Contains("/") Then
                HostName = HostName.Substring(0, HostName.IndexOf("/", 1))
            End If
            ips.AddRange(Net.Dns.GetHostAddresses(HostName))


            For i As Integer = 0 To ips.Count - 1
                If ips(i).AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    If ips(i).ToString().Contains(":") = False Then
                        ret &= ips(i).ToString
                        If FirstOnly = True Then Exit For
                        ret &= ", "
                    End If
                End If
            Next

            ' Removes the ", " left after the last address when FirstOnly is False.
            ret = ret.TrimEnd(" "c, ","c)
            Return ret
        Catch ex As Exception
            Return "127.0.0.1"
        End Try
    End Function

    ''' <summary>
    ''' Resolves this computer's own host name.
    ''' </summary>
    Public Function IpAddress(FirstOnly As Boolean) As String
        Return IpAddress(Net.Dns.GetHostName(), FirstOnly)
    End Function

    ''' <summary>The first IPv4 address of this computer.</summary>
    Public Function IpAddress() As String
        Return IpAddress(True)
    End Function

    ''' <summary>True when the text has the form of an e-mail address (name@domain.tld).</summary>
    Public Function IsEmail(ByVal Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Return Regex.IsMatch(Text.Trim, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

End Module
End Namespace
