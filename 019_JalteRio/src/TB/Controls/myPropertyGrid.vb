Imports System.ComponentModel

Namespace TB.Controls

    ''' <summary>
    ''' An object that shows its public (plugin) properties and its private (grid) properties in
    ''' the editor's property grid. clsPaintPlugin implements it.
    ''' </summary>
    Public Interface ICustomPropertyGrid
        Property PublicProperties As Dictionary(Of String, Object)
        Property SelectedPublicProperty As String
        Property SelectedPublicPropertyValue As Object
        Property PrivateProperties As clsPropertyBoxPropertyList
    End Interface

    ''' <summary>
    ''' One grid entry: a property name and the category it is shown under.
    ''' </summary>
    Public Class clsPropertyBoxProperty
        Public Property Name As String
        Public Property Category As String

        Public Sub New(Name As String, Category As String)
            Me.Name = Name
            Me.Category = Category
        End Sub
    End Class

    ''' <summary>
    ''' The grid entries of an object; Item(name) gives Nothing for a name not listed.
    ''' </summary>
    Public Class clsPropertyBoxPropertyList
        Inherits List(Of clsPropertyBoxProperty)

        Default Public Overloads ReadOnly Property Item(Name As String) As clsPropertyBoxProperty
            Get
                Return Me.Find(Function(p) p.Name = Name)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The editor's property grid (frmEditor).
    ''' </summary>
    Public Class myPropertyGrid
        Inherits PropertyGrid
    End Class

End Namespace
