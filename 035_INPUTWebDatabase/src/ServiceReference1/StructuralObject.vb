' Root of the entity contract hierarchy, giving every derived entity INotifyPropertyChanged so
' data-bound views, such as the grid in MainPage, update when a setter changes a value. Subclass
' setters call RaisePropertyChanged with their own property name, and only after storing the new
' value, so handlers read the updated property.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ServiceReference1
    <KnownType(GetType(EntityObject))>  _
    <KnownType(GetType(fFrequencySet))>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <KnownType(GetType(fManufacturerSet))>  _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <DataContract(Name:="StructuralObject", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses", IsReference:=True)>  _
    <KnownType(GetType(fSimpleItemSet))>  _
    <KnownType(GetType(fStatisticSet))>  _
    Public Class StructuralObject
        Implements System.ComponentModel.INotifyPropertyChanged
    
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    
    End Class

End Namespace
