' Draws the records stored under "Motorola" in TBHApplication.NavigationObjectContainer as a grid
' of 25-pixel cells, one cell per record. Cells are coloured by record type, sized by data length
' and labelled with a running line number. Records with a negative RecordType are system items:
' they start a new row in column 0, are drawn grey with the label "SYS", and carry a tooltip that
' accumulates the ASCII text of consecutive system items. Address labels go into the side
' GridIndexer. Init redraws on construction and on every Loaded event.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls.Primitives
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media


Public Class MotGraphic

    ''' <summary>
    ''' Set false before and true after each redraw attempt, including one that failed or was only
    ''' queued.
    ''' </summary>
    Public Shared IsReady As  Boolean = False

    Private Delegate Sub NoArgDelegate()


    Public Shared ReadOnly DataProperty As _
    DependencyProperty = DependencyProperty.Register _
    ("Data", GetType(ObservableCollection(Of MotFileData)), GetType(MotGraphic), New FrameworkPropertyMetadata(New ObservableCollection(Of MotFileData)))
    Public Property Data() As ObservableCollection(Of MotFileData)
        Get
            Return CType(MyBase.GetValue(MotGraphic.DataProperty), ObservableCollection(Of MotFileData))
        End Get
        Set(ByVal value As ObservableCollection(Of MotFileData))
            MyBase.SetValue(MotGraphic.DataProperty, value)
        End Set
    End Property


    Private Sub UpdateList()

        ' Called off the UI thread, the redraw is queued on the dispatcher and this call returns
        ' at once, so Init marks the control ready before the drawing actually runs.
        If Not Dispatcher.CheckAccess Then
            Dim d As New NoArgDelegate(AddressOf UpdateList)

            Dispatcher.BeginInvoke(d)
            Return
        End If

        ' The records are re-read from the shared container on every redraw, replacing any value
        ' bound to Data.
        Data = TBHApplication.NavigationObjectContainer("Motorola")

        Dim LineNumber As Int32
        Dim X As Int32
        Dim Y As Int32
        ' Width in columns of the last data cell, used to place the next data cell directly after
        ' it.
        Dim PrevSpan As Int32 = 1

        Dim _MotorolaCommentDescription As New StringBuilder
        Dim _MotorolaCommentDescriptionMerge As Boolean = True

        GridDatas.Children.Clear()
        GridDatas.RowDefinitions.Clear()
        GridDatas.ColumnDefinitions.Clear()
        GridIndexer.RowDefinitions.Clear()

        LineNumber = 1
        For Each Dat As MotFileData In Data

            ' A system item resets X to column 0. It moves to a new row only when the previous
            ' record was data, so consecutive system items stack in the same cell. Data records
            ' reset the accumulated text and advance X by PrevSpan, which leaves column 0 free for
            ' system cells.
            If Dat.RecordType < 0 Then
                'This a new system command in item
                X = 0
                If Not _MotorolaCommentDescriptionMerge Then
                    _MotorolaCommentDescriptionMerge = True
                    Y += 1
                End If
                _MotorolaCommentDescription.AppendLine("SYSTEM ITEM: ASCII: " & Encoding.ASCII.GetString(Dat.Data) & vbCrLf)
            Else
                _MotorolaCommentDescription = New StringBuilder
                _MotorolaCommentDescriptionMerge = False
                X = X + PrevSpan
            End If

            Dim GridData As New Grid

            GridData.Background = New SolidColorBrush(Colors.Orange)
            ' Orange is the default; type 0 records are yellow and system items grey.
            If Dat.RecordType = 0 Then
                GridData.Background = New SolidColorBrush(Colors.Yellow)
            End If
            If Dat.RecordType < 0 Then
                GridData.Background = New SolidColorBrush(Colors.Gray)
            End If

            GridData.Margin = New Thickness(1)
            ToolTipService.SetToolTip(GridData, "ID: " & Dat.Id.ToString("0000") _
                                      & ", Byte count: " & Dat.Data.Length.ToString _
                                      & vbCrLf & "ASCII: " & Encoding.ASCII.GetString(Dat.Data) _
                                      & vbCrLf & vbCrLf & "HEX: " & SELREREX.Math.modMath.ByteToHex(Dat.Data, "-"))
            ToolTipService.SetInitialShowDelay(GridData, 0)
            ToolTipService.SetBetweenShowDelay(GridData, 0)
            ToolTipService.SetShowDuration(GridData, 99999)

            Dim txt As New TextBlock With {.Text = LineNumber.ToString}
            If Dat.RecordType < 0 Then
                txt.Text = "SYS"
                ' For system items the detailed tooltip is replaced by the accumulated text, so
                ' the topmost of several stacked items lists all of them.
                ToolTipService.SetToolTip(GridData, _MotorolaCommentDescription.ToString)
            End If
            txt.Opacity = 0.5
            GridData.Children.Add(txt)

            ' One column per 32 bytes, at least one: 70 bytes gives Truncate(2.19) = 2, a 50-pixel
            ' cell over two columns. System items always count as span 1.
            Dim span As Int32 = Math.Max(1, CInt(Math.Truncate(Dat.Data.Length / 32)))
            If Dat.RecordType >= 0 Then PrevSpan = span Else PrevSpan = 1
            GridData.Width = 25 * span
            GridData.Height = 25
            Grid.SetColumn(GridData, X)
            Grid.SetColumnSpan(GridData, Math.Max(1, span))
            Grid.SetRow(GridData, Y)


            ' A row definition and an address label are added only when an "ADDRESS" record is the
            ' first to reach a row that does not exist yet.
            If Y > GridDatas.RowDefinitions.Count - 1 Then
                If Dat.Ident = "ADDRESS" Then
                    'Add new row to the next
                    Dim defRow As New RowDefinition With {.Height = New GridLength(25)}
                    GridDatas.RowDefinitions.Add(defRow)
                    defRow = New RowDefinition With {.Height = New GridLength(25)}
                    GridIndexer.RowDefinitions.Add(defRow)

                    Dim txtAddress As New TextBlock With {.Text = Dat.AddressDeviceHex}
                    Grid.SetRow(txtAddress, Y)
                    GridIndexer.Children.Add(txtAddress)
                End If
            End If
            ' Columns are added one at a time until column X exists; each column is 25 pixels,
            ' matching the cell size.
            While X > GridDatas.ColumnDefinitions.Count - 1
                Dim defcolumn As New ColumnDefinition With {.Width = New GridLength(25)}
                GridDatas.ColumnDefinitions.Add(defcolumn)
            End While

            GridDatas.Children.Add(GridData)

            'System message not really a line for this number
            If Not Dat.RecordType < 0 Then LineNumber += 1
        Next

    End Sub

    Sub New()
        InitializeComponent()
        Init()
    End Sub

    Private Sub Init()

        IsReady = False

        ' Any exception while drawing is swallowed, and IsReady is still set to true afterwards.
        Try
            UpdateList()
        Catch ex As Exception

        End Try

        IsReady = True
    End Sub

    Private Sub MotGraphic_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Init()
    End Sub

  
End Class
