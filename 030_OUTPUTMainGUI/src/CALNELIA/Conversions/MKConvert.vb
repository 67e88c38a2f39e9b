Namespace CALNELIA.Conversions
    ''' <summary>
    ''' Contains static conversion methods.
    ''' </summary>
    Public NotInheritable Class MKConvert
        ''' <summary>
        ''' Initializes a new instance of the <see cref="MKConvert" /> class.
        ''' </summary>
        Private Sub New()
            ' No public instances
        End Sub
        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Boolean]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToBoolean(ByVal value As Object) As Boolean
            ' The result of the conversion is thrown away; only whether Convert throws matters,
            ' and every exception type counts as False. Nothing converts without throwing in all
            ' these checks, so Nothing always yields True. Strings pass only as "True" or "False"
            ' (any case, surrounding spaces allowed), so "1" or "yes" give False, while any number
            ' passes.
            Try
                Convert.ToBoolean(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Byte]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToByte(ByVal value As Object) As Boolean
            ' Range is 0 to 255. Doubles are rounded first, so 255.4 passes and 255.6 fails; the
            ' string "255.4" fails because strings must be whole numbers.
            Try
                Convert.ToByte(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Char]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToChar(ByVal value As Object) As Boolean
            ' A string must be exactly one character, so "" and "ab" fail. Integers must fit 0 to
            ' 65535. Double and Single never convert, so the Integer 65 passes but the Double 65.0
            ' does not.
            Try
                Convert.ToChar(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="Date"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToDateTime(ByVal value As Object) As Boolean
            ' Strings are parsed with the current culture, so the same text can pass on one
            ' machine and fail on another. Numbers never convert to Date and give False.
            Try
                Convert.ToDateTime(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Decimal]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToDecimal(ByVal value As Object) As Boolean
            ' Strings use the current culture's decimal separator, so "1,5" depends on the
            ' machine. NaN, infinities and doubles beyond the Decimal range overflow and give
            ' False.
            Try
                Convert.ToDecimal(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Double]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToDouble(ByVal value As Object) As Boolean
            ' String parsing follows the current culture, as in CanConvertToDecimal.
            Try
                Convert.ToDouble(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Int16]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToInt16(ByVal value As Object) As Boolean
            ' Range is -32768 to 32767. The Double 1.5 rounds to 2 and passes, but the string
            ' "1.5" fails.
            Try
                Convert.ToInt16(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Int32]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToInt32(ByVal value As Object) As Boolean
            ' Strings must be whole numbers, so "3.0" fails while the Double 3.0 passes.
            Try
                Convert.ToInt32(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Int64]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToInt64(ByVal value As Object) As Boolean
            Try
                Convert.ToInt64(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[SByte]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToSByte(ByVal value As Object) As Boolean
            ' Range is -128 to 127, so 200 fails here but passes CanConvertToByte.
            Try
                Convert.ToSByte(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[Single]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToSingle(ByVal value As Object) As Boolean
            Try
                Convert.ToSingle(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[String]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToString(ByVal value As Object) As Boolean
            ' Nothing becomes "" and other values use their own string conversion. This is False
            ' only when that conversion throws.
            Try
                Convert.ToString(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[UInt16]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToUInt16(ByVal value As Object) As Boolean
            ' Range is 0 to 65535, so any negative number fails.
            Try
                Convert.ToUInt16(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[UInt32]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToUInt32(ByVal value As Object) As Boolean
            Try
                Convert.ToUInt32(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Determines whether a type can be converted to <see cref="[UInt64]"/>.
        ''' </summary>
        ''' <param name="value">The value.</param>
        ''' <returns>
        ''' <c>true</c> if the specified value is numeric; otherwise, <c>false</c>.
        ''' </returns>
        Public Shared Function CanConvertToUInt64(ByVal value As Object) As Boolean
            ' "-1" and -1 both fail because negative values overflow.
            Try
                Convert.ToUInt64(value)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Replaces invalid characters in XML by escaped character codes.
        ''' </summary>
        ''' <param name="xml">The XML.</param>
        ''' <returns>
        ''' The XML with escaped invalid characters.
        ''' </returns>
        Public Shared Function EscapeXML(ByVal xml As String) As String
            ' Nothing becomes "" instead of throwing, so callers cannot tell a null input from an
            ' empty one.
            If xml Is Nothing Then
                Return ""
            End If

            ' "&" must be replaced first. Otherwise the ampersands added by the later replacements
            ' would be escaped again, and "<" would come out as "&amp;lt;". Calling this twice
            ' escapes twice, so "&" becomes "&amp;amp;".
            Return xml.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
        End Function

        ''' <summary>
        ''' Replaces escaped XML character codes by XML characters.
        ''' </summary>
        ''' <param name="xml">The XML.</param>
        ''' <returns>
        ''' The XML with escaped invalid characters.
        ''' </returns>
        Public Shared Function UnescapeXML(ByVal xml As String) As String
            If xml Is Nothing Then
                Return ""
            End If

            ' Only the five named entities are decoded. Numeric references such as "&#60;" stay as
            ' they are. "&amp;" is decoded last, so "&amp;lt;" gives back "&lt;", as EscapeXML made it.
            Return xml.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&amp;", "&")
        End Function

        ''' <summary>
        ''' Converts a string to a byte array. The string is encoded according to the specified <see cref="System.Text.Encoding"/>.
        ''' </summary>
        ''' <param name="str">The string.</param>
        ''' <param name="enc">The character encoding.</param>
        ''' <returns>
        ''' The byte array.
        ''' </returns>
        Public Shared Function StringToByteArray(ByVal str As String, ByVal enc As Text.Encoding) As Byte()
            ' Passing Nothing for either argument throws.
            Return enc.GetBytes(str)
        End Function

        ''' <summary>
        ''' Converts a byte array to a string. The array is decoded according to the specified <see cref="System.Text.Encoding"/>.
        ''' </summary>
        ''' <param name="arr">The array.</param>
        ''' <param name="enc">The character encoding.</param>
        ''' <returns>
        ''' The string.
        ''' </returns>
        Public Shared Function ByteArrayToString(ByVal arr() As Byte, ByVal enc As Text.Encoding) As String
            ' The whole array is decoded, and Nothing throws.
            Return enc.GetString(arr, 0, arr.Length)
        End Function

        ''' <summary>
        ''' Creates a <see cref="List{T}"/> containing the specified object.
        ''' </summary>
        ''' <typeparam name="T">The type of <paramref name="item"/>.</typeparam>
        ''' <param name="item">The object.</param>
        ''' <returns>A <see cref="List{T}"/> containing the specified object.</returns>
        Public Shared Function SingleObjectToList(Of T)(ByVal item As T) As System.Collections.Generic.List(Of T)
            ' Nothing is added like any other item, so the list always has a count of 1.
            Dim list As New System.Collections.Generic.List(Of T)()
            list.Add(item)
            Return list
        End Function
    End Class
End Namespace
