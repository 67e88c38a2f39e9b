''' <summary>
''' Treats two fManufacturerSet objects as equal when their Companyname values match ignoring letter
''' case; two Nothing values are equal, and Nothing never equals an object. GetHashCode hashes the
''' same lowercased name, and 0 for Nothing, so equal sets hash alike in dictionaries or Distinct.
''' </summary>
Public Class fManufacturerComparer
    Implements IEqualityComparer(Of fManufacturerSet)

    Public Overloads Function Equals(x As fManufacturerSet, y As fManufacturerSet) As Boolean Implements IEqualityComparer(Of fManufacturerSet).Equals
        If x Is Nothing And y IsNot Nothing Then
            Return False
        ElseIf x IsNot Nothing And y Is Nothing Then
            Return False
        ElseIf x Is Nothing And y Is Nothing Then
            Return True

        ElseIf x.Companyname.ToLower <> y.Companyname.ToLower Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Overloads Function GetHashCode(obj As fManufacturerSet) As Integer Implements IEqualityComparer(Of fManufacturerSet).GetHashCode
        If obj Is Nothing Then
            Return 0
        Else
            Return obj.Companyname.ToLower.GetHashCode()
        End If
    End Function




End Class
