' Builds a label and text box on a Windows Forms control for every public field inside each public
' field of a clsUpdateInfo, and copies values between those boxes and the object. It also fills
' the object's software, module, computer and web sections, and ReadClassFromFile gathers them
' before laying out the form. ObjectTop is a vertical cursor shared by the layout methods. A text
' box is filled or read back only once it already exists, so the first pass adds empty boxes and a
' later pass shows or stores the values.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

Public Class clsWindowsControl

    Public Property ObjectTop As Integer
    Dim cFunctions As New clsUpdateFunctions

    Public Sub CreateFormElements(ByVal WriteDataFromTextBoxToClass As Boolean, ByVal NewObjectTop As Integer, ByVal myUpdateInfo As clsUpdateInfo, ByRef BaseControl As Control)

        ObjectTop = NewObjectTop

        ' Each top-level field holds a section object whose public fields each become one row; 10
        ' pixels separate sections.
        For Each FieldMain As Reflection.FieldInfo In myUpdateInfo.GetType.GetFields
            If FieldMain.MemberType = Reflection.MemberTypes.Field Then

                For Each FieldChild As Reflection.FieldInfo In FieldMain.GetValue(myUpdateInfo).GetType.GetFields
                    CreateFormElement(FieldMain, FieldChild, WriteDataFromTextBoxToClass, myUpdateInfo, BaseControl)
                Next
            End If
            ObjectTop += 10
        Next
    End Sub

    ''' <summary>
    ''' Keys join the section and field names with an underscore, the same text CreateFormElement
    ''' shows on labels.
    ''' </summary>
    Public Function CreateDictionaryOfClass(ByVal Obj As Object) As Dictionary(Of String, Object)
        Dim Dic As New Dictionary(Of String, Object)
        Dim Value As Object = Nothing
        For Each FieldMain As Reflection.FieldInfo In Obj.GetType.GetFields
            If FieldMain.MemberType = Reflection.MemberTypes.Field Then
                For Each FieldChild As Reflection.FieldInfo In FieldMain.GetValue(Obj).GetType.GetFields
                    Try
                        Value = FieldChild.GetValue(FieldMain.GetValue(Obj))
                    Catch ex As Exception

                    End Try
                    Dic.Add(FieldMain.Name & "_" & FieldChild.Name, Value)
                Next
            End If
            ' Moves the shared cursor although nothing is placed, so a later layout starting from
            ' ObjectTop begins lower.
            ObjectTop += 10
        Next
        Return Dic
    End Function

    Private Sub CreateFormElement(ByVal fiMain As System.Reflection.FieldInfo, ByVal fiChild As System.Reflection.FieldInfo, ByVal WriteDataFromTextBoxToClass As Boolean, ByRef myUpdateInfo As clsUpdateInfo, ByRef BaseControl As Control)
        Dim txtbox As New TextBox, lbl As New Label
        Dim LeftLabel As Integer = 50, LeftTextBox As Integer = 250

        lbl.Text = fiMain.Name & "_" & fiChild.Name
        lbl.Name = "lbl_" & fiMain.Name & "_" & fiChild.Name
        lbl.Left = LeftLabel
        lbl.Top = _ObjectTop
        lbl.AutoSize = True
        ' Find searches only the direct children of BaseControl, so each name is added once and
        ' later passes reuse it.
        If BaseControl.Controls.Find(lbl.Name, False).Length = 0 Then
            BaseControl.Controls.Add(lbl)
        End If
        '
        txtbox.Font = New Font("Lucida Console", 9, FontStyle.Regular)
        txtbox.Name = "txt_" & fiMain.Name & "_" & fiChild.Name
        txtbox.Left = LeftTextBox
        txtbox.Top = _ObjectTop
        txtbox.Width = 200
        Dim wValue = fiChild.GetValue(fiMain.GetValue(myUpdateInfo))
        If BaseControl.Controls.Find(txtbox.Name, False).Length = 0 Then
            BaseControl.Controls.Add(txtbox)
        Else
            ' The new box is discarded in favour of the existing one, which keeps its position.
            txtbox.Dispose()
            txtbox = BaseControl.Controls.Find(txtbox.Name, False)(0)
            ' False copies the field into the box through PP, so Nothing shows as empty text. True
            ' writes the box back, parsed by VersionParser when the field holds a Version and
            ' stored as text otherwise.
            If WriteDataFromTextBoxToClass = False Then
                txtbox.Text = cFunctions.PP(wValue)
            Else
                If TypeOf wValue Is Version Then
                    fiChild.SetValue(fiMain.GetValue(myUpdateInfo), cFunctions.VersionParser(txtbox.Text))
                Else
                    fiChild.SetValue(fiMain.GetValue(myUpdateInfo), txtbox.Text)
                End If
            End If
        End If
        '
        _ObjectTop += txtbox.Height

    End Sub

    ''' <summary>
    ''' Replaces the passed section with a new instance; an exception stops the remaining
    ''' assignments, leaving those fields unset.
    ''' </summary>
    Public Sub GetInfoFromWeb(ByRef WebInfo As clsUpdateInfo.WebInfoClass)
        WebInfo = New clsUpdateInfo.WebInfoClass
        With WebInfo
            Try
                .Name = SELREREX.Web.modWeb.ReadExternalUserName()
                .ExternalIp = SELREREX.Web.modWeb.ReadExternalIp()
                .Browser = "NO BROWSER; SOFTWARE"
            Catch ex As Exception

            End Try
        End With
    End Sub

    ''' <summary>
    ''' FileName receives the machine name, Title the user name, and ProductVersion the OS version
    ''' parsed by VersionParser.
    ''' </summary>
    Public Sub GetInfoFromComputer(ByRef ComputerInfo As clsUpdateInfo.ComputerInfoClass)
        ComputerInfo = New clsUpdateInfo.ComputerInfoClass
        With ComputerInfo
            Try
                .FileName = My.Computer.Name
                .ProductVersion = cFunctions.VersionParser(My.Computer.Info.OSVersion)
                .Title = Environment.UserName
                .OperatingSystem = My.Computer.Info.OSFullName
                .InternalIp = SELREREX.Web.modWeb.IpAddress()
            Catch ex As Exception

            End Try
        End With
    End Sub

    Public Sub GetInfoFromFile(ByVal BaseDirectory As DirectoryInfo, ByVal fi As FileInfo, ByRef SoftwareInfo As clsUpdateInfo.SoftwareInfoClass)
        SoftwareInfo = New clsUpdateInfo.SoftwareInfoClass
        Dim sVerInfo As FileVersionInfo
        Try
            sVerInfo = FileVersionInfo.GetVersionInfo(fi.FullName)
            With SoftwareInfo
                .BaseDirectory = BaseDirectory.FullName
                .FileName = fi.FullName
                .Title = cFunctions.PP(sVerInfo.FileDescription)
                .Comments = cFunctions.PP(sVerInfo.Comments)
                .ProductVersion = cFunctions.VersionParser(sVerInfo.ProductVersion)
                .AssemblyVersion = New Version(0, 0, 0, 0)
                .History = GetHistoryForFile(fi)
            End With
        Catch ex As Exception
            ' Do Nothing
        End Try
        sVerInfo = Nothing
    End Sub

    Public Sub SetHistoryToFile(ByVal fi As System.IO.FileInfo, ByVal HistoryText As String)
        Try
            ' Swaps the last extension for .log, so C:\App\Tool.exe becomes C:\App\Tool.log; a
            ' path with no dot makes Substring throw, and the last Catch swallows it.
            fi = New FileInfo(fi.FullName.Substring(0, fi.FullName.LastIndexOf(".")) & ".log")
            If fi.Exists Then
                fi.Delete()
            End If
            SaveFile(fi.FullName, HistoryText)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Throw
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With the default OverWrite of True no prompt appears, and the StreamWriter truncates any
    ''' existing file.
    ''' </summary>
    Private Function SaveFile(ByVal Dateiname As String, ByVal NewData As String, Optional ByVal OverWrite As Boolean = True) As Boolean
        If Dateiname = "" Then Return False

        If OverWrite = False Then
            If Dir(Dateiname) <> "" Then
                If MsgBox("File already exists. Overwrite file?" & vbNewLine & Dateiname, MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return False
            End If
        End If

        Dim objWriter As New System.IO.StreamWriter(Dateiname, False)

        objWriter.Write(NewData)
        objWriter.Close()

        Return True
    End Function

    Public Function GetHistoryForFile(ByVal fi As System.IO.FileInfo) As String
        Dim History As String = ""
        Try
            ' Uses the same .log rule as SetHistoryToFile; a missing file or any error gives an
            ' empty string.
            fi = New FileInfo(fi.FullName.Substring(0, fi.FullName.LastIndexOf(".")) & ".log")
            History = LoadStringFromFile(fi.FullName)
        Catch ex As Exception
        End Try
        Return History
    End Function

    Private Function LoadStringFromFile(ByVal DateiName As String) As String
        Dim wData As String = ""
        If Not IO.File.Exists(DateiName) Then Return wData

        Dim objReader As New System.IO.StreamReader(DateiName, System.Text.Encoding.UTF8)

        wData = objReader.ReadToEnd()
        objReader.Close()

        Return wData
    End Function

    ''' <summary>
    ''' Sets fixed demonstration values; the version parses to 7.2.6044.0 through the device path.
    ''' </summary>
    Private Sub GetInfoFromDevice(ByRef DeviceInfo As clsUpdateInfo.DeviceInfoClass)
        DeviceInfo = New clsUpdateInfo.DeviceInfoClass
        With DeviceInfo
            Try
                .Name = "F-SCAN TOUCH"
                .Version = cFunctions.VersionParser("V7.02FT,6044")
                .Class = "Frequency generator"
                .PersonalCode = "demonstration"
            Catch ex As Exception

            End Try
        End With
    End Sub

    Public Sub ReadClassFromFile(ByVal fiMain As FileInfo, ByVal fiModule As FileInfo, ByRef UpdateInfo As clsUpdateInfo, ByRef MainForm As Control)

        GetInfoFromFile(fiMain.Directory, fiMain, UpdateInfo.SoftwareInfo)
        ' The module section also records the main file's directory as its base.
        GetInfoFromFile(fiMain.Directory, fiModule, UpdateInfo.ModuleInfo)
        GetInfoFromComputer(UpdateInfo.ComputerInfo)
        GetInfoFromWeb(UpdateInfo.WebInfo)

        ' Passes the current cursor so new rows continue below earlier ones, and False so existing
        ' boxes show the freshly gathered values.
        CreateFormElements(False, _ObjectTop, UpdateInfo, MainForm)

    End Sub


End Class
