' A WPF user control that shows one FrequencySet and edits it. It offers option buttons whose
' values are adjusted through one shared slider, a compact/extended height toggle, and an inline
' frequency text editor. Three dependency properties drive the control: FrequencySet forwards the
' set's change events and becomes the DataContext, FrequencyInEditMode fades the edit grid and
' sets the set's IsEditing, and ExtendedView animates the height. The constructor applies both
' visual states once. Loaded then runs Init, which can adopt a FrequencySet from an inherited
' DataContext and applies the states again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Public Class ucFrequencySet
    Implements INotifyPropertyChanged

    Public Shared SineAmplitudeAdjustmentSupported As Boolean = True
    ''' <summary>
    ''' Re-entrancy guard for ucOption. If clearing another button raises its SelectionChanged, the
    ''' nested ucOption call returns at once instead of looping over the panel again.
    ''' </summary>
    Private _OptionModeRunning As Boolean
    ''' <summary>
    ''' Expanded height used when the height captured on the first UpdateExtendedView is NaN, which
    ''' is WPF's value for an unset Height.
    ''' </summary>
    Private _DefaultHeight As Double = 185
    ''' <summary>
    ''' Set after the first Begin of the edit storyboard, so Stop is only tried on a storyboard that
    ''' has already run.
    ''' </summary>
    Private _stStorboardShowFrequencyEditReady As Boolean
    ''' <summary>
    ''' False only until the first UpdateExtendedView, which sizes the layout root directly so the
    ''' initial state does not depend on the animation.
    ''' </summary>
    Private _stStoryboardHeightReady As Boolean

#Region "INotifyPropertyChanged_Implementation"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#End Region

#Region "Dependency-Properties"
    Public Shared ReadOnly FrequencyInEditModeProperty As DependencyProperty = DependencyProperty.Register("FrequencyInEditMode", GetType(Boolean), GetType(ucFrequencySet), New FrameworkPropertyMetadata(False, AddressOf OnFrequencyInEditModeChanged))
    Public Shared ReadOnly FrequencySetProperty As DependencyProperty = DependencyProperty.Register("FrequencySet", GetType(FrequencySet), GetType(ucFrequencySet), New FrameworkPropertyMetadata(Nothing, AddressOf OnFrequencySetChanged))
    Public Shared ReadOnly ExtendedViewProperty As DependencyProperty = DependencyProperty.Register("ExtendedView", GetType(Boolean), GetType(ucFrequencySet), New FrameworkPropertyMetadata(False, AddressOf OnExtendedViewChanged))
#End Region

#Region "Properties"

    Property FrequencyInEditMode As Boolean
        Get
            Return GetValue(FrequencyInEditModeProperty)
        End Get
        Set(value As Boolean)
            SetValue(FrequencyInEditModeProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Copy of the dependency property, stored before UpdateFrequencyEditMode runs and read by it
    ''' and by the storyboard Completed handler.
    ''' </summary>
    Private _FrequencyInEditMode As Boolean = False
    Private Shared Sub OnFrequencyInEditModeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim this As ucFrequencySet = CType(d, ucFrequencySet)
        Dim oldValue As Boolean = CType(e.OldValue, Boolean)
        Dim newValue As Boolean = this.FrequencyInEditMode
        this.OnFrequencyInEditModeChanged(oldValue, newValue)
    End Sub
    Protected Overridable Sub OnFrequencyInEditModeChanged(oldFrequencyInEditMode As Boolean, newFrequencyInEditMode As Boolean)
        ' Exceptions from the update are caught and dropped, so setting the property never throws
        ' back to the caller.
        Try
            _FrequencyInEditMode = newFrequencyInEditMode
            UpdateFrequencyEditMode()
        Catch ex As Exception

        End Try

    End Sub

    Private _TestObject As Object = Nothing
    Property TestObject As Object
        Get
            Return _TestObject
        End Get
        Set(value As Object)
            If Not Object.Equals(_TestObject, value) Then
                _TestObject = value
                RaisePropertyChanged("TestObject")
            End If
        End Set
    End Property
    Property FrequencySet As FrequencySet
        Get
            Return GetValue(FrequencySetProperty)
        End Get
        Set(value As FrequencySet)
            SetValue(FrequencySetProperty, value)
        End Set
    End Property
    Private Shared Sub OnFrequencySetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim this As ucFrequencySet = CType(d, ucFrequencySet)
        Dim oldValue As FrequencySet = CType(e.OldValue, FrequencySet)
        Dim newValue As FrequencySet = this.FrequencySet
        this.OnFrequencySetChanged(oldValue, newValue)
    End Sub
    ''' <summary>
    ''' The handler is removed from the old set before it is added to the new one, so only the
    ''' current set's events are forwarded. A Nothing set leaves no handler and clears the
    ''' DataContext.
    ''' </summary>
    Protected Overridable Sub OnFrequencySetChanged(oldFrequencySet As FrequencySet, newFrequencySet As FrequencySet)
        If oldFrequencySet IsNot Nothing Then
            RemoveHandler oldFrequencySet.PropertyChanged, AddressOf FrequencySet_PropertyChanged
        End If
        If newFrequencySet IsNot Nothing Then
            AddHandler newFrequencySet.PropertyChanged, AddressOf FrequencySet_PropertyChanged
        End If
        Me.DataContext = newFrequencySet
    End Sub

    Private Sub FrequencySet_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' The set's own PropertyChanged is re-raised with the set as sender and the same property
        ' name. Listeners on the control therefore see changes inside the set.
        RaiseEvent PropertyChanged(Me.FrequencySet, e)
    End Sub

    Property ExtendedView As Boolean
        Get
            Return GetValue(ExtendedViewProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExtendedViewProperty, value)
        End Set
    End Property
    Private Shared Sub OnExtendedViewChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim this As ucFrequencySet = CType(d, ucFrequencySet)
        Dim oldValue As Boolean = CType(e.OldValue, Boolean)
        Dim newValue As Boolean = this.ExtendedView
        this.OnExtendedViewChanged(oldValue, newValue)
    End Sub
    Protected Overridable Sub OnExtendedViewChanged(oldExtendedView As Boolean, newExtendedView As Boolean)
        UpdateExtendedView()
    End Sub
    ''' <summary>
    ''' Sets the target of the first DoubleAnimation in StoryboardHeight and starts it from the
    ''' current rendered height. Extended uses the first-captured Height, or 185 if that is NaN;
    ''' compact uses 80. Example: with no Height set, expanding goes from 80 to 185.
    ''' </summary>
    Private Sub UpdateExtendedView()
        ' Setting IsChecked fires btnExtended_Checked, which assigns the same value back to
        ' ExtendedView. A dependency property does not run its change callback for an equal value,
        ' so this does not recurse.
        If btnExtended IsNot Nothing Then btnExtended.IsChecked = ExtendedView
        Try
            Dim stb As Storyboard = CType(LayoutRoot_ucFrequencySet.FindResource("StoryboardHeight"), Storyboard)
            Dim da As DoubleAnimation = CType(stb.Children(0), DoubleAnimation)
            ' Captured only on the first call, which comes from the constructor, so later changes
            ' to Height do not change the expanded target.
            If Not _OriginalHeight.HasValue Then _OriginalHeight = Me.Height

            da.From = Me.RenderSize.Height
            If ExtendedView Then
                If Not Double.IsNaN(_OriginalHeight) Then
                    da.To = _OriginalHeight
                Else
                    da.To = _DefaultHeight
                End If
                btnWaveForm.Opacity = 1
            Else
                da.To = 80
                ' Dimmed in compact view; the waveform click handler also does nothing unless
                ' ExtendedView is true.
                btnWaveForm.Opacity = 0.15
            End If


            stb.Begin()
            ' On the first call only, the layout root gets the target height at once. Later calls
            ' rely solely on the animation.
            If Not _stStoryboardHeightReady Then LayoutRoot_ucFrequencySet.Height = da.To
            _stStoryboardHeightReady = True


        Catch ex As Exception

        End Try

    End Sub

#End Region

    Public Sub New()
        InitializeComponent()
        EditableFrequencyGrid.Visibility = Visibility.Hidden
        UpdateFrequencyEditMode()
        UpdateExtendedView()
    End Sub
    Private _OriginalHeight As Double? = Nothing


    ''' <summary>
    ''' Runs on Loaded, after bindings and DataContext are available. When a set is found, assigning
    ''' it runs OnFrequencySetChanged. When no set is found, the four option controls are reset to
    ''' their defaults. Both update methods then run again, so IsEditing now reaches the set.
    ''' </summary>
    Private Sub Init()
        'Default Values:
        Scale1.ScaleY = 0

        If FrequencySet IsNot Nothing OrElse TypeOf DataContext Is FrequencySet Then
            ' A card in an item template gets its set as DataContext only.
            FrequencySet = If(FrequencySet, CType(DataContext, FrequencySet))


        Else
            ucAmplitude.Value = ucAmplitude.DefaultValue
            ucWobble.Value = ucWobble.DefaultValue
            ucEnvelope.Value = ucEnvelope.DefaultValue
            ucTimer.Value = ucTimer.DefaultValue
        End If
        UpdateFrequencyEditMode()
        UpdateExtendedView()
    End Sub

    ''' <summary>
    ''' Stops Storyboard1, points its first animation at 1 to show the value panel or 0 to hide it,
    ''' and restarts it.
    ''' </summary>
    Private Sub ShowChangeValue(ByVal Visible As Boolean)
        Dim stb As Storyboard = CType(ChangeValGrid.FindResource("Storyboard1"), Storyboard)
        stb.Stop()
        Dim da As DoubleAnimation = CType(stb.Children(0), DoubleAnimation)
        If Visible Then
            da.To = 1
        Else
            da.To = 0
        End If
        stb.Begin()
    End Sub

    ''' <summary>
    ''' Makes the option buttons mutually exclusive by deselecting every button except the sender.
    ''' Each child of AdvancedFrequencyPanel must be a ucLabeledToggleButton, or a Grid whose first
    ''' child is one; anything else makes CType throw.
    ''' </summary>
    Private Sub ucOption(ByVal sender As ucLabeledToggleButton, IsSelected As Boolean)
        If _OptionModeRunning = True Then Exit Sub
        _OptionModeRunning = True

        For Each fe As FrameworkElement In AdvancedFrequencyPanel.Children
            If TypeOf fe Is Grid Then
                fe = CType(fe, Grid).Children(0)
            End If
            Dim uc As ucLabeledToggleButton = CType(fe, ucLabeledToggleButton)
            If uc IsNot sender Then
                uc.IsSelected = False
            End If
        Next
        _OptionModeRunning = False
    End Sub

    Private Sub ucAmplitude_SelectionChanged(sender As Object, IsSelected As Boolean) Handles ucAmplitude.SelectionChanged
        ucOption(sender, IsSelected)
        ChangeValTitle.Text = "Amplitude"
        ' The slider is disabled while it is reconfigured. The ValueChanged events caused by the
        ' new range and value therefore skip Slider1_ValueChanged and do not write back to the
        ' button.
        Slider1.IsEnabled = False
        Slider1.Minimum = 0
        Slider1.Maximum = 100
        Slider1.Value = ucAmplitude.Value
        Slider1.IsEnabled = True
        PercentGrid.Visibility = Visibility.Visible
        HzGrid.Visibility = Visibility.Hidden
        txtTime.Visibility = Visibility.Hidden
        txtMax.Text = "100"
        ' The value panel is shown only while some button is still selected, so deselecting the
        ' last one hides it.
        ShowChangeValue(GetAdvancedUcButton() IsNot Nothing)
    End Sub
    Private Sub ucTimer_SelectionChanged(sender As Object, IsSelected As Boolean) Handles ucTimer.SelectionChanged
        ucOption(sender, IsSelected)
        ChangeValTitle.Text = "Timer"

        Slider1.IsEnabled = False
        Slider1.Minimum = 0
        ' The timer slider works in ticks: 0 to 90 minutes is 0 to 54,000,000,000 ticks, while
        ' txtMax shows the limit as 90.
        Slider1.Maximum = TimeSpan.FromMinutes(90).Ticks
        Slider1.Value = ucTimer.Value
        Slider1.IsEnabled = True
        PercentGrid.Visibility = Visibility.Hidden
        HzGrid.Visibility = Visibility.Hidden
        txtTime.Visibility = Visibility.Visible
        ShowChangeValue(GetAdvancedUcButton() IsNot Nothing)
        txtMax.Text = "90"
    End Sub
    Private Sub ucWobble_SelectionChanged(sender As Object, IsSelected As Boolean) Handles ucWobble.SelectionChanged
        ucOption(sender, IsSelected)

        ChangeValTitle.Text = "Wobble"
        Slider1.IsEnabled = False
        Slider1.Minimum = 0
        Slider1.Maximum = 100
        Slider1.Value = ucWobble.Value
        Slider1.IsEnabled = True
        PercentGrid.Visibility = Visibility.Visible
        ' Wobble is the only option that shows both the percent and Hz fields.
        HzGrid.Visibility = Visibility.Visible
        txtTime.Visibility = Visibility.Hidden
        txtMax.Text = "100"
        ShowChangeValue(GetAdvancedUcButton() IsNot Nothing)
    End Sub
    ''' <summary>
    ''' Returns the last selected button in panel order, or Nothing when none is selected. ucOption
    ''' normally leaves at most one selected.
    ''' </summary>
    Private Function GetAdvancedUcButton() As ucLabeledToggleButton
        Dim out As ucLabeledToggleButton = Nothing
        For Each fe As FrameworkElement In AdvancedFrequencyPanel.Children
            If TypeOf fe Is Grid Then
                fe = CType(fe, Grid).Children(0)
            End If
            Dim uc As ucLabeledToggleButton = CType(fe, ucLabeledToggleButton)
            If uc.IsSelected Then out = uc
        Next
        Return out
    End Function

    Private Sub Slider1_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles Slider1.ValueChanged
        Try
            ' The value is written only to the selected button, and only while the slider is
            ' enabled. If no button is selected, uc is Nothing and the resulting exception is
            ' caught.
            If Slider1.IsEnabled Then
                Dim uc As ucLabeledToggleButton = GetAdvancedUcButton()
                uc.Value = Slider1.Value
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shared by the time, percent and Hz boxes. Any key shows the confirm hint; Enter hides it and
    ''' moves focus to the slider.
    ''' </summary>
    Private Sub txtTime_KeyDown(sender As Object, e As KeyEventArgs) Handles txtTime.KeyDown, txtPercent.KeyDown, txtHz.KeyDown
        txtConfirm.Visibility = Visibility.Visible
        If e.Key = Key.Enter Then
            txtConfirm.Visibility = Visibility.Hidden
            Slider1.Focus()
        End If

    End Sub

    Private Sub btnWaveForm_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles btnWaveForm.MouseLeftButtonDown
        If ExtendedView Then
            Try
                ' WaveForm += 1
                Dim waveFormIndex As Integer = FrequencySet.WaveForm
                waveFormIndex += 1
                ' Wave forms cycle through 0 to 5 and wrap, for example 4 to 5, then 5 to 0. If
                ' FrequencySet is Nothing, the exception is caught and nothing changes.
                If waveFormIndex > 5 Then waveFormIndex = 0
                ucWaves1.DataContext = FrequencySet 'Update DataContext
                FrequencySet.WaveForm = waveFormIndex

            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub ucFrequencySet_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Init()
    End Sub

    Private Sub GlassBlue_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles GlassBlue.MouseLeftButtonDown
        FrequencyInEditMode = True
    End Sub
    ''' <summary>
    ''' Retargets StorboardShowFrequencyEdit to opacity 1 or 0 and copies the mode into
    ''' FrequencySet.IsEditing. When entering edit mode, the grid is made visible before the fade-in
    ''' starts. When leaving, the grid stays visible here and StorboardShowFrequencyEdit_Completed
    ''' hides it after the fade-out.
    ''' </summary>
    Private Sub UpdateFrequencyEditMode()
        Try


            Dim stb As Storyboard = CType(EditableFrequencyGrid.FindResource("StorboardShowFrequencyEdit"), Storyboard)
            Dim da As DoubleAnimation = CType(stb.Children(0), DoubleAnimation)


            If _stStorboardShowFrequencyEditReady Then
                ' A running storyboard is stopped before it is retargeted, so the new target
                ' applies from a fresh Begin.
                If stb.GetCurrentState <> ClockState.Stopped Then
                    stb.Stop()
                End If
            End If
            If _FrequencyInEditMode Then
                da.To = 1
                If FrequencySet IsNot Nothing Then FrequencySet.IsEditing = True
                EditableFrequencyGrid.Visibility = Visibility.Visible
            Else
                If FrequencySet IsNot Nothing Then FrequencySet.IsEditing = False
                da.To = 0
            End If
            stb.Begin()
            _stStorboardShowFrequencyEditReady = True


        Catch ex As Exception

        End Try


    End Sub

    Private Sub txtFrequencyEditMode_KeyDown(sender As Object, e As KeyEventArgs) Handles txtFrequencyEditMode.KeyDown
        ' Enter and Escape both leave edit mode and then push the text box value to its binding
        ' source. Handled stops the key from routing further.
        If e.Key = Key.Enter Or e.Key = Key.Escape Then
            e.Handled = True
            FrequencyInterfaceLibrary.TB.Controls.WPF.Controls.RemoveFocus(txtFrequencyEditMode)
            FrequencyInEditMode = False
            Me.txtFrequencyEditMode.GetBindingExpression(TextBox.TextProperty).UpdateSource()
        End If
    End Sub

    ''' <summary>
    ''' Leaving the box by focus ends edit mode; this handler does not call UpdateSource itself.
    ''' </summary>
    Private Sub txtFrequencyEditMode_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtFrequencyEditMode.LostFocus
        FrequencyInEditMode = False
    End Sub

    Private Sub StorboardShowFrequencyEdit_Completed(sender As Object, e As EventArgs)
        If _FrequencyInEditMode Then
            EditableFrequencyGrid.Visibility = Visibility.Visible
            ' After the fade-in, the box gets focus and all its text is selected, so typing
            ' replaces the whole frequency.
            txtFrequencyEditMode.Focus()
            txtFrequencyEditMode.SelectAll()
        Else
            EditableFrequencyGrid.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub ucEnvelope_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ucEnvelope.MouseLeftButtonDown
        ' Acts as an on/off switch: any positive value becomes 0, and 0 or less becomes 1.
        If ucEnvelope.Value > 0 Then
            ucEnvelope.Value = 0
        Else
            ucEnvelope.Value = 1
        End If

    End Sub

    Private Sub btnExtended_Checked(sender As Object, e As RoutedEventArgs) Handles btnExtended.Checked, btnExtended.Unchecked
        ' One handler serves both Checked and Unchecked, copying the nullable IsChecked into
        ' ExtendedView.
        ExtendedView = btnExtended.IsChecked
    End Sub

    ''' <summary>
    ''' Searches this control's resources for a Storyboard entry whose DictionaryEntry hash code
    ''' equals Hash read as a number. It returns that storyboard's Name, or "n/a" if none matches. A
    ''' non-numeric Hash makes CDbl throw.
    ''' </summary>
    Private Function GetStoryboardFromHash(ByVal Hash As String) As String
        Dim out As String = "n/a"
        For Each de In Me.Resources
            If TypeOf CType(de, DictionaryEntry).Value Is Storyboard Then
                If CType(de, DictionaryEntry).GetHashCode = CDbl(Hash) Then
                    Return CType(CType(de, DictionaryEntry).Value, Storyboard).Name

                End If

            End If
        Next
        Return out
    End Function

End Class
