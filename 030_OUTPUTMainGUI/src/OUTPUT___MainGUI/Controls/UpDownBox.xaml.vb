' Wraps a numeric up-down child control (nudButton) with a title, a reset action, a favourite
' border and a yellow "not validated" mark, and exposes it through IButton. Value, Interval,
' Maximum and Minimum pass straight through to the child, while DefaultValue is kept here and used
' by both ResetValue and the reset button. The child's MainValueChanged is re-raised as
' ValueChanged, and preview left clicks raise UserClicked. Visual updates for Color,
' FavoriteSelected and the mark are queued on the Dispatcher, so the setters can be called off the
' UI thread.
Imports System.Windows
Imports System.Windows.Media
Imports MAINInterface.TB.Projects.PluginManager
Imports TB_Language_Editor.TB.SystemMain.Language

Namespace OUTPUT___MainGUI.Controls

    Partial Public Class UpDownBox
        Implements Interfaces.IButton

        Public Event UserClicked(sender As Object)
        Public Event ValueChanged As Helper.DoubleDelegate

        Property TextUntranslated As String Implements Interfaces.IButton.TextUntranslated

        Property GroupName As String Implements Interfaces.IButton.GroupName

        ''' <summary>
        ''' The field is set at once, so the getter returns the new colour before the rectangle is
        ''' repainted. The queued delegate reads _Color when it runs, so two quick sets both paint
        ''' the latest colour.
        ''' </summary>
        Public Shadows Property Color As Color Implements Interfaces.IButton.Color
            Get
                Return _Color
            End Get
            Set(value As Color)
                _Color = value
                Me.Dispatcher.BeginInvoke(Sub()
                                              nudButton.RecColor.Fill = New SolidColorBrush(_Color)
                                          End Sub)

            End Set
        End Property
        Dim _Color As Color

        Public Property GuiInfoObject As clsGuiInfo Implements Interfaces.IButton.GuiInfoObject

        Public Property LanguageObject As clsLanguage2011 Implements Interfaces.IButton.LanguageObject

        Public Property AdminEdit As Boolean Implements Interfaces.IButton.AdminEdit

        ''' <summary>
        ''' DefaultValue is a Single widened to Double here, and is 0 until it is assigned.
        ''' </summary>
        Sub ResetValue() Implements Interfaces.IButton.ResetValue
            nudButton.Value = DefaultValue
        End Sub

        Property FavoriteSelected As Boolean Implements Interfaces.IButton.FavoriteSelected
            Get
                Return _FavoriteSelected
            End Get
            Set(value As Boolean)
                _FavoriteSelected = value
                ' As with Color, the visibility is applied later on the UI thread from whatever
                ' _FavoriteSelected holds when the delegate runs.
                Me.Dispatcher.BeginInvoke(Sub()
                                              If _FavoriteSelected = True Then
                                                  BorderOutFav.Visibility = Windows.Visibility.Visible
                                              Else
                                                  BorderOutFav.Visibility = Windows.Visibility.Collapsed
                                              End If
                                          End Sub)
            End Set
        End Property
        Dim _FavoriteSelected As Boolean

        Property Value As Double
            Get
                Return nudButton.Value
            End Get
            Set(value As Double)
                nudButton.Value = value
            End Set
        End Property

        Property DefaultValue As Single

        Property Interval As Single
            Get
                Return nudButton.Interval
            End Get
            Set(value As Single)
                nudButton.Interval = value
            End Set
        End Property
        Property Maximum As Single
            Get
                Return nudButton.Maximum
            End Get
            Set(value As Single)
                nudButton.Maximum = value
            End Set
        End Property
        Property Minimum As Single
            Get
                Return nudButton.Minimum
            End Get
            Set(value As Single)
                nudButton.Minimum = value
            End Set
        End Property
        ''' <summary>
        ''' Re-raising with Me means listeners see this UpDownBox as the sender, not the inner
        ''' child.
        ''' </summary>
        Private Sub nudButton_ValueChanged(sender As Object, value As Double) Handles nudButton.MainValueChanged
            RaiseEvent ValueChanged(Me, value)
        End Sub


        Property Title As String
            Get
                Return tblTitle.Text
            End Get
            Set(value As String)
                tblTitle.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Does the same as ResetValue, for the reset button in the markup.
        ''' </summary>
        Private Sub btnReset_Click(sender As Object, e As RoutedEventArgs)
            nudButton.Value = DefaultValue
        End Sub

        Private Sub nudButton_GotFocus(sender As Object, e As RoutedEventArgs) Handles nudButton.GotFocus

        End Sub
        Private Sub nudButton_LostFocus(sender As Object, e As RoutedEventArgs) Handles nudButton.LostFocus

        End Sub
        ''' <summary>
        ''' Every key press, Enter included, first shows the yellow mark until something calls
        ''' ControlValidatedColor(True).
        ''' </summary>
        Private Sub nudButton_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles nudButton.KeyDown
            ControlValidatedColor(False)
            If e.Key = Input.Key.Enter OrElse e.Key = Input.Key.Return Then

            ElseIf e.Key = Input.Key.Escape Then
                Try
                    ' Writes the child's current value back into itself on Escape. Any exception
                    ' from that write is swallowed.
                    nudButton.Value = nudButton.Value
                Catch ex As Exception

                End Try
            Else

            End If
        End Sub
        ''' <summary>
        ''' True collapses the mark and False shows it. The change is queued on the Dispatcher, so
        ''' it lands after the current UI work.
        ''' </summary>
        Sub ControlValidatedColor(isValid As Boolean)
            Me.Dispatcher.BeginInvoke(Sub()
                                          If isValid Then
                                              YellowMark1.Visibility = Visibility.Collapsed
                                          Else
                                              YellowMark1.Visibility = Visibility.Visible
                                          End If
                                      End Sub)

        End Sub

        ''' <summary>
        ''' Uses the Preview (tunnelling) event, so UserClicked fires before the child handles the
        ''' click, even if the child marks it handled.
        ''' </summary>
        Private Sub nudButton_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles nudButton.PreviewMouseLeftButtonDown
            RaiseEvent UserClicked(Me)
        End Sub

        ''' <summary>
        ''' Cases are tested in order and use strict less-than. For example, Wi = 600 skips the
        ''' first case and lands in "&lt; 900": auto width, fonts 9/9, margins 2,6,2,8. Wi = 1500
        ''' falls to Case Else.
        ''' </summary>
        Private Sub IButton_UpdateLayoutSize(Wi As Double) Implements Interfaces.IButton.UpdateLayoutSize
            Select Case Wi
                Case Is < 600
                    LayoutRoot.Width = 96
                    tblTitle.FontSize = 8
                    nudButton.txtValue.FontSize = 9
                    LayoutRoot.Margin = New Thickness(2, 2, 2, 4)
                Case Is < 900
                    ' A NaN width lets WPF size the root to its content, undoing the fixed 96 set
                    ' for narrow layouts.
                    LayoutRoot.Width = Double.NaN
                    tblTitle.FontSize = 9
                    nudButton.txtValue.FontSize = 9
                    LayoutRoot.Margin = New Thickness(2, 6, 2, 8)
                Case Is < 1500
                    LayoutRoot.Width = Double.NaN
                    tblTitle.FontSize = 11.5
                    nudButton.txtValue.FontSize = 12
                    LayoutRoot.Margin = New Thickness(2, 8, 2, 16)
                Case Else
                    LayoutRoot.Width = Double.NaN
                    tblTitle.FontSize = 11.5
                    nudButton.txtValue.FontSize = 14
                    LayoutRoot.Margin = New Thickness(2, 8, 2, 16)
            End Select
        End Sub

        Private Sub UpDownBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        End Sub
    End Class
End Namespace
