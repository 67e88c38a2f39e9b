' A WPF control that shows one queue item as a single line of text, colored by direction, with up
' to three search highlight rectangles. Assigning Data copies the item's normalized text and
' direction into the control's own properties and subscribes to the item's SelectionChanged event.
' Selection therefore flows both ways: item to control through SelectionChanged, and control to
' item through OnIsSelectedChanged. Mouse down and mouse up raise SelectionRequest with AsEnd
' False and then True, for a container to handle. ReadWriteReturn must be set before Data, because
' the text is normalized only when Data changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ucColoredDataItem


    ''' <summary>
    ''' Defaults to False. The change callback forwards to the overridable instance method.
    ''' </summary>
    Public Shared ReadOnly IsSelectedProperty As DependencyProperty =
        DependencyProperty.Register("IsSelected",
                                    GetType(Boolean),
                                    GetType(ucColoredDataItem),
                                    New FrameworkPropertyMetadata(False, AddressOf OnIsSelectedChanged))

    ' Events
    Public Event SelectionRequest(sender As ucColoredDataItem, ByVal AsEnd As Boolean)

    Public Property IsSelected As Boolean
        Get
            Return CBool(Me.GetValue(IsSelectedProperty))
        End Get
        Set(value As Boolean)
            Me.SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsSelectedChanged(d As DependencyObject,
                                           e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ucColoredDataItem).OnIsSelectedChanged(CBool(e.OldValue),
                                                    DirectCast(d, ucColoredDataItem).IsSelected)
    End Sub

    Protected Overridable Sub OnIsSelectedChanged(oldIsSelected As Boolean,
                                                  newIsSelected As Boolean)

        ' This writes the selection back to the item. If the item then raises SelectionChanged,
        ' the same value is set again, and WPF raises no second change callback for an unchanged
        ' value, so the round trip stops here.
        If Data IsNot Nothing Then
            Data.IsSelected = newIsSelected
        End If

    End Sub


    Public Shared ReadOnly DataProperty As DependencyProperty =
        DependencyProperty.Register("Data",
                                    GetType(clsQueueItem),
                                    GetType(ucColoredDataItem),
                                    New FrameworkPropertyMetadata(Nothing, AddressOf OnDataChanged))

    Public Property Data As clsQueueItem
        Get
            Return DirectCast(Me.GetValue(DataProperty), clsQueueItem)
        End Get
        Set(value As clsQueueItem)
            Me.SetValue(DataProperty, value)
        End Set
    End Property

    Private Shared Sub OnDataChanged(d As DependencyObject,
                                     e As DependencyPropertyChangedEventArgs)
        ' The new value is read back from the property rather than from e.NewValue. It is the same
        ' value.
        DirectCast(d, ucColoredDataItem).OnDataChanged(DirectCast(e.OldValue, clsQueueItem),
                                                    DirectCast(d, ucColoredDataItem).Data)
    End Sub

    Protected Overridable Sub OnDataChanged(oldData As clsQueueItem,
                                            newData As clsQueueItem)

        ' Unhooking the previous item keeps the control following only the item it currently
        ' shows.
        If oldData IsNot Nothing Then
            RemoveHandler oldData.SelectionChanged, AddressOf SelectionChanged
        End If

        If newData IsNot Nothing Then
            ' The text is computed once, here. Later changes to ReadWriteReturn or to the item's
            ' Text are not reflected until Data is assigned again.
            Me.Text = StringNormalized(newData.Text, Me.ReadWriteReturn)
            Me.Direction = newData.Direction
            AddHandler newData.SelectionChanged, AddressOf SelectionChanged
        End If

    End Sub

    Private Sub SelectionChanged(sender As clsQueueItem, ByVal NewIsSelected As Boolean)

        Me.IsSelected = NewIsSelected

    End Sub

    ''' <summary>
    ''' This width per character is shared by every instance, with -1 meaning not yet set. Highlight
    ''' placement assumes every displayed character has this same width.
    ''' </summary>
    Public Shared OneCharMeasure As Double = -1
    ''' <summary>
    ''' SearchNumber selects rectangle 1, 2 or 3; any other number changes nothing. A null value
    ''' throws at the Replace below, which is outside the Try.
    ''' </summary>
    Public Sub SetSearch(value As String, SearchNumber As Integer)

        ' Control characters are stripped from both strings so that the index matches. Text may
        ' already contain bracketed codes from StringNormalized, and those count as displayed
        ' characters.
        Dim editText As String = Me.Text.Replace(vbLf, "").Replace(vbCr, "").Replace(vbBack, "").Replace(vbTab, "")
        value = value.Replace(vbLf, "").Replace(vbCr, "").Replace(vbBack, "").Replace(vbTab, "")

        'tente de mettre un marqueur
        Try
            Dim index As Integer = editText.IndexOf(value)
            If Not String.IsNullOrEmpty(value) AndAlso index > -1 Then
                'ok texte trouvé

                If OneCharMeasure < 0 Then OneCharMeasure = 7.2

                ' For example, a match at index 4 for a three-character value gives a left margin
                ' of 4 * 7.2 = 28.8 and a width of 3 * 7.2 = 21.6.
                Dim xoffset As Double = OneCharMeasure * index
                Dim searchWidth As Double = value.Length * OneCharMeasure

                Select Case SearchNumber
                    Case 1
                        rectSearch1.Visibility = Windows.Visibility.Visible
                        rectSearch1.Margin = New Windows.Thickness(xoffset, 0, 0, 0)
                        rectSearch1.Width = searchWidth

                    Case 2
                        rectSearch2.Visibility = Windows.Visibility.Visible
                        rectSearch2.Margin = New Windows.Thickness(xoffset, 0, 0, 0)
                        rectSearch2.Width = searchWidth

                    Case 3
                        rectSearch3.Visibility = Windows.Visibility.Visible
                        rectSearch3.Margin = New Windows.Thickness(xoffset, 0, 0, 0)
                        rectSearch3.Width = searchWidth

                End Select

            Else
                ' An empty search value, or no match, collapses the chosen rectangle.
                Select Case SearchNumber
                    Case 1
                        rectSearch1.Visibility = Windows.Visibility.Collapsed
                    Case 2
                        rectSearch2.Visibility = Windows.Visibility.Collapsed
                    Case 3
                        rectSearch3.Visibility = Windows.Visibility.Collapsed
                End Select

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This is read only by OnDataChanged, when it normalizes the item's text.
    ''' </summary>
    Public Shared ReadOnly ReadWriteReturnProperty As DependencyProperty =
        DependencyProperty.Register("ReadWriteReturn",
                                    GetType(Boolean),
                                    GetType(ucColoredDataItem),
                                    New FrameworkPropertyMetadata(False))

    Public Property ReadWriteReturn As Boolean
        Get
            Return CBool(Me.GetValue(ReadWriteReturnProperty))
        End Get
        Set(value As Boolean)
            Me.SetValue(ReadWriteReturnProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TextProperty As DependencyProperty =
       DependencyProperty.Register("Text",
                                   GetType(String),
                                   GetType(ucColoredDataItem),
                                   New FrameworkPropertyMetadata(""))

    Public Property Text As String
        Get
            Return CStr(Me.GetValue(TextProperty))
        End Get
        Set(value As String)
            Me.SetValue(TextProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The default is Unknown. WPF does not run the callback for the default value, so txt1 keeps
    ''' its XAML foreground until Direction first changes.
    ''' </summary>
    Public Shared ReadOnly DirectionProperty As DependencyProperty =
       DependencyProperty.Register("Direction",
                                   GetType(InOutEnum),
                                   GetType(ucColoredDataItem),
                                   New FrameworkPropertyMetadata(InOutEnum.Unknown, AddressOf OnDirectionChanged))

    Public Property Direction As InOutEnum
        Get
            Return CType(Me.GetValue(DirectionProperty), InOutEnum)
        End Get
        Set(value As InOutEnum)
            Me.SetValue(DirectionProperty, value)
        End Set
    End Property

    Private Shared Sub OnDirectionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ucColoredDataItem).OnDirectionChanged(CType(e.OldValue, InOutEnum), DirectCast(d, ucColoredDataItem).Direction)
    End Sub

    Protected Overridable Sub OnDirectionChanged(oldDirection As InOutEnum,
                                                 newDirection As InOutEnum)

        ' Unknown is dark gray, ToDevice is black and FromDevice is blue. Any other value leaves
        ' the current brush.
        Select Case newDirection
            Case InOutEnum.Unknown
                Me.txt1.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.DarkGray)
            Case InOutEnum.ToDevice
                Me.txt1.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black)
            Case InOutEnum.FromDevice
                Me.txt1.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Blue)
        End Select

    End Sub

    Public Shared Function StringNormalized(ByVal value As String) As String
        Return StringNormalized(value, False)
    End Function

    ''' <summary>
    ''' The string is built one character at a time. Characters below 32, above 255, or with one of
    ''' the listed codes become "[code]". For example, "A" followed by CR and LF gives "A[13][10]".
    ''' With ReadWriteReturn set, CR is kept as a real CR and LF is dropped, giving "A" followed by
    ''' CR. A null value throws at value.Length.
    ''' </summary>
    Public Shared Function StringNormalized(ByVal value As String, ReadWriteReturn As Boolean) As String

        Dim oRet As String = ""
        For oIndex As Integer = 0 To value.Length - 1
            Dim oGrabK As String = value.Substring(oIndex, 1)
            Dim oAscii As Integer = AscW(oGrabK)
            If ReadWriteReturn Then
                If oAscii = 13 Then
                    oRet &= vbCr
                    ' -1 marks the character as already handled, so the checks below skip it.
                    oAscii = -1
                End If

                If oAscii = 10 Then
                    oAscii = -1
                End If
            End If

            If oAscii <> -1 Then

                ' Or evaluates every comparison. The result is the same as with OrElse.
                If oAscii < 32 Or oAscii > 255 Or
                    oAscii = 144 Or
                    oAscii = 129 Or
                    oAscii = 141 Or
                    oAscii = 143 Or
                    oAscii = 157 Or
                    oAscii = 160 Then
                    ' The code is written in decimal, for example "[9]" for a tab.
                    oRet &= "[" & oAscii.ToString & "]"
                Else
                    oRet &= value.Substring(oIndex, 1)
                End If
            End If
        Next

        Return oRet
    End Function


    ''' <summary>
    ''' A press requests selection with AsEnd False. The container decides what that means.
    ''' </summary>
    Private Sub UserControl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        RaiseEvent SelectionRequest(Me, False)
    End Sub

    ''' <summary>
    ''' The release requests selection with AsEnd True, which lets a container tell the end of a
    ''' press-and-release from its start.
    ''' </summary>
    Private Sub ucColoredDataItem_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        RaiseEvent SelectionRequest(Me, True)
    End Sub

End Class
