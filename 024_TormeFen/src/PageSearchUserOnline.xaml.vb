' Geocodes the address of the shared user item held in cStatic.UserItemForDetailPage with the
' Google geocoding service and shows the results in a tree. A static map of the selected result is
' drawn beside the tree. On load the page fills the search box from the user item, runs the search
' and selects the first result. The selection handler and the zoom slider both redraw the map
' through RefreshMap. Save copies the selected result's coordinates and address parts back into
' the user item and navigates back.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Threading
Imports Google.Api.Maps.Service

''' <summary>
''' Interaktionslogik für PageSearchUserOnline.xaml
''' </summary>
Partial Public Class PageSearchUserOnline
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Expects the selected item to be a TreeViewItem whose Tag is a GeographicPosition. With
    ''' nothing selected, the map image is cleared.
    ''' </summary>
    Private Sub RefreshMap()
        If resultsTreeView.SelectedItem IsNot Nothing Then
            Dim g As GeographicPosition = DirectCast(DirectCast(resultsTreeView.SelectedItem, TreeViewItem).Tag, GeographicPosition)
            Dim ogm = New Google.Api.Maps.Service.StaticMaps.StaticMap()
            ' Invariant culture keeps the decimal point as ".", so the center reads "48.1,11.5". A
            ' comma decimal would produce "48,1,11,5" and break the latitude/longitude split.
            ogm.Center = g.Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & g.Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' Rounds the slider value to a whole zoom level, for example 12.6 becomes "13".
            ogm.Zoom = zoomSlider.Value.ToString("0")
            ogm.Size = "322x322"
            ogm.Markers = ogm.Center
            ogm.MapType = "roadmap"
            ogm.Sensor = "false"
            ' The bitmap downloads from the map URI asynchronously. The failure handler is
            ' attached before EndInit so that a failed load is reported.
            Dim image As New BitmapImage()
            image.BeginInit()
            image.CacheOption = BitmapCacheOption.[Default]
            image.UriSource = ogm.ToUri()
            AddHandler image.DownloadFailed, New EventHandler(Of ExceptionEventArgs)(AddressOf image_DownloadFailed)
            image.EndInit()

            image1.Source = image
        Else
            image1.Source = Nothing
        End If
    End Sub

    Private Sub image_DownloadFailed(ByVal sender As Object, ByVal e As ExceptionEventArgs)
        MessageBox.Show("#Error retreiving map image. No internet connection?")
    End Sub

    ''' <summary>
    ''' The queued lambda still runs on the UI thread, so the geocoding call blocks the page while
    ''' it runs. The button is re-enabled in both the success and the error path.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSearch.Click
        btnSearch.IsEnabled = False

        btnSearch.Dispatcher.BeginInvoke(
        Sub()
            Thread.Sleep(10)
            Try
                Dim gr As New Google.Api.Maps.Service.Geocoding.GeocodingRequest()
                gr.Address = txtSearch.Text
                gr.Sensor = "false"

                Dim grsp As Google.Api.Maps.Service.Geocoding.GeocodingResponse = Google.Api.Maps.Service.Geocoding.GeocodingService.GetResponse(gr)

                ' On any other status the old results stay, and the first of them is selected
                ' again below.
                If grsp.Status = Google.Api.Maps.Service.ServiceResponseStatus.Ok Then
                    resultsTreeView.ItemsSource = grsp.Results.ToTree()
                End If

                ' Selecting the first result raises the selection change, which draws its map.
                If resultsTreeView.Items.Count > 0 Then
                    Dim tvi As TreeViewItem = DirectCast(resultsTreeView.Items(0), TreeViewItem)
                    tvi.IsSelected = True
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
            btnSearch.IsEnabled = True
        End Sub
        )
    End Sub

    Private Sub resultsTreeView_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        Me.RefreshMap()
    End Sub

    Private Sub zoomSlider_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        ' The "x" is a literal here, so 12.4 shows as "12x".
        zoomLabel.Text = zoomSlider.Value.ToString("0x")
        Me.RefreshMap()
    End Sub

    Private Sub PageSearchUserOnline_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' The handler ignores its arguments. This call sets the zoom label and map before the
            ' first search.
            Call zoomSlider_ValueChanged(Nothing, Nothing)
            ' Builds an address of the form "Street Number, Zip City, Country".
            txtSearch.Text = cStatic.UserItemForDetailPage.Streetname & " " & cStatic.UserItemForDetailPage.Streetnumber & ", " & cStatic.UserItemForDetailPage.Zip & " " & cStatic.UserItemForDetailPage.City & ", " & cStatic.UserItemForDetailPage.Country
            Call btnSearch_Click(Nothing, Nothing)
            TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtTypeInfosDescription", cStatic.Language, txtTypeInfosDescription, True)
            TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnSearch", cStatic.Language, btnSearch, True)
            TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtZoom", cStatic.Language, txtZoom, True)
            TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnCancel", cStatic.Language, btnCancel, True)
            TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnSave", cStatic.Language, btnSave, True)
        Catch ex As Exception
            ' Load errors appear in the search box instead of a dialog.
            txtSearch.Text = ex.Message
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Leaves the user item unchanged.
        cStatic.NavigationService.GoBack()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try

            ' With nothing selected, reading Tag throws, the error is shown and nothing is
            ' written.
            Dim selectedOne As TreeViewItem = resultsTreeView.SelectedItem
            Dim geo As GeographicPosition = selectedOne.Tag
            cStatic.UserItemForDetailPage.GeoLatitude = Convert.ToDouble(geo.Latitude)
            cStatic.UserItemForDetailPage.GeoLongitude = Convert.ToDouble(geo.Longitude)

            For Each tvi As TreeViewItem In selectedOne.Items
                ' A child header such as "Route: Main St" gives the key "Route" and the value
                ' "Main St". The value is taken from after the first colon. A header without a
                ' colon makes Substring throw after earlier fields were already written.
                Dim [cStr] = tvi.Header.ToString.Split(":")(0).Trim
                Dim cStrValue = tvi.Header.ToString.Substring([cStr].Length + 1).Trim

                ' Keys not listed here are ignored. A repeated key overwrites the earlier value.
                If [cStr] = "StreetNumber" Then
                    cStatic.UserItemForDetailPage.Streetnumber = cStrValue
                End If

                If [cStr] = "Route" Then
                    cStatic.UserItemForDetailPage.Streetname = cStrValue
                End If
                If [cStr] = "Locality" Then
                    cStatic.UserItemForDetailPage.City = cStrValue
                End If
                If [cStr] = "AdministrativeAreaLevel1" Then
                    cStatic.UserItemForDetailPage.Area = cStrValue
                End If
                If [cStr] = "Country" Then
                    cStatic.UserItemForDetailPage.Country = cStrValue
                End If
                If [cStr] = "PostalCode" Then
                    cStatic.UserItemForDetailPage.Zip = cStrValue

                End If

            Next

            ' Navigates back only after every field was written without an exception. The detail
            ' page then keeps Save enabled for the changed address.
            PageUserDetails.AddressTakenOver = True
            cStatic.NavigationService.GoBack()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyDown

        ' Enter runs the same search as the button. Marking the event handled stops further
        ' processing of the key.
        If e.Key = Windows.Input.Key.Enter Then
            e.Handled = True
            btnSearch_Click(Nothing, Nothing)
        End If

    End Sub
End Class
