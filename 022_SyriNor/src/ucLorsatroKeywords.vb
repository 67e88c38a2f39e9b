' Keeps a list of keyword descriptions for a device. The list is filled from an XML file, or from
' a "KEYWORDS=" line the device sends. When the list changes it is saved back and echoed as a text
' listing inside the control. Parse walks outgoing queue items and replaces each placeholder
' between KeyStart and KeyEnd with the matching keyword's value. A CustomCode keyword instead
' splits the item into text, raw bytes and text. DeviceValues is the shared state, so it must be
' loaded (LoadKeywords, NewOld or a received keyword line) before Parse can substitute anything
' but bare key names.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports AlteTro
Imports SyriNor.TB.String
Imports SyriNor.TB.Math
Imports SyriNor.TB.FileSystem

Public Class ucLorsatroKeywords
    Inherits ucLorsatroKeyword

    ''' <summary>
    ''' This is the default file used by the parameterless LoadKeywords and SaveKeywords overloads.
    ''' </summary>
    Private fiKeyWords As New FileInfo(MAINInterface.clsHelper.SysFolder & "com\Lorsatro_keywords.xml")
    Public Event ValueDescriptionChanged()
    ''' <summary>
    ''' The collection is created on first access, so it is never Nothing. LoadKeywords clears it
    ''' before each load.
    ''' </summary>
    Private _DeviceValues As ObservableCollection(Of ValueDescription)
    Public ReadOnly Property DeviceValues As ObservableCollection(Of ValueDescription)
        Get
            If _DeviceValues Is Nothing Then
                _DeviceValues = New ObservableCollection(Of ValueDescription)
            End If
            Return _DeviceValues
        End Get
    End Property
    Private Delegate Sub NoArgDelegate()
    ''' <summary>
    ''' This delegate matches SaveKeywords(fi, OnlyUpdateGui), so a call from another thread can be
    ''' re-posted to the control's dispatcher.
    ''' </summary>
    Private Delegate Sub BooleanFiArgDelegate(fi As FileInfo, value As Boolean)

    Public Overrides Sub DataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems)
        Dim colItems As New List(Of clsQueueItem)
        colItems = datas.GetAllItems(AlteTro.InOutEnum.Input, False)
        ' Keyword lines are only scanned when the incoming batch holds fewer than three items. The
        ' base handler still runs for every batch.
        If datas.Count < 3 Then
            For Each strLine As clsQueueItem In colItems
                ' For example, "KEYWORDS=WHITE_AMP[%],LUMI_ACTIVE[0],;" splits into
                ' "WHITE_AMP[%]", "LUMI_ACTIVE[0]" and ";". The final ";" has no "[" and no four
                ' ";" fields, so AddValue ignores it.
                If strLine.Text.StartsWith("KEYWORDS=") And strLine.Text.EndsWith(",;") Then
                    Dim strKeywords As String = strLine.Text
                    strKeywords = strKeywords.Substring(strKeywords.IndexOf("KEYWORDS=") + "KEYWORDS=".Length)
                    For Each strKeyword As String In strKeywords.Split(",")
                        AddValue(strKeyword)
                    Next
                    RaiseEvent ValueDescriptionChanged()
                    ' Every accepted line is saved and re-listed immediately, including keywords
                    ' merged into existing entries.
                    SaveKeywords()
                End If
            Next
        End If
        MyBase.DataReceivedFromDevice(sender, datas)

    End Sub
    Public Overrides Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean)
        Dim colItems As New List(Of clsQueueItem)
        ' The output items are collected here, possibly rewritten or split, and appended back to
        ' datas after the loop.
        colItems = datas.GetAllItems(AlteTro.InOutEnum.Output, True)
        Dim index As Integer = 0
        ' The loop uses an index rather than For Each because a CustomCode keyword replaces the
        ' current item with three. The loop then moves on to the inserted items, and placeholders
        ' after the split are handled when the third item is reached.
        Do While index <= colItems.Count - 1
            Dim ItemsHaveBeenInserted As Boolean = False
            Dim strCommand As clsQueueItem = colItems.Item(index)
            Dim strCommandPart As String = strCommand.Text
            If strCommandPart.Contains(KeyStart) Then

                ' Each pass replaces the first remaining placeholder in strCommandPart. The
                ' loop stops when extraction yields no key. Each item is searched from its start.
                Dim KeyIndex As Integer = 0
                Do
                    Dim MsgTitle As String = modString.ExtractStringFromString(strCommandPart, KeyIndex, KeyStart, KeyEnd, True)
                    If KeyIndex < 0 Or String.IsNullOrEmpty(MsgTitle) Then Exit Do

                    ' The placeholder position is recomputed case-insensitively as the first
                    ' KeyStart and the first KeyEnd after it. This works because placeholders
                    ' earlier in the text have already been replaced.
                    Dim StartIndexKey As Integer = strCommandPart.ToLower.IndexOf(KeyStart.ToLower)
                    Dim EndIndexKey As Integer = strCommandPart.ToLower.IndexOf(KeyEnd.ToLower, StartIndexKey + 1)
                    ' If no entry has this key, MsgTitle stays as the key text itself. For
                    ' example, "A[FS=FOO]B" becomes "AFOOB".
                    Dim MsgTitle0 As String = MsgTitle
                    For Each DeviceValue In DeviceValues
                        If DeviceValue.Key = MsgTitle Then
                            If DeviceValue.Interpreter = AlteTro.ValueDescription.InterpreterEnum.FloatTooth_MACAddress Then
                                ' Numeric keywords are formatted with their FormatString. An entry
                                ' made from "WHITE_AMP[%]" has an empty format, so with Value 50
                                ' the text "A[FS=WHITE_AMP]B" becomes "A50B".
                                MsgTitle = DeviceValue.Value.ToString(DeviceValue.FormatString)
                            ElseIf DeviceValue.Interpreter = AlteTro.ValueDescription.InterpreterEnum.AlphanumericText Then
                                MsgTitle = DeviceValue.ValueAsString
                            ElseIf DeviceValue.Interpreter = AlteTro.ValueDescription.InterpreterEnum.DecimalHex Then

                                Dim bytData() As Byte = modMath.HexToByte(DeviceValue.ValueAsString, "-")
                                If bytData IsNot Nothing Then
                                    ' After reversing, only the first byte is kept, so a single
                                    ' ASCII character replaces the placeholder. For example,
                                    ' parsed bytes {0x41, 0x42} reverse to {0x42, 0x41} and give
                                    ' "B".
                                    Array.Reverse(bytData)
                                    ReDim Preserve bytData(0)
                                    MsgTitle = Encoding.ASCII.GetString(bytData)
                                End If
                            ElseIf DeviceValue.Interpreter = AlteTro.ValueDescription.InterpreterEnum.CustomCode Then

                                ' The item is split into three: the text before the placeholder,
                                ' the keyword's bytes parsed from hex, and the text after it. All
                                ' three keep the original encoding except the byte part.
                                Dim newItem1 As New clsQueueItem
                                newItem1.FromString(strCommandPart.Substring(0, StartIndexKey), strCommand.Encoding)

                                Dim newItem2 As New clsQueueItem
                                newItem2.Encoding = Encoding.ASCII
                                newItem2.Value = modMath.HexToByte(DeviceValue.ValueAsString)

                                Dim newItem3 As New clsQueueItem
                                newItem3.FromString(strCommandPart.Substring(EndIndexKey + KeyEnd.Length), strCommand.Encoding)

                                colItems.RemoveAt(index)
                                colItems.Insert(index + 0, newItem1)
                                colItems.Insert(index + 1, newItem2)
                                colItems.Insert(index + 2, newItem3)
                                ItemsHaveBeenInserted = True
                                AnyItemsFound = True
                                ' This leaves the placeholder loop for this item. The flag stops
                                ' the old item from being rewritten, because it has already been
                                ' removed from colItems.
                                Exit Do

                            Else
                                MsgTitle = DeviceValue.Value.ToString
                            End If
                        End If
                    Next
                    strCommandPart = strCommandPart.Substring(0, StartIndexKey) & MsgTitle & strCommandPart.Substring(EndIndexKey + KeyEnd.Length)
                    ' The next extraction starts where the replaced placeholder began, so the
                    ' shortened string is searched from that point.
                    KeyIndex = StartIndexKey
                    AnyItemsFound = True

                Loop
                ' An unsplit item gets the fully substituted text written back into it.
                If Not ItemsHaveBeenInserted Then
                    strCommand.FromString(strCommandPart, strCommand.Encoding)
                End If
            End If
            index += 1

        Loop
        datas.AddRange(colItems.ToArray)
    End Sub
    ''' <summary>
    ''' This is a linear search that returns the first entry whose Key matches exactly, or Nothing
    ''' if none does.
    ''' </summary>
    Private Function GetItem(Key As String) As ValueDescription
        For A As Integer = 0 To DeviceValues.Count - 1
            Dim vd As ValueDescription = DeviceValues(A)
            If vd.Key = Key Then Return vd
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a default entry. The Title is kept as given, and the Key is that title after
    ''' TrimToChars with letters and digits, as keys read from the file.
    ''' </summary>
    Private Function DefaultValueDescription(Title As String) As ValueDescription
        ' Because ShowInorderList starts empty here, none of the branches below apply. The result
        ' has Direction Inputonly, an empty FormatString and zero limits. AddValue applies the
        ' bracket format afterwards.
        Dim Description As New ValueDescription
        Dim ShowInorderList As String = ""
        Description.Key = modString.TrimToChars(Title, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789".ToCharArray)
        Description.Title = Title
        Dim InOutDirection As ValueDescription.DirectionEnum = ValueDescription.DirectionEnum.Inputonly
        If ShowInorderList.Contains("?") Then
            InOutDirection = ValueDescription.DirectionEnum.InputOutput
            ShowInorderList = ShowInorderList.Replace("?", "")
            Description.MinimumValue = 0
            Description.MaximumValue = 1
        ElseIf ShowInorderList.Contains("%") Then
            Description.MinimumValue = 0
            Description.MaximumValue = 100
            ShowInorderList = ShowInorderList.Replace("%", "")
        ElseIf ShowInorderList.Contains("H") Then
            Description.MinimumValue = 0
            Description.MaximumValue = 255
            ShowInorderList = ShowInorderList.Replace("H", "")
        ElseIf ShowInorderList.Contains("list") Then
            Description.ValueAsString = ""
            Description.MinimumValue = 0
            Description.MaximumValue = 1
        End If
        Description.Direction = InOutDirection
        Description.FormatString = ShowInorderList
        Return Description
    End Function
    ''' <summary>
    ''' Accepts two forms. The first is "NAME[fmt]", for example "WHITE_AMP[%]". The second is
    ''' "ValueDescription;NAME;Property;Value", for example
    ''' "ValueDescription;WHITE_AMP;MaximumValue;100". Anything else is ignored. A key already in
    ''' DeviceValues is merged rather than duplicated.
    ''' </summary>
    Private Sub AddValue(Item As String)

        Dim Description As New ValueDescription
        Dim Value As String = Item
        Dim ShowInorderList As String = ""
        Dim ok As Boolean
        If Value.Contains("[") Then

            Dim index As Integer
            ShowInorderList = modString.ExtractStringFromString(Value, index, "[", "]")
            ' The name is the text before "[" (index has moved past "]").
            If index > 0 Then Value = Value.Substring(0, Value.IndexOf("["))
            Description = DefaultValueDescription(Value)

            ' "?" keeps the defaults. A format containing "0", such as "[0]", becomes the
            ' FormatString. "%" sets a range of 0 to 100. Both of those select the
            ' FloatTooth_MACAddress interpreter.
            If ShowInorderList = "?" Then
            ElseIf ShowInorderList.Contains("0") Then
                Description.FormatString = ShowInorderList
                Description.Interpreter = AlteTro.ValueDescription.InterpreterEnum.FloatTooth_MACAddress
            ElseIf ShowInorderList.Contains("%") Then
                Description.MinimumValue = 0
                Description.MaximumValue = 100
                Description.Interpreter = AlteTro.ValueDescription.InterpreterEnum.FloatTooth_MACAddress
            End If
            ok = True
        ElseIf Item.Split(";").Length = 4 Then
            If Item.Contains(";") Then
                If Item.Split(";")(0) = "ValueDescription" Then
                    Value = Item.Split(";")(1)
                    Description.Key = modString.TrimToChars(Value, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789".ToCharArray)
                    Dim PropertyTitel As String = Item.Split(";")(2)
                    Dim PropertyValue As String = Item.Split(";")(3)
                    ' Exactly one property, named by the third field, is set by reflection.
                    ' Doubles and enums are parsed through modMath.myVal, strings are set as
                    ' given, and other property types are left untouched.
                    For Each key In Description.GetType.GetProperties
                        If key.Name = PropertyTitel Then
                            If key.PropertyType Is GetType(Double) Then
                                key.SetValue(Description, CDbl(modMath.myVal(PropertyValue, True)), Nothing)
                            ElseIf key.PropertyType.IsEnum Then
                                key.SetValue(Description, CInt(modMath.myVal(PropertyValue, True)), Nothing)
                            ElseIf key.PropertyType Is GetType(Type) Then
                            Else
                                If key.PropertyType Is GetType(String) Then
                                    key.SetValue(Description, PropertyValue, Nothing)
                                Else
                                    Dim x As String = ""
                                End If
                            End If
                        End If
                    Next

                    ok = True
                End If
            End If
        End If
        ' When merging, an existing entry keeps every non-empty string and non-zero number. Only
        ' blanks and zeros are filled from the new description. So several four-field lines for
        ' one key build up one entry, and a field set to 0 earlier can still be filled by a later
        ' line.
        If ok Then
            Dim sMyVD As ValueDescription = GetItem(Description.Key)
            If sMyVD IsNot Nothing Then

                If String.IsNullOrEmpty(sMyVD.Key) Then sMyVD.Key = Description.Key
                If String.IsNullOrEmpty(sMyVD.Title) Then sMyVD.Title = Description.Title
                If String.IsNullOrEmpty(sMyVD.Description) Then sMyVD.Description = Description.Description
                If String.IsNullOrEmpty(sMyVD.ValueAsString) Then sMyVD.ValueAsString = Description.ValueAsString
                If String.IsNullOrEmpty(sMyVD.DefaultAsString) Then sMyVD.DefaultAsString = Description.DefaultAsString
                If sMyVD.Interpreter = 0 Then sMyVD.Interpreter = Description.Interpreter
                If sMyVD.Value = 0 Then sMyVD.Value = Description.Value
                If sMyVD.DefaultValue = 0 Then sMyVD.DefaultValue = Description.DefaultValue
                If sMyVD.MinimumValue = 0 Then sMyVD.MinimumValue = Description.MinimumValue
                If sMyVD.MaximumValue = 0 Then sMyVD.MaximumValue = Description.MaximumValue
                If String.IsNullOrEmpty(sMyVD.FormatString) Then sMyVD.FormatString = Description.FormatString
                If sMyVD.Direction = 0 Then sMyVD.Direction = Description.Direction
            Else
                DeviceValues.Add(Description)
            End If
        End If
    End Sub

    Public Function LoadKeywords() As Boolean
        Return LoadKeywords(fiKeyWords)
    End Function
    ''' <summary>
    ''' Returns True when the XML file yields at least one tag string, even if AddValue ignores it.
    ''' When nothing was added, "DUMMY_ACTIVE[0]" is inserted, so the list is never empty after a
    ''' load.
    ''' </summary>
    Public Function LoadKeywords(fi As FileInfo) As Boolean
        Dim Return_Value = False
        DeviceValues.Clear()
        If fi IsNot Nothing AndAlso fi.Exists Then

            Dim xml As New clsXmlBuilder
            Dim strTagTitle As List(Of String)
            strTagTitle = xml.GetFullFile(fi.FullName)

            For Each Tagtitle In strTagTitle
                AddValue(Tagtitle)
                Return_Value = True
            Next

        End If
        If DeviceValues.Count = 0 Then AddValue("DUMMY_ACTIVE[0]")
        Return Return_Value
    End Function

    ''' <summary>
    ''' If loading returns False, the dummy entry is already present, so the list ends with five
    ''' entries: DUMMY_ACTIVE plus these four. The result is then written back to the default file.
    ''' </summary>
    Public Sub NewOld()
        If LoadKeywords(fiKeyWords) Then
        Else
            AddValue("WHITE_ACTIVE[0]")
            AddValue("WHITE_AMP[%]")
            AddValue("LUMI_ACTIVE[0]")
            AddValue("LUMI_AMP[%]")
        End If
        SaveKeywords()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.Title = "F-SCAN"
        Me.Description = "Remote control an F-SCAN device"
        Me.Example = "[FS=FREQUENCY]"
        ' Parse looks for text between these markers, for example "[FS=FREQUENCY]". The
        ' constructor does not load any keywords.
        Me.KeyStart = "[FS="
        Me.KeyEnd = "]"
        Me.Active = True
    End Sub
    ''' <summary>
    ''' Wraps the text as a single ASCII input item and sends it through DataReceivedFromDevice. A
    ''' batch of one always passes the fewer-than-three guard.
    ''' </summary>
    Public Sub SimulateDataReceivedFromDevice(value As String)

        Dim qi As New clsQueueItem
        qi.FromString(value, Encoding.ASCII)
        qi.Direction = AlteTro.InOutEnum.Input
        Dim qiItems As New clsQueueItems
        qiItems.Add(qi)
        DataReceivedFromDevice(Me, qiItems)
    End Sub

#Region "COMMAND File"

    Public Sub SaveKeywords(ByVal fi As FileInfo)
        SaveKeywords(fi, False)
    End Sub
    Public Sub SaveKeywords()

        SaveKeywords(fiKeyWords, False)
    End Sub

    ''' <summary>
    ''' When called off the UI thread, the call is re-posted with BeginInvoke and returns before
    ''' anything is saved.
    ''' </summary>
    Public Sub SaveKeywords(fi As FileInfo, OnlyUpdateGui As Boolean)
        If Not Me.Dispatcher.CheckAccess() Then
            Dim d As New BooleanFiArgDelegate(AddressOf SaveKeywords)
            Me.Dispatcher.BeginInvoke(d, New Object() {fi, OnlyUpdateGui})
        Else

            Dim Documentation As New StringBuilder

            Documentation.AppendLine("Keyword list")
            Documentation.AppendLine("*****************")
            Documentation.AppendLine()
            For Each strTag As ValueDescription In DeviceValues
                ' This builds the suffix shown in the listing. FloatTooth_MACAddress shows its
                ' format, such as "[0]". A 0 to 100 range replaces it with "[%]". InputOutput,
                ' Function and DecimalHex then insert "?", "#" or "H" before "]", giving for
                ' example "[%?]".
                Dim strFormat As String = "[]"
                If strTag.Interpreter = AlteTro.ValueDescription.InterpreterEnum.FloatTooth_MACAddress Then strFormat = "[" & strTag.FormatString & "]"
                If strTag.MinimumValue = 0 And strTag.MaximumValue = 100 Then strFormat = "[%]"
                If strTag.Direction = ValueDescription.DirectionEnum.InputOutput Then strFormat = strFormat.Replace("]", "?]")
                If strTag.Direction = ValueDescription.DirectionEnum.Function Then strFormat = strFormat.Replace("]", "#]")
                If strTag.Interpreter = AlteTro.ValueDescription.InterpreterEnum.DecimalHex Then strFormat = strFormat.Replace("]", "H]")

                Documentation.AppendLine("Command: " & strTag.Key & strFormat & " (" & strTag.Description & ")")

                ' The folder is created and each entry saved to the same file under its own key.
                ' With OnlyUpdateGui set, only the listing is refreshed. An empty list creates
                ' nothing but still shows the header and footer.
                modFileSystem.CreateDirectories(fi.Directory)
                If Not OnlyUpdateGui Then strTag.Save(fi, strTag.Key)
            Next
            Documentation.AppendLine()
            Documentation.AppendLine("*****************")
            Documentation.AppendLine("Keyword list end")
            ' A grid named gdList found among LayoutRoot's children is removed before the new one is added.
            Dim gdList As Grid = LayoutRoot.Children.OfType(Of Grid)().FirstOrDefault(Function(g) g.Name = "gdList")
            If gdList IsNot Nothing Then
                LayoutRoot.Children.Remove(gdList)
            End If
            ' The listing is shown in row 1 across all columns, in a fixed-width font, and capped
            ' at 100 pixels high with a scrollbar.
            gdList = New Grid
            Grid.SetColumnSpan(gdList, 99)
            Grid.SetRow(gdList, 1)
            Dim txt As New TextBox
            txt.MaxHeight = 100
            txt.FontFamily = New FontFamily("Courier New")
            txt.VerticalScrollBarVisibility = ScrollBarVisibility.Visible
            gdList.Children.Add(txt)
            txt.Text = Documentation.ToString
            gdList.Margin = New Thickness(12)
            gdList.Name = "gdList"
            LayoutRoot.Children.Add(gdList)

        End If
    End Sub
#End Region

End Class
