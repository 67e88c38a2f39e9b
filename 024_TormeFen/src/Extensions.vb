' Turns geocoding results into a WPF tree, with one top node per result and its address components
' and coordinates as child nodes.
Imports System.Windows.Controls
Imports Google.Api.Maps.Service.Geocoding

Module Extensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToTree(results As GeocodingResult()) As TreeViewItem()
        Dim arr As New List(Of TreeViewItem)()

        For Each result As GeocodingResult In results
            Dim parent As New TreeViewItem()
            ' The header shows the first result type as its integer value in parentheses, followed
            ' by the formatted address.
            parent.Header = "(" & CInt(result.Types.FirstOrDefault()) & ") " & Convert.ToString(result.FormattedAddress)
            ' The parent and component nodes both carry the result's location in Tag, so selecting
            ' either one yields coordinates; the Lat and Lng nodes added below have no Tag.
            parent.Tag = result.Geometry.Location

            For Each addr As Google.Api.Maps.Service.Geocoding.AddressComponent In result.Components
                Dim child As New TreeViewItem()
                child.Header = addr.Types.FirstOrDefault().ToString() & ": " & Convert.ToString(addr.LongName)
                child.Tag = result.Geometry.Location
                parent.Items.Add(child)
            Next

            parent.Items.Add(New TreeViewItem() With {.Header = "Lat: " & Convert.ToString(result.Geometry.Location.Latitude)})
            parent.Items.Add(New TreeViewItem() With {.Header = "Lng: " & Convert.ToString(result.Geometry.Location.Longitude)})
            arr.Add(parent)
        Next

        Return arr.ToArray()
    End Function
End Module
