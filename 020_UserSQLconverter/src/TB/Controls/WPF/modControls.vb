' Converts values of many types to a compact text form and back. TypeToString writes a value.
' StringToType reads text back into a type given either as a Type or as a template instance. Both
' dispatch on the simple type name, so WPF and System.Drawing types that share a name (Point,
' Size, Color) share one case and are told apart by a TypeOf test. Structures join their fields
' with semicolons, while lists and dictionaries join entries with pipes. Both functions recurse
' for fields and elements, so the two sides must agree on these separators for values to
' round-trip.
Imports User_SQL_converter.TB.Math
Imports System.Drawing.Drawing2D

Namespace Global.MAINInterface.TB.Controls.WPF

Friend Module modControls

    ''' <summary>
    ''' Returns the empty string for Nothing. Otherwise it picks a format from the runtime type's
    ''' simple name: integers are written without group separators, Booleans as 1 or 0, and
    ''' structures as their fields joined by semicolons.
    ''' </summary>
    Public Function TypeToString(Src As Object) As String
        Dim r As String = String.Empty

        If IsNothing(Src) Then
            Return String.Empty
        End If

        ' An enum is replaced by its underlying integral value so that it falls into the Byte,
        ' Integer or Long case. An Integer-based enum member with value 2 becomes "2".
        If Src.GetType.IsEnum Then
            Src = Convert.ChangeType(Src, System.Enum.GetUnderlyingType(Src.GetType))
        End If

        Dim myVarType As String = Src.GetType.Name

        ' Abfrage für Nullable Types notwendig
        If Src.GetType.IsGenericType AndAlso
            Src.GetType.GetGenericTypeDefinition Is GetType(Nullable(Of )) Then
            myVarType = Src.GetType.GetGenericArguments()(0).Name
        End If

        ' Cases compare Type.Name, not the Type itself, so any type with a matching simple name,
        ' from any namespace, lands in that case.
        Select Case myVarType
            Case GetType(String).Name
                r = CType(Src, String)

            Case GetType(Boolean).Name
                If CBool(Src) Then
                    r = "1"
                Else
                    r = "0"
                End If

            Case GetType(Byte).Name
                r = CByte(Src).ToString("0")

            Case GetType(Integer).Name
                r = CInt(Src).ToString("0")

            Case GetType(Long).Name
                r = CLng(Src).ToString("0")

            ' Round-trip format "r" keeps enough digits for the text to parse back to the same
            ' Single. DecimalPoint is then swapped for a period.
            Case GetType(Single).Name
                r = CSng(Src).ToString("r")
                r = r.Replace(DecimalPoint, ".")

                If r.Length = 0 Then
                    r = "0"
                End If

            Case GetType(Double).Name
                r = CDbl(Src).ToString("r")
                r = r.Replace(DecimalPoint, ".")

            ' Drawing.Point and Windows.Point are both named Point, so this case serves both and
            ' the TypeOf test decides. WPF coordinates are rounded to whole numbers, so (1.6, 2)
            ' gives "2;2".
            Case GetType(Drawing.Point).Name
                If TypeOf Src Is Windows.Point Then
                    Dim Pnt As Windows.Point = CType(Src, Windows.Point)
                    r = String.Format("{0:0};{1:0}", Pnt.X, Pnt.Y)
                Else
                    Dim Pnt As Drawing.Point = CType(Src, Drawing.Point)
                    r = String.Format("{0:0};{1:0}", Pnt.X, Pnt.Y)
                End If

            Case GetType(Drawing.PointF).Name
                Dim Pnt As Drawing.PointF = CType(Src, Drawing.PointF)
                Dim X, Y As Single
                X = Pnt.X
                Y = Pnt.Y
                ' Each coordinate goes through the Single case, so PointF(1.5, 2) gives "1.5;2".
                r = TypeToString(X) & ";" & TypeToString(Y)

            Case GetType(Drawing.Rectangle).Name
                Dim Rct As Drawing.Rectangle = CType(Src, Drawing.Rectangle)
                ' Each of the four integers is followed by a semicolon, so Rectangle(1, 2, 3, 4)
                ' gives "1;2;3;4;" with a trailing separator.
                r = String.Format("{0:0};{1:0};{2:0};{3:0};", Rct.X, Rct.Y, Rct.Width, Rct.Height)

            Case GetType(Drawing.RectangleF).Name
                Dim Rct As Drawing.RectangleF = CType(Src, Drawing.RectangleF)
                ' Fields get a fixed number of decimals, so values are rounded at that digit. A
                ' trailing semicolon follows the last field, as in the Rectangle case.
                r = String.Format("{0:0.00000000};{1:0.00000000};{2:0.000000000};{3:0.00000000};",
                                  Rct.X, Rct.Y, Rct.Width, Rct.Height)

            Case GetType(Drawing.Size).Name
                ' Windows.Size and Drawing.Size share the name Size. WPF widths and heights are
                ' rounded to whole numbers, like WPF points.
                If TypeOf Src Is Windows.Size Then
                    Dim Sz As Windows.Size = CType(Src, Windows.Size)
                    r = String.Format("{0:0};{1:0}", Sz.Width, Sz.Height)
                Else
                    Dim Sz As Drawing.Size = CType(Src, Drawing.Size)
                    r = String.Format("{0:0};{1:0}", Sz.Width, Sz.Height)
                End If

            Case GetType(Drawing.SizeF).Name
                Dim Sz As Drawing.SizeF = CType(Src, Drawing.SizeF)
                r = String.Format("{0:0.00000000};{1:0.00000000}", Sz.Width, Sz.Height)

            Case GetType(IntPtr).Name
                Dim Ptr As IntPtr = CType(Src, IntPtr)
                ' Widened to Int64 so the text holds the full pointer value in 64-bit processes as
                ' well.
                r = Ptr.ToInt64.ToString("0")

            Case GetType(Drawing.Color).Name
                ' The name Color matches both Drawing.Color and Windows.Media.Color. A WPF color
                ' is first rebuilt as a Drawing.Color with the same four channels.
                If TypeOf Src Is Windows.Media.Color Then
                    Dim c As Windows.Media.Color = CType(Src, Windows.Media.Color)
                    Src = Drawing.Color.FromArgb(c.A, c.R, c.G, c.B)
                End If

                Dim C2 As Drawing.Color = CType(Src, Drawing.Color)
                ' Written as one signed ARGB integer. Opaque pure red (A=255, R=255, G=0, B=0)
                ' gives "-65536", which the single-number branch of StringToType reads back.
                r = C2.ToArgb.ToString("0")

            Case GetType(Date).Name
                ' Dates are stored as their tick count, which keeps full precision. The
                ' DateTimeKind is not part of the text.
                r = CDate(Src).Ticks.ToString("0")

            Case GetType(Char).Name
                Dim c As Char = CType(Src, Char)
                ' Chars are stored as their UTF-16 code, so "A" gives "65".
                r = AscW(c).ToString("0")

            Case GetType(Drawing2D.GraphicsPath).Name
                ' Only the path's points are kept, each as "x;y", all joined with semicolons. A
                ' two-point path gives "x1;y1;x2;y2"; the path's point types are not written.
                Dim L As New List(Of String)
                Dim Pnts() As Drawing.PointF = CType(Src, Drawing2D.GraphicsPath).PathPoints
                For Each P As PointF In Pnts
                    L.Add(TypeToString(P))
                Next
                r = String.Join(";", L.ToArray)

            Case Else
                ' Each element is converted recursively and followed by a pipe, so a list holding
                ' 1 and 2 gives "1|2|". An empty list gives the empty string.
                If TypeOf Src Is IList Then
                    Dim Lst As IList = CType(Src, IList)
                    Dim Arr(Lst.Count - 1) As Object
                    Lst.CopyTo(Arr, 0)
                    For Each V In Arr
                        r &= TypeToString(V) & "|"
                    Next V
                ElseIf TypeOf Src Is IDictionary Then
                    ' Only Dictionary(Of String, Object) is written as alternating key and value
                    ' fields, each followed by a pipe, for example "a|1|b|2|". Other dictionaries
                    ' fall back to ToString.
                    If TypeOf Src Is Dictionary(Of String, Object) Then
                        Dim Dict As Dictionary(Of String, Object) = CType(Src, Dictionary(Of String, Object))
                        For Each Key As String In Dict.Keys
                            Dim V As Object = Dict(Key)
                            r &= Key & "|" & TypeToString(V) & "|"
                        Next
                    Else
                        r = Src.ToString
                    End If
                ElseIf TypeOf Src Is Drawing.Pen Then
                    Dim Pn As Drawing.Pen = CType(Src, Drawing.Pen)
                    ' Written as ARGB integer, width through the Single case, and dash style as
                    ' its integer. A black solid pen of width 1 gives "-16777216;1;0".
                    r = TypeToString(Pn.Color) & ";" & TypeToString(Pn.Width) & ";" & TypeToString(CInt(Pn.DashStyle))
                ElseIf TypeOf Src Is SolidBrush Then
                    Dim SBrsh As SolidBrush = CType(Src, SolidBrush)
                    ' Only the brush color is kept, as a signed ARGB integer.
                    r = TypeToString(SBrsh.Color)
                Else
                    r = Src.ToString
                End If

        End Select

        Return r
    End Function

    ''' <summary>
    ''' Reads text into the given type without a template. Because the bare Object created below
    ''' fails every TypeOf test, name clashes resolve to the System.Drawing variant, and list,
    ''' dictionary, pen, brush and enum targets give Nothing.
    ''' </summary>
    Public Function StringToType(Src As String, DestinationType As Type) As Object
        Return StringToType(Src, Nothing, DestinationType)
    End Function

    ''' <summary>
    ''' Uses the template's runtime type as the target, and returns Nothing for a Nothing template.
    ''' DstObj is ByRef, so a caller's variable receives the result as well as the return value; the
    ''' dictionary reader relies on this.
    ''' </summary>
    Public Function StringToType(Src As String,
                                 ByRef DstObj As Object) As Object
        If IsNothing(DstObj) Then Return Nothing
        Dim DestinationType As Type = DstObj.GetType
        Return StringToType(Src, DstObj, DestinationType)
    End Function

    ''' <summary>
    ''' Returns Nothing when Src is Nothing. In the point, rectangle and size cases, text without
    ''' the expected separators leaves the template unchanged, so the template serves as the default
    ''' value.
    ''' </summary>
    Private Function StringToType(Src As String,
                                  ByRef DstObj As Object,
                                  DestinationType As Type) As Object
        Dim isDisposible As Boolean = False

        ' Source abfangen falls NULL
        If IsNothing(Src) Then
            Return Nothing
        End If

        ' Objekt erstellen falls nicht vorhanden
        If IsNothing(DstObj) Then
            ' A bare Object fails every TypeOf test below, which selects the System.Drawing
            ' branches, or Nothing for list, dictionary, pen, brush and enum targets.
            DstObj = New Object
        End If

        Dim IsBool As Boolean = True

        ' Dispatch uses the simple type name, as TypeToString does, so the same name clashes apply
        ' here.
        Dim myDstType As String = DestinationType.Name
        ' Abfrage für Nullable Types notwendig
        If DestinationType.IsGenericType AndAlso
            DestinationType.GetGenericTypeDefinition Is GetType(Nullable(Of )) Then
            myDstType = DestinationType.GetGenericArguments()(0).Name
        End If

        Select Case myDstType
            Case GetType(String).Name
                DstObj = CStr(Src)
            Case GetType(Boolean).Name
                DstObj = BooleanConverter(Src)
            Case GetType(Byte).Name
                ' The number from myVal is floored and reduced Mod 256, so a value of 300.7
                ' becomes 300 and then 44. A negative remainder makes Byte.Parse throw.
                DstObj = Byte.Parse(CStr(System.Math.Floor(myVal(Src, False)) Mod 256))
            Case GetType(Integer).Name
                ' Integer, Long, Single and Double pass the number from myVal through myTrim, with
                ' the target type's MinValue and MaxValue as bounds, before converting.
                DstObj = CInt(myTrim(myVal(Src, False), Integer.MinValue, Integer.MaxValue))
            Case GetType(Long).Name
                DstObj = CLng(myTrim(myVal(Src, False), Long.MinValue, Long.MaxValue))
            Case GetType(Single).Name
                DstObj = CSng(myTrim(myVal(Src, False), Single.MinValue, Single.MaxValue))
            Case GetType(Double).Name
                DstObj = CDbl(myTrim(CDbl(myVal(Src, False)), Double.MinValue, Double.MaxValue))
            ' The case name Point covers both structures. A WPF template yields a Windows.Point,
            ' and anything else a Drawing.Point. Text without a semicolon leaves DstObj as it was.
            Case GetType(Windows.Point).Name
                If TypeOf DstObj Is Windows.Point Then
                    If Src.Contains(";") Then
                        DstObj = New Windows.Point(myVal(Src.Split(";")(0), IsBool), myVal(Src.Split(";")(1), IsBool))
                    End If
                Else
                    If Src.Contains(";") Then
                        DstObj = New Drawing.Point(CInt(myVal(Src.Split(";")(0), IsBool)), CInt(myVal(Src.Split(";")(1), IsBool)))
                    End If
                End If
            Case GetType(Drawing.PointF).Name
                ' The semicolon form matches TypeToString output. The comma form is tried only
                ' when the semicolon split gives fewer than two fields.
                If Src.Split(";").Length >= 2 Then
                    DstObj = New Drawing.PointF(myVal(Src.Split(";")(0), IsBool), myVal(Src.Split(";")(1), IsBool))
                ElseIf Src.Split(",").Length >= 2 Then
                    'Nur um alte Files zu lesen
                    DstObj = New Drawing.PointF(myVal(Src.Split(",")(0), IsBool), myVal(Src.Split(",")(1), IsBool))
                End If
            Case GetType(Drawing.Rectangle).Name
                ' A Rectangle written by TypeToString has a trailing semicolon and splits into
                ' five fields; only the first four are read.
                If Src.Split(";").Length >= 4 Then
                    DstObj = New Drawing.Rectangle(CInt(myVal(Src.Split(";")(0), IsBool)), CInt(myVal(Src.Split(";")(1), IsBool)), CInt(myVal(Src.Split(";")(2), IsBool)), CInt(myVal(Src.Split(";")(3), IsBool)))
                ElseIf Src.Split(",").Length >= 4 Then
                    'Nur um alte Files zu lesen
                    DstObj = New Drawing.Rectangle(CInt(myVal(Src.Split(",")(0), IsBool)), CInt(myVal(Src.Split(",")(1), IsBool)), CInt(myVal(Src.Split(",")(2), IsBool)), CInt(myVal(Src.Split(",")(3), IsBool)))
                End If
            Case GetType(Drawing.RectangleF).Name
                If Src.Split(";").Length >= 4 Then
                    DstObj = New Drawing.RectangleF(myVal(Src.Split(";")(0), IsBool), myVal(Src.Split(";")(1), IsBool), myVal(Src.Split(";")(2), IsBool), myVal(Src.Split(";")(3), IsBool))
                ElseIf Src.Split(",").Length >= 4 Then
                    'Nur um alte Files zu lesen
                    DstObj = New Drawing.RectangleF(myVal(Src.Split(",")(0), IsBool), myVal(Src.Split(",")(1), IsBool), myVal(Src.Split(",")(2), IsBool), myVal(Src.Split(",")(3), IsBool))
                End If
            ' The name Size also matches Drawing.Size, which the TypeOf test on the template
            ' separates.
            Case GetType(Windows.Size).Name
                If TypeOf DstObj Is Windows.Size Then
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New Windows.Size(myVal(Src.Split(";")(0), IsBool), myVal(Src.Split(";")(1), IsBool))
                    ElseIf Src.Split(",").Length >= 2 Then
                        'Nur um alte Files zu lesen
                        DstObj = New Windows.Size(myVal(Src.Split(",")(0), IsBool), myVal(Src.Split(",")(1), IsBool))
                    End If
                Else
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New Drawing.Size(CInt(myVal(Src.Split(";")(0), IsBool)), CInt(myVal(Src.Split(";")(1), IsBool)))
                    ElseIf Src.Split(",").Length >= 2 Then
                        'Nur um alte Files zu lesen
                        DstObj = New Drawing.Size(CInt(myVal(Src.Split(",")(0), IsBool)), CInt(myVal(Src.Split(",")(1), IsBool)))
                    End If
                End If
            Case GetType(Drawing.SizeF).Name
                If Src.Split(";").Length >= 2 Then
                    DstObj = New Drawing.SizeF(myVal(Src.Split(";")(0), IsBool), myVal(Src.Split(";")(1), IsBool))
                ElseIf Src.Split(",").Length >= 2 Then
                    'Nur um alte Files zu lesen
                    DstObj = New Drawing.SizeF(myVal(Src.Split(",")(0), IsBool), myVal(Src.Split(",")(1), IsBool))
                End If
            Case GetType(IntPtr).Name
                ' The remainder Mod Integer.MaxValue always lies strictly between the Integer
                ' bounds, so CInt cannot overflow.
                DstObj = New IntPtr(CInt(myVal(Src, False) Mod Integer.MaxValue))
            ' The name Color covers both color types. Four fields are read as A, R, G, B in that
            ' order. A single number is taken as the signed ARGB integer that TypeToString writes,
            ' so "-65536" gives opaque red.
            Case GetType(Windows.Media.Color).Name
                If TypeOf DstObj Is Windows.Media.Color Then
                    If Src.Contains(";") Then
                        DstObj = Windows.Media.Color.FromArgb(CByte(myVal(Src.Split(";")(0), True)), CByte(myVal(Src.Split(";")(1), True)), CByte(myVal(Src.Split(";")(2), True)), CByte(myVal(Src.Split(";")(3), True)))
                    ElseIf Src.Contains(",") Then
                        DstObj = Windows.Media.Color.FromArgb(CByte(myVal(Src.Split(",")(0), True)), CByte(myVal(Src.Split(",")(1), True)), CByte(myVal(Src.Split(",")(2), True)), CByte(myVal(Src.Split(",")(3), True)))
                    Else
                        Dim myColor As Drawing.Color = Drawing.Color.FromArgb(CInt(myVal(Src, False) Mod Integer.MaxValue))
                        DstObj = Windows.Media.Color.FromArgb(myColor.A, myColor.R, myColor.G, myColor.B)
                    End If
                Else
                    If Src.Contains(";") Then
                        DstObj = Drawing.Color.FromArgb(CInt(myVal(Src.Split(";")(0), True)), CInt(myVal(Src.Split(";")(1), True)), CInt(myVal(Src.Split(";")(2), True)), CInt(myVal(Src.Split(";")(3), True)))
                    ElseIf Src.Contains(",") Then
                        DstObj = Drawing.Color.FromArgb(CInt(myVal(Src.Split(",")(0), True)), CInt(myVal(Src.Split(",")(1), True)), CInt(myVal(Src.Split(",")(2), True)), CInt(myVal(Src.Split(",")(3), True)))
                    Else
                        DstObj = Drawing.Color.FromArgb(CInt(myVal(Src, False) Mod Integer.MaxValue))
                    End If
                End If
            Case GetType(Date).Name
                ' The number is read as a tick count, matching the Date form written by
                ' TypeToString.
                DstObj = New Date(CLng(myVal(Src, True)))
            Case GetType(Char).Name
                ' The number is a UTF-16 code, so "65" gives "A".
                DstObj = ChrW(CInt(myVal(Src, False) Mod Integer.MaxValue))

            Case GetType(Drawing2D.GraphicsPath).Name
                Dim L As New List(Of PointF)
                ' Fields are taken in pairs, each rebuilt as "x;y" and parsed with a PointF
                ' template. "0;0;10;0" yields two points joined by one line. An odd field count,
                ' including empty text, makes the i + 1 index run past the array.
                For i As Integer = 0 To Src.Split(";").Length - 1 Step 2
                    Dim Str As String = Src.Split(";")(i) & ";" & Src.Split(";")(i + 1)
                    Dim P As PointF
                    P = CType(StringToType(Str, CObj(P)), PointF)
                    L.Add(P)
                Next
                Dim GrPath As New Drawing2D.GraphicsPath
                GrPath.AddLines(L.ToArray)
                DstObj = GrPath
            Case Else
                ' Each supported list type is rebuilt as a new list from pipe-separated entries,
                ' each parsed with a default element as template. Empty entries are dropped,
                ' including the one after TypeToString's trailing pipe. A list of any other
                ' element type is returned unchanged.
                If TypeOf DstObj Is IList Then
                    Dim myLstType As Type = ComponentModel.TypeDescriptor.GetReflectionType(DstObj)

                    'Für IntArrays
                    If TypeOf DstObj Is List(Of Integer) Then
                        Dim myIntList As New List(Of Integer)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim myTileSize As Integer
                            myTileSize = CInt(StringToType(V, CObj(myTileSize)))
                            myIntList.Add(myTileSize)
                        Next
                        DstObj = myIntList
                    End If

                    If TypeOf DstObj Is List(Of Windows.Point) Then
                        Dim myPointList As New List(Of Windows.Point)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim myPoint As Windows.Point
                            myPoint = CType(StringToType(V, CObj(myPoint)), Windows.Point)
                            myPointList.Add(myPoint)
                        Next
                        DstObj = myPointList
                    End If

                    If TypeOf DstObj Is List(Of PointF) Then
                        Dim myPointList As New List(Of PointF)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim myPoint As PointF
                            myPoint = CType(StringToType(V, CObj(myPoint)), PointF)
                            myPointList.Add(myPoint)
                        Next
                        DstObj = myPointList
                    End If

                    If TypeOf DstObj Is List(Of Single) Then
                        Dim mySingleList As New List(Of Single)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim mySingle As Single
                            mySingle = CSng(StringToType(V, CObj(mySingle)))
                            mySingleList.Add(mySingle)
                        Next
                        DstObj = mySingleList
                    End If

                    If TypeOf DstObj Is List(Of Double) Then
                        Dim myDoubleList As New List(Of Double)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim myDouble As Double
                            myDouble = CDbl(StringToType(V, CObj(myDouble)))
                            myDoubleList.Add(myDouble)
                        Next
                        DstObj = myDoubleList
                    End If

                    If TypeOf DstObj Is List(Of Drawing.Rectangle) Then
                        Dim myRectangleList As New List(Of Drawing.Rectangle)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim myRectangle As New Drawing.Rectangle
                            myRectangle = CType(StringToType(V, CObj(myRectangle)), Drawing.Rectangle)
                            myRectangleList.Add(myRectangle)
                        Next
                        DstObj = myRectangleList
                    End If

                    If TypeOf DstObj Is List(Of Drawing.RectangleF) Then
                        Dim myRectangleList As New List(Of Drawing.RectangleF)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim myRectangle As Drawing.RectangleF
                            myRectangle = CType(StringToType(V, CObj(myRectangle)), Drawing.RectangleF)
                            myRectangleList.Add(myRectangle)
                        Next
                        DstObj = myRectangleList
                    End If

                    If TypeOf DstObj Is List(Of Windows.Size) Then
                        Dim mySizeList As New List(Of Windows.Size)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim mySize As Windows.Size
                            mySize = CType(StringToType(V, CObj(mySize)), Windows.Size)
                            mySizeList.Add(mySize)
                        Next
                        DstObj = mySizeList
                    End If

                    If TypeOf DstObj Is List(Of Drawing.SizeF) Then
                        Dim mySizeList As New List(Of Drawing.SizeF)
                        For Each V As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim mySize As Drawing.SizeF
                            mySize = CType(StringToType(V, CObj(mySize)), Drawing.SizeF)
                            mySizeList.Add(mySize)
                        Next
                        DstObj = mySizeList
                    End If


                ElseIf TypeOf DstObj Is IDictionary Then
                    ' Fields are read as key and value pairs. The loop stops one field short, so
                    ' the empty field after the final pipe is never taken as a key: "a|1|b|2|"
                    ' splits into five parts and yields keys a and b. A repeated key keeps its
                    ' first value.
                    If TypeOf DstObj Is Dictionary(Of String, Object) Then
                        Dim Dict As New Dictionary(Of String, Object)

                        If Src.Length > 0 Then
                            For i As Integer = 0 To Src.Split("|").Length - 1 - 1 Step 2
                                Dim key As String = Src.Split("|")(i)
                                Dim strV As String = Src.Split("|")(i + 1)
                                Dim v As Object = String.Empty
                                ' The String template makes every value come back as its text, for
                                ' example "1" rather than 1. The result arrives through the ByRef
                                ' argument v, and the return value is ignored.
                                StringToType(strV, v)
                                If Not Dict.ContainsKey(key) Then
                                    Dict.Add(key, v)
                                End If
                            Next

                        End If

                        DstObj = Dict
                    Else
                        ' Dictionaries of other types receive the raw text, not a dictionary.
                        DstObj = Src.ToString
                    End If
                Else
                    If TypeOf DstObj Is Pen Then
                        ' Reads the color;width;dashstyle form that TypeToString writes for a pen.
                        ' The color field must be a single ARGB number, and fewer than three
                        ' fields makes the index run past the array.
                        Dim myPen As New Pen(Drawing.Color.Empty)
                        myPen.Color = CType(StringToType(Src.Split(";")(0), Drawing.Color.Empty), Drawing.Color)
                        myPen.Width = CSng(StringToType(Src.Split(";")(1), CObj(0.0F)))
                        myPen.DashStyle = CType(CInt(StringToType(Src.Split(";")(2), CObj(0))), Drawing2D.DashStyle)
                        DstObj = myPen

                    ElseIf TypeOf DstObj Is SolidBrush Then
                        Dim myBrush As New SolidBrush(Drawing.Color.Empty)
                        ' The whole text is one ARGB integer, read through an Integer template.
                        myBrush.Color = Drawing.Color.FromArgb(CInt(StringToType(Src, CObj(0))))
                        DstObj = myBrush
                    ElseIf DstObj.GetType.IsEnum Then

                        ' The template becomes its underlying integral value, so the recursive
                        ' call parses the text as that number. The result is that number, not an
                        ' enum-typed value.
                        DstObj = Convert.ChangeType(DstObj, System.Enum.GetUnderlyingType(DstObj.GetType))

                        DstObj = StringToType(Src, DstObj)

                    Else
                        ' Templates whose type matches no case give Nothing, whatever the text.
                        DstObj = Nothing
                    End If
                End If
        End Select


        Return DstObj
    End Function

End Module

End Namespace
