' Lets the user pick a file, reads its bytes, decodes them with the detected or user-chosen
' encoding and parses them into records with clsMotorola. The raw text and the parsed records are
' shown side by side. The records are also published under the "Motorola" key of
' TBHApplication.NavigationObjectContainer. The full path is stored under "MotFileReaderLastFile",
' so Init can reload the same file whenever the control is created or loaded again.
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports System.Text
Imports System.Windows

Public Class MotFileReader


#Region "Private variables"
    ''' <summary>
    ''' Shared by every instance: set false when LoadFile starts and true when it completes, so
    ''' other code can tell whether the published records are complete.
    ''' </summary>
    Public Shared IsReady As Boolean  = False
    Private WithEvents DlgOpen As System.Windows.Forms.OpenFileDialog
    Private WithEvents FileWatcher As FileSystemWatcher

    Private _Data As ObjectModel.ObservableCollection(Of MotFileData)

#End Region


    Private Sub btnOpenFile_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenFile.Click
        ' The dialog and its filter are set up only once and then reused, while the suggested file
        ' name is refreshed from settings on every click.
        If DlgOpen Is Nothing Then
            DlgOpen = New System.Windows.Forms.OpenFileDialog()

            If Not String.IsNullOrEmpty(My.Settings.InitDirectoryLoad) Then
                DlgOpen.InitialDirectory = My.Settings.InitDirectoryLoad
            End If

            DlgOpen.Multiselect = False
            DlgOpen.Filter = "All files (*.*)|*.*|Motorola (*.mot)|*.mot"
            DlgOpen.FilterIndex = 1
        End If

        If Not String.IsNullOrEmpty(My.Settings.InitFileMotLoad) Then
            DlgOpen.FileName = My.Settings.InitFileMotLoad
        End If

        ' Cancelling the dialog keeps whatever file is currently loaded.
        If DlgOpen.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim fi As New FileInfo(DlgOpen.FileName)
            LoadFile(fi)
        End If
    End Sub


    Private Sub LoadFile(fi As FileInfo)

        If fi Is Nothing Then Exit Sub

        IsReady = False

        'Update back the FileInfo to the Main container of the system
        SELREREX.Controls.modControls.AddToDic(TBHApplication.NavigationObjectContainer, "MotFileReaderLastFile", fi.FullName)

        My.Settings.InitDirectoryLoad = fi.Directory.FullName
        My.Settings.InitFileMotLoad = fi.FullName
        My.Settings.Save()

        ' Only one watcher is kept: the previous one is disposed, and the new one is filtered on
        ' the file name, so it reports changes to this file alone.
        If FileWatcher IsNot Nothing Then FileWatcher.Dispose()
        FileWatcher = New IO.FileSystemWatcher(fi.Directory.FullName)
        FileWatcher.IncludeSubdirectories = False
        FileWatcher.NotifyFilter = CType((((IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.FileName) _
                                           Or IO.NotifyFilters.LastWrite) _
                                           Or IO.NotifyFilters.Size), System.IO.NotifyFilters)

        FileWatcher.Filter = fi.Name
        FileWatcher.EnableRaisingEvents = True

        Dim EncodingDetected As Encoding = clsTextEncodingDetector.GetFileEncoding(fi)
        ' Detection always runs, but its result replaces the selector's encoding only in
        ' auto-detect mode; otherwise the user's choice decodes the bytes.
        If EncodingSelector1.AutoDetect Then EncodingSelector1.Encoding = EncodingDetected

        Dim Data() As Byte
        Dim DataReadToEnd As String = ""

        ' For a missing file the text stays empty, so an empty string is parsed, displayed and
        ' published.
        If fi.Exists Then

            Data = My.Computer.FileSystem.ReadAllBytes(fi.FullName)

            DataReadToEnd = EncodingSelector1.Encoding.GetString(Data)

        End If

        Dim clsMot As New clsMotorola
        _Data = clsMot.InterpreterToMotFile(DataReadToEnd, 256)
        txtReaderContent.Text = DataReadToEnd
        dgvContent.ItemsSource = _Data

        ' MotGraphic reads the records from this key, so it shows whatever file was loaded here
        ' last.
        TBHApplication.NavigationObjectContainer("Motorola") = _Data

        txtFileRead.Text = fi.FullName
        txtPressEnter.Visibility = Windows.Visibility.Collapsed

        IsReady = True

    End Sub

    Sub New()
        InitializeComponent()
        Init()
    End Sub

    Private Sub Init()

        HasChangedGrid.Visibility = Windows.Visibility.Collapsed
        txtReaderContent.Text = ""
        txtFileRead.Text = My.Settings.InitFileMotLoad
        txtPressEnter.Visibility = Windows.Visibility.Collapsed

        Dim LastFile As String = ""
        If TBHApplication.NavigationObjectContainer.ContainsKey("MotFileReaderLastFile") Then LastFile = TBHApplication.NavigationObjectContainer("MotFileReaderLastFile").ToString
        If Not String.IsNullOrEmpty(LastFile) Then
            ' A path without a colon is treated as relative and prefixed with the application path
            ' before loading.
            If Not LastFile.Contains(":") Then LastFile = SELREREX.SystemMain.modSystem.AppPath() & LastFile
            LoadFile(New FileInfo(LastFile))
        End If
    End Sub


    ''' <summary>
    ''' Init runs both in the constructor and on every Loaded event, so the last file is re-read
    ''' each time the control is shown.
    ''' </summary>
    Private Sub MotFileReader_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Init()
    End Sub
End Class
