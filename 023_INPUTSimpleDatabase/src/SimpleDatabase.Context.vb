Option Strict On
Option Explicit On

Imports System
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Data.EntityClient
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Partial Public Class database2013Entities
    Inherits ObjectContext

    #Region "Constructors"

    '''<summary>
    '''Initializes a new database2013Entities object using the connection string found in the 'database2013Entities' section of the application configuration file.
    '''</summary>
    Public Sub New()
        ' Reads the connection string named database2013Entities from the application
        ' configuration. The second argument is the entity container name that every entity set
        ' name below belongs to.
        MyBase.New("name=database2013Entities", "database2013Entities")
        ' Every constructor switches on lazy loading, so navigation properties load on first
        ' access while the context is alive.
        Me.ContextOptions.LazyLoadingEnabled = true
        ' OnContextCreated is a partial method; with no implementing part, the compiler removes
        ' the call.
        OnContextCreated()
    End Sub

    '''<summary>
    '''Initialize a new database2013Entities object.
    '''</summary>
    Public Sub New(ByVal connectionString As String)
        ' connectionString may be a full entity connection string or a "name=" reference to the
        ' configuration file.
        MyBase.New(connectionString, "database2013Entities")
        Me.ContextOptions.LazyLoadingEnabled = true
        OnContextCreated()
    End Sub

    '''<summary>
    '''Initialize a new database2013Entities object.
    '''</summary>
    Public Sub New(ByVal connection As EntityConnection)
        ' Uses a connection the caller created instead of reading the configuration.
        MyBase.New(connection, "database2013Entities")
        Me.ContextOptions.LazyLoadingEnabled = true
        OnContextCreated()
    End Sub

    #End Region

    #Region "Partial Methods"

    Partial Private Sub OnContextCreated()
    End Sub

    #End Region

    #Region "ObjectSet Properties"

    Public ReadOnly Property fFrequencyDbItemSets() As ObjectSet(Of fFrequencyDbItemSet)
        Get
            ' Each set is created on first access and cached for the life of this context. The
            ' string must match the entity set name in the model, or creation fails.
            If _fFrequencyDbItemSets Is Nothing Then
                _fFrequencyDbItemSets = MyBase.CreateObjectSet(Of fFrequencyDbItemSet)("fFrequencyDbItemSets")
            End If
            Return _fFrequencyDbItemSets
        End Get
    End Property
    Private _fFrequencyDbItemSets As ObjectSet(Of fFrequencyDbItemSet)

    Public ReadOnly Property fManufacturerSets() As ObjectSet(Of fManufacturerSet)
        Get
            If _fManufacturerSets Is Nothing Then
                _fManufacturerSets = MyBase.CreateObjectSet(Of fManufacturerSet)("fManufacturerSets")
            End If
            Return _fManufacturerSets
        End Get
    End Property
    Private _fManufacturerSets As ObjectSet(Of fManufacturerSet)

    Public ReadOnly Property fSimpleItemSets() As ObjectSet(Of fSimpleItemSet)
        Get
            If _fSimpleItemSets Is Nothing Then
                _fSimpleItemSets = MyBase.CreateObjectSet(Of fSimpleItemSet)("fSimpleItemSets")
            End If
            Return _fSimpleItemSets
        End Get
    End Property
    Private _fSimpleItemSets As ObjectSet(Of fSimpleItemSet)

    Public ReadOnly Property fStatisticSets() As ObjectSet(Of fStatisticSet)
        Get
            If _fStatisticSets Is Nothing Then
                _fStatisticSets = MyBase.CreateObjectSet(Of fStatisticSet)("fStatisticSets")
            End If
            Return _fStatisticSets
        End Get
    End Property
    Private _fStatisticSets As ObjectSet(Of fStatisticSet)

    Public ReadOnly Property fDatabaseDescriptionSets() As ObjectSet(Of fDatabaseDescriptionSet)
        Get
            If _fDatabaseDescriptionSets Is Nothing Then
                _fDatabaseDescriptionSets = MyBase.CreateObjectSet(Of fDatabaseDescriptionSet)("fDatabaseDescriptionSets")
            End If
            Return _fDatabaseDescriptionSets
        End Get
    End Property
    Private _fDatabaseDescriptionSets As ObjectSet(Of fDatabaseDescriptionSet)

    #End Region
    #Region "AddTo Methods"

    '''<summary>
    '''Deprecated Method for adding a new object to the fFrequencyDbItemSets EntitySet. Consider using the .Add method of the associated ObjectSet(Of T) property instead.
    '''</summary>
    Public Sub AddTofFrequencyDbItemSets(ByVal fFrequencyDbItemSet As fFrequencyDbItemSet)
        ' AddObject puts the entity in the Added state; it is inserted only when SaveChanges runs.
        MyBase.AddObject("fFrequencyDbItemSets", fFrequencyDbItemSet)
    End Sub

    '''<summary>
    '''Deprecated Method for adding a new object to the fManufacturerSets EntitySet. Consider using the .Add method of the associated ObjectSet(Of T) property instead.
    '''</summary>
    Public Sub AddTofManufacturerSets(ByVal fManufacturerSet As fManufacturerSet)
        MyBase.AddObject("fManufacturerSets", fManufacturerSet)
    End Sub

    '''<summary>
    '''Deprecated Method for adding a new object to the fSimpleItemSets EntitySet. Consider using the .Add method of the associated ObjectSet(Of T) property instead.
    '''</summary>
    Public Sub AddTofSimpleItemSets(ByVal fSimpleItemSet As fSimpleItemSet)
        MyBase.AddObject("fSimpleItemSets", fSimpleItemSet)
    End Sub

    '''<summary>
    '''Deprecated Method for adding a new object to the fStatisticSets EntitySet. Consider using the .Add method of the associated ObjectSet(Of T) property instead.
    '''</summary>
    Public Sub AddTofStatisticSets(ByVal fStatisticSet As fStatisticSet)
        MyBase.AddObject("fStatisticSets", fStatisticSet)
    End Sub

    '''<summary>
    '''Deprecated Method for adding a new object to the fDatabaseDescriptionSets EntitySet. Consider using the .Add method of the associated ObjectSet(Of T) property instead.
    '''</summary>
    Public Sub AddTofDatabaseDescriptionSets(ByVal fDatabaseDescriptionSet As fDatabaseDescriptionSet)
        MyBase.AddObject("fDatabaseDescriptionSets", fDatabaseDescriptionSet)
    End Sub

    #End Region

End Class

''' <summary>
''' No Metadata Documentation available.
''' </summary>
<Serializable()> _
<EdmEntityTypeAttribute(NamespaceName:="database2013Model", Name:="fDatabaseDescriptionSet")> _
<DataContractAttribute(IsReference:=True)> _
Public Class fDatabaseDescriptionSet
    Inherits EntityObject
    #Region "Factory Method"

    '''<summary>
    '''Create a new fDatabaseDescriptionSet object.
    '''</summary>
    '''<param name="id">Initial value of the Id property.</param>
    Public Shared Function CreatefDatabaseDescriptionSet(ByVal id As Global.System.Int32) As fDatabaseDescriptionSet
        ' Only the key is required here; every other property of this entity may stay Nothing.
        Dim fDatabaseDescriptionSet As New fDatabaseDescriptionSet()
        fDatabaseDescriptionSet.Id = id
        Return fDatabaseDescriptionSet
    End Function

    #End Region
    #Region "Primitive Properties"

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set
            ' The key setter raises change events only when the value differs. Entity Framework
            ' rejects key changes on entities the context already tracks, so set Id before the
            ' entity is attached.
            If (_Id <> value) Then
                ReportPropertyChanging("Id")
                _Id = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("Id")
            End If
        End Set
    End Property
    Private _Id As Int32

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set
            ' Non-key setters report a change even when the new value equals the old one, which
            ' marks the property as modified.
            ReportPropertyChanging("Title")
            ' The True argument allows Nothing, matching IsNullable on this column.
            _Title = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Title")
        End Set
    End Property
    Private _Title As String

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set
            ReportPropertyChanging("Description")
            _Description = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property UnlockCodeManufacturer() As String
        Get
            Return _UnlockCodeManufacturer
        End Get
        Set
            ReportPropertyChanging("UnlockCodeManufacturer")
            _UnlockCodeManufacturer = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("UnlockCodeManufacturer")
        End Set
    End Property
    Private _UnlockCodeManufacturer As String

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property UnlockCodeUser() As String
        Get
            Return _UnlockCodeUser
        End Get
        Set
            ReportPropertyChanging("UnlockCodeUser")
            _UnlockCodeUser = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("UnlockCodeUser")
        End Set
    End Property
    Private _UnlockCodeUser As String

    #End Region

End Class

''' <summary>
''' No Metadata Documentation available.
''' </summary>
<Serializable()> _
<EdmEntityTypeAttribute(NamespaceName:="database2013Model", Name:="fFrequencyDbItemSet")> _
<DataContractAttribute(IsReference:=True)> _
Public Class fFrequencyDbItemSet
    Inherits EntityObject
    #Region "Factory Method"

    '''<summary>
    '''Create a new fFrequencyDbItemSet object.
    '''</summary>
    '''<param name="id">Initial value of the Id property.</param>
    '''<param name="fSimpleItemSet_Id">Initial value of the fSimpleItemSet_Id property.</param>
    Public Shared Function CreatefFrequencyDbItemSet(ByVal id As Global.System.Int32, ByVal fSimpleItemSet_Id As Global.System.Int32) As fFrequencyDbItemSet
        ' Both non-nullable columns are set here. fSimpleItemSet_Id keeps the Int32 default of 0
        ' if it is never assigned.
        Dim fFrequencyDbItemSet As New fFrequencyDbItemSet()
        fFrequencyDbItemSet.Id = id
        fFrequencyDbItemSet.fSimpleItemSet_Id = fSimpleItemSet_Id
        Return fFrequencyDbItemSet
    End Function

    #End Region
    #Region "Primitive Properties"

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set
            If (_Id <> value) Then
                ReportPropertyChanging("Id")
                _Id = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("Id")
            End If
        End Set
    End Property
    Private _Id As Int32

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property IsVisible() As Nullable(Of Boolean)
        Get
            Return _IsVisible
        End Get
        Set
            ReportPropertyChanging("IsVisible")
            ' Nothing stores a database NULL, which is distinct from False.
            _IsVisible = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsVisible")
        End Set
    End Property
    Private _IsVisible As Nullable(Of Boolean)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property IsSelected() As Nullable(Of Boolean)
        Get
            Return _IsSelected
        End Get
        Set
            ReportPropertyChanging("IsSelected")
            _IsSelected = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsSelected")
        End Set
    End Property
    Private _IsSelected As Nullable(Of Boolean)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property IsRunning() As Nullable(Of Boolean)
        Get
            Return _IsRunning
        End Get
        Set
            ReportPropertyChanging("IsRunning")
            _IsRunning = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsRunning")
        End Set
    End Property
    Private _IsRunning As Nullable(Of Boolean)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property Frequency() As Nullable(Of Double)
        Get
            Return _Frequency
        End Get
        Set
            ReportPropertyChanging("Frequency")
            _Frequency = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Frequency")
        End Set
    End Property
    Private _Frequency As Nullable(Of Double)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property WobblePercent() As Nullable(Of Double)
        Get
            Return _WobblePercent
        End Get
        Set
            ReportPropertyChanging("WobblePercent")
            _WobblePercent = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("WobblePercent")
        End Set
    End Property
    Private _WobblePercent As Nullable(Of Double)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property EnvelopeActive() As Nullable(Of Boolean)
        Get
            Return _EnvelopeActive
        End Get
        Set
            ReportPropertyChanging("EnvelopeActive")
            _EnvelopeActive = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("EnvelopeActive")
        End Set
    End Property
    Private _EnvelopeActive As Nullable(Of Boolean)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property PowerPercent() As Nullable(Of Double)
        Get
            Return _PowerPercent
        End Get
        Set
            ReportPropertyChanging("PowerPercent")
            _PowerPercent = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("PowerPercent")
        End Set
    End Property
    Private _PowerPercent As Nullable(Of Double)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property Time() As Nullable(Of Long)
        Get
            Return _Time
        End Get
        Set
            ReportPropertyChanging("Time")
            _Time = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("Time")
        End Set
    End Property
    Private _Time As Nullable(Of Long)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property WaveForm() As Nullable(Of Integer)
        Get
            Return _WaveForm
        End Get
        Set
            ReportPropertyChanging("WaveForm")
            _WaveForm = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("WaveForm")
        End Set
    End Property
    Private _WaveForm As Nullable(Of Integer)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True)> _
    <DataMemberAttribute()> _
    Public Property MeasureValuePercent() As Nullable(Of Double)
        Get
            Return _MeasureValuePercent
        End Get
        Set
            ReportPropertyChanging("MeasureValuePercent")
            _MeasureValuePercent = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("MeasureValuePercent")
        End Set
    End Property
    Private _MeasureValuePercent As Nullable(Of Double)

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=False)> _
    <DataMemberAttribute()> _
    Public Property fSimpleItemSet_Id() As Int32
        Get
            Return _fSimpleItemSet_Id
        End Get
        Set
            ReportPropertyChanging("fSimpleItemSet_Id")
            _fSimpleItemSet_Id = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("fSimpleItemSet_Id")
        End Set
    End Property
    Private _fSimpleItemSet_Id As Int32

    #End Region

End Class
