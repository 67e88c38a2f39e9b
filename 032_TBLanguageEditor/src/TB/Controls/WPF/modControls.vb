' Converts control property values to flat strings and back, so they can be stored as text and
' restored. TypeToString picks a format from the value's short runtime type name and calls itself
' for nested parts such as list items, dictionary values and PointF coordinates. The StringToType
' overloads funnel into one private worker, which picks a parser from the destination type's short
' name and returns the result through both its return value and the ByRef DstObj. A destination
' instance, when given, decides between the WPF and System.Drawing variant of same-named types,
' while a bare Type cannot. Numeric text is read through modMath.myVal and bounded through
' modMath.myTrim.
Imports System.ComponentModel

Namespace TB.Controls.WPF
Public Module modControls
    'Typ to String
    Public Function TypeToString(ByVal Src As Object) As String
        Dim Rtn As String = String.Empty

        ' A Nothing value yields an empty string, which StringToType turns into an empty String
        ' result rather than Nothing.
        If Src Is Nothing Then
            Return String.Empty
        End If

        ' Enums are boxed as their underlying integer, so they fall into the Integer, Byte or Long
        ' cases and are written as numbers, not member names.
        If Src.GetType.IsEnum Then
            Src = Convert.ChangeType(Src, [Enum].GetUnderlyingType(Src.GetType))
        End If
        Dim Typedescr As String = Src.GetType.Name
        If Src.GetType.IsGenericType AndAlso Src.GetType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
            Typedescr = Src.GetType.GetGenericArguments(0).Name
        End If

        ' Matching uses Type.Name without the namespace, so System.Windows and System.Drawing
        ' types sharing a name (Point, Size, Color) arrive at the same case and are told apart
        ' inside it.
        Select Case Typedescr
            Case GetType(String).Name
                Rtn = CType(Src, String)
            ' Booleans are written as "1" or "0", not "True" or "False".
            Case GetType(Boolean).Name
                Dim b0 As Boolean = CType(Src, Boolean)
                If b0 = True Then
                    Rtn = "1"
                Else
                    Rtn = "0"
                End If
            Case GetType(Byte).Name
                Dim i0 As Byte = CType(Src, Byte)
                Rtn = i0.ToString("0")
            Case GetType(Integer).Name
                Dim i0 As Integer = CType(Src, Integer)
                Rtn = i0.ToString("0")
            Case GetType(Long).Name
                Dim i0 As Long = CType(Src, Long)
                Rtn = i0.ToString("0")
            ' The "r" round-trip format keeps every digit, and whatever modMath.DecimalPoint holds
            ' is replaced by a period, so 1.5 is always written as "1.5".
            Case GetType(Single).Name
                Dim i0 As Single = CType(Src, Single)
                Rtn = i0.ToString("r").Replace(Math.modMath.DecimalPoint, ".")
                If Rtn.Length = 0 Then
                    Rtn = "0"
                End If
            Case GetType(Double).Name
                Dim i0 As Double = CType(Src, Double)
                Rtn = i0.ToString("r").Replace(Math.modMath.DecimalPoint, ".")
            ' The "0" format rounds coordinates to whole numbers, so a WPF Point (1.6, 2.4) is
            ' written as "2;2".
            Case GetType(System.Drawing.Point).Name
                If TypeOf Src Is System.Windows.Point Then
                    Dim i0 As System.Windows.Point = CType(Src, System.Windows.Point)
                    Rtn = $"{i0.X:0};{i0.Y:0}"
                Else
                    Dim i0 As System.Drawing.Point = CType(Src, System.Drawing.Point)
                    Rtn = $"{i0.X:0};{i0.Y:0}"
                End If
            ' Each coordinate goes through the Single case, so PointF (1.5, 2.25) becomes
            ' "1.5;2.25" with full precision and a period separator.
            Case GetType(System.Drawing.PointF).Name
                Dim i0 As System.Drawing.PointF = CType(Src, System.Drawing.PointF)
                Dim i1 As Single = i0.X
                Dim i2 As Single = i0.Y
                Rtn = TypeToString(i1) & ";" & TypeToString(i2)
            ' The trailing semicolon yields a fifth, empty part on parsing; the parser only needs
            ' at least four.
            Case GetType(System.Drawing.Rectangle).Name
                Dim i0 As System.Drawing.Rectangle = CType(Src, System.Drawing.Rectangle)
                Rtn = $"{i0.X:0};{i0.Y:0};{i0.Width:0};{i0.Height:0};"
            ' These fixed formats have no separator replacement, unlike the Single and Double
            ' cases, so the decimal separator follows the current culture.
            Case GetType(System.Drawing.RectangleF).Name
                Dim i0 As System.Drawing.RectangleF = CType(Src, System.Drawing.RectangleF)
                Rtn = $"{i0.X:0.00000000};{i0.Y:0.00000000};{i0.Width:0.000000000};{i0.Height:0.00000000};"
            Case GetType(System.Drawing.Size).Name
                If TypeOf Src Is System.Windows.Size Then
                    Dim i0 As System.Windows.Size = CType(Src, System.Windows.Size)
                    Rtn = $"{i0.Width:0};{i0.Height:0}"
                Else
                    Dim i0 As System.Drawing.Size = CType(Src, System.Drawing.Size)
                    Rtn = $"{i0.Width:0};{i0.Height:0}"
                End If
            Case GetType(System.Drawing.SizeF).Name
                Dim i0 As System.Drawing.SizeF = CType(Src, System.Drawing.SizeF)
                Rtn = $"{i0.Width:0.00000000};{i0.Height:0.00000000}"
            Case GetType(IntPtr).Name
                Dim i0 As IntPtr = CType(Src, IntPtr)
                Dim i1 As Long = i0.ToInt64
                Rtn = i1.ToString("0")
            ' A WPF color is first rebuilt as a System.Drawing.Color from the same A, R, G and B
            ' bytes, so both kinds share one integer form.
            Case GetType(System.Drawing.Color).Name
                If TypeOf Src Is System.Windows.Media.Color Then
                    Dim i0 As System.Windows.Media.Color = CType(Src, System.Windows.Media.Color)
                    Src = Drawing.Color.FromArgb(i0.A, i0.R, i0.G, i0.B)
                End If

                ' ToArgb packs A, R, G and B into a signed Integer; opaque red (255, 255, 0, 0) is
                ' 0xFFFF0000, written as "-65536".
                Dim i1 As System.Drawing.Color = CType(Src, System.Drawing.Color)
                Dim i2 As Integer = i1.ToArgb
                Rtn = i2.ToString("0")
            ' Dates are stored as their tick count, which StringToType passes back to the Date
            ' constructor.
            Case GetType(Date).Name
                Dim i As Date = CType(Src, Date)
                Dim i1 As Long = i.Ticks
                Rtn = i1.ToString("0")
            ' A Char is stored as its UTF-16 code, so "A" is written as "65".
            Case GetType(Char).Name
                Dim i0 As Integer = AscW(CType(Src, Char))
                Rtn = i0.ToString("0")
            ' Only the path's points are kept, as one flat list "x1;y1;x2;y2", since each PointF
            ' already produces "x;y" joined again by ";".
            Case GetType(System.Drawing.Drawing2D.GraphicsPath).Name
                Dim Points As New List(Of String)
                For Each Point In CType(Src, System.Drawing.Drawing2D.GraphicsPath).PathPoints
                    Points.Add(TypeToString(Point))
                Next
                Rtn = String.Join(";", Points.ToArray)
            Case Else
                ' The list is copied into an array before each item is written, and every item,
                ' including the last, is followed by "|", so {1, 2} becomes "1|2|".
                If TypeOf Src Is IList Then
                    Dim SrcList As IList = CType(Src, IList)
                    Dim a(SrcList.Count - 1) As Object
                    SrcList.CopyTo(a, 0)
                    For Each item In a
                        Rtn &= TypeToString(item) & "|"
                    Next
                ElseIf TypeOf Src Is IDictionary Then
                    ' Each entry becomes the triple key|full type name|value|, for example
                    ' "w|System.Int32|5|"; the type name lets StringToType rebuild the value. An
                    ' entry whose value is Nothing makes obj.GetType throw. Keys and values must
                    ' not contain "|", since the parser splits on it.
                    If TypeOf Src Is Dictionary(Of String, Object) Then
                        Dim srcList As Dictionary(Of String, Object) = CType(Src, Dictionary(Of String, Object))

                        For Each k In srcList.Keys
                            Dim obj = srcList(k)
                            Dim s As String = obj.GetType.ToString
                            Rtn = Rtn & k & "|" & s & "|" & TypeToString(obj) & "|"
                        Next
                    Else
                        Rtn = Src.ToString
                    End If
                ElseIf TypeOf Src Is System.Drawing.Pen Then
                    ' A pen is stored as color;width;dash style, with the style written as its
                    ' integer value.
                    Dim Shp As System.Drawing.Pen = CType(Src, System.Drawing.Pen)
                    Rtn = TypeToString(Shp.Color) & ";" & TypeToString(Shp.Width) & ";" & TypeToString(CInt(Shp.DashStyle))
                ElseIf TypeOf Src Is System.Drawing.SolidBrush Then
                    Dim Shp As System.Drawing.SolidBrush = CType(Src, System.Drawing.SolidBrush)
                    Rtn = TypeToString(Shp.Color)
                Else
                    Rtn = Src.ToString
                End If
        End Select

        Return Rtn
    End Function

    ''' <summary>
    ''' With only a Type, the worker gets Nothing and replaces it with a plain Object, so every
    ''' instance check there fails: Point, Size and Color give the System.Drawing variants, and
    ''' list, pen, brush and enum targets give Nothing.
    ''' </summary>
    Public Function StringToType(ByVal Src As String, ByVal DestinationType As System.Type) As Object
        Dim DstObj As Object = Nothing

        Return StringToType(Src, DstObj, DestinationType)
    End Function
    ''' <summary>
    ''' The target type is taken from the instance, so a WPF Point or Color instance selects the WPF
    ''' variant. A Nothing destination returns Nothing without parsing. When the caller passes a
    ''' typed variable, VB copies the result back into it after the call.
    ''' </summary>
    Public Function StringToType(ByVal Src As String, ByRef DstObj As Object) As Object
        If DstObj Is Nothing Then
            Return Nothing
        End If

        Dim DestinationType As Type = DstObj.GetType

        Return StringToType(Src, DstObj, DestinationType)
    End Function

    ''' <summary>
    ''' The result is both returned and stored in DstObj. When a case cannot parse Src, DstObj is
    ''' left as it came in.
    ''' </summary>
    Private Function StringToType(ByVal Src As String, ByRef DstObj As Object, ByVal DestinationType As System.Type) As Object
        If Src Is Nothing Then
            Return Nothing
        End If

        'If no Object exists on DstObj So create a New Instance
        If DstObj Is Nothing Then DstObj = New Object()

        ' This flag is passed to myVal for the parts of compound values, while scalar cases pass
        ' False.
        Dim DecimalPoint As Boolean = True

        ' For Nullable(Of T) the name of T is used, so Integer? is parsed like Integer.
        Dim srcTypedescr As String = DestinationType.Name
        If DestinationType.IsGenericType AndAlso DestinationType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
            srcTypedescr = DestinationType.GetGenericArguments(0).Name
        End If

        Select Case srcTypedescr
            Case GetType(String).Name
                DstObj = Src

            Case GetType(Boolean).Name
                DstObj = Math.modMath.BooleanConverter(Src)

            ' The value is floored and reduced modulo 256 before parsing; "300" gives 300 Mod 256
            ' = 44.
            Case GetType(Byte).Name
                DstObj = Byte.Parse(System.Math.Floor(Math.modMath.myVal(Src, False)) Mod 256)

            Case GetType(Integer).Name
                ' The parsed value goes through myTrim with the Integer bounds before CInt
                ' converts it.
                DstObj = CInt(Math.modMath.myTrim(Math.modMath.myVal(Src, False), Integer.MinValue, Integer.MaxValue))

            Case GetType(Long).Name
                DstObj = CLng(Math.modMath.myTrim(Math.modMath.myVal(Src, False), Long.MinValue, Long.MaxValue))

            Case GetType(Single).Name
                DstObj = Math.modMath.myTrim(Math.modMath.myVal(Src, False), Single.MinValue, Single.MaxValue)

            Case GetType(Double).Name
                DstObj = Math.modMath.myTrim(CDbl(Math.modMath.myVal(Src, False)), Double.MinValue, Double.MaxValue)

            ' This case also handles System.Drawing.Point, since both types are named "Point".
            ' Only ";" is accepted as separator here, and text without it leaves DstObj unchanged.
            Case GetType(System.Windows.Point).Name
                If TypeOf DstObj Is System.Windows.Point Then
                    If Src.Contains(";") Then
                        DstObj = New System.Windows.Point(Math.modMath.myVal(Src.Split(";")(0), DecimalPoint), Math.modMath.myVal(Src.Split(";")(1), DecimalPoint))
                    End If
                Else
                    If Src.Contains(";") Then
                        DstObj = New System.Drawing.Point(Math.modMath.myVal(Src.Split(";")(0), DecimalPoint), Math.modMath.myVal(Src.Split(";")(1), DecimalPoint))
                    End If
                End If
            Case GetType(System.Drawing.PointF).Name
                ' ";" is tried before ",", so "1.5,2" without a semicolon is read as (1.5, 2),
                ' while "1,5;2" is split only at the semicolon.
                If Src.Split(";").Length >= 2 Then
                    DstObj = New System.Drawing.PointF(Math.modMath.myVal(Src.Split(";")(0), DecimalPoint), Math.modMath.myVal(Src.Split(";")(1), DecimalPoint))
                ElseIf Src.Split(",").Length >= 2 Then
                    DstObj = New System.Drawing.PointF(Math.modMath.myVal(Src.Split(",")(0), DecimalPoint), Math.modMath.myVal(Src.Split(",")(1), DecimalPoint))
                End If

            Case GetType(System.Drawing.Rectangle).Name
                ' At least four parts are required, so the five parts of TypeToString's "X;Y;W;H;"
                ' output are accepted.
                If Src.Split(";").Length >= 4 Then
                    DstObj = New System.Drawing.Rectangle(Math.modMath.myVal(Src.Split(";")(0), DecimalPoint), Math.modMath.myVal(Src.Split(";")(1), DecimalPoint), Math.modMath.myVal(Src.Split(";")(2), DecimalPoint), Math.modMath.myVal(Src.Split(";")(3), DecimalPoint))
                ElseIf Src.Split(",").Length >= 4 Then
                    DstObj = New System.Drawing.Rectangle(Math.modMath.myVal(Src.Split(",")(0), DecimalPoint), Math.modMath.myVal(Src.Split(",")(1), DecimalPoint), Math.modMath.myVal(Src.Split(",")(2), DecimalPoint), Math.modMath.myVal(Src.Split(",")(3), DecimalPoint))
                End If

            Case GetType(System.Drawing.RectangleF).Name
                If Src.Split(";").Length >= 4 Then
                    DstObj = New System.Drawing.RectangleF(Math.modMath.myVal(Src.Split(";")(0), DecimalPoint), Math.modMath.myVal(Src.Split(";")(1), DecimalPoint), Math.modMath.myVal(Src.Split(";")(2), DecimalPoint), Math.modMath.myVal(Src.Split(";")(3), DecimalPoint))
                ElseIf Src.Split(",").Length >= 4 Then
                    DstObj = New System.Drawing.RectangleF(Math.modMath.myVal(Src.Split(",")(0), DecimalPoint), Math.modMath.myVal(Src.Split(",")(1), DecimalPoint), Math.modMath.myVal(Src.Split(",")(2), DecimalPoint), Math.modMath.myVal(Src.Split(",")(3), DecimalPoint))
                End If
            ' Both WPF and System.Drawing sizes arrive here because they share the name "Size";
            ' the instance passed in decides which one is built.
            Case GetType(System.Windows.Size).Name
                If TypeOf DstObj Is System.Windows.Size Then
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New System.Windows.Size(Math.modMath.myVal(Src.Split(";")(0), DecimalPoint), Math.modMath.myVal(Src.Split(";")(1), DecimalPoint))
                    ElseIf Src.Split(",").Length >= 2 Then
                        DstObj = New System.Windows.Size(Math.modMath.myVal(Src.Split(",")(0), DecimalPoint), Math.modMath.myVal(Src.Split(",")(1), DecimalPoint))
                    End If
                Else
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New System.Drawing.Size(Math.modMath.myVal(Src.Split(";")(0), DecimalPoint), Math.modMath.myVal(Src.Split(";")(1), DecimalPoint))
                    ElseIf Src.Split(",").Length >= 2 Then
                        DstObj = New System.Drawing.Size(Math.modMath.myVal(Src.Split(",")(0), DecimalPoint), Math.modMath.myVal(Src.Split(",")(1), DecimalPoint))
                    End If
                End If
            Case GetType(System.Drawing.SizeF).Name
                If Src.Split(";").Length >= 2 Then
                    DstObj = New System.Drawing.SizeF(Math.modMath.myVal(Src.Split(";")(0), DecimalPoint), Math.modMath.myVal(Src.Split(";")(1), DecimalPoint))
                ElseIf Src.Split(",").Length >= 2 Then
                    DstObj = New System.Drawing.SizeF(Math.modMath.myVal(Src.Split(",")(0), DecimalPoint), Math.modMath.myVal(Src.Split(",")(1), DecimalPoint))
                End If

            Case GetType(IntPtr).Name
                ' The value is reduced modulo Integer.MaxValue before the IntPtr is created.
                DstObj = New IntPtr(CLng(Math.modMath.myVal(Src, False) Mod Integer.MaxValue))

            ' Both color types share the name "Color". With separators, four parts are expected in
            ' A;R;G;B order.
            Case GetType(System.Windows.Media.Color).Name
                If TypeOf DstObj Is System.Windows.Media.Color Then
                    If Src.Contains(";") Then
                        DstObj = System.Windows.Media.Color.FromArgb(Math.modMath.myVal(Src.Split(";")(0), True), Math.modMath.myVal(Src.Split(";")(1), True), Math.modMath.myVal(Src.Split(";")(2), True), Math.modMath.myVal(Src.Split(";")(3), True))
                    ElseIf Src.Contains(",") Then
                        DstObj = System.Windows.Media.Color.FromArgb(Math.modMath.myVal(Src.Split(",")(0), True), Math.modMath.myVal(Src.Split(",")(1), True), Math.modMath.myVal(Src.Split(",")(2), True), Math.modMath.myVal(Src.Split(",")(3), True))
                    Else
                        ' A single number is read as a packed ARGB integer, the form TypeToString
                        ' writes, and its bytes are copied into a WPF color; "-65536" gives opaque
                        ' red.
                        Dim Color As Drawing.Color = Drawing.Color.FromArgb(Math.modMath.myVal(Src, False) Mod Integer.MaxValue)
                        DstObj = System.Windows.Media.Color.FromArgb(Color.A, Color.R, Color.G, Color.B)
                    End If
                Else
                    If Src.Contains(";") Then
                        DstObj = Drawing.Color.FromArgb(Math.modMath.myVal(Src.Split(";")(0), True), Math.modMath.myVal(Src.Split(";")(1), True), Math.modMath.myVal(Src.Split(";")(2), True), Math.modMath.myVal(Src.Split(";")(3), True))
                    ElseIf Src.Contains(",") Then
                        DstObj = Drawing.Color.FromArgb(Math.modMath.myVal(Src.Split(",")(0), True), Math.modMath.myVal(Src.Split(",")(1), True), Math.modMath.myVal(Src.Split(",")(2), True), Math.modMath.myVal(Src.Split(",")(3), True))
                    Else
                        DstObj = Drawing.Color.FromArgb(Math.modMath.myVal(Src, False) Mod Integer.MaxValue)
                    End If
                End If

            Case GetType(Date).Name
                ' The number is used as a tick count, reversing TypeToString's Date form.
                DstObj = New Date(Math.modMath.myVal(Src, True))

            Case GetType(Char).Name
                ' The number is read as a UTF-16 code, so "65" gives "A".
                DstObj = ChrW(Math.modMath.myVal(Src, False) Mod Integer.MaxValue)

            Case GetType(System.Drawing.Drawing2D.GraphicsPath).Name
                Dim i0 As New List(Of Drawing.PointF)
                ' The flat list is read in pairs, stepping by two, so it needs an even number of
                ' parts; each pair is rejoined as "x;y" and parsed through the PointF case.
                For i = 0 To Src.Split(";").Length - 1 Step 2
                    Dim Pnt As Drawing.PointF
                    ' Pnt is passed as the destination instance so the ByRef overload takes PointF
                    ' as the target type.
                    Pnt = CType(StringToType(Src.Split(";")(i) & ";" & Src.Split(";")(i + 1), Pnt), Drawing.PointF)
                    i0.Add(Pnt)
                Next
                Dim g As New Drawing.Drawing2D.GraphicsPath()
                ' AddLines joins the points into connected line segments, so only point positions
                ' are restored, not the original path's segment kinds.
                g.AddLines(i0.ToArray)
                DstObj = g

            Case Else
                'Check on IList
                If TypeOf DstObj Is IList Then
                    'Check on List(Of )
                    Dim SrcType As Type = TypeDescriptor.GetReflectionType(DstObj)

                    'List(Of )
                    If TypeOf DstObj Is List(Of Integer) Then 'List(Of )
                        Dim DstList As New List(Of Integer)

                        ' Splitting on "|" follows TypeToString's list layout; because of the
                        ' trailing "|" the last part is always empty.
                        For Each item In Src.Split("|")
                            Dim DstItem As Integer
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If
                    If TypeOf DstObj Is List(Of System.Windows.Point) Then 'List(Of )
                        Dim DstList As New List(Of System.Windows.Point)

                        For Each item In Src.Split("|")
                            Dim DstItem As System.Windows.Point
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If

                    If TypeOf DstObj Is List(Of System.Drawing.PointF) Then 'List(Of )
                        Dim DstList As New List(Of System.Drawing.PointF)

                        For Each item In Src.Split("|")
                            Dim DstItem As System.Drawing.PointF
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If


                    If TypeOf DstObj Is List(Of Single) Then 'List(Of )
                        Dim DstList As New List(Of Single)

                        For Each item In Src.Split("|")
                            Dim DstItem As Single
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If
                    If TypeOf DstObj Is List(Of Double) Then 'List(Of )
                        Dim DstList As New List(Of Double)

                        For Each item In Src.Split("|")
                            Dim DstItem As Double
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If


                    If TypeOf DstObj Is List(Of System.Drawing.Rectangle) Then 'List(Of )
                        Dim DstList As New List(Of System.Drawing.Rectangle)

                        For Each item In Src.Split("|")
                            Dim DstItem As New System.Drawing.Rectangle
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If
                    If TypeOf DstObj Is List(Of System.Drawing.RectangleF) Then 'List(Of )
                        Dim DstList As New List(Of System.Drawing.RectangleF)

                        For Each item In Src.Split("|")
                            Dim DstItem As System.Drawing.RectangleF
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If
                    If TypeOf DstObj Is List(Of System.Windows.Size) Then 'List(Of )
                        Dim DstList As New List(Of System.Windows.Size)

                        For Each item In Src.Split("|")
                            Dim DstItem As System.Windows.Size
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If
                    If TypeOf DstObj Is List(Of System.Drawing.SizeF) Then 'List(Of )
                        Dim DstList As New List(Of System.Drawing.SizeF)

                        For Each item In Src.Split("|")
                            Dim DstItem As System.Drawing.SizeF
                            StringToType(item, DstItem)
                            DstList.Add(DstItem)
                        Next
                    End If


                Else
                    'Check on IDictionary
                    If TypeOf DstObj Is IDictionary Then
                        'Check on Dictionary
                        If TypeOf DstObj Is Dictionary(Of String, Object) Then
                            Dim DstList As New Dictionary(Of String, Object)

                            If Src.Length > 0 Then
                                ' Entries are read as key, type and value triples; the loop stops
                                ' two parts before the end so Flag + 2 stays in range, and the
                                ' empty part after the final "|" is skipped. "w|System.Int32|5|"
                                ' has four parts, so only Flag = 0 runs.
                                For Flag As Integer = 0 To Src.Split("|").Length - 1 - 2 Step 3
                                    Dim Key As String = Src.Split("|")(Flag)
                                    Dim Typ As String = Src.Split("|")(Flag + 1)
                                    Dim value As String = Src.Split("|")(Flag + 2)

                                    Dim obj As Object = Nothing

                                    ' Type.GetType resolves a bare full name only for core library
                                    ' types or types in the calling assembly; an unresolved name
                                    ' drops the entry. Values are parsed without an instance, so
                                    ' WPF types come back as their System.Drawing variants.
                                    Dim objType As Type = Type.GetType(Typ)
                                    If objType IsNot Nothing Then
                                        StringToType(value, obj, objType)

                                        ' For a duplicate key the first entry wins and later ones
                                        ' are ignored.
                                        If Not DstList.ContainsKey(Key) Then
                                            DstList.Add(Key, obj)
                                        End If

                                    End If
                                Next
                            End If

                            DstObj = DstList
                        Else
                            ' Other dictionary types are not parsed; the text itself becomes the
                            ' result.
                            DstObj = Src.ToString
                        End If
                    Else
                        If TypeOf DstObj Is System.Drawing.Pen Then
                            ' A pen is rebuilt from the parts color;width;dash style, the layout
                            ' TypeToString writes.
                            Dim Shp As New Drawing.Pen(Drawing.Color.Empty)
                            Dim IntValue As Integer
                            Shp.Color = Drawing.Color.FromArgb(CInt(StringToType(Src.Split(";")(0), IntValue)))
                            ' Each part goes through the Integer case because IntValue is an
                            ' Integer, so a fractional width such as "1.5" is rounded by CInt.
                            Shp.Width = StringToType(Src.Split(";")(1), IntValue)
                            Shp.DashStyle = StringToType(Src.Split(";")(2), IntValue)
                            DstObj = Shp
                        ElseIf TypeOf DstObj Is System.Drawing.SolidBrush Then
                            Dim Shp As Drawing.SolidBrush = New Drawing.SolidBrush(Drawing.Color.Empty)
                            Dim IntValue As Integer
                            ' The whole text is read as one packed ARGB integer, the form
                            ' TypeToString writes for a brush.
                            Shp = New Drawing.SolidBrush(System.Drawing.Color.FromArgb(CInt(StringToType(Src, IntValue))))
                            DstObj = Shp
                        Else
                            ' An enum destination is turned into its underlying integer, which the
                            ' recursive call then parses as that integer type. The result stays a
                            ' plain number, which VB converts back when the caller's variable is
                            ' of the enum type.
                            If DstObj.GetType.IsEnum Then
                                DstObj = Convert.ChangeType(DstObj, [Enum].GetUnderlyingType(DstObj.GetType))

                                DstObj = StringToType(Src, DstObj)
                            Else
                                ' Every other type has no parser and yields Nothing.
                                DstObj = Nothing
                            End If
                        End If
                    End If
                End If
        End Select

        Return DstObj
    End Function
End Module
End Namespace
