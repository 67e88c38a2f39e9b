' Parses a typed frequency into one FrequencySet held for the window's lifetime and lists its
' public properties as name: value lines. It also hands the set to ucFrequencySet1, whose running
' state the toggle button then drives.
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Class MainWindow

    Dim c As New FrequencySet

    Private Sub TextBox1_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBox1.TextChanged
        Try
            ' Empty or non-numeric text throws here, so the earlier frequency and display stay as
            ' they were.
            c.Frequency = Convert.ToDouble(TextBox1.Text)
            UpdatePrintSet(c)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UpdatePrintSet(value As FrequencySet)
        Dim s As New StringBuilder
        Dim prop As PropertyInfo() = value.GetType.GetProperties

        For Each item In prop
            Try
                ' A property that returns Nothing or needs an index throws here and is left out of
                ' the list.
                s.AppendLine($"{item.Name}: {item.GetValue(value, Nothing).ToString()}")
            Catch ex As Exception

            End Try
        Next

        TextBox2.Text = s.ToString()
        ucFrequencySet1.FrequencySet = value
        Button1.IsEnabled = True
        ucFrequencySet1.IsEnabled = True
    End Sub

    Private Sub Button1_Checked(sender As Object, e As RoutedEventArgs) Handles Button1.Checked, Button1.Unchecked
        ucFrequencySet1.FrequencySet.IsRunning = Button1.IsChecked
    End Sub
End Class
