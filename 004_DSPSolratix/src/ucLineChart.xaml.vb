' Draws a filled outline of frequency readings as a WPF path. The x position comes from the
' frequency scaled between Minimum and Maximum, and the y position from MeasureValuePercent, with
' 0 at the bottom and 100 at the top. Small rings mark the selected readings. Any change to the
' collection, an item, the range or the control size goes through UpdateGraph, which starts a
' background worker that only sleeps 160 ms. Its completion handler then rebuilds the path, so a
' burst of changes collapses into one redraw. Each item's PropertyChanged is hooked while it
' belongs to the bound collection.
Imports System.ComponentModel
Imports FrequencyInterfaceLibrary
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class ucLineChart
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The worker does no real work; it exists to delay and coalesce redraws. Requests arriving
    ''' while it is busy are dropped, and the completion redraw reads whatever state is current at
    ''' that moment.
    ''' </summary>
    Private WithEvents BwUpdate As BackgroundWorker
    ''' <summary>
    ''' Path text last handed to the converter; UpdateGraphNow compares against it to skip
    ''' re-parsing an unchanged geometry.
    ''' </summary>
    Dim _LastData As String = ""

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    'PROPERTIES (DP)
    'ForceInterpolation
    Dim _ForceInterpolation As Boolean = False
    Public Property ForceInterpolation As Boolean
        Set(ByVal Value As Boolean)
            ' Equal values return early without notifying. No redraw is requested here, so the new
            ' setting shows at the next redraw triggered by something else.
            If _ForceInterpolation = Value Then Exit Property
            _ForceInterpolation = Value
            RaisePropertyChanged("ForceInterpolation")
        End Set
        Get
            Return _ForceInterpolation
        End Get
    End Property

    'FrequencyItems
    Private WithEvents _FrequencyItems As ObservableCollection(Of FrequencySet) = Nothing
    Public Property FrequencyItems As ObservableCollection(Of FrequencySet)
        Set(ByVal Value As ObservableCollection(Of FrequencySet))
            ' Reassigning the same collection does nothing; otherwise the old items lose their
            ' handlers before the field switches.
            If Object.ReferenceEquals(_FrequencyItems, Value) Then Exit Property
            If Not _FrequencyItems Is Nothing Then
                For Each Item As FrequencySet In _FrequencyItems
                    RemoveHandler Item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If
            ' Because the field is WithEvents, assigning it moves the CollectionChanged handler
            ' from the old collection to the new one.
            _FrequencyItems = Value
            ' Called with Nothing arguments to take the branch that subscribes every item already
            ' in the new collection.
            _FrequencyItems_CollectionChanged(Nothing, Nothing)
            UpdateGraph()
            RaisePropertyChanged("FrequencyItems")
        End Set
        Get
            Return _FrequencyItems
        End Get
    End Property
    ''' <summary>
    ''' Keeps per-item subscriptions in step with the collection: removed items are unhooked, added
    ''' items are hooked, and a replace does both. Several redraw requests within one event collapse
    ''' into one, because the worker is already busy after the first.
    ''' </summary>
    Private Sub _FrequencyItems_CollectionChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _FrequencyItems.CollectionChanged
        If Not e Is Nothing Then
            If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Reset Then UpdateGraph()
            If Not e.OldItems Is Nothing Then
                For Each Item As FrequencySet In e.OldItems
                    RemoveHandler Item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
                UpdateGraph()
            End If
            If Not e.NewItems Is Nothing Then
                For Each Item As FrequencySet In e.NewItems
                    AddHandler Item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
                UpdateGraph()
            End If
        Else
            ' Reached from the FrequencyItems setter; a Nothing collection leaves nothing to
            ' subscribe.
            If Not _FrequencyItems Is Nothing Then
                For Each Item As FrequencySet In _FrequencyItems
                    AddHandler Item.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any property change on a tracked item, including IsSelected, schedules a redraw.
    ''' </summary>
    Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        UpdateGraph()
    End Sub

    'COLORS
    Public Property ColorTop As Windows.Media.Color
        Set(value As Windows.Media.Color)
            SetValue(ColorTopProperty, value)
        End Set
        Get
            Return GetValue(ColorTopProperty)
        End Get
    End Property
    ''' <summary>
    ''' ColorTop is also read when a selection ring is created. Rings already on screen keep the
    ''' brush they were made with, and changing this property schedules no redraw.
    ''' </summary>
    Public Shared ReadOnly ColorTopProperty As DependencyProperty =
       DependencyProperty.Register("ColorTop", GetType(Windows.Media.Color), GetType(ucLineChart), New FrameworkPropertyMetadata(Colors.LightBlue))

    Public Property ColorBottom As Windows.Media.Color
        Set(value As Windows.Media.Color)
            SetValue(ColorBottomProperty, value)
        End Set
        Get
            Return GetValue(ColorBottomProperty)
        End Get
    End Property
    Public Shared ReadOnly ColorBottomProperty As DependencyProperty =
       DependencyProperty.Register("ColorBottom", GetType(Windows.Media.Color), GetType(ucLineChart), New FrameworkPropertyMetadata(Colors.Green))

    ''' <summary>
    ''' Frequency range mapped across the full width: a frequency equal to Minimum lands at x 0, and
    ''' one equal to Maximum lands at the right edge.
    ''' </summary>
    Dim _Minimum As Double = 0
    Dim _Maximum As Double = 100

    Public Property Minimum As Double
        Set(ByVal Value As Double)
            If _Minimum = Value Then Exit Property
            _Minimum = Value
            UpdateGraph()
            RaisePropertyChanged("Minimum")
        End Set
        Get
            Return _Minimum
        End Get
    End Property

    Public Property Maximum As Double
        Set(ByVal Value As Double)
            If _Maximum = Value Then Exit Property
            _Maximum = Value
            UpdateGraph()
            RaisePropertyChanged("Maximum")
        End Set
        Get
            Return _Maximum
        End Get
    End Property

    ''' <summary>
    ''' BwUpdate must exist before any setter or the SizeChanged handler calls UpdateGraph.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        BwUpdate = New BackgroundWorker()
    End Sub

    Private Sub UpdateGraph()
        If Not BwUpdate.IsBusy Then BwUpdate.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs from the worker's completion handler and touches ParentGraphGrid, SelectionGrid and
    ''' Pt1, so it must run on the UI thread.
    ''' </summary>
    Private Sub UpdateGraphNow()

        ' Any exception is swallowed; a failure before Pt1.Data is assigned leaves the previous
        ' geometry on screen.
        Try

            Dim FullSize As Size = ParentGraphGrid.RenderSize


            Dim X, y As Double
            ' Numbers are formatted with "0.0" and any comma is swapped for a point, so the path
            ' mini-language parses them whatever the culture's decimal separator. The path starts
            ' at the bottom-left corner.
            Dim Datatext As String = "M 0," & FullSize.Height.ToString("0.0").Replace(",", ".") & " "

            Dim AddedSpikeItems As Integer = 0

            Dim SelectedItems As New List(Of FrequencySet)

            ' When false, every reading gets zero-valued neighbours at frequency minus 1 and plus
            ' 1, so the outline drops to the baseline around each reading. When true, readings are
            ' joined directly.
            Dim AllowSpikes As Boolean = True

            If Not FrequencyItems Is Nothing Then
                If _FrequencyItems.Count > 0 Then

                    'Sortito
                    Dim Space As Double = ParentGraphGrid.RenderSize.Width / _FrequencyItems.Count

                    ' Example: a 600-pixel grid with 100 items gives 6 pixels per item, so
                    ' baseline neighbours are added; with 200 items it is 3 pixels and the
                    ' readings are joined. More than 5000 items also adds neighbours, unless
                    ' ForceInterpolation overrides both tests.
                    If Space > 5 Then
                        AllowSpikes = False
                    End If
                    If FrequencyItems.Count > 5000 Then AllowSpikes = False
                    If ForceInterpolation = True Then AllowSpikes = True

                    ' Keyed by frequency, so points come out in ascending order however the
                    ' collection is ordered. Keys are unique: whichever entry claims a frequency
                    ' first keeps it, and later real items or padding points at that frequency are
                    ' skipped.
                    Dim Nouveau As New SortedList

                    'Sortito di controllo
                    For Each Item As FrequencySet In FrequencyItems

                        Dim LocalFreq As Double = Item.Frequency

                        If AllowSpikes = False Then
                            Dim NewFreq As Double = LocalFreq - 1
                            ' Only the lower neighbour is limited to frequencies above zero.
                            If NewFreq > 0 Then
                                If Nouveau.ContainsKey(NewFreq) = False Then
                                    Nouveau.Add(NewFreq, New FrequencySet With {.Frequency = NewFreq, .MeasureValuePercent = 0})
                                End If
                            End If
                        End If

                        If Nouveau.ContainsKey(LocalFreq) = False Then
                            Nouveau.Add(LocalFreq, Item)
                            'Contatore picchi. Benchmark
                            AddedSpikeItems += 1
                        End If

                        If AllowSpikes = False Then
                            Dim NewFreq As Double = LocalFreq + 1
                            If Nouveau.ContainsKey(NewFreq) = False Then
                                Nouveau.Add(NewFreq, New FrequencySet With {.Frequency = NewFreq, .MeasureValuePercent = 0})
                            End If
                        End If

                    Next

                    ' Points are emitted only when the sorted list, padding included, holds fewer
                    ' than 5000 entries.
                    If Nouveau.Count < 5000 Then
                        For Each dblKey As Double In Nouveau.Keys
                            Dim Item As FrequencySet = Nouveau.Item(dblKey)
                            Dim thisFreq As Double = Item.Frequency
                            Dim thisDb As Double = Item.MeasureValuePercent

                            ' Example: width 500, Minimum 0, Maximum 100 and frequency 40 give x =
                            ' 500 / 100 * 40 = 200.
                            X = FullSize.Width / (Maximum - Minimum) * (thisFreq - Minimum)

                            ' Example: height 200 and 75 percent give y = 200 - 2 * 75 = 50; 0
                            ' percent sits on the bottom edge.
                            y = FullSize.Height - ((FullSize.Height / 100 * thisDb))
                            Datatext &= "L" & Math.Round(X, 2).ToString("0.0").Replace(",", ".") &
                            "," & Math.Round(y, 2).ToString("0.0").Replace(",", ".") & " "

                            'Selection
                            If Item.IsSelected Then
                                SelectedItems.Add(Item)
                                Dim El As New Shapes.Ellipse()
                                El.Width = 4
                                El.Height = 4
                                El.Fill = New SolidColorBrush(Colors.Transparent)
                                El.Stroke = New SolidColorBrush(ColorTop)
                                El.StrokeThickness = 1
                                El.HorizontalAlignment = HorizontalAlignment.Left
                                El.VerticalAlignment = VerticalAlignment.Top
                                ' The 4-pixel ring is offset by half its size so it is centred on
                                ' the point.
                                El.Margin = New Thickness(X - 2, y - 2, 0, 0)
                                SelectionGrid.Children.Add(El)
                            End If

                        Next
                    End If

                    ' Carries the last point's height to the right edge, then drops to the
                    ' bottom-right corner. Z closes the path back to the starting corner, so the
                    ' area under the line is filled.
                    Datatext &= "L" & FullSize.Width.ToString("0.0").Replace(",", ".") & "," & Math.Round(y, 2).ToString("0.0").Replace(",", ".") & " "
                    Datatext &= "L" & FullSize.Width.ToString("0.0").Replace(",", ".") & "," & FullSize.Height.ToString("0.0").Replace(",", ".") & " "
                    Datatext &= "Z"

                End If
            End If


            'Fix Selezione
            'Rimuovi
            While SelectionGrid.Children.Count > SelectedItems.Count
                ' Matches the ring count to the selected items: excess rings are removed from the
                ' end and missing ones appended. The loop below then moves each ring onto its
                ' item's point, leaving exactly one ring per selected item.
                SelectionGrid.Children.RemoveAt(SelectionGrid.Children.Count - 1)
            End While

            'Aggiungi
            While SelectionGrid.Children.Count < SelectedItems.Count
                Dim El As New Shapes.Ellipse()
                El.Width = 4
                El.Height = 4
                El.Fill = New SolidColorBrush(Colors.Transparent)
                El.Stroke = New SolidColorBrush(ColorTop)
                El.StrokeThickness = 1
                El.HorizontalAlignment = HorizontalAlignment.Left
                El.VerticalAlignment = VerticalAlignment.Top
                SelectionGrid.Children.Add(El)
            End While

            'Setta dimensioni
            For Counter As Integer = 0 To SelectedItems.Count - 1
                Dim Item As FrequencySet = SelectedItems(Counter)
                Dim El As Shapes.Ellipse = SelectionGrid.Children(Counter)

                X = FullSize.Width / (Maximum - Minimum) * (Item.Frequency - Minimum)
                y = FullSize.Height - ((FullSize.Height / 100 * Item.MeasureValuePercent))
                El.Margin = New Thickness(X - 2, y - 2, 0, 0)
            Next


            'Svuotato tolto il check ripulisco
            If _LastData <> Datatext Then
                ' Recorded before conversion, so a string the converter rejects is not retried
                ' until the path text changes.
                _LastData = Datatext


                Dim SpecificConverter As TypeConverter =
    System.ComponentModel.TypeDescriptor.GetConverter(GetType(System.Windows.Media.Geometry))

                Pt1.Data = SpecificConverter.ConvertFrom(Datatext)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Resizing changes the pixel scale, so the path is rebuilt from the new RenderSize.
    ''' </summary>
    Private Sub ucLineChart_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        UpdateGraph()
    End Sub

    ''' <summary>
    ''' Sleeps 160 ms on a pool thread; this delay is the window in which redraw requests are
    ''' merged.
    ''' </summary>
    Private Sub BwUpdate_DoWork(ByVal sender As Object,
  ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BwUpdate.DoWork
        'No work
        System.Threading.Thread.Sleep(160)
    End Sub

    ' This event handler deals with the results of the
    ' background operation.
    Private Sub BwUpdate_RunWorkerCompleted(ByVal sender As Object, _
        ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) _
        Handles BwUpdate.RunWorkerCompleted
        ' Completion is raised through the synchronization context captured by RunWorkerAsync, so
        ' it lands on the UI thread when UpdateGraph was called from there.
        UpdateGraphNow()
    End Sub

End Class
