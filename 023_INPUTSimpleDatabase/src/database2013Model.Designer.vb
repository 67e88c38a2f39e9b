Imports System.ComponentModel
Imports System.Data.EntityClient
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

<EdmEntityTypeAttribute(NamespaceName:="database2013Model", Name:="fManufacturerSet"), DataContractAttribute([IsReference]:=True), Serializable()> _
Public Class fManufacturerSet
    Inherits EntityObject

    Public Shared Function CreatefManufacturerSet(id As Integer) As fManufacturerSet
        Dim fManufacturerSet As New fManufacturerSet()
        fManufacturerSet.Id = id
        Return fManufacturerSet
    End Function

    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), DataMemberAttribute()> _
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            If (_Id <> value) Then
                ReportPropertyChanging("Id")
                _Id = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("Id")
            End If
        End Set
    End Property
    Private _Id As Integer


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property User_Id() As Nullable(Of Integer)
        Get
            Return _User_Id
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("User_Id")
            _User_Id = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("User_Id")
        End Set
    End Property
    Private _User_Id As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Companyname() As String
        Get
            Return _Companyname
        End Get
        Set(value As String)
            ReportPropertyChanging("Companyname")
            _Companyname = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Companyname")
        End Set
    End Property
    Private _Companyname As String


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Nickname() As String
        Get
            Return _Nickname
        End Get
        Set(value As String)
            ReportPropertyChanging("Nickname")
            _Nickname = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Nickname")
        End Set
    End Property
    Private _Nickname As String


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property DateCreated() As Nullable(Of Date)
        Get
            Return _DateCreated
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("DateCreated")
            _DateCreated = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("DateCreated")
        End Set
    End Property
    Private _DateCreated As Nullable(Of Date)

End Class


<EdmEntityTypeAttribute(NamespaceName:="database2013Model", Name:="fSimpleItemSet"), DataContractAttribute([IsReference]:=True), Serializable()> _
Public Class fSimpleItemSet
    Inherits EntityObject

    Public Shared Function CreatefSimpleItemSet(id As Integer) As fSimpleItemSet
        Dim fSimpleItemSet As New fSimpleItemSet()
        fSimpleItemSet.Id = id
        Return fSimpleItemSet
    End Function

    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), DataMemberAttribute()> _
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            If (_Id <> value) Then
                ReportPropertyChanging("Id")
                _Id = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("Id")
            End If
        End Set
    End Property
    Private _Id As Integer


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(value As String)
            ReportPropertyChanging("Title")
            _Title = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Title")
        End Set
    End Property
    Private _Title As String


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            ReportPropertyChanging("Description")
            _Description = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property IsEnabled() As Nullable(Of Boolean)
        Get
            Return _IsEnabled
        End Get
        Set(value As Nullable(Of Boolean))
            ReportPropertyChanging("IsEnabled")
            _IsEnabled = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsEnabled")
        End Set
    End Property
    Private _IsEnabled As Nullable(Of Boolean)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property Tags() As String
        Get
            Return _Tags
        End Get
        Set(value As String)
            ReportPropertyChanging("Tags")
            _Tags = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Tags")
        End Set
    End Property
    Private _Tags As String


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property fManufacturerSet_Id() As Nullable(Of Integer)
        Get
            Return _fManufacturerSet_Id
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("fManufacturerSet_Id")
            _fManufacturerSet_Id = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("fManufacturerSet_Id")
        End Set
    End Property
    Private _fManufacturerSet_Id As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property fDatabaseDescriptionSet_Id() As Nullable(Of Integer)
        Get
            Return _fDatabaseDescriptionSet_Id
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("fDatabaseDescriptionSet_Id")
            _fDatabaseDescriptionSet_Id = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("fDatabaseDescriptionSet_Id")
        End Set
    End Property
    Private _fDatabaseDescriptionSet_Id As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property fStatisticSet_Id() As Nullable(Of Integer)
        Get
            Return _fStatisticSet_Id
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("fStatisticSet_Id")
            _fStatisticSet_Id = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("fStatisticSet_Id")
        End Set
    End Property
    Private _fStatisticSet_Id As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property FrequencyRangeString() As String
        Get
            Return _FrequencyRangeString
        End Get
        Set(value As String)
            ReportPropertyChanging("FrequencyRangeString")
            _FrequencyRangeString = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("FrequencyRangeString")
        End Set
    End Property
    Private _FrequencyRangeString As String


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property FrequencyMinValue() As Nullable(Of Double)
        Get
            Return _FrequencyMinValue
        End Get
        Set(value As Nullable(Of Double))
            ReportPropertyChanging("FrequencyMinValue")
            _FrequencyMinValue = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("FrequencyMinValue")
        End Set
    End Property
    Private _FrequencyMinValue As Nullable(Of Double)

End Class


<EdmEntityTypeAttribute(NamespaceName:="database2013Model", Name:="fStatisticSet"), DataContractAttribute([IsReference]:=True), Serializable()> _
Public Class fStatisticSet
    Inherits EntityObject

    Public Shared Function CreatefStatisticSet(id As Integer) As fStatisticSet
        Dim fStatisticSet As New fStatisticSet()
        fStatisticSet.Id = id
        Return fStatisticSet
    End Function

    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), DataMemberAttribute()> _
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            If (_Id <> value) Then
                ReportPropertyChanging("Id")
                _Id = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("Id")
            End If
        End Set
    End Property
    Private _Id As Integer


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property FoundCount() As Nullable(Of Integer)
        Get
            Return _FoundCount
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("FoundCount")
            _FoundCount = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("FoundCount")
        End Set
    End Property
    Private _FoundCount As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property UsedCount() As Nullable(Of Integer)
        Get
            Return _UsedCount
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("UsedCount")
            _UsedCount = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("UsedCount")
        End Set
    End Property
    Private _UsedCount As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property UsedDate() As Nullable(Of Date)
        Get
            Return _UsedDate
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("UsedDate")
            _UsedDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("UsedDate")
        End Set
    End Property
    Private _UsedDate As Nullable(Of Date)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property PriorityPoints() As Nullable(Of Integer)
        Get
            Return _PriorityPoints
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("PriorityPoints")
            _PriorityPoints = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("PriorityPoints")
        End Set
    End Property
    Private _PriorityPoints As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property FoundCountPublic() As Nullable(Of Integer)
        Get
            Return _FoundCountPublic
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("FoundCountPublic")
            _FoundCountPublic = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("FoundCountPublic")
        End Set
    End Property
    Private _FoundCountPublic As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property UsedCountPublic() As Nullable(Of Integer)
        Get
            Return _UsedCountPublic
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("UsedCountPublic")
            _UsedCountPublic = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("UsedCountPublic")
        End Set
    End Property
    Private _UsedCountPublic As Nullable(Of Integer)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property UsedDatePublic() As Nullable(Of Date)
        Get
            Return _UsedDatePublic
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("UsedDatePublic")
            _UsedDatePublic = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("UsedDatePublic")
        End Set
    End Property
    Private _UsedDatePublic As Nullable(Of Date)


    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), DataMemberAttribute()> _
    Public Property PriorityPointsPublic() As Nullable(Of Integer)
        Get
            Return _PriorityPointsPublic
        End Get
        Set(value As Nullable(Of Integer))
            ReportPropertyChanging("PriorityPointsPublic")
            _PriorityPointsPublic = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("PriorityPointsPublic")
        End Set
    End Property
    Private _PriorityPointsPublic As Nullable(Of Integer)

End Class
