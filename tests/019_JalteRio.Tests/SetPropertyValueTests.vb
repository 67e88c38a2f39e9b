''' <summary>
''' A connection forwards a value to a property of another type (ucEditor.SetPropertyValue).
''' </summary>
Public Class SetPropertyValueTests

    ''' <summary>A plugin with one property of each type the conversion rules name.</summary>
    Public Class clsTypedValues
        Inherits clsDspTemplate
        Public Property SingleValue As Single
        Public Property DoubleValue As Double
        Public Property IntegerValue As Integer
        Public Property BooleanValue As Boolean
        Public Property StringValue As String = ""
        Public Property SizeValue As Size
        Public Property PointValue As Point
        Public Property PointFValue As PointF
        Public Property RectangleFValue As RectangleF
    End Class

    ''' <summary>
    ''' Each row gives the source property, the value set on it, the target property and the value
    ''' the target must hold after the connection. For example, Single 1234567 is expected as
    ''' Size(123, 4567), 1920.4 as Size(1920, 0), "yes" as True, and a RectangleF as the Size of its
    ''' width and height.
    ''' </summary>
    Public Shared ReadOnly Property Cases As IEnumerable(Of Object())
        Get
            Return New List(Of Object()) From {
                New Object() {"SingleValue", 1234567.0F, "SizeValue", New Size(123, 4567)},
                New Object() {"SingleValue", 1920.4F, "SizeValue", New Size(1920, 0)},
                New Object() {"SingleValue", 2.5F, "DoubleValue", 2.5R},
                New Object() {"StringValue", "yes", "BooleanValue", True},
                New Object() {"StringValue", "42", "IntegerValue", 42},
                New Object() {"SingleValue", 3.0F, "StringValue", "3"},
                New Object() {"PointValue", New Point(3, 4), "PointFValue", New PointF(3, 4)},
                New Object() {"RectangleFValue", New RectangleF(1, 2, 30, 40), "SizeValue", New Size(30, 40)}}
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(Cases))>
    Public Sub Connection_ConvertsToTheTargetType(ByVal FromProperty As String, ByVal FromValue As Object, ByVal ToProperty As String, ByVal Expected As Object)
        ' A fresh editor with no plugins loaded; only its private canvas list is filled.
        Dim Editor As New ucEditor
        Dim Source As New clsTypedValues With {.Guid = System.Guid.NewGuid.ToString("B")}
        Dim Target As New clsTypedValues With {.Guid = System.Guid.NewGuid.ToString("B")}
        ' The source value is set by reflection from the row's property name, so one test body
        ' covers every row.
        GetType(clsTypedValues).GetProperty(FromProperty).SetValue(Source, FromValue, Nothing)
        Dim SourceNode As New clsPaintPlugin(Source, Point.Empty)
        Dim TargetNode As New clsPaintPlugin(Target, Point.Empty)
        ' The nodes on the canvas, as the editor places them.
        Dim Nodes = CType(GetType(ucEditor).GetField("_LPaintPlugins", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Editor), List(Of clsPaintPlugin))
        ' The nodes go straight into the private list, so AddConnection finds both ends on the
        ' canvas.
        Nodes.Add(SourceNode)
        Nodes.Add(TargetNode)

        ' Adding the connection forwards the value at once.
        Editor.AddConnection(New PropertyConnection With {.PaintPluginFrom = SourceNode, .PaintPluginFrom_SelectedPublicProperty = FromProperty,
                                                          .PaintPluginTo = TargetNode, .PaintPluginTo_SelectedPublicProperty = ToProperty})

        ' Assert.Equal compares boxed objects, so the target's value must also be of the expected
        ' type: for example, a Double 2.5 passes where a Single 2.5 would not.
        Assert.Equal(Expected, GetType(clsTypedValues).GetProperty(ToProperty).GetValue(Target, Nothing))
    End Sub

End Class
