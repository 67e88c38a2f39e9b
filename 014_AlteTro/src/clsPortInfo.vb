' Describes one serial port. The constructor scans the USB device entries in the local machine
' registry for the instance whose friendly name ends with this port's name. It keeps that
' instance's registry values, its friendly name as PortTitle and a unique id built from its
' container id or driver value. That id, hashed, is the key for a per-device title kept in
' DeviceDetails.xml under the document path; GetDeviceTitle reads it and SetDeviceTitle writes it.
' The same hash is sent to the configured device server to fetch or publish a title. Server
' replies arrive on a WebClient completion callback and are reported through TitleFound, and
' availability changes through DeviceAvailable.
Imports Microsoft.Win32
Public Class clsPortInfo
    Implements IComparable(Of clsPortInfo)
    ''' <summary>
    ''' GetDeviceTitleOnline replaces this client on every call, and SetDeviceTitleOnline reuses it
    ''' when it exists. Only a client created by the download thread has the completion handler
    ''' attached.
    ''' </summary>
    Private WC_Titles As Net.WebClient

    Public Enum ConnectionTypeEnum
        USB
        BT
        Unknown
    End Enum

    Public Event DeviceAvailable(Sender As clsPortInfo, value As Boolean)
    Public Event TitleFound(Sender As clsPortInfo, DeviceTitle As String, SettingsPathOnline As String)
    Private _SettingsPathOnline As String = ""

    ''' <summary>
    ''' Returns True only when the port can be opened and closed again. Any exception, such as a
    ''' port in use, missing or denied, yields False.
    ''' </summary>
    Public Function PortIsFree() As Boolean
        PortIsFree = False
        Try
            Dim SerialPort_Temp As New System.IO.Ports.SerialPort(PortName)
            If Not SerialPort_Temp.IsOpen Then PortIsFree = True
            SerialPort_Temp.Open()
            SerialPort_Temp.Close()
        Catch ex As Exception
            PortIsFree = False
        End Try
    End Function

    Public ReadOnly Property SettingsPathOnline As String
        Get
            Return _SettingsPathOnline
        End Get
    End Property

    Public ReadOnly Property DeviceUniqueIdByteString As String
        Get
            ' Hex-encodes the Unicode bytes of DeviceUniqueId and passes the result through
            ' modString.MD5Hash. The hash is the key for the XML store and the deviceid query
            ' parameter. Because DeviceUniqueId falls back to "NOTHING", every port without a
            ' container id or driver value gets the same key.
            Dim ReturnValue As String = SELREREX.String.modString.ToHex(Text.Encoding.Unicode.GetBytes(DeviceUniqueId), Nothing)
            ReturnValue = SELREREX.String.modString.MD5Hash(ReturnValue)
            Return ReturnValue
        End Get
    End Property

    Private _DeviceAvailable As Boolean = False
    Public Property IsAvailable As Boolean
        Get
            Return _DeviceAvailable
        End Get
        Set(value As Boolean)
            ' DeviceAvailable is raised only on a real change, so setting the same value again
            ' stays silent.
            If _DeviceAvailable = value Then Exit Property
            _DeviceAvailable = value

            RaiseEvent DeviceAvailable(Me, _DeviceAvailable)

        End Set
    End Property

    Private _DeviceTitle As String
    Public Property DeviceTitle As String
        Get
            Return _DeviceTitle
        End Get
        Set(value As String)
			' Only updates the field; persisting the title to the XML store is done by
			' SetDeviceTitle.
			If _DeviceTitle = value Then Exit Property

			_DeviceTitle = value
        End Set
    End Property
    Public Property PortName As String
    Private _PortTitle As String
    Public Property PortTitle As String
        Get
            Return _PortTitle
        End Get
        Set(value As String)
            ' A new port title is also copied into DeviceTitle and written to the XML store
            ' through SetDeviceTitle. The registry scan sets _PortTitle directly, so construction
            ' writes nothing.
            If _PortTitle = value Then Exit Property
            _PortTitle = value
            SetDeviceTitle()
        End Set
    End Property
    Private _Details As Dictionary(Of String, Object)
    Public ReadOnly Property Details As Dictionary(Of String, Object)
        Get
            Return _Details
        End Get
    End Property

    Public Sub New(PortName As String)
        ' PortName must be set before the scan, because the matching uses it. DeviceAvailable
        ' raised during the scan reaches no handler, since none can be attached before New
        ' returns, but IsAvailable still ends up True when a match exists.
        Me.PortName = PortName
        ReadDetailsFromRegistry(PortName)
    End Sub

    Private _DeviceUniqueId As String = ""
    Public ReadOnly Property DeviceUniqueId As String
        Get
            ' Ports with no container id or driver value report "NOTHING" rather than an empty id.
            If String.IsNullOrEmpty(_DeviceUniqueId) Then Return "NOTHING"
            Return _DeviceUniqueId
        End Get
    End Property

    Private Sub ReadDetailsFromRegistry(PortName As String)

		Dim ComPath As String

		ComPath = "Drivers\Active"
        ' Only devices enumerated under USB are examined: each device key, then each instance key
        ' below it.
        Dim HKey_Device As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\ControlSet001\Enum\USB\", False)

        If HKey_Device.SubKeyCount > 0 Then

            
            For Each DeviceKeyName As String In HKey_Device.GetSubKeyNames


                ' RegistryKey.Name is the full path, e.g.
                ' HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\Enum\USB. Cutting everything up to the
                ' first backslash leaves SYSTEM\ControlSet001\Enum\USB, which is reopened relative
                ' to LocalMachine with the child name appended.
                Dim HKey_ProductType As RegistryKey = Registry.LocalMachine.OpenSubKey(HKey_Device.Name.Substring(HKey_Device.Name.IndexOf("\") + "\".Length) & "\" & DeviceKeyName & "\", False)
                If HKey_ProductType.SubKeyCount > 0 Then

                    For Each InstanceKeyName As String In HKey_ProductType.GetSubKeyNames

                        Dim HKey_Details As RegistryKey = Registry.LocalMachine.OpenSubKey(HKey_ProductType.Name.Substring(HKey_ProductType.Name.IndexOf("\") + "\".Length) & "\" & InstanceKeyName & "\", False)
                        If HKey_Details.ValueCount > 0 Then

                            Dim Details As New Dictionary(Of String, Object)
                            Dim IsCorrectDevice As Boolean = False

                            For Each RegKeyName In HKey_Details.GetValueNames
                                ' Values that throw on read are skipped, so Details can hold fewer
                                ' entries than ValueCount.
                                Try
                                    Dim RegKeyValue As Object = HKey_Details.GetValue(RegKeyName)
                                    Details.Add(RegKeyName, RegKeyValue)
                                Catch ex As Exception

                                End Try
                            Next

                            ' An instance counts as a port when its Class value is the string
                            ' Ports, or, only when Class is absent, when ClassGUID equals the
                            ' fixed GUID below. Both branches then match on FriendlyName in the
                            ' same way.
                            If Details.ContainsKey("Class") Then

                                If TypeOf Details("Class") Is String Then
                                    If Details("Class").ToString = "Ports" Then

                                        If Details.ContainsKey("FriendlyName") Then
                                            ' Matching the port name followed by ")" lets COM3
                                            ' match "USB Serial Device (COM3)" but not "(COM30)".
                                            ' The loops do not stop on a match, so a later
                                            ' matching instance overwrites everything set here.
                                            If Details("FriendlyName").ToString.Contains(Me.PortName & ")") Then
                                                _Details = Details
                                                _PortTitle = Details("FriendlyName").ToString
                                                Me.IsAvailable = True

                                                ' The id prefers ContainerID, so {X} gives CNT{X}.
                                                ' Otherwise the Driver value is used with a DRV
                                                ' prefix, and otherwise the id is left empty, which
                                                ' DeviceUniqueId reports as NOTHING.
                                                If Details.ContainsKey("ContainerID") Then
                                                    _DeviceUniqueId = "CNT" & Details("ContainerID").ToString
                                                ElseIf Details.ContainsKey("Driver") Then
                                                    _DeviceUniqueId = "DRV" & Details("Driver").ToString
                                                Else
                                                    _DeviceUniqueId = ""
                                                End If

                                            End If
                                        End If

                                    End If
                                End If

                            ElseIf Details.ContainsKey("ClassGUID") Then
                                If TypeOf Details("ClassGUID") Is String Then
                                    ' Same matching and id rules as the Class branch above.
                                    If Details("ClassGUID").ToString = "{4d36e978-e325-11ce-bfc1-08002be10318}" Then

                                        If Details.ContainsKey("FriendlyName") Then
                                            If Details("FriendlyName").ToString.Contains(Me.PortName & ")") Then
                                                _Details = Details
                                                _PortTitle = Details("FriendlyName").ToString
                                                Me.IsAvailable = True

                                                If Details.ContainsKey("ContainerID") Then
                                                    _DeviceUniqueId = "CNT" & Details("ContainerID").ToString
                                                ElseIf Details.ContainsKey("Driver") Then
                                                    _DeviceUniqueId = "DRV" & Details("Driver").ToString
                                                Else
                                                    _DeviceUniqueId = ""
                                                End If
                                            End If
                                        End If

                                    End If

                                End If
                            End If


                        End If

                        HKey_Details.Close()
                    Next

                End If
                HKey_ProductType.Close()

            Next

        End If
        HKey_Device.Close()

    End Sub

    Public Overrides Function ToString() As String
        ' E.g. PortName COM3, PortTitle "USB Serial Device (COM3)" and stored title "Scale" give
        ' "COM3 - Scale - USB Serial Device (COM3)". Without a stored title the middle part is
        ' dropped, and without a port title only COM3 is returned.
        If Not String.IsNullOrEmpty(Me.PortTitle) Then
			Dim myDeviceTitle As String = ""

			' Reads the XML store on every call.
			myDeviceTitle = Me.GetDeviceTitle

			If Not String.IsNullOrEmpty(myDeviceTitle) Then
				Return Me.PortName & " - " & myDeviceTitle & " - " & Me.PortTitle & ""
			Else
				Return Me.PortName & " - " & Me.PortTitle & ""
			End If
		Else
            Return Me.PortName
        End If

    End Function

    Public Function GetDeviceTitle() As String
        Return GetDeviceTitle(Me)
    End Function
    Public Function SetDeviceTitle() As String
        Return SetDeviceTitle(Me, Me._PortTitle)
    End Function

    ''' <summary>
    ''' Sets DeviceTitle on the port, then stores the hex form of the title's Unicode bytes under
    ''' the port's hashed id, in section SerialPort with key DeviceTitle, creating the db folder
    ''' first. Failures are swallowed. The return is the hex text, or the raw title if an exception
    ''' came before encoding.
    ''' </summary>
    Public Shared Function SetDeviceTitle(PortInfo As clsPortInfo, DeviceTitle As String) As String
        Dim XmlFilename As New System.IO.FileInfo(SELREREX.SystemMain.modSystem.DocumentPath & "db\DeviceDetails.xml")
        Dim XmlBuilder As New clsXmlBuilder
        Dim SuccessFirstLoad As Boolean

        Try

            SELREREX.FileSystem.modFileSystem.CreateDirectories(XmlFilename.Directory)

            If String.IsNullOrEmpty(DeviceTitle) Then DeviceTitle = ""

            PortInfo.DeviceTitle = DeviceTitle
            DeviceTitle = SELREREX.String.modString.ToHex(Text.Encoding.Unicode.GetBytes(DeviceTitle), Nothing)

            SuccessFirstLoad = XmlBuilder.Modify(XmlFilename.FullName, PortInfo.DeviceUniqueIdByteString, "SerialPort", "DeviceTitle", DeviceTitle)

            SuccessFirstLoad = SuccessFirstLoad

        Catch ex As Exception

        End Try
        Return DeviceTitle

    End Function
    ''' <summary>
    ''' Looks up the hex title stored for this port's hashed id and decodes it back to text only
    ''' when ReadSingleValue reports success. The result stays empty if an exception is thrown
    ''' before anything is read.
    ''' </summary>
    Public Shared Function GetDeviceTitle(PortInfo As clsPortInfo) As String
        Dim XmlFilename As New System.IO.FileInfo(SELREREX.SystemMain.modSystem.DocumentPath & "db\DeviceDetails.xml")
        Dim XmlBuilder As New clsXmlBuilder
        Dim SuccessFirstLoad As Boolean

        Dim DeviceTitle As String = ""

        Try

            If Not String.IsNullOrEmpty(PortInfo.DeviceUniqueIdByteString) Then
                SuccessFirstLoad = XmlBuilder.ReadSingleValue(XmlFilename.FullName, PortInfo.DeviceUniqueIdByteString, "SerialPort", "DeviceTitle", DeviceTitle, "")

                If SuccessFirstLoad Then
                    DeviceTitle = System.Text.Encoding.Unicode.GetString(SELREREX.String.modString.FromHex(DeviceTitle, Nothing))
                End If

            End If

        Catch ex As Exception

        End Try
        Return DeviceTitle

    End Function

    Public Sub GetDeviceTitleOnline()

        ' The tick value makes each request URL distinct.
        Dim Url As String = My.Settings.DeviceServerUrl & "?deviceid=" & DeviceUniqueIdByteString & "&tick=" & Date.UtcNow.Ticks.ToString

        ' The download runs on a lowest-priority background thread that does not keep the process
        ' alive. This method returns at once, and any result arrives later through
        ' WC_Titles_DownloadStringCompleted.
        Dim thStart As New Threading.ParameterizedThreadStart(AddressOf ThStartDownloadTitle)
        Dim th As New Threading.Thread(thStart)
        th.Priority = Threading.ThreadPriority.Lowest
        th.IsBackground = True
        th.Start(Url)

    End Sub
    Private Sub ThStartDownloadTitle(Obj As Object)
        Threading.Thread.Sleep(1)
        Dim Url As String = CStr(Obj)

        ' Each call creates a new client in WC_Titles and attaches the completion handler to it.
        WC_Titles = New Net.WebClient
        AddHandler WC_Titles.DownloadStringCompleted, AddressOf WC_Titles_DownloadStringCompleted
        WC_Titles.DownloadStringAsync(New Uri(Url, UriKind.Absolute))

    End Sub

    ''' <summary>
    ''' Publishes the current DeviceTitle as hex together with the hashed id. It polls every
    ''' millisecond for up to 5 seconds until the shared client is idle, then starts one
    ''' asynchronous request and returns without waiting for it. If the client stays busy, nothing
    ''' is sent.
    ''' </summary>
    Public Sub SetDeviceTitleOnline()
        Try
            Dim str As String = Me.DeviceTitle
            str = SELREREX.String.modString.ToHex(Text.Encoding.Unicode.GetBytes(str), Nothing)

            If WC_Titles Is Nothing Then WC_Titles = New Net.WebClient

            Dim Url As String = My.Settings.DeviceServerUrl & "?deviceid=" & DeviceUniqueIdByteString & "&devicetitle=" & str & "&tick=" & Date.UtcNow.Ticks.ToString

            Dim StartDate As Date = Date.Now

            Dim DownloadStarted As Boolean

            Do

                If DownloadStarted = True Then Exit Do
                If Date.Now.Subtract(StartDate).TotalSeconds > 5 Then Exit Do

                If WC_Titles.IsBusy = False Then
                    DownloadStarted = True
                    WC_Titles.DownloadStringAsync(New Uri(Url, UriKind.Absolute))
                End If

                Threading.Thread.Sleep(1)
            Loop

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Collects every stored title. Each line from GetFullFile that contains
    ''' SerialPort;DeviceTitle; is cut after its last semicolon, so "abc;SerialPort;DeviceTitle;XYZ"
    ''' keeps XYZ, and the remainder is hex-decoded as Unicode. There is no Try here, so exceptions
    ''' from GetFullFile or decoding reach the caller.
    ''' </summary>
    Public Shared Function GetDeviceTitles() As List(Of String)

        Dim XmlFilename As New System.IO.FileInfo(SELREREX.SystemMain.modSystem.DocumentPath & "db\DeviceDetails.xml")
        Dim XmlBuilder As New clsXmlBuilder

        Dim All As List(Of String) = XmlBuilder.GetFullFile(XmlFilename.FullName)
        Dim Results As New List(Of String)
        Dim FoundText As String = "SerialPort;DeviceTitle;"
        For i1 = 0 To All.Count - 1
            If All(i1).Contains(FoundText) Then
                Dim ResultText As String = All(i1)
                ResultText = ResultText.Substring(ResultText.LastIndexOf(";") + ";".Length)
                ResultText = System.Text.Encoding.Unicode.GetString(SELREREX.String.modString.FromHex(ResultText, Nothing))
                Results.Add(ResultText)
            End If
        Next

        Return Results


    End Function

    ''' <summary>
    ''' Expects a reply containing TITLE[hex] and optionally CONFIG[path]. Failed requests, empty
    ''' replies and replies without TITLE[ are ignored.
    ''' </summary>
    Private Sub WC_Titles_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs)
        Try

            If e Is Nothing OrElse e.Error IsNot Nothing Then Exit Sub


            Dim str As String = e.Result

            If String.IsNullOrEmpty(str) Then Exit Sub

            If Not str.Contains("TITLE[") Then Exit Sub

            Dim Title As String = SELREREX.String.modString.ExtractStringFromString(str, 0, "TITLE[", "]", False)
            ' SettingsPathOnline is updated even when the title turns out empty, but TitleFound is
            ' raised only for a non-empty title.
            _SettingsPathOnline = SELREREX.String.modString.ExtractStringFromString(str, 0, "CONFIG[", "]", False)

            If Not String.IsNullOrEmpty(Title) Then
                Title = System.Text.Encoding.Unicode.GetString(SELREREX.String.modString.FromHex(Title, Nothing))

                RaiseEvent TitleFound(Me, Title, _SettingsPathOnline)
            End If

        Catch ex As Exception

        End Try

    End Sub

    Public Function CompareTo(other As clsPortInfo) As Integer Implements IComparable(Of clsPortInfo).CompareTo
        If other Is Nothing Then Return 1

        ' Compares other against Me, so sorting gives descending string order, e.g. COM9, COM3,
        ' COM10. A Nothing argument counts as smaller.
        Return String.Compare(other.PortName, Me.PortName)
    End Function

End Class
