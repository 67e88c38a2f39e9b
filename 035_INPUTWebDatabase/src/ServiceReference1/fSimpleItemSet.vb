' Data contract for the item records that MainPage lists in its grid and sends back when adding.
' It carries text fields, an enabled flag and links to related manufacturer, statistic and
' frequency records. Each setter changes the field and raises PropertyChanged through the
' inherited RaisePropertyChanged only when the new value differs, comparing reference types by
' instance and value types by Equals. Every property is a DataMember, so all of them, links
' included, travel with each service call. IsReference lets related records refer back to this one
' without endless serialization.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows

Namespace ServiceReference1
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <DataContract(Name:="fSimpleItemSet", [Namespace]:="http://schemas.datacontract.org/2004/07/INPUT___WebDatabase.Web", IsReference:=True)>  _
    Public Class fSimpleItemSet
        Inherits EntityObject
    
    #Region "Primitive Properties"
    
        <DataMember()>  _
        Public Property Description() As String
            Get
                Return Me._Description
            End Get
            Set
                ' Compared by instance, not text, so a different string object with equal text
                ' still raises Description.
                If (Not (Me._Description) Is value) Then
                    Me._Description = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        Private _Description As String
    
        <DataMember()>  _
        Public Property Id() As Integer
            Get
                Return Me._Id
            End Get
            Set
                ' Id is 0 until set, so assigning 0 to a fresh object raises nothing.
                If (Not Me._Id.Equals(value)) Then
                    Me._Id = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        Private _Id As Integer
    
        <DataMember()>  _
        Public Property IsEnabled() As Boolean
            Get
                Return Me._IsEnabled
            End Get
            Set
                ' Boolean default is False, so setting False on a fresh object raises no event,
                ' while setting True does.
                If (Not Me._IsEnabled.Equals(value)) Then
                    Me._IsEnabled = value
                    Me.RaisePropertyChanged("IsEnabled")
                End If
            End Set
        End Property
        Private _IsEnabled As Boolean
    
        <DataMember()>  _
        Public Property Title() As String
            Get
                Return Me._Title
            End Get
            Set
                If (Not (Me._Title) Is value) Then
                    Me._Title = value
                    Me.RaisePropertyChanged("Title")
                End If
            End Set
        End Property
        Private _Title As String
    
    #End Region
    
    #Region "Navigation Properties"
    
        ''' <summary>
        ''' Replacing the whole collection raises fFrequencySet. Adding or removing items inside it
        ''' does not pass through this setter; those changes surface through the
        ''' ObservableCollection's own CollectionChanged.
        ''' </summary>
        <DataMember()>  _
        Public Property fFrequencySet() As System.Collections.ObjectModel.ObservableCollection(Of fFrequencySet)
            Get
                Return Me._fFrequencySet
            End Get
            Set
                If (Not (Me._fFrequencySet) Is value) Then
                    Me._fFrequencySet = value
                    Me.RaisePropertyChanged("fFrequencySet")
                End If
            End Set
        End Property
        Private _fFrequencySet As System.Collections.ObjectModel.ObservableCollection(Of fFrequencySet)
    
        ''' <summary>
        ''' Related manufacturer object, paired with fManufacturerSetReference below. The two are
        ''' stored independently and neither setter updates the other.
        ''' </summary>
        <DataMember()>  _
        Public Property fManufacturerSet() As fManufacturerSet
            Get
                Return Me._fManufacturerSet
            End Get
            Set
                If (Not (Me._fManufacturerSet) Is value) Then
                    Me._fManufacturerSet = value
                    Me.RaisePropertyChanged("fManufacturerSet")
                End If
            End Set
        End Property
        Private _fManufacturerSet As fManufacturerSet
    
        <DataMember()>  _
        Public Property fManufacturerSetReference() As EntityReferenceOffManufacturerSetgP8H5mRr
            Get
                Return Me._fManufacturerSetReference
            End Get
            Set
                If (Not (Me._fManufacturerSetReference) Is value) Then
                    Me._fManufacturerSetReference = value
                    Me.RaisePropertyChanged("fManufacturerSetReference")
                End If
            End Set
        End Property
        Private _fManufacturerSetReference As EntityReferenceOffManufacturerSetgP8H5mRr
    
        ''' <summary>
        ''' Related statistic record, whose fSimpleItemSet property points back here. IsReference
        ''' lets serialization handle this cycle.
        ''' </summary>
        <DataMember()>  _
        Public Property fStatisticSet() As fStatisticSet
            Get
                Return Me._fStatisticSet
            End Get
            Set
                If (Not (Me._fStatisticSet) Is value) Then
                    Me._fStatisticSet = value
                    Me.RaisePropertyChanged("fStatisticSet")
                End If
            End Set
        End Property
        Private _fStatisticSet As fStatisticSet
    
        ''' <summary>
        ''' Reference counterpart of fStatisticSet, stored and sent separately with the same
        ''' instance check.
        ''' </summary>
        <DataMember()>  _
        Public Property fStatisticSetReference() As EntityReferenceOffStatisticSetgP8H5mRr
            Get
                Return Me._fStatisticSetReference
            End Get
            Set
                If (Not (Me._fStatisticSetReference) Is value) Then
                    Me._fStatisticSetReference = value
                    Me.RaisePropertyChanged("fStatisticSetReference")
                End If
            End Set
        End Property
        Private _fStatisticSetReference As EntityReferenceOffStatisticSetgP8H5mRr
    
    #End Region

    End Class
End Namespace
