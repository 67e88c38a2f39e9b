Imports System.Web.UI

Public Class clsUpdateFunctions
    Inherits Page

    Public Function PP(ByVal Wort As String) As String
        If String.IsNullOrEmpty(Wort) Then Return ""
        Return Wort
    End Function
    Public Function PP(ByVal Ver As Version) As String
        If Ver Is Nothing Then Return (New Version(0, 0, 0, 0)).ToString
        Return Ver.ToString
    End Function
    Public Function PP(ByVal Obj As Object) As String
        If Obj Is Nothing Then Return ""
        Return Obj.ToString
    End Function

    Public Function VersionParser(ByVal VersionString As String) As Version
        Dim wVer As New Version(0, 0, 0, 0)
        If String.IsNullOrEmpty(VersionString) Then Return wVer
        ' Strings holding a V, a dot and a comma, such as V7.02FT,6044, take the device path.
        If VersionString.Contains("V") AndAlso VersionString.Contains(".") AndAlso VersionString.Contains(",") Then Return DeviceVersionToSystemVersionParser(VersionString)
        Try
            ' Keeps only digits and . , - +, so "1.2.3 beta" becomes "1.2.3"; a leftover comma or
            ' sign makes the constructor throw, which yields 0.0.0.0.
            VersionString = RemoveLetters(VersionString)
            wVer = New Version(VersionString)
        Catch ex As Exception
            ' Do Nothing
        End Try
        Return wVer
    End Function

    Private Function DeviceVersionToSystemVersionParser(ByVal DeviceVersion As String) As Version
        Dim wVer As New Version(0, 0, 0, 0)
        If Microsoft.VisualBasic.IsNumeric(DeviceVersion.Replace(".", "")) Then Return VersionParser(DeviceVersion)
        ' The added space ends the third piece. Trace of V7.02FT,6044: 7 lies between V and the
        ' dot, 02FT becomes 2 before the comma, and 6044 comes before the space, giving
        ' 7.2.6044.0.
        DeviceVersion &= " "
        If Not DeviceVersion.StartsWith("V") Then Return wVer

        Try
            Dim v1, v2, v3, v4 As Integer
            Dim wStr As String
            Dim x, t As Integer

            t = "V".Length
            x = DeviceVersion.IndexOf(".")
            wStr = DeviceVersion.Substring(t, x - t)
            v1 = myVal(RemoveLetters(wStr))

            t = x + ".".Length
            x = DeviceVersion.IndexOf(",")
            wStr = DeviceVersion.Substring(t, x - t)
            v2 = myVal(RemoveLetters(wStr))

            t = x + ",".Length
            x = DeviceVersion.IndexOf(" ")
            wStr = DeviceVersion.Substring(t, x - t)
            v3 = myVal(RemoveLetters(wStr))

            v4 = 0

            wVer = New Version(v1, v2, v3, v4)

        Catch ex As Exception
            ' Do nothing
        End Try
        Return wVer
    End Function

    Private Function DecimalPoint() As String
        ' Formats 1.1 in the current culture, whose second character is that culture's decimal
        ' separator.
        Dim x As Single = 1.1
        Dim wStr As String = x.ToString
        Return wStr.Substring(1, 1)
    End Function

    Private Function RemoveLetters(ByVal Wort As String) As String
        Dim Allowed As String = "0123456789.,-+"
        Dim pos As Integer = 0
        While pos <= Wort.Length - 1
            If Not Allowed.Contains(Wort.Substring(pos, 1)) Then
                Wort = Wort.Substring(0, pos) & Wort.Substring(pos + 1)
                ' Steps back so the character shifted into this position is checked too.
                pos -= 1
            End If
            pos += 1
        End While
        Return Wort
    End Function

    Private Function myVal(ByVal Wort As String) As Single
        Try
            If Wort Is Nothing Then Return 0
            If Wort.Length = 0 Then Return 0
            ' Both separators become the culture's separator so Convert.ToSingle reads either one;
            ' empty or unparsable text gives 0.
            Wort = Wort.Replace(".", DecimalPoint)
            Wort = Wort.Replace(",", DecimalPoint)
            Return Convert.ToSingle(Wort)
        Catch ex As Exception
            Return 0.0F
        End Try
    End Function


End Class
