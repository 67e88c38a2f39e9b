' A control for picking a text encoding from a combo box that lists every encoding the runtime
' reports. The Encoding dependency property is the central state. Any write to it, whether from
' the combo's selection, SetEncoding or the default button, runs the change callback. That
' callback mirrors the value into CurrentEncoding and pushes it back to the combo. Title and
' AutoDetect are only stored here, with defaults of "Set encoding" and True.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Public Class ucEncodingSelector


    ''' <summary>
    ''' Filled once in the constructor and used as the combo's ItemsSource, so selecting an item
    ''' means matching one of these Encoding instances.
    ''' </summary>
    Dim LEncodings As List(Of Encoding)

    ''' <summary>
    ''' A public mirror of Encoding, set in the constructor and in the change callback.
    ''' </summary>
    Public CurrentEncoding As Encoding

    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(ucEncodingSelector), New FrameworkPropertyMetadata("Set encoding"))


    Public Shared ReadOnly AutoDetectProperty As DependencyProperty = DependencyProperty.Register("AutoDetect", GetType(Boolean), GetType(ucEncodingSelector), New FrameworkPropertyMetadata(True))

    ''' <summary>
    ''' Get or set current encoding
    ''' </summary>
    Public Shared ReadOnly EncodingProperty As DependencyProperty = DependencyProperty.Register("Encoding", GetType(Encoding), GetType(ucEncodingSelector), New FrameworkPropertyMetadata(Encoding.Default, AddressOf OnEncodingChanged))

    Public Property Title As String
        Get
            Return GetValue(TitleProperty)
        End Get
        Set
            SetValue(TitleProperty, Value)
        End Set
    End Property


    Public Property AutoDetect As Boolean
        Get
            Return GetValue(AutoDetectProperty)
        End Get
        Set
            SetValue(AutoDetectProperty, Value)
        End Set
    End Property


    Public Property Encoding As Encoding
        Get
            Return GetValue(EncodingProperty)
        End Get
        Set
            SetValue(EncodingProperty, Value)
        End Set
    End Property

    Private Shared Sub OnEncodingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim uc As ucEncodingSelector = DirectCast(d, ucEncodingSelector)
        uc.OnEncodingChanged(e.OldValue, uc.Encoding)
    End Sub

    Protected Overridable Sub OnEncodingChanged(oldEncoding As Encoding, newEncoding As Encoding)
        CurrentEncoding = newEncoding
        ' Setting SelectedItem raises SelectionChanged, which assigns the same value back to
        ' Encoding; since the value is unchanged, the callback does not fire again.
        Me.cmbEncodings.SelectedItem = newEncoding
    End Sub

    ''' <summary>
    ''' Linear scan by code page. If nothing matches, Encoding stays as it was. Because the loop
    ''' does not exit early, the last entry with that code page wins; for example, passing 65001
    ''' selects the UTF-8 entry.
    ''' </summary>
    Public Sub SetEncoding(CodePage As Integer)
        For i As Integer = 0 To LEncodings.Count - 1
            If LEncodings.Item(i).CodePage = CodePage Then
                Encoding = LEncodings.Item(i)
            End If

        Next

    End Sub


    Private Sub cmbEncodings_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbEncodings.SelectionChanged
        Encoding = cmbEncodings.SelectedItem


    End Sub

    Public Sub New()
        Me.InitializeComponent()

        LEncodings = New List(Of Encoding)

        ' GetEncodings yields EncodingInfo descriptors, and GetEncoding turns each one into a
        ' usable Encoding instance.
        For Each Enc In Encoding.GetEncodings
            LEncodings.Add(Enc.GetEncoding)
        Next

        Me.cmbEncodings.ItemsSource = LEncodings
        Me.cmbEncodings.SelectedItem = Encoding.Default
        ' The property's default is already Encoding.Default, so no change callback ran during
        ' construction; CurrentEncoding must therefore be seeded here by hand.
        CurrentEncoding = Me.cmbEncodings.SelectedItem
    End Sub

    Private Sub btnDefault_Click(sender As Object, e As RoutedEventArgs) Handles btnDefault.Click
        ' This goes through the property, so the callback also moves the combo selection back to
        ' the default entry.
        Encoding = Encoding.Default
    End Sub
End Class
