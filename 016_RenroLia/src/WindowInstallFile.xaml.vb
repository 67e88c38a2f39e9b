' Lets the user pick one install file from a list and, where the dongle executable is found, loads
' it by reflection to preselect a matching file. SetItems fills the list, shows the window on top
' and starts a one-shot 500 ms timer. The timer's tick finds, loads and connects the dongle
' object. Its PropertyChanged callback reads the dongle configuration and selects the listed file
' whose folder tree holds a matching .pip file. Either button, or closing the window, raises
' ItemSelected. The window is then hidden rather than destroyed, and objAsm, classType and oMat
' carry the loaded dongle between these handlers.
Imports System.IO
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Partial Public Class WindowInstallFile


    Public Event ItemSelected(sender As Object, fi As FileInfo)

    ''' <summary>
    ''' One-shot: the tick handler stops it first, so each SetItems call yields a single dongle
    ''' probe 500 ms later.
    ''' </summary>
    Private WithEvents TmrAuto As DispatcherTimer = New DispatcherTimer
    Public Sub SetItems(L As List(Of IO.FileInfo))
        lst1.ItemsSource = L
        Me.Topmost = True
        Me.Show()
        TmrAuto.Start()
        ' The dongle button stays hidden and disabled until the tick finds the dongle and
        ' Mat_PropertyChanged selects a file matching its configuration.
        btnDongle.Visibility = Windows.Visibility.Collapsed
        btnDongle.IsEnabled = False
    End Sub


    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click, btnDongle.Click
        Try
            ' SelectedItem is converted implicitly to FileInfo; an error thrown by a listener is
            ' swallowed so the window still hides.
            RaiseEvent ItemSelected(Me, lst1.SelectedItem)
        Catch ex As Exception

        End Try
        Me.Topmost = False
        ' Hide, not Close, keeps the window and its dongle object alive for the next SetItems
        ' call.
        Me.Hide()
    End Sub

    Private Sub lst1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lst1.SelectionChanged
        btnOk.IsEnabled = lst1.SelectedItems.Count > 0
    End Sub


    Public Sub New()
        InitializeComponent()
        TmrAuto.Interval = TimeSpan.FromMilliseconds(500)
    End Sub

#Region "AutoStartMatrixDongle"
    Private Sub TmrAuto_Tick(sender As Object, e As System.EventArgs) Handles TmrAuto.Tick
        TmrAuto.Stop()
        Try
            ' Looks first for the executable beside the application, then anywhere under the
            ' driver subfolder, taking the first hit.
            Dim fi As New FileInfo(SELREREX.SystemMain.modSystem.AppPath + "DSP - Matrix Dongle.exe")
            If Not fi.Exists Then
                Dim DI As New DirectoryInfo(SELREREX.SystemMain.modSystem.AppPath + "driver")
                Dim L As New List(Of String)(My.Computer.FileSystem.GetFiles(DI.FullName, FileIO.SearchOption.SearchAllSubDirectories, "DSP - Matrix Dongle.exe"))
                If L.Count > 0 Then
                    fi = New FileInfo(L(0))
                End If
            End If
            If fi.Exists Then
                ' Drops any instance left from an earlier probe before a new one is created, so
                ' only one handler stays attached.
                ReleaseDongle()
                objAsm = System.Reflection.Assembly.LoadFrom(fi.FullName)
                classType = objAsm.GetType("DSP___Matrix_Dongle.clsMatrixDongle")
                oMat = Activator.CreateInstance(classType)
                Dim desiredEvent As System.Reflection.EventInfo = classType.GetEvent("PropertyChanged")
                ' Binds by name, so Mat_PropertyChanged must keep that name and a signature
                ' matching the event's delegate type.
                Dim handler As [Delegate] = [Delegate].CreateDelegate(desiredEvent.EventHandlerType, Me, "Mat_PropertyChanged")
                desiredEvent.AddEventHandler(oMat, handler)
                '$Add Dongle Configuration Changeded
                Dim pi As Reflection.PropertyInfo = Nothing

                pi = classType.GetProperty("Connect")
                pi.SetValue(oMat, True, Nothing)

                pi = classType.GetProperty("Run")
                pi.SetValue(oMat, True, Nothing)
                '$Remove Dongle Configuration Changeded

                btnDongle.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception

        End Try
    End Sub

    '$Add Dongle Configuration Changeded
    Dim objAsm As System.Reflection.Assembly
    Dim classType As Type
    Dim oMat
    Private Sub ReleaseDongle()
        If oMat Is Nothing Then Return
        Try
            Dim desiredEvent As System.Reflection.EventInfo = classType.GetEvent("PropertyChanged")
            ' A new delegate on the same target and method compares equal, so this detaches the
            ' handler added in the tick.
            desiredEvent.RemoveEventHandler(oMat, [Delegate].CreateDelegate(desiredEvent.EventHandlerType, Me, "Mat_PropertyChanged"))
            classType.GetProperty("Connect").SetValue(oMat, False, Nothing)
            classType.GetProperty("Run").SetValue(oMat, False, Nothing)
            classType.GetMethod("Dispose").Invoke(oMat, Nothing)
        Catch ex As Exception

        End Try
        ' Cleared even when a call above failed, so the next probe starts from no instance.
        oMat = Nothing
    End Sub
    Private Sub Mat_PropertyChanged(ClassGuid As String)
        Try
            Dim piDeviceConfiguration = classType.GetProperty("DongleConfiguration")
            Dim tmpDeviceConfig As Integer = piDeviceConfiguration.GetValue(oMat, Nothing)


            ' Only configurations above 1 trigger a search. For 3, each listed file's grandparent
            ' folder tree is searched for *(3)*.pip. Every match selects its own file, so the last
            ' matching entry stays selected.
            If tmpDeviceConfig > 1 Then
                For Each obj In lst1.Items
                    Dim fi As FileInfo = obj
                    Dim tmpSearch = "*(" + tmpDeviceConfig.ToString + ")*.pip"
                    Dim L As New List(Of String)(My.Computer.FileSystem.GetFiles(fi.Directory.Parent.FullName, FileIO.SearchOption.SearchAllSubDirectories, tmpSearch))
                    If L.Count > 0 Then
                        lst1.SelectedItem = fi
                        btnDongle.IsEnabled = True
                        lst1.ScrollIntoView(fi)
                    End If
                Next

            End If
        Catch ex As Exception

        End Try


    End Sub
    Private Sub WindowInstallFile_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Try
            Dim method As Reflection.MethodInfo = Nothing
            method = classType.GetMethod("Dispose")
            ' If Closing already disposed and cleared oMat, this invoke throws and the error is
            ' swallowed.
            method.Invoke(oMat, Nothing)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub WindowInstallFile_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Me.Visibility = Visibility.Visible Then
            ' Cancelling keeps the window reusable. With an empty list, Items(0) throws, so no
            ' ItemSelected is raised then.
            e.Cancel = True
            ' Closing with X takes the current selection (else the first file), so MainWindow does
            ' not wait for a choice forever.
            Try
                RaiseEvent ItemSelected(Me, If(lst1.SelectedItem, lst1.Items(0)))
            Catch ex As Exception
            End Try
            Try

                Dim pi As Reflection.PropertyInfo = Nothing

                pi = classType.GetProperty("Connect")
                pi.SetValue(oMat, False, Nothing)

                pi = classType.GetProperty("Run")
                pi.SetValue(oMat, False, Nothing)

                objAsm = Nothing
            Catch ex As Exception

            End Try
            Try
                Dim method As Reflection.MethodInfo = Nothing
                method = classType.GetMethod("Dispose")
                method.Invoke(oMat, Nothing)
                oMat = Nothing
            Catch ex As Exception

            End Try

            Me.Visibility = Windows.Visibility.Collapsed
        Else

        End If
    End Sub
    Private Sub WindowInstallFile_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
    '$Remove Dongle Configuration Changeded
#End Region

End Class
