' Draws one period of a sine wave as a 33 by 33 grid of ucCircle controls and animates it by
' triggering the circles one after another. Turning Run on builds the grid once and starts a
' DispatcherTimer. Each tick calls StartNow on the next circle in column order and wraps back to
' the first after the last. DelayMs sets the tick interval, and turning Run off stops the timer
' but keeps the grid and the current position.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Public Class ucWave : Implements INotifyPropertyChanged
    Private _Initialized As Boolean = False
    Private WithEvents Tmr As DispatcherTimer

    ''' <summary>
    ''' Index into GridChild.Children of the next circle to start. Children are added in column
    ''' order, so the index sweeps the wave left to right.
    ''' </summary>
    Private _PointIndex As Integer
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _Run As Boolean = False
    Public Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            ' Setting Run to True calls GenerateSine, but only the first call builds the grid.
            ' The timer runs only while Run is True.
            If _Run = value Then Return
            _Run = value
            If _Run Then
                GenerateSine()
                Tmr.Start()
            Else
                Tmr.Stop()
            End If
            RaisePropertyChanged("Run")
        End Set
    End Property

    Private _DelayMs As Integer = 2
    Public Property DelayMs As Integer
        Get
            Return _DelayMs
        End Get
        Set(value As Integer)
            ' The value is clamped to 1..9999 ms before it is compared, so 0 is stored as 1 and
            ' 20000 as 9999.
            value = Math.Min(9999, Math.Max(1, value))
            If _DelayMs = value Then Return
            _DelayMs = value
            Tmr.Interval = TimeSpan.FromMilliseconds(_DelayMs)
            RaisePropertyChanged("DelayMs")
        End Set
    End Property


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Tmr = New DispatcherTimer
        Tmr.Interval = TimeSpan.FromMilliseconds(_DelayMs)
    End Sub

    Private Sub GenerateSine()
        If _Initialized = True Then Return
        _Initialized = True

        ' Serves as the column count, the row count and the number of samples in one full period.
        Dim ItemCount As Integer = 33

        'Kolumnen erstellen
        For Column As Double = 0 To ItemCount - 1
            Dim nueColumn As New ColumnDefinition
            nueColumn.Width = New GridLength(1, GridUnitType.Star)
            GridChild.ColumnDefinitions.Add(nueColumn)
        Next

        For RowIndex As Double = 0 To ItemCount - 1
            Dim nueRow As New RowDefinition
            nueRow.Height = New GridLength(1, GridUnitType.Star)
            GridChild.RowDefinitions.Add(nueRow)
        Next

        For Column As Double = 0 To ItemCount - 1

            ' Maps the column to a phase from 0 to 2π, then scales sin from -1..1 to a row from 0
            ' to 33. Column 0 gives 16.5, which CInt rounds to even, so it lands in row 16. Higher
            ' rows sit lower in the grid, so positive sine values are drawn below the middle.
            Dim RowPosition As Double = Math.Sin(Column / ItemCount * Math.PI * 2)
            RowPosition /= 1
            RowPosition = RowPosition * (ItemCount / 2) + ItemCount / 2


            Dim ctrl As New ucCircle

            ' NaN means Auto size, so each circle fills its star-sized cell.
            ctrl.Width = Double.NaN
            ctrl.Height = Double.NaN


            Grid.SetColumn(ctrl, CInt(Column))
            Grid.SetRow(ctrl, CInt(RowPosition))


            GridChild.Children.Add(ctrl)
        Next

        _PointIndex = 0

        Tmr.Start()
    End Sub

    Private Sub Tmr_Tick(sender As Object, e As EventArgs) Handles Tmr.Tick
        ' The index wraps before it is used, so it stays in range after the last circle has been
        ' started.
        If _PointIndex > GridChild.Children.Count - 1 Then _PointIndex = 0
        Dim ctrl As ucCircle = CType(GridChild.Children.Item(_PointIndex), ucCircle)
        ctrl.StartNow()
        _PointIndex += 1
    End Sub
End Class
