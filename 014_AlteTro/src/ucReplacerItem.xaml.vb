' Holds one from/to replacement pair of the replacer list, plus an InEditMode flag that the edit
' and OK buttons turn on and off. Setting TextFrom or TextTo to a new value updates the field,
' raises Changed with both current strings and then raises PropertyChanged. Setting an equal value
' raises nothing. ToString and FromString turn the pair into one string joined by "[>>>]" and
' back.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel

Public Class ucReplacerItem
    Implements INotifyPropertyChanged

    Public Shared ReadOnly InEditModeProperty As DependencyProperty =
     DependencyProperty.Register("InEditMode",
                                 GetType(Boolean),
                                 GetType(ucReplacerItem),
                                 New FrameworkPropertyMetadata(False))

    Public Event Changed(FromText As String, ToText As String)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Sub New()
        Me.InitializeComponent()
    End Sub


    Public Property InEditMode As Boolean
        Get
            Return Me.GetValue(InEditModeProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(InEditModeProperty, value)
        End Set
    End Property


    Private _TextFrom As String = ""
    Public Property TextFrom As String
        Get
            Return Me._TextFrom
        End Get
        Set(ByVal value As String)
            ' The field is updated before OnTextFromChanged runs, so Changed handlers that read
            ' TextFrom already see the new value.
            If Me._TextFrom = value Then Exit Property
            Dim s As String = Me._TextFrom
            Me._TextFrom = value
            Me.OnTextFromChanged(s, value)
            RaisePropertyChanged("TextFrom")
        End Set
    End Property
    ''' <summary>
    ''' Overridable hook. The base version reports the new TextFrom together with the unchanged
    ''' TextTo.
    ''' </summary>
    Protected Overridable Sub OnTextFromChanged(oldTextFrom As String, newTextFrom As String)
        RaiseEvent Changed(newTextFrom, Me.TextTo)
    End Sub


    Private _TextTo As String = ""
    Public Property TextTo As String
        Get
            Return Me._TextTo
        End Get
        Set(ByVal value As String)
            If Me._TextTo = value Then Exit Property
            Dim s As String = Me._TextTo
            Me._TextTo = value
            Me.OnTextToChanged(s, value)
            RaisePropertyChanged("TextTo")
        End Set
    End Property
    ''' <summary>
    ''' Mirrors OnTextFromChanged, reporting the current TextFrom with the new TextTo.
    ''' </summary>
    Protected Overridable Sub OnTextToChanged(oldTextTo As String, newTextTo As String)
        RaiseEvent Changed(Me.TextFrom, newTextTo)
    End Sub


    Public Overrides Function ToString() As String
        Return Me.TextFrom & "[>>>]" & Me.TextTo
    End Function

    Public Sub FromString(value As String)
        ' A string without the marker leaves the pair untouched. Only the first two parts of the
        ' split are used, so "a[>>>]b[>>>]c" gives TextFrom "a" and TextTo "b". A TextFrom that
        ' contains the marker does not survive a round trip through ToString and FromString.
        If value.Contains("[>>>]") = False Then Exit Sub
        Me.TextFrom = value.Split(New String() {"[>>>]"}, StringSplitOptions.None)(0)
        Me.TextTo = value.Split(New String() {"[>>>]"}, StringSplitOptions.None)(1)
    End Sub


    Private Sub btnStartEdit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Turns edit mode on; btnOK_Click turns it off again.
        Me.InEditMode = True
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.InEditMode = False
    End Sub

End Class
