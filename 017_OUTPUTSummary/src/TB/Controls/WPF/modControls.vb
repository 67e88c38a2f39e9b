' Converts values to and from a compact text form, with TypeToString writing the text and the
' StringToType overloads reading it back. Both sides choose a branch by the short type name, so
' same-named WPF and System.Drawing types (Point, Size, Color) share one case. The reader then
' tells them apart by the runtime type of a sample object. Lists are written as "|"-terminated
' items, dictionaries as key|type|value triples, and composite types as ";"-separated fields. Both
' directions recurse into themselves for list items, dictionary values, path points and pen or
' brush parts.
Imports OUTPUT___Summary.TB.Math.modMath
Namespace TB.Controls.WPF
    Friend Module modControls

        ''' <summary>
        ''' Returns an empty string for Nothing; every other input ends in exactly one branch, and
        ''' types with no branch fall back to their own ToString.
        ''' </summary>
        Public Function TypeToString(Src As Object) As String
            If Src Is Nothing Then Return String.Empty

            Dim res = String.Empty

            ' An enum is written as its underlying number, so an enum value of 3 becomes "3" and
            ' no member name is stored.
            If Src.GetType.IsEnum Then Src = System.Convert.ChangeType(Src, System.Enum.GetUnderlyingType(Src.GetType))

            ' Only the short Name is compared, without namespace, so any type with the same simple
            ' name reaches the same case.
            Dim tp As String = Src.GetType.Name
            If Src.GetType.IsGenericType AndAlso Src.GetType.GetGenericTypeDefinition = GetType(Nullable(Of )) Then
                tp = Src.GetType.GetGenericArguments(0).Name
            End If

            ' Each case label is itself a short type name, so the order of cases never decides
            ' between two types.
            Select Case tp

                Case GetType(String).Name
                    res = CType(Src, String)

                ' Booleans are stored as "1" or "0" rather than as True or False.
                Case GetType(Boolean).Name
                    If CType(Src, Boolean) Then
                        res = "1"
                    Else
                        res = "0"
                    End If

                ' The "0" format gives plain digits with no group separators, e.g. 1234567 becomes
                ' "1234567".
                Case GetType(Byte).Name
                    res = CType(Src, Byte).ToString("0")

                Case GetType(Integer).Name
                    Dim i = CType(Src, Integer)

                    res = i.ToString("0")

                Case GetType(Long).Name
                    res = CType(Src, Long).ToString("0")

                Case GetType(Single).Name
                    ' The "r" format keeps enough digits to read the same Single back, and the
                    ' output then carries "." in place of DecimalPoint.
                    res = CType(Src, Single).ToString("r").Replace(DecimalPoint, ".")
                    If res.Length = 0 Then res = "0"

                Case GetType(Double).Name
                    res = CType(Src, Double).ToString("r").Replace(DecimalPoint, ".")

                Case GetType(Drawing.Point).Name
                    ' This case also catches WPF points, since both Point types have the Name
                    ' "Point". The Double coordinates are rounded, so (3.6, -1.2) becomes "4;-1".
                    If TypeOf Src Is Windows.Point Then
                        With CType(Src, Windows.Point)
                            res = $"{ .X:0};{ .Y:0}"
                        End With
                    Else
                        With CType(Src, Drawing.Point)
                            res = $"{ .X:0};{ .Y:0}"
                        End With
                    End If

                Case GetType(Drawing.PointF).Name
                    With CType(Src, Drawing.PointF)
                        ' Each coordinate goes through the Single branch, so PointF(1.5, 2)
                        ' becomes "1.5;2" with full precision.
                        res = TypeToString(.X) & ";" & TypeToString(.Y)
                    End With

                Case GetType(Drawing.Rectangle).Name
                    With CType(Src, Drawing.Rectangle)
                        ' The output ends with ";", so Rectangle(1, 2, 3, 4) becomes "1;2;3;4;",
                        ' which the reader splits into five parts and uses the first four.
                        res = $"{ .X:0};{ .Y:0};{ .Width:0};{ .Height:0};"
                    End With

                Case GetType(Drawing.RectangleF).Name
                    With CType(Src, Drawing.RectangleF)
                        res = $"{ .X:0.00000000};{ .Y:0.00000000};{ .Width:0.000000000};{ .Height:0.00000000};"
                    End With

                Case GetType(Drawing.Size).Name
                    ' This case catches both Size types, because both have the Name "Size".
                    If TypeOf Src Is Windows.Size Then
                        With CType(Src, Windows.Size)
                            res = $"{ .Width:0};{ .Height:0}"
                        End With
                    Else
                        With CType(Src, Drawing.Size)
                            res = $"{ .Width:0};{ .Height:0}"
                        End With
                    End If

                Case GetType(Drawing.SizeF).Name
                    With CType(Src, Drawing.SizeF)
                        res = $"{ .Width:0.00000000};{ .Height:0.00000000}"
                    End With

                Case GetType(IntPtr).Name
                    Dim p As IntPtr = CType(Src, IntPtr)
                    ' Pointer values are widened to Int64 first, so the text has the same form in
                    ' 32- and 64-bit processes.
                    res = p.ToInt64.ToString("0")

                Case GetType(Drawing.Color).Name
                    ' A WPF Color shares the Name "Color", so it is first rebuilt as a
                    ' System.Drawing Color with the same channels.
                    If TypeOf Src Is Windows.Media.Color Then
                        With CType(Src, Windows.Media.Color)
                            Src = Drawing.Color.FromArgb(.A, .R, .G, .B)
                        End With
                    End If
                    With CType(Src, Drawing.Color)
                        ' ToArgb packs alpha, red, green and blue into one signed Integer, e.g.
                        ' opaque red (255, 255, 0, 0) gives -65536.
                        Dim i = .ToArgb
                        res = i.ToString("0")
                    End With

                Case GetType(Date).Name
                    ' Dates are stored as their tick count, so the reader rebuilds the exact value
                    ' with New Date(ticks).
                    res = CType(Src, Date).Ticks.ToString("0")

                Case GetType(Char).Name
                    ' A Char is stored as its UTF-16 code, e.g. "A" becomes "65".
                    Dim c = AscW(CType(Src, Char))
                    res = c.ToString("0")

                Case GetType(Drawing.Drawing2D.GraphicsPath).Name
                    Dim l As New List(Of String)
                    With CType(Src, Drawing.Drawing2D.GraphicsPath)
                        ' Each path point is written as "x;y" through the PointF case, giving a
                        ' flat "x1;y1;x2;y2" list. The point types of the path are not written.
                        For Each pt In .PathPoints
                            l.Add(TypeToString(pt))
                        Next
                    End With
                    res = String.Join(";", l.ToArray)

                Case Else
                    ' The list branch comes before the dictionary and pen checks, so any IList is
                    ' written item by item.
                    If TypeOf Src Is IList Then
                        Dim lst = CType(Src, IList)
                        ' The items are copied into an array before the loop. An empty list gives
                        ' an empty string, and otherwise every item, the last one included, is
                        ' followed by "|", e.g. {1, 2} becomes "1|2|".
                        Dim arr(lst.Count - 1) As Object
                        lst.CopyTo(arr, 0)
                        For Each o In arr
                            res &= TypeToString(o) & "|"
                        Next

                    ElseIf TypeOf Src Is IDictionary Then
                        ' Only Dictionary(Of String, Object) is written entry by entry, as
                        ' key|full type name|value|, so a key and its value text must not contain
                        ' "|" if StringToType is to split them back.
                        If TypeOf Src Is Dictionary(Of String, Object) Then
                            Dim d = CType(Src, Dictionary(Of String, Object))
                            For Each key In d.Keys
                                Dim value = d(key)
                                ' Entries whose value is Nothing are left out entirely, so they
                                ' are missing after a round trip.
                                If value Is Nothing Then Continue For
                                ' The full type name, e.g. "System.Int32", is what the reader
                                ' hands to Type.GetType to choose how to parse the value.
                                Dim tpe = value.GetType.ToString
                                res &= key & "|" & tpe & "|" & TypeToString(value) & "|"
                            Next
                        Else
                            ' Any other dictionary type is written with its own ToString, which
                            ' StringToType does not parse back into entries.
                            res = Src.ToString
                        End If

                    ElseIf TypeOf Src Is Drawing.Pen Then
                        Dim v = CType(Src, Drawing.Pen)
                        ' A pen is written as "color;width;dashstyle", with the color as an ARGB
                        ' integer and the dash style as its numeric value.
                        res = TypeToString(v.Color) & ";" & TypeToString(v.Width) & ";" & TypeToString(CInt(v.DashStyle))

                    ElseIf TypeOf Src Is Drawing.SolidBrush Then
                        Dim v = CType(Src, Drawing.SolidBrush)
                        ' A solid brush keeps only its color, as one ARGB integer.
                        res = TypeToString(v.Color)

                    Else
                        res = Src.ToString
                    End If

            End Select

            Return res
        End Function

        ''' <summary>
        ''' Reads by type alone and has no sample object, so the core overload gets a plain Object
        ''' placeholder. Point, Size and Color text therefore always comes back as the
        ''' System.Drawing kind, and list or unknown types return Nothing.
        ''' </summary>
        Public Function StringToType(Src As String, DestinationType As Type) As Object
            Dim s = Src
            Dim d As Object = Nothing
            StringToType = StringToType(s, d, DestinationType)
        End Function

        ''' <summary>
        ''' Reads by example: the runtime type of DstObj picks the branch, and because DstObj is
        ''' ByRef, the caller's variable is also replaced by the result.
        ''' </summary>
        Public Function StringToType(Src As String, ByRef DstObj As Object) As Object
            If DstObj Is Nothing Then Return Nothing

            Dim t As Type = DstObj.GetType
            StringToType = StringToType(Src, DstObj, t)
        End Function

        ''' <summary>
        ''' Core reader shared by both public overloads. DstObj is both the sample that picks among
        ''' same-named types and the result, so a branch whose text does not match returns the
        ''' sample unchanged.
        ''' </summary>
        Private Function StringToType(Src As String, ByRef DstObj As Object, DestinationType As Type) As Object
            ' For Nothing text the method returns at once and leaves DstObj as it was.
            If Src Is Nothing Then Return Nothing

            ' The placeholder makes the later TypeOf checks on DstObj fail instead of throwing on
            ' a null reference.
            If DstObj Is Nothing Then DstObj = New Object

            Dim pFull As Boolean = True
            ' Cases are matched by short name, so the Windows.Point, Windows.Size and
            ' Windows.Media.Color labels below also serve the System.Drawing types of the same
            ' name.
            Dim tp As String = DestinationType.Name
            If DestinationType.IsGenericType AndAlso DestinationType.GetGenericTypeDefinition = GetType(Nullable(Of )) Then
                tp = DestinationType.GetGenericArguments(0).Name
            End If

            Select Case tp

                Case GetType(String).Name
                    DstObj = Src

                Case GetType(Boolean).Name
                    ' BooleanConverter turns the text into the Boolean result.
                    DstObj = BooleanConverter(Src)

                Case GetType(Byte).Name
                    ' Wraps the floored value into a byte range, e.g. 300.7 floors to 300, which
                    ' becomes 44.
                    DstObj = Byte.Parse(CStr(System.Math.Floor(myVal(Src)) Mod 256))

                Case GetType(Integer).Name
                    ' The Integer limits are passed to myTrim before CInt converts the result.
                    DstObj = CInt(myTrim(myVal(Src), Integer.MinValue, Integer.MaxValue))

                Case GetType(Long).Name
                    Dim res As Long = 0
                    ' Long does not go through myVal: text that is not a plain integer, such as
                    ' "12.5", leaves res at 0.
                    Long.TryParse(Src, res)

                    DstObj = res

                Case GetType(Single).Name
                    ' As with Integer, myTrim gets the Single range before the CSng conversion.
                    DstObj = CSng(myTrim(myVal(Src), Single.MinValue, Single.MaxValue))

                Case GetType(Double).Name
                    DstObj = CDbl(myTrim(myVal(Src), Double.MinValue, Double.MaxValue))

                Case GetType(Windows.Point).Name
                    ' Only a sample that is already a WPF Point gives a Windows.Point, with Double
                    ' coordinates; any other sample gives an integer Drawing.Point.
                    If TypeOf DstObj Is Windows.Point Then
                        ' Point text must contain ";"; a comma-separated pair or a single number
                        ' leaves DstObj as the sample.
                        If Src.Contains(";") Then
                            DstObj = New Windows.Point(CDbl(myVal(Src.Split(";"c)(0), pFull)),
                                                       CDbl(myVal(Src.Split(";"c)(1), pFull)))

                        End If
                    Else
                        If Src.Contains(";") Then
                            DstObj = New Drawing.Point(CInt(myVal(Src.Split(";"c)(0), pFull)),
                                                       CInt(myVal(Src.Split(";"c)(1), pFull)))
                        End If
                    End If

                Case GetType(Drawing.PointF).Name
                    ' The ";" form written by TypeToString is tried first, and "," is the
                    ' fallback; with fewer than two parts the sample is returned unchanged.
                    If Src.Split(";"c).Length >= 2 Then
                        DstObj = New Drawing.PointF(CSng(myVal(Src.Split(";"c)(0), pFull)),
                                                    CSng(myVal(Src.Split(";"c)(1), pFull)))
                    ElseIf Src.Split(","c).Length >= 2 Then
                        DstObj = New Drawing.PointF(CSng(myVal(Src.Split(","c)(0), pFull)),
                                                    CSng(myVal(Src.Split(","c)(1), pFull)))

                    End If

                Case GetType(Drawing.Rectangle).Name
                    ' At least four parts are needed. The trailing ";" written by TypeToString
                    ' makes a fifth, empty part, which is ignored.
                    If Src.Split(";"c).Length >= 4 Then
                        DstObj = New Drawing.Rectangle(CInt(myVal(Src.Split(";"c)(0), pFull)),
                                                       CInt(myVal(Src.Split(";"c)(1), pFull)),
                                                       CInt(myVal(Src.Split(";"c)(2), pFull)),
                                                       CInt(myVal(Src.Split(";"c)(3), pFull)))
                    ElseIf Src.Split(","c).Length >= 4 Then
                        DstObj = New Drawing.Rectangle(CInt(myVal(Src.Split(","c)(0), pFull)),
                                                       CInt(myVal(Src.Split(","c)(1), pFull)),
                                                       CInt(myVal(Src.Split(","c)(2), pFull)),
                                                       CInt(myVal(Src.Split(","c)(3), pFull)))

                    End If

                Case GetType(Drawing.RectangleF).Name
                    If Src.Split(";"c).Length >= 4 Then
                        DstObj = New Drawing.RectangleF(CSng(myVal(Src.Split(";"c)(0), pFull)),
                                                        CSng(myVal(Src.Split(";"c)(1), pFull)),
                                                        CSng(myVal(Src.Split(";"c)(2), pFull)),
                                                        CSng(myVal(Src.Split(";"c)(3), pFull)))
                    ElseIf Src.Split(","c).Length >= 4 Then
                        DstObj = New Drawing.RectangleF(CSng(myVal(Src.Split(","c)(0), pFull)),
                                                        CSng(myVal(Src.Split(","c)(1), pFull)),
                                                        CSng(myVal(Src.Split(","c)(2), pFull)),
                                                        CSng(myVal(Src.Split(","c)(3), pFull)))
                    End If

                Case GetType(Windows.Size).Name
                    ' The sample decides between a WPF Size with Double sides and a Drawing.Size
                    ' with Integer sides, as in the Point case.
                    If TypeOf DstObj Is Windows.Size Then
                        If Src.Split(";"c).Length >= 2 Then
                            DstObj = New Windows.Size(CDbl(myVal(Src.Split(";"c)(0), pFull)),
                                                       CDbl(myVal(Src.Split(";"c)(1), pFull)))
                        ElseIf Src.Split(","c).Length >= 2 Then
                            DstObj = New Windows.Size(CDbl(myVal(Src.Split(","c)(0), pFull)),
                                                      CDbl(myVal(Src.Split(","c)(1), pFull)))
                        End If
                    Else
                        If Src.Split(";"c).Length >= 2 Then
                            DstObj = New Drawing.Size(CInt(myVal(Src.Split(";"c)(0), pFull)),
                                                       CInt(myVal(Src.Split(";"c)(1), pFull)))
                        ElseIf Src.Split(","c).Length >= 2 Then
                            DstObj = New Drawing.Size(CInt(myVal(Src.Split(","c)(0), pFull)),
                                                      CInt(myVal(Src.Split(","c)(1), pFull)))
                        End If
                    End If

                Case GetType(Drawing.SizeF).Name
                    If Src.Split(";"c).Length >= 2 Then
                        DstObj = New Drawing.SizeF(CSng(myVal(Src.Split(";"c)(0), pFull)),
                                                    CSng(myVal(Src.Split(";"c)(1), pFull)))
                    ElseIf Src.Split(","c).Length >= 2 Then
                        DstObj = New Drawing.SizeF(CSng(myVal(Src.Split(","c)(0), pFull)),
                                                   CSng(myVal(Src.Split(","c)(1), pFull)))
                    End If

                Case GetType(IntPtr).Name
                    Dim l As Long = 0
                    ' A plain integer is read exactly; other text goes through myVal and is
                    ' reduced modulo Integer.MaxValue before it is converted to an Integer.
                    If Not Long.TryParse(Src, l) Then l = CInt(myVal(Src) Mod Integer.MaxValue)
                    DstObj = New IntPtr(l)

                Case GetType(Windows.Media.Color).Name
                    ' This case serves both Color types. A WPF sample gives a WPF Color, and any
                    ' other sample gives a System.Drawing Color.
                    If TypeOf DstObj Is Windows.Media.Color Then
                        If Src.Contains(";") Then
                            ' Four separated parts are read in FromArgb order: alpha, red, green,
                            ' blue, e.g. "255;255;0;0" gives opaque red.
                            DstObj = Windows.Media.Color.FromArgb(CByte(myVal(Src.Split(";"c)(0), True)),
                                                                  CByte(myVal(Src.Split(";"c)(1), True)),
                                                                  CByte(myVal(Src.Split(";"c)(2), True)),
                                                                  CByte(myVal(Src.Split(";"c)(3), True)))
                        ElseIf Src.Contains(",") Then
                            DstObj = Windows.Media.Color.FromArgb(CByte(myVal(Src.Split(","c)(0), True)),
                                                                  CByte(myVal(Src.Split(","c)(1), True)),
                                                                  CByte(myVal(Src.Split(","c)(2), True)),
                                                                  CByte(myVal(Src.Split(","c)(3), True)))
                        Else
                            ' A single number is read as the packed ARGB integer written by
                            ' TypeToString, e.g. "-65536" gives opaque red, whose channels are
                            ' then copied into the WPF Color.
                            Dim c = Drawing.Color.FromArgb(CInt(myVal(Src) Mod Integer.MaxValue))
                            DstObj = Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B)
                        End If
                    Else
                        If Src.Contains(";") Then
                            DstObj = Drawing.Color.FromArgb(CInt(myVal(Src.Split(";"c)(0), pFull)),
                                                            CInt(myVal(Src.Split(";"c)(1), pFull)),
                                                            CInt(myVal(Src.Split(";"c)(2), pFull)),
                                                            CInt(myVal(Src.Split(";"c)(3), pFull)))
                        ElseIf Src.Contains(",") Then
                            DstObj = Drawing.Color.FromArgb(CInt(myVal(Src.Split(","c)(0), pFull)),
                                                            CInt(myVal(Src.Split(","c)(1), pFull)),
                                                            CInt(myVal(Src.Split(","c)(2), pFull)),
                                                            CInt(myVal(Src.Split(","c)(3), pFull)))
                        Else
                            ' Same single-number ARGB reading as the WPF branch, e.g. "-16777216"
                            ' gives opaque black.
                            DstObj = Drawing.Color.FromArgb(CInt(myVal(Src) Mod Integer.MaxValue))
                        End If
                    End If

                Case GetType(Date).Name
                    Dim l As Long = 0
                    ' The text must be a tick count as written by TypeToString; anything else
                    ' gives the zero-tick value.
                    If Long.TryParse(Src, l) Then
                        DstObj = New Date(l)
                    Else
                        DstObj = New Date(0)
                    End If

                Case GetType(TimeSpan).Name
                    Dim l As Long = 0
                    ' TimeSpan is also read as a tick count, e.g. "600000000" gives one minute;
                    ' other text gives zero.
                    If Long.TryParse(Src, l) Then
                        DstObj = New TimeSpan(l)
                    Else
                        DstObj = New TimeSpan(0)
                    End If

                Case GetType(Char).Name
                    ' The number is taken as a UTF-16 code, e.g. "65" gives "A".
                    DstObj = ChrW(CInt(myVal(Src) Mod Integer.MaxValue))

                Case GetType(Drawing.Drawing2D.GraphicsPath).Name
                    Dim l As New List(Of Drawing.PointF)
                    ' The flat list is read two values at a time, so "0;0;10;0;10;10" yields the
                    ' three points (0,0), (10,0) and (10,10).
                    For i = 0 To Src.Split(";"c).Length - 1 Step 2
                        Dim s = Src.Split(";"c)(i) & ";" & Src.Split(";"c)(i + 1)
                        Dim p As Drawing.PointF
                        ' A PointF sample routes each pair through the PointF case.
                        p = CType(StringToType(s, CObj(p)), Drawing.PointF)

                        l.Add(p)
                    Next

                    Dim pt As New Drawing.Drawing2D.GraphicsPath
                    ' AddLines joins the points in order into one connected figure.
                    pt.AddLines(l.ToArray)

                    DstObj = pt

                Case Else
                    ' Only the list types checked below are read; they are separate If blocks, but
                    ' once one matches, DstObj holds that list type, so no later block matches.
                    ' Any other list type comes back as the sample itself.
                    If TypeOf DstObj Is IList Then
                        If TypeOf DstObj Is List(Of Integer) Then
                            Dim l As New List(Of Integer)
                            ' RemoveEmptyEntries drops the empty part after the closing "|", so
                            ' "1|2|" yields two items and an empty string yields an empty list.
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As Integer
                                ' The typed default value acts as the sample that sends each item
                                ' to its own case; a fresh list replaces the sample rather than
                                ' appending to it.
                                value = CType(StringToType(s, CObj(value)), Integer)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                        If TypeOf DstObj Is List(Of Windows.Point) Then
                            Dim l As New List(Of Windows.Point)
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As Windows.Point
                                ' The Windows.Point sample is needed here, since without it each
                                ' item would be read as a Drawing.Point.
                                value = CType(StringToType(s, CObj(value)), Windows.Point)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                        If TypeOf DstObj Is List(Of Drawing.PointF) Then
                            Dim l As New List(Of Drawing.PointF)
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As Drawing.PointF
                                value = CType(StringToType(s, CObj(value)), Drawing.PointF)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                        If TypeOf DstObj Is List(Of Single) Then
                            Dim l As New List(Of Single)
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As Single
                                value = CType(StringToType(s, CObj(value)), Single)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                        If TypeOf DstObj Is List(Of Double) Then
                            Dim l As New List(Of Double)
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As Double
                                value = CType(StringToType(s, CObj(value)), Double)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                        If TypeOf DstObj Is List(Of Drawing.Rectangle) Then
                            Dim l As New List(Of Drawing.Rectangle)
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As New Drawing.Rectangle
                                value = CType(StringToType(s, CObj(value)), Drawing.Rectangle)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                        If TypeOf DstObj Is List(Of Drawing.RectangleF) Then
                            Dim l As New List(Of Drawing.RectangleF)
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As Drawing.RectangleF
                                value = CType(StringToType(s, CObj(value)), Drawing.RectangleF)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                        If TypeOf DstObj Is List(Of Windows.Size) Then
                            Dim l As New List(Of Windows.Size)
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As Windows.Size
                                value = CType(StringToType(s, CObj(value)), Windows.Size)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                        If TypeOf DstObj Is List(Of Drawing.SizeF) Then
                            Dim l As New List(Of Drawing.SizeF)
                            For Each s In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim value As Drawing.SizeF
                                value = CType(StringToType(s, CObj(value)), Drawing.SizeF)
                                l.Add(value)
                            Next
                            DstObj = l
                        End If

                    ElseIf TypeOf DstObj Is IDictionary Then
                        ' Rebuilds a Dictionary(Of String, Object) from key|type|value triples.
                        If TypeOf DstObj Is Dictionary(Of String, Object) Then
                            Dim d As New Dictionary(Of String, Object)
                            If Src.Length > 0 Then
                                ' The upper bound leaves room for i + 1 and i + 2. For example
                                ' "a|System.Int32|5|" splits into four parts, so i runs only over
                                ' 0, and an incomplete triple at the end is skipped.
                                For i = 0 To Src.Split("|"c).Length - 1 - 2 Step 3
                                    Dim Key = Src.Split("|"c)(i)
                                    Dim tpe = Src.Split("|"c)(i + 1)
                                    Dim val = Src.Split("|"c)(i + 2)

                                    Dim value As Object = Nothing
                                    ' Type.GetType gets the type name as written. A name it cannot
                                    ' resolve returns Nothing, and that entry is dropped.
                                    Dim t = Type.GetType(tpe)
                                    If t IsNot Nothing Then
                                        ' value starts as Nothing, so the core overload gives it
                                        ' the plain Object placeholder. Same-named types then come
                                        ' back as their System.Drawing kind, and list values come
                                        ' back as Nothing.
                                        StringToType(val, value, t)
                                        ' If a key appears more than once, the first entry wins.
                                        If Not d.ContainsKey(Key) Then d.Add(Key, value)
                                    End If
                                Next
                            End If

                            DstObj = d
                        Else
                            ' Any other dictionary type is not parsed; the result is the source
                            ' text itself.
                            DstObj = Src.ToString
                        End If

                    ElseIf TypeOf DstObj Is Drawing.Pen Then
                        ' Expects "color;width;dashstyle" as written by TypeToString.
                        Dim v As New Drawing.Pen(Drawing.Color.Empty)
                        With v
                            ' A boxed Integer sample sends the color field through the Integer
                            ' case before FromArgb unpacks it.
                            .Color = Drawing.Color.FromArgb(CInt(StringToType(Src.Split(";"c)(0), New Integer)))
                            ' Width goes through the Single branch, so a fractional width is kept.
                            .Width = CSng(StringToType(Src.Split(";"c)(1), New Single))
                            ' The numeric dash style is stored straight into the DashStyle enum
                            ' property.
                            .DashStyle = CInt(StringToType(Src.Split(";"c)(2), New Integer))
                        End With

                        DstObj = v

                    ElseIf TypeOf DstObj Is Drawing.SolidBrush Then
                        Dim v As New Drawing.SolidBrush(Drawing.Color.Empty)
                        With v
                            .Dispose()
                            ' The placeholder brush is disposed and replaced by one built from the
                            ' ARGB integer, since a SolidBrush is created with its color.
                            v = New Drawing.SolidBrush(Drawing.Color.FromArgb(CInt(StringToType(Src, New Integer))))
                        End With

                        DstObj = v

                    ElseIf DstObj.GetType.IsEnum Then
                        ' The sample enum is turned into its underlying numeric type and parsed
                        ' again, so the result is that number, e.g. an Integer, not an enum value.
                        DstObj = System.Convert.ChangeType(DstObj, System.Enum.GetUnderlyingType(DstObj.GetType))
                        DstObj = StringToType(Src, DstObj)

                    Else
                        ' With no matching branch the result is Nothing.
                        DstObj = Nothing
                    End If

            End Select

            ' This value is returned, and it also reaches the caller's variable through the ByRef
            ' parameter.
            Return DstObj
        End Function

    End Module

End Namespace
