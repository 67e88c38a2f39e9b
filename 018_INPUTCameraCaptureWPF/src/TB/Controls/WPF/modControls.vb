' Converts values to and from a compact culture-independent text form and back, covering numbers,
' System.Drawing and WPF geometry and colour types, dates, pens, brushes, paths, some typed lists
' and string-keyed dictionaries. TypeToString writes and StringToType reads, and both choose their
' case by the simple type name. Fields within a value are separated by semicolons, and collection
' items or dictionary parts are separated by bars. The reader needs either a target Type or a
' sample object. The sample's runtime type separates types that share a simple name, such as the
' WPF and System.Drawing Point, Size and Color, and selects the element type of a list.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports INPUT___CameraCapture_WPF.TB.Math

Namespace TB.Controls.WPF

    Friend Module modControls

        ''' <summary>
        ''' Konvertuje typu na sting s čiarkou.
        ''' </summary>
        Public Function TypeToString(ByVal Src As Object) As String
            ' Nothing gives an empty string. The result starts empty so that the list and
            ' dictionary branches can append to it with &=.
            TypeToString = String.Empty : If Src Is Nothing Then Return String.Empty
            ' Enums are written as their underlying number, and the readers rebuild enums from
            ' that numeric text.
            If Src.GetType.IsEnum Then Src = Convert.ChangeType(Src, System.Enum.GetUnderlyingType(Src.GetType))
            Dim Typ As String = Src.GetType.Name
            If Src.GetType.IsGenericType _
            AndAlso Src.GetType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
                Typ = Src.GetType.GetGenericArguments()(0).Name
            End If
            ' Dispatch is on the simple name, not the full name, so System.Windows.Point and
            ' System.Drawing.Point both land in the Point case, and likewise Size and Color. A
            ' TypeOf test inside each of those cases tells the two apart.
            Select Case Typ
                Case GetType(String).Name
                    TypeToString = CStr(Src)
                Case GetType(Boolean).Name
                    ' Booleans are written as "1" or "0".
                    If CBool(Src) Then TypeToString = "1" Else TypeToString = "0"
                Case GetType(Byte).Name
                    TypeToString = CByte(Src).ToString("0")
                Case GetType(Integer).Name
                    TypeToString = CInt(Src).ToString("0")
                Case GetType(Long).Name
                    TypeToString = CLng(Src).ToString("0")
                Case GetType(Single).Name
                    ' The round-trip format keeps every significant digit, and the culture's
                    ' separator held in DecimalPoint is swapped for a period so the text reads the
                    ' same on any machine.
                    TypeToString = CSng(Src).ToString("r").Replace(DecimalPoint, ".")
                    If TypeToString.Length = 0 Then TypeToString = "0"
                Case GetType(Double).Name
                    TypeToString = CDbl(Src).ToString("r").Replace(DecimalPoint, ".")
                Case GetType(System.Drawing.Point).Name
                    If TypeOf Src Is System.Windows.Point Then
                        Dim vSrc As System.Windows.Point = CType(Src, System.Windows.Point)
                        ' WPF coordinates are Doubles, and the 0 format rounds them to whole
                        ' numbers, so (1.6, 2.4) becomes "2;2".
                        TypeToString = String.Format("{0:0};{1:0}", vSrc.X, vSrc.Y)
                    Else
                        Dim vSrc As System.Drawing.Point = CType(Src, System.Drawing.Point)
                        TypeToString = String.Format("{0:0};{1:0}", vSrc.X, vSrc.Y)
                    End If
                Case GetType(System.Drawing.PointF).Name
                    Dim Src1 As System.Drawing.PointF = CType(Src, System.Drawing.PointF)
                    Dim X As Single = Src1.X
                    Dim Y As Single = Src1.Y

                    ' Each coordinate goes through the Single case, so the pair reads like
                    ' "1.5;2.25" whatever the culture.
                    TypeToString = TypeToString(X) & ";" & TypeToString(Y)
                Case GetType(System.Drawing.Rectangle).Name
                    Dim tmp As System.Drawing.Rectangle = CType(Src, System.Drawing.Rectangle)
                    ' This writes a trailing semicolon, as in "1;2;3;4;". The reader needs at
                    ' least four fields and ignores the empty fifth.
                    TypeToString = String.Format("{0:0};{1:0};{2:0};{3:0};", tmp.X, tmp.Y, tmp.Width, tmp.Height)
                Case GetType(System.Drawing.RectangleF).Name
                    Dim tmp As System.Drawing.RectangleF = CType(Src, System.Drawing.RectangleF)
                    TypeToString = String.Format("{0:0.00000000};{1:0.00000000};{2:0.000000000};{3:0.00000000};", tmp.X, tmp.Y, tmp.Width, tmp.Height)
                Case GetType(System.Drawing.Size).Name
                    If TypeOf Src Is System.Windows.Size Then
                        Dim vSrc As System.Windows.Size = CType(Src, System.Windows.Size)
                        TypeToString = String.Format("{0:0};{1:0}", vSrc.Width, vSrc.Height)
                    Else
                        Dim vSrc As System.Drawing.Size = CType(Src, System.Drawing.Size)
                        TypeToString = String.Format("{0:0};{1:0}", vSrc.Width, vSrc.Height)
                    End If
                Case GetType(System.Drawing.SizeF).Name
                    Dim tmp As System.Drawing.SizeF = CType(Src, System.Drawing.SizeF)
                    TypeToString = String.Format("{0:0.00000000};{1:0.00000000}", tmp.Width, tmp.Height)
                Case GetType(IntPtr).Name
                    Dim tmp As IntPtr = CType(Src, IntPtr)
                    ' The value is written as a 64-bit number, and the reader folds it back into
                    ' the Integer range.
                    TypeToString = tmp.ToInt64.ToString("0")
                Case GetType(System.Drawing.Color).Name
                    If TypeOf Src Is System.Windows.Media.Color Then
                        Dim vSrc As System.Windows.Media.Color = CType(Src, System.Windows.Media.Color)
                        ' A WPF colour is first turned into its System.Drawing equivalent so both
                        ' kinds are written the same way.
                        Src = System.Drawing.Color.FromArgb(vSrc.A, vSrc.R, vSrc.G, vSrc.B)
                    End If
                    Dim vSrc1 As System.Drawing.Color = CType(Src, System.Drawing.Color)
                    ' ToArgb packs alpha, red, green and blue into one signed Integer, so opaque
                    ' colours come out negative; opaque black is -16777216.
                    TypeToString = vSrc1.ToArgb.ToString("0")
                Case GetType(Date).Name
                    ' A Date is stored as its tick count, which the reader turns straight back
                    ' into a Date.
                    TypeToString = CDate(Src).Ticks.ToString("0")
                Case GetType(Char).Name
                    Dim tmp As Char = CChar(Src)
                    ' The UTF-16 code is written, so "A" becomes "65".
                    TypeToString = AscW(tmp).ToString("0")
                Case GetType(GraphicsPath).Name
                    Dim oList As New List(Of String)
                    ' Only the path points are kept, not their point types, so the reader rebuilds
                    ' the path as straight lines through the same points. Two points give
                    ' "x1;y1;x2;y2".
                    Dim Pt() As PointF = CType(Src, GraphicsPath).PathPoints
                    For Each P As PointF In Pt
                        oList.Add(TypeToString(P))
                    Next
                    TypeToString = String.Join(";", oList.ToArray)
                Case Else
                    If TypeOf Src Is System.Collections.IList Then
                        Dim oLst As System.Collections.IList = CType(Src, System.Collections.IList)
                        ' Items are copied into an array, and each one is written followed by a
                        ' bar, so a list holding 1 and 2 gives "1|2|".
                        Dim arr(oLst.Count - 1) As Object
                        oLst.CopyTo(arr, 0)
                        For Each itm As Object In arr
                            Dim vItem As Object = itm
                            TypeToString &= TypeToString(vItem) & "|"
                        Next
                    ElseIf TypeOf Src Is System.Collections.IDictionary Then
                        If TypeOf Src Is Dictionary(Of String, Object) Then
                            Dim Lst As Dictionary(Of String, Object) = CType(Src, Dictionary(Of String, Object))
                            ' Each entry becomes its key, full type name and value, each followed
                            ' by a bar, as in "w|System.Int32|5|". Entries whose value is Nothing
                            ' are left out. Keys and written values must not contain a bar,
                            ' because the reader splits on every bar.
                            For Each Key As String In Lst.Keys
                                Dim itm As Object = Lst.Item(Key)
                                If itm Is Nothing Then Continue For
                                Dim tpe As String = itm.GetType.ToString
                                TypeToString &= Key & "|" & tpe & "|" & TypeToString(itm) & "|"
                            Next
                        Else
                            ' Dictionaries of any other kind are written with ToString and cannot
                            ' be rebuilt by the reader.
                            TypeToString = Src.ToString
                        End If
                    ElseIf TypeOf Src Is Pen Then
                        Dim Pn As Pen = CType(Src, Pen)
                        ' A pen becomes "argb;width;dash style number", the order the Pen branch
                        ' of StringToType reads back.
                        TypeToString = TypeToString(Pn.Color) & ";" & TypeToString(Pn.Width) & ";" & TypeToString(CInt(Pn.DashStyle))
                    ElseIf TypeOf Src Is SolidBrush Then
                        Dim Pn As SolidBrush = CType(Src, SolidBrush)
                        TypeToString = TypeToString(Pn.Color)
                    Else
                        ' Anything unmatched falls back to ToString.
                        TypeToString = Src.ToString
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Konvertuje string na typ.
        ''' </summary>
        Public Function StringToType(ByVal Src As String, ByVal DestinationType As Type) As Object
            ' A Nothing sample means the reader works from the Type alone. That sample is never a
            ' WPF Point, Size or Color, nor a list, dictionary, pen, brush or enum, so those names
            ' give their System.Drawing forms and the others give Nothing.
            Dim s As String = Src : Dim Obj As Object = Nothing
            Return StringToType(s, Obj, DestinationType)
        End Function

        ''' <summary>
        ''' Reads Src into a value of the same runtime type as DstObj, which must not be Nothing,
        ''' and also stores the result back into DstObj. When a typed variable is passed, as the
        ''' list readers do, VB copies the result into that variable after the call.
        ''' </summary>
        Public Function StringToType(ByVal Src As String, ByRef DstObj As Object) As Object
            If DstObj Is Nothing Then Return Nothing
            Return StringToType(Src, DstObj, DstObj.GetType)
        End Function

        ''' <summary>
        ''' The shared worker picks its case from the simple name of DestinationType. DstObj acts as
        ''' a sample whose runtime type chooses between the WPF and System.Drawing forms and between
        ''' list element types. When the text does not have the shape a case expects, DstObj is
        ''' returned as it came in.
        ''' </summary>
        Private Function StringToType(ByVal Src As String, ByRef DstObj As Object, ByVal DestinationType As Type) As Object
            If Src Is Nothing Then Return Nothing
            ' A plain Object is used when no sample is given, and it matches none of the TypeOf
            ' tests below.
            If DstObj Is Nothing Then DstObj = New Object
            Dim Formated As Boolean = True
            Dim Typ As String = DestinationType.Name
            ' A Nullable destination is read as its inner type, so Nullable(Of Integer) goes
            ' through the Int32 case.
            If DestinationType.IsGenericType _
            AndAlso DestinationType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
                Typ = DestinationType.GetGenericArguments()(0).Name
            End If
            Select Case Typ
                Case GetType(String).Name
                    DstObj = Src
                Case GetType(Boolean).Name
                    DstObj = BooleanConverter(Src)
                Case GetType(Byte).Name
                    ' The value is floored and reduced modulo 256 before Byte.Parse, so a value of
                    ' 300 from myVal gives 44.
                    DstObj = Byte.Parse((System.Math.Floor(myVal(Src, False)) Mod 256))
                Case GetType(Integer).Name
                    DstObj = CInt(myTrim(myVal(Src, False), Integer.MinValue, Integer.MaxValue))
                Case GetType(Long).Name
                    Dim lng As Long = 0
                    ' Long text is parsed directly, not through myVal, and anything TryParse
                    ' rejects, such as "1.5", leaves 0.
                    Long.TryParse(Src, lng)
                    DstObj = lng
                Case GetType(Single).Name
                    DstObj = CSng(myTrim(myVal(Src, False), Single.MinValue, Single.MaxValue))
                Case GetType(Double).Name
                    DstObj = CDbl(myTrim(myVal(Src, False), Double.MinValue, Double.MaxValue))
                Case GetType(System.Drawing.Point).Name
                    If TypeOf DstObj Is System.Windows.Point Then
                        ' Text with no semicolon leaves DstObj as it came in, which is the sample
                        ' or the plain Object.
                        If Src.Contains(";") Then
                            DstObj = New System.Windows.Point(myVal(Src.Split(";")(0), Formated), myVal(Src.Split(";")(1), Formated))
                        End If
                    Else
                        If Src.Contains(";") Then
                            DstObj = New System.Drawing.Point(CInt(myVal(Src.Split(";")(0), Formated)), CInt(myVal(Src.Split(";")(1), Formated)))
                        End If
                    End If
                Case GetType(System.Drawing.PointF).Name
                    ' Semicolon-separated fields are tried first, then comma-separated ones, and
                    ' any extra fields are ignored.
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New System.Drawing.PointF(myVal(Src.Split(";")(0), Formated), myVal(Src.Split(";")(1), Formated))
                    ElseIf Src.Split(",").Length >= 2 Then
                        DstObj = New System.Drawing.PointF(myVal(Src.Split(",")(0), Formated), myVal(Src.Split(",")(1), Formated))
                    End If
                Case GetType(System.Drawing.Rectangle).Name
                    If Src.Split(";").Length >= 4 Then
                        DstObj = New System.Drawing.Rectangle(CInt(myVal(Src.Split(";")(0), Formated)), CInt(myVal(Src.Split(";")(1), Formated)), CInt(myVal(Src.Split(";")(2), Formated)), CInt(myVal(Src.Split(";")(3), Formated)))
                    ElseIf Src.Split(",").Length >= 4 Then
                        DstObj = New System.Drawing.Rectangle(CInt(myVal(Src.Split(",")(0), Formated)), CInt(myVal(Src.Split(",")(1), Formated)), CInt(myVal(Src.Split(",")(2), Formated)), CInt(myVal(Src.Split(",")(3), Formated)))
                    End If
                Case GetType(System.Drawing.RectangleF).Name
                    If Src.Split(";").Length >= 4 Then
                        DstObj = New System.Drawing.RectangleF(myVal(Src.Split(";")(0), Formated), myVal(Src.Split(";")(1), Formated), myVal(Src.Split(";")(2), Formated), myVal(Src.Split(";")(3), Formated))
                    ElseIf Src.Split(",").Length >= 4 Then
                        DstObj = New System.Drawing.RectangleF(myVal(Src.Split(",")(0), Formated), myVal(Src.Split(",")(1), Formated), myVal(Src.Split(",")(2), Formated), myVal(Src.Split(",")(3), Formated))
                    End If
                Case GetType(System.Drawing.Size).Name
                    If TypeOf DstObj Is System.Windows.Size Then
                        If Src.Split(";").Length >= 2 Then
                            DstObj = New System.Windows.Size(myVal(Src.Split(";")(0), Formated), myVal(Src.Split(";")(1), Formated))
                        ElseIf Src.Split(",").Length >= 2 Then
                            DstObj = New System.Windows.Size(myVal(Src.Split(",")(0), Formated), myVal(Src.Split(",")(1), Formated))
                        End If
                    Else
                        If Src.Split(";").Length >= 2 Then
                            DstObj = New System.Drawing.Size(CInt(myVal(Src.Split(";")(0), Formated)), CInt(myVal(Src.Split(";")(1), Formated)))
                        ElseIf Src.Split(",").Length >= 2 Then
                            DstObj = New System.Drawing.Size(CInt(myVal(Src.Split(",")(0), Formated)), CInt(myVal(Src.Split(",")(1), Formated)))
                        End If
                    End If
                Case GetType(System.Drawing.SizeF).Name
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New System.Drawing.SizeF(myVal(Src.Split(";")(0), Formated), myVal(Src.Split(";")(1), Formated))
                    ElseIf Src.Split(",").Length >= 2 Then
                        DstObj = New System.Drawing.SizeF(myVal(Src.Split(",")(0), Formated), myVal(Src.Split(",")(1), Formated))
                    End If
                Case GetType(IntPtr).Name
                    ' The 64-bit number from the writer is reduced modulo Integer.MaxValue to fit
                    ' CInt. So 2147483648 reads back as 1, while smaller values are unchanged.
                    DstObj = New IntPtr(CInt(myVal(Src, False) Mod Integer.MaxValue))
                Case GetType(System.Drawing.Color).Name
                    If TypeOf DstObj Is System.Windows.Media.Color Then
                        If Src.Contains(";") Then
                            ' Four fields are read as A, R, G and B bytes in that order. Text
                            ' without separators is taken as the single packed ARGB number that
                            ' the writer produces.
                            DstObj = System.Windows.Media.Color.FromArgb(CByte(myVal(Src.Split(";")(0), True)), CByte(myVal(Src.Split(";")(1), True)), CByte(myVal(Src.Split(";")(2), True)), CByte(myVal(Src.Split(";")(3), True)))
                        ElseIf Src.Contains(",") Then
                            DstObj = System.Windows.Media.Color.FromArgb(CByte(myVal(Src.Split(",")(0), True)), CByte(myVal(Src.Split(",")(1), True)), CByte(myVal(Src.Split(",")(2), True)), CByte(myVal(Src.Split(",")(3), True)))
                        Else
                            Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(CInt(myVal(Src, False) Mod Integer.MaxValue))
                            DstObj = System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B)
                        End If
                    Else
                        If Src.Contains(";") Then
                            DstObj = System.Drawing.Color.FromArgb(CInt(myVal(Src.Split(";")(0), True)), CInt(myVal(Src.Split(";")(1), True)), CInt(myVal(Src.Split(";")(2), True)), CInt(myVal(Src.Split(";")(3), True)))
                        ElseIf Src.Contains(",") Then
                            DstObj = System.Drawing.Color.FromArgb(CInt(myVal(Src.Split(",")(0), True)), CInt(myVal(Src.Split(",")(1), True)), CInt(myVal(Src.Split(",")(2), True)), CInt(myVal(Src.Split(",")(3), True)))
                        Else
                            ' The packed value is often negative, but its magnitude is below
                            ' Integer.MaxValue, so Mod leaves it unchanged and -16777216 still
                            ' reads as opaque black.
                            DstObj = System.Drawing.Color.FromArgb(CInt(myVal(Src, False) Mod Integer.MaxValue))
                        End If
                    End If
                Case GetType(Date).Name
                    Dim l As Long = 0
                    ' Unparsable text gives Date(0), the smallest Date.
                    If Long.TryParse(Src, l) Then DstObj = New Date(l) Else DstObj = New Date(0)
                Case GetType(TimeSpan).Name
                    Dim l As Long = 0
                    ' Read as a tick count or as the clock-style text the writer produces. Other
                    ' text gives a zero TimeSpan.
                    Dim ts As TimeSpan
                    If Long.TryParse(Src, l) Then
                        DstObj = New TimeSpan(l)
                    ElseIf TimeSpan.TryParse(Src, System.Globalization.CultureInfo.InvariantCulture, ts) Then
                        DstObj = ts
                    Else
                        DstObj = New TimeSpan(0)
                    End If
                Case GetType(Char).Name
                    ' The character is rebuilt from its code, so 65 gives "A".
                    Dim tmp As Integer = CInt(myVal(Src, False) Mod Integer.MaxValue)
                    DstObj = ChrW(tmp)
                Case GetType(GraphicsPath).Name
                    Dim oList As New List(Of PointF)
                    ' Fields are taken in pairs, and each pair is rebuilt as "x;y" and read
                    ' through the PointF case. The text must hold an even number of fields, as
                    ' TypeToString writes it; otherwise index i + 1 runs past the end.
                    For i As Integer = 0 To Src.Split(";").Length - 1 Step 2
                        Dim pt As PointF = CType(StringToType(CStr(String.Concat(Src.Split(";")(i), ";", Src.Split(";")(i + 1))), New PointF), PointF)
                        oList.Add(pt)
                    Next
                    Dim gp As New GraphicsPath
                    ' The points are joined by straight segments in the order they were read.
                    gp.AddLines(oList.ToArray)
                    DstObj = gp
                Case Else
                    If TypeOf DstObj Is System.Collections.IList Then
                        Dim itmType As Type = System.ComponentModel.TypeDescriptor.GetReflectionType(DstObj)
                        ' Only the element types tested below are rebuilt, and any other list is
                        ' returned unchanged. Empty fields are dropped, which removes the one
                        ' after the writer's trailing bar.
                        If TypeOf DstObj Is List(Of Integer) Then
                            Dim oVal As New List(Of Integer)
                            Dim stmp As Integer
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                ' stmp serves as the type sample and also receives each parsed
                                ' item through ByRef copy-back.
                                StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                        If TypeOf DstObj Is List(Of System.Windows.Point) Then
                            Dim oVal As New List(Of System.Windows.Point)
                            Dim stmp As System.Windows.Point
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                ' Because stmp lives outside the loop, an item without a semicolon
                                ' leaves the previous point in place, and that point is added
                                ' again.
                                StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                        If TypeOf DstObj Is List(Of PointF) Then
                            Dim oVal As New List(Of PointF)
                            Dim stmp As PointF
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                        If TypeOf DstObj Is List(Of Single) Then
                            Dim oVal As New List(Of Single)
                            Dim stmp As Single
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                        If TypeOf DstObj Is List(Of Double) Then
                            Dim oVal As New List(Of Double)
                            Dim stmp As Double
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                        If TypeOf DstObj Is List(Of Rectangle) Then
                            Dim oVal As New List(Of Rectangle)
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                ' Here the sample is made fresh for each item, so an unreadable
                                ' item gives an empty Rectangle rather than the previous one.
                                Dim stmp As New Rectangle : StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                        If TypeOf DstObj Is List(Of RectangleF) Then
                            Dim oVal As New List(Of RectangleF)
                            Dim stmp As New RectangleF
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                        If TypeOf DstObj Is List(Of System.Windows.Size) Then
                            Dim oVal As New List(Of System.Windows.Size)
                            Dim stmp As System.Windows.Size
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                        If TypeOf DstObj Is List(Of SizeF) Then
                            Dim oVal As New List(Of SizeF)
                            Dim stmp As SizeF
                            For Each itm As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                StringToType(itm, stmp)
                                oVal.Add(stmp)
                            Next
                            DstObj = oVal
                        End If
                    ElseIf TypeOf DstObj Is System.Collections.IDictionary Then
                        If TypeOf DstObj Is Dictionary(Of String, Object) Then
                            Dim Lst As New Dictionary(Of String, Object)
                            If Src.Length > 0 Then
                                ' LMax is the last start index that still leaves a full key, type
                                ' and value triple. "a|System.Int32|5|" splits into four parts, so
                                ' LMax is 1 and only n = 0 runs.
                                Dim LMax As Integer = Src.Split("|").Length - 1 - 2
                                For n As Integer = 0 To LMax Step 3
                                    Dim Key As String = Src.Split("|")(n)
                                    Dim TypeStr As String = Src.Split("|")(n + 1)
                                    Dim Valu As String = Src.Split("|")(n + 2)
                                    Dim Itm As Object = Nothing
                                    ' Without an assembly qualifier, Type.GetType resolves only
                                    ' core-library and calling-assembly types, and entries whose
                                    ' type it cannot find are skipped.
                                    Dim tp As Type = Type.GetType(TypeStr)
                                    If tp IsNot Nothing Then
                                        If tp.IsEnum Then
                                            ' Enums are read as their underlying number, matching
                                            ' how TypeToString wrote them, and then converted back
                                            ' to the enum.
                                            Itm = System.Enum.ToObject(tp, StringToType(Valu, System.Enum.GetUnderlyingType(tp)))
                                        Else
                                            ' Itm starts as Nothing, so the value is read from its
                                            ' Type alone. List, dictionary, pen and brush values
                                            ' therefore come back as Nothing, though the key is
                                            ' still added.
                                            StringToType(Valu, Itm, tp)
                                        End If
                                        ' When a key repeats, the first entry read wins.
                                        If Not Lst.ContainsKey(Key) Then
                                            Lst.Add(Key, Itm)
                                        End If
                                    End If
                                Next
                            End If
                            DstObj = Lst
                        Else
                            ' Other dictionaries are replaced by the raw text.
                            DstObj = Src.ToString
                        End If
                    ElseIf TypeOf DstObj Is Pen Then
                        Dim Pn As Pen = New Pen(Color.Empty)
                        Dim c As Integer
                        ' The fields are argb, width and dash style, as TypeToString writes a pen,
                        ' so at least three are needed. c stays an Integer, so reusing it as the
                        ' sample for the dash style still selects the Integer case.
                        Pn.Color = Color.FromArgb(CInt(StringToType(Src.Split(";")(0), c)))
                        Dim w As Single : Pn.Width = CSng(StringToType(Src.Split(";")(1), w))
                        Pn.DashStyle = CInt(StringToType(Src.Split(";")(2), c))
                        DstObj = Pn
                    ElseIf TypeOf DstObj Is SolidBrush Then
                        Dim Pn As SolidBrush = New SolidBrush(Color.Empty)
                        Dim c As Integer : Pn.Color = Color.FromArgb(CInt(StringToType(Src, c)))
                        DstObj = Pn
                    Else
                        If DstObj.GetType.IsEnum Then
                            ' An enum sample is swapped for its underlying number and read again,
                            ' so the result is that number, not an enum value.
                            DstObj = Convert.ChangeType(DstObj, System.Enum.GetUnderlyingType(DstObj.GetType))
                            DstObj = StringToType(Src, DstObj)
                        Else
                            ' Types not handled above give Nothing.
                            DstObj = Nothing
                        End If
                    End If
            End Select
            ' The result is also left in DstObj, which the ByRef overload passes back to its
            ' caller.
            Return DstObj
        End Function

    End Module

End Namespace
