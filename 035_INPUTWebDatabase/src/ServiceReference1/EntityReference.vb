Imports System.Runtime.Serialization

Namespace ServiceReference1
    ''' <summary>
    ''' The server's EF reference to one related entity, as it travels in the data contract: only
    ''' the key of the entity it points to.
    ''' </summary>
    <DataContract(Name:="EntityReference", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses")>
    Partial Public Class EntityReference
        Inherits RelatedEnd

        Private _EntityKey As EntityKey
        <DataMember()>
        Public Property EntityKey() As EntityKey
            Get
                Return _EntityKey
            End Get
            Set(value As EntityKey)
                If Not _EntityKey Is value Then
                    _EntityKey = value
                    RaisePropertyChanged("EntityKey")
                End If
            End Set
        End Property
    End Class

    ''' <summary>EntityReference(Of fSimpleItemSet) under its contract name.</summary>
    <DataContract(Name:="EntityReferenceOffSimpleItemSetgP8H5mRr", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses")>
    Partial Public Class EntityReferenceOffSimpleItemSetgP8H5mRr
        Inherits EntityReference
    End Class

    ''' <summary>EntityReference(Of fManufacturerSet) under its contract name.</summary>
    <DataContract(Name:="EntityReferenceOffManufacturerSetgP8H5mRr", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses")>
    Partial Public Class EntityReferenceOffManufacturerSetgP8H5mRr
        Inherits EntityReference
    End Class

    ''' <summary>EntityReference(Of fStatisticSet) under its contract name.</summary>
    <DataContract(Name:="EntityReferenceOffStatisticSetgP8H5mRr", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses")>
    Partial Public Class EntityReferenceOffStatisticSetgP8H5mRr
        Inherits EntityReference
    End Class
End Namespace
