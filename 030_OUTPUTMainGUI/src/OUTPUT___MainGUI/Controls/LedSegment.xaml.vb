' Shows a title, a rounded percentage text and an inner Led1 element whose minimum, maximum and
' value it passes through, and it resizes itself by width bands when the host calls
' UpdateLayoutSize. Only the Value setter and the reset button keep txtPercentage in step with
' Led1; ResetValue and the Minimum and Maximum setters change Led1 alone.
Imports System.Windows
Imports System.Windows.Controls

Namespace OUTPUT___MainGUI.Controls
    Partial Public Class LedSegment

        Implements Interfaces.IButton

        Public Event ValueChanged As Helper.FloatDelegate

#Region "Properties"

        Public Property TextUntranslated As String Implements Interfaces.IButton.TextUntranslated
        Public Property GroupName As String Implements Interfaces.IButton.GroupName


        Public Property [Color] As System.Windows.Media.Color Implements Interfaces.IButton.Color

        Public Property GuiInfoObject As MAINInterface.TB.Projects.PluginManager.clsGuiInfo Implements Interfaces.IButton.GuiInfoObject
        Public Property LanguageObject As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011 Implements Interfaces.IButton.LanguageObject

        Public Property AdminEdit As Boolean Implements Interfaces.IButton.AdminEdit
        Public Property FavoriteSelected As Boolean Implements Interfaces.IButton.FavoriteSelected
        ''' <summary>
        ''' Bands are tested in ascending order and the first match wins, so Wi = 1000 fails the
        ''' first test and takes width 40 with margins 6 and 8, while any Wi of 1500 or more gets
        ''' width 84.
        ''' </summary>
        Private Sub UpdateLayoutSize(Wi As Double) Implements Interfaces.IButton.UpdateLayoutSize
            Select Case Wi
                Case Is < 900
                    Me.LayoutRoot.Width = 32
                    Me.LayoutRoot.Margin = New Thickness(2, 2, 2, 4)
                Case Is < 1100
                    Me.LayoutRoot.Width = 40
                    Me.LayoutRoot.Margin = New Thickness(2, 6, 2, 8)
                Case Is < 1500
                    Me.LayoutRoot.Width = 60
                    Me.LayoutRoot.Margin = New Thickness(2, 8, 2, 16)
                Case Else
                    Me.LayoutRoot.Width = 84
                    Me.LayoutRoot.Margin = New Thickness(2, 8, 2, 16)
            End Select
        End Sub

        ''' <summary>
        ''' Writes Led1 directly instead of going through Value, so txtPercentage keeps whatever
        ''' text it showed before the reset.
        ''' </summary>
        Public Sub ResetValue() Implements Interfaces.IButton.ResetValue
            Me.Led1.Value = 0
            Me.Led1.Maximum = 100
            Me.Led1.Minimum = 0


        End Sub

        Public Property Minimum As Single
            Get
                Return Me.Led1.Minimum
            End Get
            Set
                Me.Led1.Minimum = Value
            End Set
        End Property
        Public Property Maximum As Single
            Get
                Return Me.Led1.Maximum
            End Get
            Set
                Me.Led1.Maximum = Value
            End Set
        End Property


        ''' <summary>
        ''' The percentage text is the raw value with a percent sign, not a share of the Minimum to
        ''' Maximum range, so it reads as a true percentage only for a 0 to 100 range. Math.Round
        ''' rounds halves to even, so 42.5 shows as "42%" and 43.5 as "44%".
        ''' </summary>
        Public Property Value As Single
            Get
                Return Me.Led1.Value
            End Get
            Set
                Me.Led1.Value = Value
                Me.txtPercentage.Text = Math.Round(Value, 0) & "%"
            End Set
        End Property


        Public Property Title As String
            Get
                Return Me.tblTitle.Text
            End Get
            Set
                Me.tblTitle.Text = Value
            End Set
        End Property

        Public Property DefaultValue As Single
        ''' <summary>
        ''' Goes through Value so the text updates too; DefaultValue is 0 unless a caller sets it.
        ''' </summary>
        Private Sub btnReset_Click(sender As Object, e As RoutedEventArgs)
            Value = DefaultValue
        End Sub


#End Region

    End Class

End Namespace
