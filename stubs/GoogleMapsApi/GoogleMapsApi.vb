' Stand-in for the old "Google Maps API for .NET" geocoding and static-map classes, written from
' their uses in 024_TormeFen (PageSearchUserOnline.xaml.vb, Extensions.vb). It reaches no server:
' every geocoding request answers ZeroResults, and a static map points at this machine.

Namespace Google.Api.Maps.Service

    ''' <summary>Status of a service answer.</summary>
    Public Enum ServiceResponseStatus
        Unknown
        Ok
        ZeroResults
    End Enum

    ''' <summary>A point on the map.</summary>
    Public Class GeographicPosition
        Public Property Latitude As Decimal
        Public Property Longitude As Decimal
    End Class

End Namespace

Namespace Google.Api.Maps.Service.Geocoding

    ''' <summary>Kinds of an address part.</summary>
    Public Enum AddressType
        Unknown
        Route
        Locality
        AdministrativeAreaLevel1
        Country
        PostalCode
        StreetNumber
    End Enum

    Public Class GeocodingRequest
        Public Property Address As String
        Public Property Sensor As String
    End Class

    Public Class AddressComponent
        Public Property LongName As String
        Public Property Types As AddressType() = {}
    End Class

    Public Class Geometry
        Public Property Location As New GeographicPosition
    End Class

    Public Class GeocodingResult
        Public Property Types As AddressType() = {}
        Public Property FormattedAddress As String
        Public Property Components As AddressComponent() = {}
        Public Property Geometry As New Geometry
    End Class

    Public Class GeocodingResponse
        Public Property Status As ServiceResponseStatus
        Public Property Results As GeocodingResult() = {}
    End Class

    Public Class GeocodingService
        ''' <summary>Stand-in: no geocoding server is reached; the answer is always ZeroResults.</summary>
        Public Shared Function GetResponse(Request As GeocodingRequest) As GeocodingResponse
            Return New GeocodingResponse With {.Status = ServiceResponseStatus.ZeroResults}
        End Function
    End Class

End Namespace

Namespace Google.Api.Maps.Service.StaticMaps

    ''' <summary>Parameters of a static map image.</summary>
    Public Class StaticMap
        Public Property Center As String
        Public Property Zoom As String
        Public Property Size As String
        Public Property Markers As String
        Public Property MapType As String
        Public Property Sensor As String

        ''' <summary>Stand-in: an address on this machine carrying the map parameters.</summary>
        Public Function ToUri() As Uri
            Return New Uri("http://localhost/staticmap?center=" & Uri.EscapeDataString(If(Center, "")) &
                           "&zoom=" & Zoom & "&size=" & Size & "&maptype=" & MapType, UriKind.Absolute)
        End Function
    End Class

End Namespace
