' Prepares a fixed erase command sequence for a Motorola-format file, sends it, and reports when
' the device queue has drained. On each load, Init clears the shared ready flag and shows the file
' address range and a derived device address range. It then refills the bound grid with the
' default command items and may start the erase automatically. Erasing appends those items to the
' shared "MotorolaDataSend" queue and starts a timer that polls the queue until it is empty. At
' that point the button is re-enabled and the ready flag is set.
Imports AlteTro.TB.Math
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text
Imports System.Windows


Public Class MotEraseSettings
    ''' <summary>
    ''' Shared by all instances: Init clears it, and only the timer tick sets it, once the send
    ''' queue is empty.
    ''' </summary>
    Public Shared IsReady As Boolean = False

    'Neue Bindung
    Public Shared ReadOnly DataProperty As DependencyProperty =
        DependencyProperty.Register("Data",
        GetType(ObservableCollection(Of clsQueueItem)),
        GetType(MotEraseSettings),
        New FrameworkPropertyMetadata(New ObservableCollection(Of clsQueueItem)))

    Public Property Data As ObservableCollection(Of clsQueueItem)
        Get
            Return GetValue(DataProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of clsQueueItem))
            SetValue(DataProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Created only on the first erase, so Loaded restarts it only if it already exists; Unloaded
    ''' stops it so it does not poll while hidden.
    ''' </summary>
    Private WithEvents TmrWaitCheck As Threading.DispatcherTimer


    Private Sub CreateDefault()
        ' Clearing first keeps repeated loads from stacking duplicate commands, and refilling the
        ' same collection updates the grid bound in the constructor.
        Data.Clear()
        Dim it As clsQueueItem

        it = New clsQueueItem
        it.FromString(";Q[PAUSE=100];[PAUSE=500]goflasher;[PAUSE=100]", Encoding.ASCII)
        Data.Add(it)

        it = New clsQueueItem
        it.Value = HexToByte("20-40-00-d0")
        Data.Add(it)

        Data.Add(New clsQueueItem With {.Value = clsMotorola.WaiterString(1)})

        it = New clsQueueItem
        it.Value = HexToByte("20-c0-00-d0")
        Data.Add(it)

        Data.Add(New clsQueueItem With {.Value = clsMotorola.WaiterString(1)})


        ' Marks every item, including the waiter entries, as outgoing ASCII data.
        For i As Integer = 0 To (Data.Count - 1)
            it = Data.Item(i)
            it.Direction = InOutEnum.ToDevice
            it.Encoding = Encoding.ASCII
        Next

    End Sub



    Private Sub ReadAdresses()
        Dim Data As ObservableCollection(Of MotFileData) = TBHApplication.NavigationObjectContainer("Motorola")
        If (Data Is Nothing) Then Data = New ObservableCollection(Of MotFileData)
        Dim minimal As Long = -1
        Dim maximal As Long = -1

        Dim last As Long = -1

        For Each element As MotFileData In Data
            ' -1 marks a bound that is not yet set. For records at 0 with 16 bytes and at 16 with
            ' 16 bytes, minimal is 0, last is 16 and maximal is 32.
            If (minimal = -1 Or element.AddressFile < minimal) Then minimal = element.AddressFile
            If (maximal = -1 Or element.AddressFile + element.ByteCountData > maximal) Then
                last = element.AddressFile
                maximal = element.AddressFile + element.ByteCountData
            End If
        Next

        txtAddressRangeFile.Text = String.Format("START: {0:0} ({1:X}), LAST: {2:0} ({3:X}), END: {4:0} ({5:X})",
                                                                                       minimal, minimal, last, last, maximal, maximal)
        ' The device range adds 255 per record: with 2 records starting at 0, the device start is
        ' 510 and the end is 765. With no records the file values stay -1, giving a device range
        ' of -1 to 254.
        Dim euminimal = minimal + (Data.Count * &HFF)
        Dim eumaximal = euminimal + &HFF

        txtAddressRangeDevice.Text = String.Format("START: {0:0} ({1:X}), LAST: {2:0} ({3:X}), END: {4:0} ({5:X})",
                                                                                     minimal, minimal, euminimal, euminimal, eumaximal, eumaximal)
    End Sub

    Private Sub MotEraseSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Init()
        If (TmrWaitCheck IsNot Nothing) Then TmrWaitCheck.Start()
    End Sub

    Private Sub MotEraseSettings_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If (TmrWaitCheck IsNot Nothing) Then TmrWaitCheck.Stop()
    End Sub

    Private Sub btnErase_Click(sender As Object, e As RoutedEventArgs) Handles btnErase.Click
        ' Stays disabled until the tick sees an empty queue, so the auto-start check in Init
        ' cannot send the sequence twice.
        btnErase.IsEnabled = False
        If (TmrWaitCheck Is Nothing) Then
            TmrWaitCheck = New Threading.DispatcherTimer With {
                .Interval = TimeSpan.FromMilliseconds(1500)
            }
        End If
        TmrWaitCheck.Start()
        imgWait.Visibility = Visibility.Visible
        Dim lst = TBHApplication.NavigationObjectContainer("MotorolaDataSend")
        Dim lsh As clsQueueItems = TBHApplication.NavigationObjectContainer("MotorolaDataSend")
        For Each element As clsQueueItem In Data
            lsh.Add(element)
        Next
    End Sub

    Public Sub New()
        InitializeComponent()
        dgvContent.ItemsSource = Data
    End Sub

    Private Sub Init()
        IsReady = False
        Try
            ReadAdresses()
        Catch ex As Exception
            '?? keine MOT-Datei
        End Try
        Try
            CreateDefault()
        Catch ex As Exception

        End Try
        If (MotWelcome.DoAutoStart = True AndAlso btnErase.IsEnabled) Then btnErase_Click(Nothing, Nothing)
    End Sub

    Private Sub TmrWaitCheck_Tick(sender As Object, e As EventArgs) Handles TmrWaitCheck.Tick
        Dim lst = TBHApplication.NavigationObjectContainer("MotorolaDataSend")
        Dim lsh As clsQueueItems = TBHApplication.NavigationObjectContainer("MotorolaDataSend")
        ' Checked every 1.5 seconds; while any items are still queued, the wait indicator stays
        ' visible.
        If (lsh.Count > 0) Then
            imgWait.Visibility = Visibility.Visible
        Else
            imgWait.Visibility = Visibility.Hidden
            btnErase.IsEnabled = True
            MotEraseSettings.IsReady = True
            TmrWaitCheck.Stop()
        End If
    End Sub
End Class
