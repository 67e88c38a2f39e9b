' A WPF control that shows a title over a selector (sbButton), with a reset button, a favourite
' border and a colour swatch, and exposes it through IButton. AddList fills the selector, and an
' asterisk prefix marks the entry whose index becomes DefaultValue. ResetValue and the reset
' button both restore that index. Value and SelectedIndex read and write the selector's index
' directly, and each selection change is passed on as ValueChanged with the new index. Color and
' FavoriteSelected store their value at once but change the visuals later through the dispatcher.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports MAINInterface.TB.Projects.PluginManager
Imports TB_Language_Editor.TB.SystemMain.Language
Imports OUTPUT___MainGUI.Interfaces

Namespace OUTPUT___MainGUI.Controls
    Public Class SelectorButton
        Implements IButton
        Public Event UserClicked(ByVal sender As Object)
        Public Event ValueChanged As OUTPUT___MainGUI.Helper.IntegerDelegate
        Public Property TextUntranslated As String Implements IButton.TextUntranslated
        Public Property GroupName As String Implements IButton.GroupName
        Private _Color As Color
        Public Property Color As Color Implements IButton.Color
            Get
                Return _Color
            End Get
            Set(value As Color)
                _Color = value
                ' BeginInvoke queues the brush change on the UI thread, so the setter can be
                ' called from other threads. The lambda reads _Color when it runs, so if the
                ' colour is set twice quickly, only the latest value is painted.
                Me.Dispatcher.BeginInvoke(Sub()
                                              Me.sbButton.RecColor.Fill = New SolidColorBrush(_Color)
                                          End Sub)
            End Set
        End Property
        Public Property GuiInfoObject As clsGuiInfo Implements IButton.GuiInfoObject


        Public Property LanguageObject As clsLanguage2011 Implements IButton.LanguageObject
        Public Property AdminEdit As Boolean Implements IButton.AdminEdit


        ''' <summary>
        ''' This selects DefaultValue, like the reset button.
        ''' </summary>
        Public Sub ResetValue() Implements IButton.ResetValue
            ' Has the same effect as clicking the reset button (btnReset_Click).
            Me.sbButton.SelectedIndex = Me.DefaultValue
        End Sub
        Private _FavoriteSelected As Boolean
        Public Property FavoriteSelected As Boolean Implements IButton.FavoriteSelected
            Get
                Return _FavoriteSelected
            End Get
            Set(value As Boolean)
                _FavoriteSelected = value
                Me.Dispatcher.BeginInvoke(Sub()
                                              If _FavoriteSelected = True Then
                                                  Me.BorderOutFav.Visibility = Visibility.Visible
                                              Else
                                                  Me.BorderOutFav.Visibility = Visibility.Collapsed
                                              End If
                                          End Sub)

            End Set
        End Property
        Friend Sub AddList(list As List(Of String))
            For Each Entry In list
                ' A leading asterisk marks the default entry, and the asterisk is removed before
                ' display. For the list {"Low","*Mid","High"}, DefaultValue becomes 1 and "Mid" is
                ' shown. If several entries are starred, the last one wins. IndexOf returns the
                ' first equal string, so a duplicate of a starred entry resolves to its earlier
                ' position.
                If Entry.StartsWith("*") Then
                    Me.DefaultValue = list.IndexOf(Entry)
                    Me.sbButton.AddItem(Entry.Substring(1, Entry.Length - 1), Entry.Substring(1, Entry.Length - 1))
                Else
                    Me.sbButton.AddItem(Entry, Entry)
                End If
            Next
            ' Selection is applied only after all items exist. With no starred entry, DefaultValue
            ' keeps whatever it held before, which starts at 0.
            Me.sbButton.SelectedIndex = Me.DefaultValue
        End Sub
        Public Property Value As Integer

            Get
                Return Me.sbButton.SelectedIndex
            End Get
            Set(value As Integer)
                Me.sbButton.SelectedIndex = value
            End Set
        End Property


        ''' <summary>
        ''' Two overloads exist. The AddHandler in New binds whichever one matches the signature of
        ''' sbButton's SelectionChanged event.
        ''' </summary>
        Private Sub sbButton_SelectionChanged(sender As Object, index As Integer, strongName As String, title As String)
            RaiseEvent ValueChanged(Me, index)
        End Sub

        Private Sub sbButton_SelectionChanged(sender As Object, selectedItem As Object, selectedIndex As Integer)
            RaiseEvent ValueChanged(Me, selectedIndex)

        End Sub

        Public Property Title As String
            Get
                Return Me.tblTitle.Text
            End Get
            Set(value As String)
                Me.tblTitle.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Same as Value: both read and write sbButton.SelectedIndex.
        ''' </summary>
        Public Property SelectedIndex As Integer
            Get
                Return Me.sbButton.SelectedIndex
            End Get
            Set(value As Integer)
                Me.sbButton.SelectedIndex = value
            End Set
        End Property


        Public Sub ClearList()
            Me.sbButton.Clear()
        End Sub
        Private _defaultValue As Integer = 0
        Public Property DefaultValue As Integer
            Get
                Return _defaultValue
            End Get
            Set(value As Integer)
                _defaultValue = value
            End Set
        End Property

        Private Sub btnReset_Click(sender As Object, e As RoutedEventArgs)
            Me.sbButton.SelectedIndex = Me.DefaultValue
        End Sub

        Private Sub UpdateLayoutSize(Wi As Double) Implements IButton.UpdateLayoutSize

        End Sub

        Public Sub New()
            InitializeComponent()
            ' A height of 60 with 20-unit items leaves room for three rows at a time.
            Me.sbButton.ItemHeight = 20
            Me.sbButton.Height = 60
            AddHandler Me.sbButton.SelectionChanged, AddressOf sbButton_SelectionChanged
        End Sub

        Private Sub SelectorButton_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        End Sub

        ''' <summary>
        ''' Because this handles the tunnelling Preview event, UserClicked fires before the child
        ''' controls see the press, for any left click inside the control, including clicks on the
        ''' reset button.
        ''' </summary>
        Private Sub SelectorButton_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
            RaiseEvent UserClicked(Me)
        End Sub
    End Class
End Namespace
