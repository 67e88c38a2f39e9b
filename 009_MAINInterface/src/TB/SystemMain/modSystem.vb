Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports MAINInterface.TB.Controls

Namespace TB.SystemMain
''' <summary>
''' Application and environment helpers. Every folder path returned here ends with "\".
''' </summary>
Public Module modSystem

#Region "Anwendungsversion, Name"
    ''' <summary>
    ''' Den Namen einer Anwendung auslesen
    ''' </summary>
    ''' <remarks>
    ''' Der Aufrufende muss selbst fest halten auf welche Anwendung er sich bezieht
    ''' </remarks>
    Public Function ApplicationName() As String
        ' MainWindowTitle is empty when the process has no main window yet, so the module file
        ' name is used instead.
        ApplicationName = Diagnostics.Process.GetCurrentProcess().MainWindowTitle
        If String.IsNullOrEmpty(ApplicationName) Then
            ApplicationName = Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName
        End If
        ' The name is cut at the first dot, for the title as well as the file name: "App.Tool.exe"
        ' gives "App" and "My App v1.2" gives "My App v1".
        If ApplicationName.Contains(".") Then
            ApplicationName = ApplicationName.Substring(0, ApplicationName.IndexOf("."))
        End If
    End Function
    ''' <summary>
    ''' Die aufrufende Anwendung finden und die Version auslesen
    ''' </summary>
    ''' <returns>Version der Anwendung (Standardmäßig 4 Versions-Teile vorhanden 1.0.3.9)</returns>
    Public Function ApplicationVersion() As String
        ' "?.?" is returned when the lookup throws.
        Dim ret As String = "?.?"
        Try
            ' GetCallingAssembly gives the assembly that called this function, so the version is
            ' the caller's and not this library's.
            Dim a As Assembly = Assembly.GetCallingAssembly
            ' CodeBase is a file URI; LocalPath turns it into a plain file path for
            ' FileVersionInfo.
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(New Uri(a.CodeBase).LocalPath)
            ret = fvi.FileVersion
        Catch ex As Exception
            ex = ex
        End Try
        Return ret
    End Function

    ''' <summary>The full path of the running program's file (the entry assembly).</summary>
    Public Function ExecutingApplicationPath() As String
        Dim a As Assembly = If(Assembly.GetEntryAssembly, Assembly.GetCallingAssembly)
        Return New Uri(a.CodeBase).LocalPath
    End Function

    Public Function ExecutingApplication() As String
        ' An empty string is returned when the lookup throws.
        Dim ret As String = ""
        Try
            Dim a As Assembly = Assembly.GetCallingAssembly
            Dim loc As Uri = New Uri(a.CodeBase)
            ret = loc.LocalPath
        Catch ex As Exception
            ex = ex
        End Try
        Return ret
    End Function

#End Region

#Region "Hardware Eigenschaften"
    Public Function Is64BitHardware() As Boolean
        Return Wow.Is64BitOperatingSystem
    End Function
    Public Function Is64BitSoftware() As Boolean
        Return Wow.Is64BitProcess
    End Function
#End Region

#Region "DeveloperEinstellungen"
    Public Function IsInDesignMode(ByVal Control As ComponentModel.Component) As Boolean
        ' Site is only set on a sited component, so this returns False at runtime and before the
        ' designer has sited the control.
        If Not Control Is Nothing AndAlso Not Control.Site Is Nothing Then
            Return Control.Site.DesignMode
        End If
        Return False
    End Function
    ''' <summary>
    ''' Prüfen ob ausführende Assembly eine DEBUG-Compilierung ist
    ''' </summary>
    ''' <returns>TRUE=Debug; FALSE=Release</returns>
    Public Function IsDebug() As Boolean
        ' GetExecutingAssembly is this library's assembly, not the application's.
        Return IsDebug(Assembly.GetExecutingAssembly())
    End Function
    ''' <summary>
    ''' Prüfen ob eine Assembly eine DEBUG-Compilierung ist
    ''' </summary>
    ''' <param name="assembly">Zu prüfende Assembly</param>
    ''' <returns>TRUE=Debug; FALSE=Release</returns>
    Public Function IsDebug(ByVal assembly As Assembly) As Boolean
        Dim attr As Object()
        attr = assembly.GetCustomAttributes(GetType(DebuggableAttribute), True)
        If attr Is Nothing OrElse attr.Length = 0 Then Return False

        Dim dbg As Object = CType(attr(0), DebuggableAttribute)
        ' Debug builds turn on JIT tracking in the DebuggableAttribute.
        If dbg.IsJITTrackingEnabled Then Return True

        Return False
    End Function
    ''' <summary>
    ''' Prüfen ob ausführende Assembly eine RELEASE-Compilierung ist
    ''' </summary>
    ''' <returns>TRUE=Release; FALSE=Debug</returns>
    Public Function IsRelease() As Boolean
        Return IsRelease(Assembly.GetExecutingAssembly())
    End Function
    ''' <summary>
    ''' Prüfen ob eine Assembly eine RELEASE-Compilierung ist
    ''' </summary>
    ''' <param name="assembly">Zu prüfende Assembly</param>
    ''' <returns>TRUE=Release; FALSE=Debug</returns>
    Public Function IsRelease(ByVal assembly As Assembly) As Boolean
        Dim attr As Object()
        attr = assembly.GetCustomAttributes(GetType(DebuggableAttribute), True)
        If attr Is Nothing OrElse attr.Length = 0 Then Return True

        Dim dbg As Object = CType(attr(0), DebuggableAttribute)
        ' True when the Default bit is not set in the debugging flags.
        If (dbg.DebuggingFlags And DebuggableAttribute.DebuggingModes.Default) = DebuggableAttribute.DebuggingModes.None Then Return True

        Return False
    End Function
#End Region

#Region "Cultur Info"
    ''' <summary>
    ''' Cultur-Info des aktuellen Threads installierten Programmes auslesen
    ''' </summary>
    ''' <returns>Dictionary mit Cultur-Info aus .NET-Info dupliziert</returns>
    Public Function ReadCultureInfo() As Generic.Dictionary(Of String, Object)
        ' CurrentCulture belongs to the calling thread, so other threads can get a different
        ' result.
        Dim CI As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture

        ' The keys are the CultureInfo property names and the values are the property values.
        ReadCultureInfo = New Generic.Dictionary(Of String, Object)

        With CI
            ReadCultureInfo.Add("CompareInfo", .CompareInfo)
            ReadCultureInfo.Add("DisplayName", .DisplayName)
            ReadCultureInfo.Add("EnglishName", .EnglishName)
            ReadCultureInfo.Add("IsNeutralCulture", .IsNeutralCulture)
            ReadCultureInfo.Add("IsReadOnly", .IsReadOnly)
            ReadCultureInfo.Add("LCID", .LCID)
            ReadCultureInfo.Add("Name", .Name)
            ReadCultureInfo.Add("NativeName", .NativeName)
            ReadCultureInfo.Add("Parent", .Parent)
            ReadCultureInfo.Add("TextInfo", .TextInfo)
            ReadCultureInfo.Add("ThreeLetterISOLanguageName", .ThreeLetterISOLanguageName)
            ReadCultureInfo.Add("ThreeLetterWindowsLanguageName", .ThreeLetterWindowsLanguageName)
            ReadCultureInfo.Add("TwoLetterISOLanguageName", .TwoLetterISOLanguageName)
        End With
    End Function
#End Region

#Region "CommandLine"
    ''' <summary>The GetCommandLineArgs member gives access to all of the command arguments passed to the program</summary>
    ''' <returns>Dictionary containing the parameters passed to the program</returns>
    Public Function GetCommandLineArgs() As Generic.Dictionary(Of String, String)
        ' Environment.GetCommandLineArgs includes the program path as the first element, which
        ' becomes a key with an empty value.
        Return GetCommandLineArgs(Environment.GetCommandLineArgs)
    End Function
    ''' <summary>The GetCommandLineArgs member gives access to all of the command arguments passed to the program</summary>
    ''' <param name="SetKeyToLowerCase">Set the key in lower case</param>
    ''' <returns>Dictionary containing the parameters passed to the program</returns>
    Public Function GetCommandLineArgs(ByVal SetKeyToLowerCase As Boolean) As Generic.Dictionary(Of String, String)
        Return GetCommandLineArgs(SetKeyToLowerCase, False)
    End Function
    ''' <summary>The GetCommandLineArgs member gives access to all of the command arguments passed to the program</summary>
    ''' <param name="SetKeyToLowerCase">Set the key in lower case</param>
    ''' <param name="RemoveStarterCharsInKey">Remove in the key - or / if any, or let the key as is</param>
    ''' <returns>Dictionary containing the parameters passed to the program</returns>
    Public Function GetCommandLineArgs(ByVal SetKeyToLowerCase As Boolean, ByVal RemoveStarterCharsInKey As Boolean) As Generic.Dictionary(Of String, String)
        ' This always reads the process arguments; the flags only change the keys.
        Dim tdin As Generic.Dictionary(Of String, String) = GetCommandLineArgs(Environment.GetCommandLineArgs)
        Dim Ret As New Generic.Dictionary(Of String, String)

        For Each S As String In tdin.Keys
            Dim tKey As String = S
            If RemoveStarterCharsInKey Then
                ' Dashes are trimmed before slashes: "--x" and "-/x" give "x", but "/-x" gives
                ' "-x".
                tKey = tKey.TrimStart(New Char() {"-"})
                tKey = tKey.TrimStart(New Char() {"/"})
            End If
            ' After lowering or trimming, two different arguments can map to the same key, and
            ' the last of them wins.
            If SetKeyToLowerCase Then tKey = tKey.ToLower
            Ret(tKey) = tdin(S)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Detail Arguments passed to the program in usuable format (Dictionary)
    ''' </summary>
    ''' <returns>Dictionary with for each args a the name in Key if arguments is a setting like Arg1=ImportantForTheProgram or value of value key if pure args (not setting like)</returns>
    Public Function GetCommandLineArgs(ByVal Data() As String) As Generic.Dictionary(Of String, String)
        Dim Ret As New Generic.Dictionary(Of String, String)
        ' Passing Nothing falls back to the process arguments.
        If Data Is Nothing Then Data = Environment.GetCommandLineArgs

        For Each S As String In Data
            ' The split is at the first "=" only: "a=b=c" gives key "a" with value "b=c", "=x"
            ' gives an empty key, and an argument without "=" gets an empty value.
            Dim i As Integer = S.IndexOf("=")
            Dim K As String
            Dim V As String
            If i > -1 Then
                K = S.Substring(0, i)
                V = S.Substring(i + 1)
            Else
                K = S
                V = ""
            End If
            AddToDic(Ret, K, V)
        Next
        Return Ret
    End Function
#End Region

#Region "Ordner Anwendung/Documentenverzeichnis"
    ''' <summary>
    ''' Dokumentenverzeichnis der aufrufenden Assembly auslesen
    ''' </summary>
    ''' <returns>Verzeichnis<remarks>Verzeichnisname = Dokumenten-Verzeichnis + Assembly-Name</remarks></returns>
    Public Function DocumentPathAllUsers() As String
        Return DocumentPathAllUsers(Nothing)
    End Function
    ''' <summary>
    ''' Documentenverzeichnis einer Anwendung auslesen
    ''' </summary>
    ''' <param name="Asm">Letzte Assembly die aufgerufen worden ist (Meist Main Form)</param>
    ''' <returns>Documentenverzeichnis<remarks>Verzeichnisname = Dokumenten-Verzeichnis + Assembly-Name</remarks></returns>
    Public Function DocumentPathAllUsers(ByVal Asm As Assembly) As String
        ' GetEntryAssembly can be Nothing. Asm.CodeBase then throws, and the Catch branch builds
        ' the path from MyDocuments and ProductName.
        If Asm Is Nothing Then Asm = Assembly.GetEntryAssembly

        Try
            Dim tf As New IO.FileInfo(New Uri(Asm.CodeBase).LocalPath)
            ' CommonDocuments is shared by all users, unlike Personal in DocumentPath.
            DocumentPathAllUsers = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
            If Not DocumentPathAllUsers.EndsWith("\") Then DocumentPathAllUsers &= "\"
            ' The file extension is stripped, so "Tool.exe" gives "<CommonDocuments>\Tool\".
            DocumentPathAllUsers &= tf.Name.Substring(0, tf.Name.Length - tf.Extension.Length)
            If Not DocumentPathAllUsers.EndsWith("\") Then DocumentPathAllUsers &= "\"
        Catch ex As Exception
            DocumentPathAllUsers = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            If Microsoft.VisualBasic.Right(DocumentPathAllUsers, 1) <> "\" Then DocumentPathAllUsers &= "\"
            DocumentPathAllUsers &= Application.ProductName
            If Microsoft.VisualBasic.Right(DocumentPathAllUsers, 1) <> "\" Then DocumentPathAllUsers &= "\"
        End Try
    End Function
    ''' <summary>
    ''' Dokumentenverzeichnis der aufrufenden Assembly auslesen
    ''' </summary>
    ''' <returns>Verzeichnis<remarks>Verzeichnisname = Dokumenten-Verzeichnis + Assembly-Name</remarks></returns>
    Public Function DocumentPath() As String
        Return DocumentPath(Nothing)
    End Function
    ''' <summary>
    ''' Documentenverzeichnis einer Anwendung auslesen
    ''' </summary>
    ''' <param name="Asm">Letzte Assembly die aufgerufen worden ist (Meist Main Form)</param>
    ''' <returns>Documentenverzeichnis<remarks>Verzeichnisname = Dokumenten-Verzeichnis + Assembly-Name</remarks></returns>
    Public Function DocumentPath(ByVal Asm As Assembly) As String
        If Asm Is Nothing Then Asm = Assembly.GetEntryAssembly

        Try
            Dim tf As New IO.FileInfo(New Uri(Asm.CodeBase).LocalPath)
            DocumentPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            If Not DocumentPath.EndsWith("\") Then DocumentPath &= "\"
            ' The file extension is stripped, so "Tool.exe" gives "<Personal>\Tool\".
            DocumentPath &= tf.Name.Substring(0, tf.Name.Length - tf.Extension.Length)
            If Not DocumentPath.EndsWith("\") Then DocumentPath &= "\"
        Catch ex As Exception
            DocumentPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            If Microsoft.VisualBasic.Right(DocumentPath, 1) <> "\" Then DocumentPath &= "\"
            DocumentPath &= Application.ProductName
            If Microsoft.VisualBasic.Right(DocumentPath, 1) <> "\" Then DocumentPath &= "\"
        End Try
    End Function
    ''' <summary>
    ''' Anwendungsverzeichnis der aufrufenden Assembly auslesen
    ''' </summary>
    ''' <returns>Ordner der Anwendung</returns>
    ''' <remarks>Bei ClickOnce-Anwendung kann das Installationsverzeichnis nicht geschrieben werden</remarks>
    Public Function AppPath() As String
        ' ExecutablePath is the host executable, which can differ from the folder of a loaded
        ' library assembly.
        AppPath = New FileInfo(Application.ExecutablePath).DirectoryName
        If Microsoft.VisualBasic.Right(AppPath, 1) <> "\" Then AppPath &= "\"
    End Function

    ''' <summary>
    ''' Anwendungsverzeichnis einer Anwendung auslesen
    ''' </summary>
    ''' <param name="Asm">Letzte Assembly die aufgerufen worden ist (Meist Main Form)</param>
    ''' <returns>Ordner der Anwendung</returns>
    ''' <remarks>Bei ClickOnce-Anwendung kann das Installationsverzeichnis nicht geschrieben werden</remarks>
    Public Function AppPath(ByVal Asm As Assembly) As String
        Dim di As FileInfo
        Dim u As Uri
        If Asm Is Nothing Then Asm = Assembly.GetEntryAssembly
        ' Without an entry assembly, the host executable's folder is used.
        If Asm Is Nothing Then Return AppPath() 'Bei der Entwicklung kommen wir hierhin!

        u = New Uri(Asm.CodeBase)
        di = New FileInfo(u.LocalPath)

        AppPath = di.Directory.FullName
        If Microsoft.VisualBasic.Right(AppPath, 1) <> "\" Then AppPath &= "\"
    End Function
#End Region

#Region "Anwendung automatisch beim Systemstart starten"

    ''' <summary>
    ''' Auslesen ob die Anwendung einen Autostart hat
    ''' </summary>
    ''' <returns>TRUE/FALSE - AutoStart in der Registry (im Anwenderbereich) hinterlegt oder nicht</returns>
    ''' <remarks>Key: Software\Microsoft\Windows\CurrentVersion\Run - Value: EXEname (ohne Path)</remarks>
    Public Function GetAutoStartApplication() As Boolean
        Try
            ' Any failure, including a missing Run key that leaves Reg as Nothing, ends in the
            ' Catch and returns False.
            Using Reg As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
            ' The value name is the exe file name without its path, so executables with the same
            ' name in different folders share one entry.
            If Not Reg.GetValue(New IO.FileInfo(Application.ExecutablePath).Name) Is Nothing Then
                Return True
            End If
            End Using
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Anwendung zum AutoStart erweitern
    ''' </summary>
    ''' <param name="Active">TRUE/FALSE Willst du die Anwendung als Startup. Hinzufügen oder entfernen</param>
    ''' <returns>-1=Erfolgreich; 0=Fehlgeschlagen (Berechtigung?)</returns>
    ''' <remarks>Key: Software\Microsoft\Windows\CurrentVersion\Run - Value: EXEname (ohne Path)</remarks>
    Public Function SetAutoStartApplication(ByVal Active As Boolean) As Integer
        Try
            Using Reg As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
            Dim RegValue As String = "0"
            If Active Then
                ' The path is quoted so that spaces survive. GetCommandLineArgs later reads
                ' "/autorun=1" as key "/autorun" with value "1".
                RegValue = """" & Application.ExecutablePath & """ /autorun=1"

                Reg.SetValue(New IO.FileInfo(Application.ExecutablePath).Name, RegValue, Microsoft.Win32.RegistryValueKind.String)
            Else
                ' With throwOnMissingValue set to False, removing an entry that does not exist
                ' still counts as success.
                Reg.DeleteValue(New IO.FileInfo(Application.ExecutablePath).Name, False)
            End If
            End Using
        Catch ex As Exception
            ' Return codes follow the VB boolean convention: 0 means failure and -1 means success.
            Return 0
        End Try
        Return -1
    End Function

#End Region

    ''' <summary>
    ''' The program's title: the AssemblyTitle of the entry assembly (the calling one when there is
    ''' none), else its ApplicationName.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Function ApplicationTitle() As String
        Dim a As Assembly = If(Assembly.GetEntryAssembly, Assembly.GetCallingAssembly)
        Dim t As AssemblyTitleAttribute = CType(Attribute.GetCustomAttribute(a, GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
        If t IsNot Nothing AndAlso Not String.IsNullOrEmpty(t.Title) Then Return t.Title
        Dim n As String = a.GetName.Name
        If Not String.IsNullOrEmpty(n) Then Return n
        Return ApplicationName()
    End Function

    ''' <summary>
    ''' True when the file can be written: its folder is created if needed and the file opened for
    ''' appending (a file made only by this test is deleted again).
    ''' </summary>
    Public Function TestWritePermissionOk(ByVal fi As FileInfo) As Boolean
        Try
            Dim Existed As Boolean = File.Exists(fi.FullName)
            If Not fi.Directory.Exists Then fi.Directory.Create()
            Using fs As New FileStream(fi.FullName, FileMode.Append, FileAccess.Write)
            End Using
            If Not Existed Then File.Delete(fi.FullName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>Restores the window (SW_RESTORE) and brings it to the front (Windows).</summary>
    Public Sub BringWindowOnTop(ByVal hWnd As IntPtr)
        If hWnd = IntPtr.Zero Then Return
        ShowWindow(hWnd, 9)
        SetForegroundWindow(hWnd)
    End Sub

End Module
End Namespace
