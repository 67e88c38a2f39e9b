' Builds a WPF tree node for a SimpleDataViewModel: a header row with a selection checkbox, a
' colour swatch and the title, plus one child node showing the frequency range and description.
' Both constructors run CreateHeader, which does nothing while item is Nothing, so a node built
' empty needs item set and CreateHeader called again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class ImageTreeViewItem
    Inherits TreeViewItem

    Public item As SimpleDataViewModel = Nothing

    Public Sub New()
        CreateHeader()
    End Sub

    Public Sub New(it As SimpleDataViewModel)
        item = it
        CreateHeader()
    End Sub


    Public Sub CreateHeader()
        If item IsNot Nothing Then
            ' Clearing first keeps repeated calls from stacking extra child nodes.
            Items.Clear()

            Dim st As New StackPanel With {
                .Orientation = Orientation.Horizontal
            }

            Dim chb As New CheckBox

            Dim b As New Binding
            b.Path = New PropertyPath("IsSelected")
            b.Source = item
            b.Mode = BindingMode.TwoWay

            ' The two-way binding lets ticking the box write IsSelected back to the view model.
            BindingOperations.SetBinding(chb, CheckBox.IsCheckedProperty, b)

            st.Children.Add(chb)


            Dim col As Border = New Border
            col.CornerRadius = New CornerRadius(2)

            Dim conv As New MatchColorConverter
            ' The swatch colour is computed once here, so later MatchDelta changes do not recolour
            ' it.
            col.Background = New SolidColorBrush(conv.Convert(item.MatchDelta, GetType(Color), Nothing, Nothing))
            col.Width = 24
            col.Margin = New Thickness(6, 1, 6, 1)

            st.Children.Add(col)

            Dim it = New TextBlock With {.Text = item.Title}

            st.Children.Add(it)
            Dim itd As New TreeViewItem
            Dim cont = New StackPanel


            cont.Children.Add(New TextBlock() With {.Text = item.FrequencyRangeString, .Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 0, 180))})

            cont.Children.Add(New TextBlock() With {.Text = item.Description, .FontSize = 8})

            itd.Header = cont
            Items.Add(itd)

            Header = st
        End If
    End Sub

End Class
