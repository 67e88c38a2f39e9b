''' <summary>
''' Holds one queued message as raw bytes, together with the encoding that turns them into text, its
''' direction and its creation time. ToString writes ENC, DIR and DATA fields that
''' FromString(String) parses back, and the equality operators compare that text form plus the byte
''' length. Selection changes raise SelectionChanged, and OnSelectionChanged can be wired to another
''' item's event to mirror its state.
''' </summary>
Public Class clsQueueItem

    Public Shared Operator <>(obj1 As clsQueueItem, obj2 As clsQueueItem) As Boolean
        Return Not obj1 = obj2
    End Operator

    Public Shared Operator =(obj1 As clsQueueItem, obj2 As clsQueueItem) As Boolean
        ' Two items are equal when neither is Nothing, their ToString texts match, and their
        ' Values are either both Nothing or of the same length. Bytes are not compared one by one,
        ' and Nothing equals nothing, not even Nothing.
        Dim RetVal As Boolean = False

        If obj1 IsNot Nothing And obj2 IsNot Nothing Then

            If obj1.ToString = obj2.ToString Then

                If obj1.Value Is Nothing And obj2.Value Is Nothing Then
                    RetVal = True
                ElseIf obj1.Value IsNot Nothing AndAlso obj2.Value IsNot Nothing Then
                    If obj1.Value.Length = obj2.Value.Length Then
                        RetVal = True
                    End If
                End If

            End If

        End If

        Return RetVal
    End Operator

    Public Sub New()

    End Sub

    Public DateOfEntry As Date = Date.Now
    Public Event SelectionChanged(sender As clsQueueItem, NewIsSelected As Boolean)

    Public Property Value As Byte()
    Public Direction As InOutEnum
    Private _Encoding As System.Text.Encoding = System.Text.Encoding.Unicode

    Public Property Encoding As System.Text.Encoding
        Get
            ' A Nothing encoding is replaced by Unicode on read, so Text and ToString always have
            ' one to use.
            If _Encoding Is Nothing Then _Encoding = System.Text.Encoding.Unicode
            Return _Encoding
        End Get
        Set(value As System.Text.Encoding)
            If _Encoding Is value Then Exit Property

            _Encoding = value
        End Set
    End Property

    Public ReadOnly Property Text As String
        Get
            ' Returns empty text both when there are no bytes and when decoding throws.
            If Me.Value Is Nothing Then Return ""
            Dim RetVal As String
            Try
                RetVal = Encoding.GetString(Me.Value)
            Catch ex As Exception
                RetVal = ""
            End Try

            Return RetVal
        End Get
    End Property

    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If _IsSelected = value Then Exit Property
            _IsSelected = value

            RaiseEvent SelectionChanged(Me, _IsSelected)
        End Set
    End Property

    ''' <summary>
    ''' Meant as a handler for another item's SelectionChanged. The IsSelected setter raises this
    ''' item's own event only when its value changes, so two items linked both ways do not loop.
    ''' </summary>
    Public Sub OnSelectionChanged(sender As clsQueueItem, NewIsSelected As Boolean)
        If NewIsSelected = IsSelected Then Exit Sub

        IsSelected = NewIsSelected

    End Sub

	Public Sub FromString(ToStringText As String)
        ' Parses ToString output, e.g. "ENC=1200, DIR=1, DATA=a,b" gives code page 1200, direction
        ' 1 and data "a,b". DATA takes the rest of the text, so commas in the data survive, and a
        ' non-numeric ENC or DIR makes CInt throw.
        Dim Enc As String = SELREREX.String.modString.ExtractStringFromString(ToStringText, 0, "ENC=", ",")
        Dim Dir As String = SELREREX.String.modString.ExtractStringFromString(ToStringText, 0, "DIR=", ",")
        Dim Dat As String = ToStringText.Substring(ToStringText.IndexOf("DATA=") + "DATA=".Length)

        Encoding = System.Text.Encoding.GetEncoding(CInt(Enc))
        FromString(Dat, Encoding)

        ' This must come after the FromString call, which resets Direction to ToDevice.
        Direction = CType(CInt(Dir), InOutEnum)
    End Sub

    Public Sub FromString(text As String, Enc As System.Text.Encoding)
        ' A Nothing encoding falls back to ASCII here, unlike the Unicode default of the property.
        If Enc Is Nothing Then Enc = System.Text.Encoding.ASCII
        Encoding = Enc


        Direction = InOutEnum.ToDevice
        If text Is Nothing Then
            text = String.Empty
        End If
        Me.Value = Encoding.GetBytes(text)
    End Sub

    Public Function Clone() As clsQueueItem
        Dim RetVal As New clsQueueItem
        RetVal.Encoding = Encoding
        RetVal.Direction = Direction
        RetVal.DateOfEntry = DateOfEntry
        ' Array.Clone gives the copy its own byte array. Setting IsSelected on the new item raises
        ' SelectionChanged, which has no subscribers yet.
        If Value IsNot Nothing Then RetVal.Value = Value.Clone
        RetVal.IsSelected = IsSelected
        Return RetVal

    End Function

    Public Overrides Function ToString() As String
        Return "ENC=" & Encoding.CodePage & ", DIR=" & Direction & ", DATA=" & Me.Text
    End Function
End Class
