''' <summary>
''' Entity class for one location row: a postal address split into separate text fields, optional
''' geographic coordinates held as nullable doubles, an IP address text and a title, keyed by the
''' integer Id.
''' </summary>
Public Class fLocationSets

  Public Property Streetname As String
  Public Property Streetnumber As String
  Public Property Zip As String
  Public Property City As String
  Public Property Country As String
  Public Property Area As String
  Public Property State As String
  Public Property GeoLatitue As Global.System.Nullable(Of Double)
  Public Property GeoLongitude As Global.System.Nullable(Of Double)
  Public Property GeoAltitude As Global.System.Nullable(Of Double)
  Public Property IpAddress As String
  Public Property AddressAppend1 As String
  Public Property AddressAppend2 As String
  Public Property LocationNote As String
  Public Property Id As Integer
  Public Property Title As String

End Class
