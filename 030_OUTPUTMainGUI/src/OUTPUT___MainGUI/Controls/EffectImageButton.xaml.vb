' Shows an image given as a Uri and raises a Clicked event when the left mouse button is released
' over the control. Setting ImageSource runs OnImageSourceChanged, which loads a new bitmap into
' imgIcon, and the mouse-up handler marks the mouse event handled whether or not Clicked has
' listeners.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Input

Namespace OUTPUT___MainGUI.Controls
    ''' <summary>
    ''' Interaction logic for EffectImageButton.xaml
    ''' </summary>
    Partial Public Class EffectImageButton
        Inherits UserControl


        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' The change callback runs on any value change, including through bindings or styles, not
        ''' only through the ImageSource setter.
        ''' </summary>
        Public Shared ReadOnly ImageSourceProperty As DependencyProperty =
        DependencyProperty.Register("ImageSource", GetType(System.Uri), GetType(EffectImageButton), New PropertyMetadata(AddressOf OnImageSourceChanged))

        Public Property ImageSource As System.Uri
            Set(value As System.Uri)
                SetValue(ImageSourceProperty, value)
            End Set
            Get
                Return DirectCast(GetValue(ImageSourceProperty), System.Uri)
            End Get
        End Property

        Private Shared Sub OnImageSourceChanged(sender As Object, args As DependencyPropertyChangedEventArgs)
            Dim id As EffectImageButton
            id = DirectCast(sender, EffectImageButton)
            id.imgIcon.Source = New BitmapImage(DirectCast(args.NewValue, System.Uri))
        End Sub

        Private Sub UserControlMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

            ' ClickedEvent is the backing delegate Visual Basic creates for Clicked; it is Nothing
            ' until a handler is attached.
            If ClickedEvent IsNot Nothing Then
                Dim newEventArgs As New RoutedEventArgs()
                RaiseEvent Clicked(Me, newEventArgs)
            End If
            e.Handled = True
        End Sub

        ''' <summary>
        ''' This is a plain delegate event, not a registered routed event, so it does not bubble
        ''' even though it uses RoutedEventHandler.
        ''' </summary>
        Public Shadows Event Clicked As RoutedEventHandler

    End Class

End Namespace
