' Loads item sets from the web service into the dgv grid and adds new ones. Loading the control or
' clicking Refresh calls GetSimpleItemSetsAsync, and its completion handler binds the result. Add
' goes through the one Service client in two steps: it fetches a default item, then fills it in
' and sends it back.
Imports INPUT___WebDatabase.ServiceReference1

Partial Public Class MainPage
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private WithEvents Service As New ServiceLorsatroClient


    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Service.GetSimpleItemSetsAsync()

    End Sub

    ''' <summary>
    ''' On failure nothing is added. Otherwise Description gets the current tick count, so two adds
    ''' carry different descriptions.
    ''' </summary>
    Private Sub Service_DefaultSimpleItemSetCompleted(ByVal sender As Object, ByVal e As DefaultSimpleItemSetCompletedEventArgs) Handles Service.DefaultSimpleItemSetCompleted

        If (e.Error IsNot Nothing) Then
            Exit Sub
        End If

        Dim item = e.Result
        item.Title = "Hallo Welt"
        item.Description = DateTime.Now.Ticks.ToString
        Service.AddSimpleItemSetAsync(item)

    End Sub

    Private Sub Service_GetSimpleItemSetsCompleted(ByVal sender As Object, ByVal e As GetSimpleItemSetsCompletedEventArgs) Handles Service.GetSimpleItemSetsCompleted

        Try
            ' An error clears the grid rather than leaving earlier rows shown.
            If (e.Error IsNot Nothing) Then

                Me.dgv.ItemsSource = Nothing
                Exit Sub

            Else

                Me.dgv.ItemsSource = CType(e.Result, System.Collections.IEnumerable)
                Exit Sub


            End If

        Catch ex As Exception

        End Try

    End Sub


    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRefresh.Click

        Service.GetSimpleItemSetsAsync()

    End Sub


    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAdd.Click

        ' Only requests a default item; the save happens in Service_DefaultSimpleItemSetCompleted.
        Service.DefaultSimpleItemSetAsync()

    End Sub


End Class
