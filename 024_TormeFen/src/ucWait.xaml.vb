' Busy indicator control. Setting Run to true shows it and restarts its storyboard animation, and
' setting Run to false collapses it. Caption holds text that the control's markup can bind to.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class ucWait
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Dim _Run As Boolean = False
    Public Property Run As Boolean
        Get
            Return Me._Run
        End Get
        Set(value As Boolean)
            ' Assigning the same value again is ignored, so the animation is not restarted.
            If (Me._Run = value) Then Return
            Me._Run = value
            ' The storyboard st1 is looked up in MainGrid1's resources. It is stopped first, so
            ' turning Run on always starts the animation from the beginning.
            Dim st = DirectCast(Me.MainGrid1.FindResource("st1"), Storyboard)
            st.Stop()
            If Me._Run Then
                Me.Visibility = Visibility.Visible
                st.Begin()
            Else
                Me.Visibility = Visibility.Collapsed
            End If
            Me.RaisePropertyChanged("Run")
        End Set
    End Property

    ''' <summary>
    ''' Registered as a dependency property so it can be bound from outside; it defaults to an empty
    ''' string.
    ''' </summary>
    Public Shared ReadOnly CaptionProperty As DependencyProperty = DependencyProperty.Register("Caption", GetType(String), GetType(ucWait), New PropertyMetadata(""))
    Public Property Caption As String
        Get
            Return CStr(GetValue(CaptionProperty))
        End Get
        Set(value As String)
            SetValue(CaptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Setting the control as its own DataContext lets its markup bind to Run and Caption directly.
    ''' </summary>
    Sub New()

        MyBase.New()
        ' Dieser Aufruf ist erforderlich.
        Me.InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.DataContext = Me
    End Sub
End Class
