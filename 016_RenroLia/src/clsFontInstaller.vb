Imports System.IO
Imports System.Runtime.InteropServices

Public Class clsFontInstaller
    ' installs a font (adds it into the 
    ' registry and winfontdir, making it 
    ' visible for all apps. the font will
    ' remain usable even after reboots.
    '
    ' DO NOT GET CONFUSED BY THIS FUNCTION
    ' NAME. INSTALLING A FONT DOES NOT ADD
    ' A "STARTMENU ENTRY" OR DO ANYTHING
    ' OF THAT TYPE.
    ' INSTALLING A FONT PLACES THE FONT 
    ' INFORMATION LISTED IN THE REGISTRY SO 
    ' VB AND OTHER APPS HAVE ACCESS TO THE 
    ' FONT.

    ' the necessary api calls
    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Public Shared Function SendMessage( _
        ByVal hWnd As Integer, _
        ByVal Msg As UInt32, _
        ByVal wParam As Integer, _
        ByVal lParam As Integer) _
    As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WriteProfileString", SetLastError:=True)> _
    Public Shared Function WriteProfileString(ByVal lpszSection As String, _
    ByVal lpszKeyName As String, _
    ByVal lpszString As String) As Int32
    End Function

    <DllImport("gdi32", EntryPoint:="AddFontResource")> _
    Public Shared Function AddFontResource( _
    ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' Copies the font into the Fonts folder, registers it with GDI, tells all windows, and records
    ''' it in the fonts section of the profile.
    ''' </summary>
    Public Sub InstallFont(ByVal fi As IO.FileInfo)

        Dim rc As Integer
        Dim sOut As Integer
        Const WM_FONTCHANGE As UInt32 = &H1D
        ' HWND_BROADCAST sends the message to all top-level windows.
        Const HWND_BROADCAST As Integer = &HFFFF
        Const ADDED As Integer = 1

        ' copy the font to the user's winfontdir
        Dim fontFile As New FileInfo(WinFontDir & "\" & fi.Name)
        ' A file of the same name already in the Fonts folder counts as installed. It is not
        ' overwritten or registered again.
        If fontFile.Exists = False Then
            ' copy the source font
            fi.CopyTo(fontFile.FullName)
            ' add the font resource then broadcast 
            ' the news so other windows will know 
            ' also update reg so it'll be there 
            ' next time
            rc = AddFontResource(fontFile.FullName)
            ' AddFontResource returns the number of fonts added. Only exactly 1 leads to the
            ' broadcast and the profile entry.
            If rc = ADDED Then
                ' tell everyone else a new font arrived
                sOut = SendMessage(HWND_BROADCAST, WM_FONTCHANGE, 0, 0)
                ' update registry
                rc = WriteProfileString("fonts", FontName(fi) & " (TrueType)", fi.Name)
            End If

        Else
            'font already installed
        End If
    End Sub

    Private Function FontName(ByVal fi As FileInfo) As String
        Dim path As String = fi.Name
        ' Example: "MyFont.ttf" minus ".ttf" gives "MyFont". A name without an extension is
        ' returned whole.
        path = path.Substring(0, path.Length - fi.Extension.Length)
        Return path
    End Function
    Private ReadOnly Property WinFontDir As String
        Get
            Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Fonts)
        End Get
    End Property
End Class
