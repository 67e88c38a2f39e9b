' Base data contract for the service's entity classes, holding the EntityKey that every derived
' entity shares. It lists fManufacturerSet, fSimpleItemSet, fFrequencySet and fStatisticSet as
' known types, so the serializer can read them where an EntityObject is declared.
Imports System.Runtime.Serialization
Imports System.Windows

Namespace ServiceReference1
    <KnownType(GetType(fManufacturerSet))>  _
    <KnownType(GetType(fSimpleItemSet))>  _
    <KnownType(GetType(fFrequencySet))>  _
    <DataContract(Name:="EntityObject", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses", IsReference:=True)>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <KnownType(GetType(fStatisticSet))>  _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Class EntityObject
        Inherits StructuralObject
    
        <DataMember()>  _
        Public Property EntityKey() As EntityKey
            Get
                Return Me._EntityKey
            End Get
            Set
                ' Reference comparison: assigning the instance already stored raises no
                ' PropertyChanged.
                If (Not (Me._EntityKey) Is value) Then
                    Me._EntityKey = value
                    Me.RaisePropertyChanged("EntityKey")
                End If
            End Set
        End Property
        Private _EntityKey As EntityKey
    
    End Class

End Namespace
