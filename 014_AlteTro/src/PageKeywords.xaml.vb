' Hosts a list of keyword plugins, each an IKeyword control in List1, and fans terminal traffic
' out to them. Device data goes to every active item, while user data is parsed by active items in
' list order, each given its own list index. When an item raises Parsed, uc_Parsed hands the queue
' to the items after it and, if the end of the list is reached with data left, raises
' SendToDevice. Every item in List1 must implement IKeyword, since each loop casts to it.
Imports System.Linq
Imports Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

''' <summary>
''' Interaction logic for PageKeywords.xaml
''' </summary>

Partial Public Class PageKeywords

    Implements ITerminalDsp

    Public Property Encoding As Text.Encoding Implements ITerminalDsp.Encoding
  
    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice
    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser
    Public Property PluginIndex As Integer Implements ITerminalDsp.PluginIndex

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        TitleItem.chkActive.Visibility = Windows.Visibility.Collapsed
        ' Items declared in the XAML are hooked here and items added later are hooked by
        ' AddPlugin, so each item gets one Parsed handler.
        For Each uc As IKeyword In List1.Items
            AddHandler uc.Parsed, AddressOf uc_Parsed
        Next

    End Sub

    Public Sub AddPlugin(item As ucKeyword)
        List1.Items.Add(item)
        AddHandler item.Parsed, AddressOf uc_Parsed
    End Sub


    Public Sub AddPlugin(item As IKeyword)
        List1.Items.Add(item)
        AddHandler item.Parsed, AddressOf uc_Parsed
    End Sub

    Public ReadOnly Property Icon As System.Windows.Media.ImageSource Implements ITerminalDsp.Icon
        Get
            ' A new BitmapImage is built on each read.
            Dim uriSource As Uri = TB.Web.WPF.modWeb.GetNavigationUri("/Images/Keywords.png")
            Return New System.Windows.Media.Imaging.BitmapImage(uriSource)
        End Get
    End Property

    Public ReadOnly Property PublicToolbar As TabItem Implements ITerminalDsp.PublicToolbar
        Get
            ' No toolbar tab is offered.
            Return Nothing
        End Get
    End Property

    Public Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo
    Public Sub Clear() Implements ITerminalDsp.Clear

        For i = 0 To List1.Items.Count - 1
            Dim uc = List1.Items.Item(i)
            CType(uc, IKeyword).Clear()
        Next
    End Sub

    
    Public ReadOnly Property Grid As Grid Implements ITerminalDsp.Grid
        Get
            Return ShareGrid
        End Get
    End Property


    Public ReadOnly Property PluginTitle() As String Implements ITerminalDsp.PluginTitle
        Get
            Return "Keywords"
        End Get
    End Property

    Public Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
        For i = 0 To List1.Items.Count - 1
            Dim uc = CType(List1.Items.Item(i), IKeyword)
            ' Inactive items get no device data.
            If uc.Active Then
                uc.DataReceivedFromDevice(sender, datas)
            End If
        Next
    End Sub

    Public Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
        Dim t0 = Date.Now

        Dim bAnyItemFound As Boolean
        
        Dim uc As IKeyword
        Dim i As Integer
        Dim bParsed As Boolean
        Do
            bAnyItemFound = False
            Do While i <= List1.Items.Count - 1
                uc = CType(List1.Items.Item(i), IKeyword)
                If uc.Active Then
                    ' The item's own index is passed so that uc_Parsed, if raised, resumes at the
                    ' item after it; bAnyItemFound becomes True once any item reports a parse.
                    uc.Parse(datas, i, bParsed)
                    bAnyItemFound = bAnyItemFound Or bParsed
                End If
                i += 1
            Loop
        Loop Until bAnyItemFound = False


    End Sub


    Private Sub uc_Parsed(sender As Object, datas As clsQueueItems, ListIndex As Integer)
        Dim bAnyItemFound = False
        Do
            ' Starts after the raising item and stops once the queue is empty or the list ends.
            ' With three items and a raise from index 1, index 2 parses, then ListIndex becomes 3
            ' and the loop exits.
            ListIndex += 1
            If datas.Count = 0 Then Exit Do
            If ListIndex > List1.Items.Count - 1 Then Exit Do
            With CType(List1.Items.Item(ListIndex + 0), IKeyword)
                If .Active Then .Parse(datas, ListIndex + 0, bAnyItemFound)
            End With

        Loop

        ' Data reaches the device only when every later item has run. In the example ListIndex 3
        ' equals Count, so any data left is sent, while a queue emptied earlier exits the loop
        ' with nothing sent.
        If ListIndex = List1.Items.Count AndAlso datas.Count > 0 Then RaiseEvent SendToDevice(Me, datas)

    End Sub

    Public Sub LoadSetting(fi As System.IO.FileInfo) Implements ITerminalDsp.LoadSetting
        For Each uc As IKeyword In List1.Items
            uc.LoadSetting(fi)
        Next
    End Sub

    Public Sub SaveSetting(fi As System.IO.FileInfo) Implements ITerminalDsp.SaveSetting
        For Each uc As IKeyword In List1.Items
            uc.SaveSetting(fi)
        Next
    End Sub

  
    Private Sub List1_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles List1.SizeChanged

        Try
            For i = 0 To List1.Items.Count - 1
                With CType(List1.Items.Item(i), FrameworkElement)
                    If List1.RenderSize.Width > 0 Then
                        ' Leaves 30 units of the list's width free; before layout gives a width,
                        ' NaN lets each item size itself.
                        .Width = List1.RenderSize.Width - 30
                    Else
                        .Width = Double.NaN
                    End If
                End With
            Next
        Catch ex As Exception

        End Try

    End Sub

  
End Class
