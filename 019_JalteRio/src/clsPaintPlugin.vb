' Models one plugin node on a drawing surface: a plugin reference plus its position, square
' outline path, colors, title and description, and the property-grid data an editor reads through
' ICustomPropertyGrid. The constructor builds a default 14-unit square centered on the origin.
' Assigning Plugin ties the node's RecommendedGuid and the plugin's Guid together. Public
' properties live in a dictionary whose key enumeration order serves as the index space, so
' GetPropertyNameFromIndex and GetIndexFromKey translate between names and positions in that same
' order. Clone makes a new node that shares the same plugin, path, brush and public-property
' dictionary.
Imports JalteRio.TB.Controls

''' <summary>
''' Main paint object for each plugin
''' </summary>
''' <remarks></remarks>
Public Class clsPaintPlugin
    Implements TB.Controls.ICustomPropertyGrid

#Region "ICustomPropertyGrid"
    ''' <summary>
    ''' Starts non-null and stays so, because the PrivateProperties setter ignores Nothing.
    ''' </summary>
    Private _PrivateProperties As New clsPropertyBoxPropertyList
    ''' <summary>
    ''' May be Nothing; the index helpers below check for that and return an empty name or -1.
    ''' </summary>
    Private _PublicProperties As Dictionary(Of String, Object)
    Public Property PublicProperties As Dictionary(Of String, Object) Implements TB.Controls.ICustomPropertyGrid.PublicProperties
        Get
            Return _PublicProperties
        End Get
        Set(value As Dictionary(Of String, Object))
            _PublicProperties = value
        End Set
    End Property

    Private _SelectedProperty As String
    Public Property SelectedPublicProperty As String Implements TB.Controls.ICustomPropertyGrid.SelectedPublicProperty
        Get
            Return _SelectedProperty
        End Get
        Set(value As String)
            _SelectedProperty = value
        End Set
    End Property

    Private _SelectedPropertyValue As Object
    Public Property SelectedPublicPropertyValue As Object Implements TB.Controls.ICustomPropertyGrid.SelectedPublicPropertyValue
        Get
            Return _SelectedPropertyValue
        End Get

        Set(ByVal value As Object)
            _SelectedPropertyValue = value
        End Set
    End Property
#End Region
#Region "Properties"
    ''' <summary>
    ''' These backing fields are public, so writing _Size directly skips the minimum of 1 that the
    ''' Size setter enforces.
    ''' </summary>
    Public _Size As Single
    Public _Path As Drawing2D.GraphicsPath
    Public _BorderColor As Color
    Public _FillColor As Brush
    Public _Description As String
    Public _Position As PointF
    Public _Title As String
    Public _PluginClassName As String
    Public _RecommendedGuid As String
    Private _Plugin As MAINInterface.TB.Projects.PluginManager.IBase

    Public Property Size As Single
        Get
            Return _Size
        End Get
        Set(value As Single)
            _Size = value
            ' Clamps to at least 1, so 0 or -5 become 1.
            _Size = Math.Max(1, _Size)
        End Set
    End Property

    Public Property Path As Drawing2D.GraphicsPath
        Get
            Return _Path
        End Get
        Set(value As Drawing2D.GraphicsPath)
            _Path = value
        End Set
    End Property

    Public Property BorderColor As Color
        Get
            Return _BorderColor
        End Get
        Set(value As Color)
            _BorderColor = value
        End Set
    End Property

    Public Property FillColor As Brush
        Get
            Return _FillColor
        End Get
        Set(value As Brush)
            _FillColor = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Public Property Position As PointF
        Get
            Return _Position
        End Get
        Set(value As PointF)
            _Position = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    ''' <summary>
    ''' The name the node is shown under: its Title, else its plugin class name. A function, so
    ''' the .pip file does not save it as a node property.
    ''' </summary>
    Public Function ShowTitle() As String
        If String.IsNullOrEmpty(_Title) Then Return PluginClassName
        Return _Title
    End Function

    Public Property PluginClassName As String
        Get
            ' Nothing is replaced with an empty string on first read, so this getter never returns
            ' Nothing.
            If _PluginClassName Is Nothing Then
                _PluginClassName = String.Empty
            End If
            Return _PluginClassName
        End Get
        Set(value As String)
            _PluginClassName = value
        End Set
    End Property

    Public Property RecommendedGuid As String
        Get
            ' Same lazy replacement as PluginClassName; the Plugin setter treats an empty value as
            ' no Guid chosen yet.
            If _RecommendedGuid Is Nothing Then
                _RecommendedGuid = String.Empty
            End If
            Return _RecommendedGuid
        End Get
        Set(value As String)
            _RecommendedGuid = value
        End Set
    End Property

    Public Property Plugin As MAINInterface.TB.Projects.PluginManager.IBase
        Get
            Return _Plugin
        End Get
        Set(ByVal value As MAINInterface.TB.Projects.PluginManager.IBase)
            _Plugin = value

            ' Synchronises identities: a non-empty RecommendedGuid overwrites the plugin's Guid,
            ' otherwise the node adopts the plugin's current Guid. Setting Nothing leaves
            ' RecommendedGuid unchanged.
            If Plugin IsNot Nothing Then
                If Not String.IsNullOrEmpty(RecommendedGuid) Then
                    Plugin.Guid = RecommendedGuid
                Else
                    RecommendedGuid = Plugin.Guid
                End If
            End If
        End Set
    End Property
#End Region

#Region "Functions"

    Public Function Clone() As Object
        ' Point.Ceiling rounds each coordinate up, so a node at (2.3, -1.7) is cloned at (3, -1).
        ' The constructor assigns the same plugin instance, so the clone first adopts that
        ' plugin's Guid before the lines below overwrite its fields.
        Dim PaintProp As New clsPaintPlugin(_Plugin, Point.Ceiling(_Position))
        PaintProp.Title = _Title
        PaintProp.Size = _Size
        PaintProp.Path = _Path
        PaintProp.Description = _Description
        PaintProp.FillColor = _FillColor
        PaintProp.BorderColor = _BorderColor
        ' Assigned after construction, so it only changes the clone's stored value; the shared
        ' plugin's Guid is not rewritten by this line.
        PaintProp.RecommendedGuid = _RecommendedGuid
        PaintProp.SelectedPublicProperty = _SelectedProperty
        ' The dictionary reference is shared, so editing a public property through the clone also
        ' changes it on the original.
        PaintProp.PublicProperties = Me.PublicProperties

        Return PaintProp
    End Function

    Public Sub New(Plugin As MAINInterface.TB.Projects.PluginManager.IBase, Pos As Point)
        ' Cleared before Plugin is assigned so the Plugin setter takes the plugin's existing Guid
        ' instead of pushing one onto it.
        RecommendedGuid = String.Empty
        Me.Plugin = Plugin
        ' The tick count is converted to a string, giving each new node a numeric default title.
        Me._Title = Now.Ticks
        If Me.Plugin IsNot Nothing Then
            PluginClassName = Plugin.ClassName
        End If


        _Size = 14

        _Description = ""
        _BorderColor = Color.FromArgb(190, 180, 60)
        ' Alpha 160 of 255 makes the fill semi-transparent.
        _FillColor = New SolidBrush(Color.FromArgb(160, 255, 255, 0))

        _Path = New Drawing2D.GraphicsPath
        ' Half the side length: Size 14 gives 7, so the outline runs from (-7,-7) to (7,7),
        ' centered on the origin rather than on Position.
        Dim VirtualSize As Integer = _Size / 2
        _Path.AddLine(-VirtualSize, -VirtualSize, VirtualSize, -VirtualSize)
        _Path.AddLine(VirtualSize, -VirtualSize, VirtualSize, VirtualSize)
        _Path.AddLine(VirtualSize, VirtualSize, -VirtualSize, VirtualSize)
        ' Three edges are added explicitly; CloseFigure adds the fourth back to the starting
        ' corner.
        _Path.CloseFigure()


        _Position = Pos
    End Sub

    Public Property PrivateProperties As clsPropertyBoxPropertyList Implements TB.Controls.ICustomPropertyGrid.PrivateProperties
        Get
            Return _PrivateProperties
        End Get
        Set(value As clsPropertyBoxPropertyList)
            If value IsNot Nothing Then
                _PrivateProperties = value
            End If
        End Set
    End Property

    Public Function IsPublicPropertySelected() As Boolean
        ' Only a non-empty property name counts as a selection; the selected value is not checked.
        If String.IsNullOrEmpty(_SelectedProperty) Then
            Return False
        End If
        Return True
    End Function

    Public Function GetPropertyNameFromIndex(Index As Integer) As String
        Dim PropertyName As String = String.Empty
        If _PublicProperties IsNot Nothing AndAlso _PublicProperties.Count > 0 Then
            Dim c As Integer
            ' Walks keys in the dictionary's enumeration order, the same order GetIndexFromKey
            ' uses. With keys A, B, C, Index 1 returns B; a negative or too-large Index, or a
            ' missing or empty dictionary, returns an empty string.
            For Each Property_ As String In _PublicProperties.Keys
                If c = Index Then
                    PropertyName = Property_
                    Exit For
                End If
                c += 1
            Next
        End If
        Return PropertyName
    End Function

    ''' <summary>
    ''' Get The Index Of a property checking the key
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIndexFromKey(ByVal Key As String) As Integer
        If _PublicProperties Is Nothing Then
            Return -1
        End If

        ' Copies the keys into a list so the overload can use IndexOf; list positions match the
        ' enumeration order used by GetPropertyNameFromIndex.
        Dim LProperties As New List(Of String)
        For Each Property_ As String In _PublicProperties.Keys
            LProperties.Add(Property_)
        Next

        Return GetIndexFromKey(Key, LProperties)
    End Function

    ''' <summary>
    ''' Get The Index Of a property checking the key
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="LProperties"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIndexFromKey(ByVal Key As String, LProperties As List(Of String)) As Integer
        If Key Is Nothing Then
            Return -1
        End If

        If LProperties Is Nothing Then
            Return -1
        End If

        ' An unknown key gives -1; with the list A, B, C, key C gives 2.
        If LProperties.Contains(Key) = False Then
            Return -1
        End If
        Return LProperties.IndexOf(Key)
    End Function
#End Region

End Class
