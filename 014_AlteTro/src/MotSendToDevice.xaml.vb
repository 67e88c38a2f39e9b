' Shows a list of Motorola file records in a grid and, on transfer, turns each record into an
' ASCII queue item bound for the device. Loading fetches the list from the shared navigation
' container under the key "Motorola". The transfer handler adds the items to the shared
' "MotorolaDataSend" collection and starts a 1.5-second timer. Each tick checks that collection's
' count, and once it reaches zero the wait image hides, the button is enabled again and IsReady
' turns True.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Collections.ObjectModel

Public Class MotSendToDevice

    Private WithEvents TmrWaitCheck As DispatcherTimer
   
    ''' <summary>
    ''' Shared across instances: Init resets it to False, and only the tick sets it True, after the
    ''' send queue has emptied.
    ''' </summary>
    Public Shared IsReady As Boolean = False

    Public Shared ReadOnly DataProperty As DependencyProperty = DependencyProperty.Register("Data", GetType(ObservableCollection(Of MotFileData)), GetType(MotSendToDevice), New FrameworkPropertyMetadata(New ObservableCollection(Of MotFileData)))

    Public Property Data As ObservableCollection(Of MotFileData)
        Set(ByVal value As ObservableCollection(Of MotFileData))
            Me.SetValue(DataProperty, value)
        End Set
        Get
            Return Me.GetValue(DataProperty)
        End Get
    End Property

    Private Sub UpdateList()
        ' This replaces the collection outright, so the grid is bound again on the next line.
        Data = TBHApplication.NavigationObjectContainer("Motorola")
        dgvContent.ItemsSource = Data
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        dgvContent.ItemsSource = Data
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    Private Sub Init()
        IsReady = False
        Try
            ' Any failure is swallowed, so the earlier collection stays bound and the auto-start
            ' check below still runs.
            UpdateList()
        Catch ex As Exception
            'pass
        End Try
        
        If MotWelcome.DoAutoStart Then
            ' With auto-start set, loading starts the transfer as if the button had been clicked.
            btnTransfer_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub MotSendToDevice_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Init()
    End Sub

    Private Sub btnTransfer_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnTransfer.Click
        If TmrWaitCheck Is Nothing Then
            TmrWaitCheck = New DispatcherTimer
            TmrWaitCheck.Interval = TimeSpan.FromMilliseconds(1500)
        End If
        TmrWaitCheck.Start()
        imgWait.Visibility = Windows.Visibility.Visible
        btnTransfer.IsEnabled = False
        Dim objQ = TBHApplication.NavigationObjectContainer.Item("MotorolaDataSend")
        Dim objQS As clsQueueItems = DirectCast(objQ, clsQueueItems)
        Dim objQueue As clsQueueItem
        If Data IsNot Nothing Then
            For Each Line In Data
                objQueue = New AlteTro.clsQueueItem
                objQueue.Direction = AlteTro.InOutEnum.ToDevice
                objQueue.Encoding = System.Text.Encoding.ASCII
                objQueue.Value = Line.Data
                objQS.Add(objQueue)
            Next
        End If
    End Sub

    Private Sub TmrWaitCheck_Tick(sender As Object, e As System.EventArgs) Handles TmrWaitCheck.Tick
        Dim objQ = TBHApplication.NavigationObjectContainer.Item("MotorolaDataSend")
        Dim objQueueS As clsQueueItems = DirectCast(objQ, clsQueueItems)
        If objQueueS.Count > 0 Then
            imgWait.Visibility = Windows.Visibility.Visible
        Else
            imgWait.Visibility = Windows.Visibility.Collapsed
            btnTransfer.IsEnabled = True
            IsReady = True
        End If
    End Sub
End Class
