' Data contract for one manufacturer record exchanged with the service, with scalar fields plus a
' link to one fSimpleItemSet. Each setter stores the value and calls the inherited
' RaisePropertyChanged only when it differs from the stored one, so bindings see each real change
' once. The DataMember attributes put every property into the serialized contract. IsReference
' lets this object and its fSimpleItemSet point at each other without the serializer looping.
Imports System.Runtime.Serialization
Imports System.Windows

Namespace ServiceReference1
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <DataContract(Name:="fManufacturerSet", [Namespace]:="http://schemas.datacontract.org/2004/07/INPUT___WebDatabase.Web", IsReference:=True)>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class fManufacturerSet
        Inherits EntityObject
    
    #Region "Primitive Properties"
    
        <DataMember()>  _
        Public Property Companyname() As String
            Get
                Return Me._Companyname
            End Get
            Set
                ' Strings are compared by instance with Is, not by content. A new string object
                ' holding the same text still replaces the field and raises the event, while the
                ' very same instance does nothing.
                If (Not (Me._Companyname) Is value) Then
                    Me._Companyname = value
                    Me.RaisePropertyChanged("Companyname")
                End If
            End Set
        End Property
        Private _Companyname As String
    
        <DataMember()>  _
        Public Property DateCreated() As Nullable(Of Date)
            Get
                Return Me._DateCreated
            End Get
            Set
                ' Nullable Equals compares values: Nothing over Nothing is equal and raises
                ' nothing, while Nothing to a date, or one date to another, raises DateCreated.
                If (Not Me._DateCreated.Equals(value)) Then
                    Me._DateCreated = value
                    Me.RaisePropertyChanged("DateCreated")
                End If
            End Set
        End Property
        Private _DateCreated As Nullable(Of Date)
    
        <DataMember()>  _
        Public Property Id() As Integer
            Get
                Return Me._Id
            End Get
            Set
                ' Integer Equals: setting 5 over 5 is silent, while setting 5 over the default 0
                ' raises Id.
                If (Not Me._Id.Equals(value)) Then
                    Me._Id = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        Private _Id As Integer
    
        <DataMember()>  _
        Public Property ManufacturerCode() As String
            Get
                Return Me._ManufacturerCode
            End Get
            Set
                If (Not (Me._ManufacturerCode) Is value) Then
                    Me._ManufacturerCode = value
                    Me.RaisePropertyChanged("ManufacturerCode")
                End If
            End Set
        End Property
        Private _ManufacturerCode As String
    
        <DataMember()>  _
        Public Property Nickname() As String
            Get
                Return Me._Nickname
            End Get
            Set
                If (Not (Me._Nickname) Is value) Then
                    Me._Nickname = value
                    Me.RaisePropertyChanged("Nickname")
                End If
            End Set
        End Property
        Private _Nickname As String
    
        <DataMember()>  _
        Public Property UnlockCode() As String
            Get
                Return Me._UnlockCode
            End Get
            Set
                If (Not (Me._UnlockCode) Is value) Then
                    Me._UnlockCode = value
                    Me.RaisePropertyChanged("UnlockCode")
                End If
            End Set
        End Property
        Private _UnlockCode As String
    
        <DataMember()>  _
        Public Property User_Id() As Nullable(Of Integer)
            Get
                Return Me._User_Id
            End Get
            Set
                ' Same nullable rule as DateCreated, so clearing User_Id from 7 to Nothing raises
                ' the event once, and clearing it again does not.
                If (Not Me._User_Id.Equals(value)) Then
                    Me._User_Id = value
                    Me.RaisePropertyChanged("User_Id")
                End If
            End Set
        End Property
        Private _User_Id As Nullable(Of Integer)
    
    #End Region
    
    #Region "Navigation Properties"
    
        ''' <summary>
        ''' Navigation to the related simple item object, compared by instance, so only a different
        ''' object raises the event.
        ''' </summary>
        <DataMember()>  _
        Public Property fSimpleItemSet() As fSimpleItemSet
            Get
                Return Me._fSimpleItemSet
            End Get
            Set
                If (Not (Me._fSimpleItemSet) Is value) Then
                    Me._fSimpleItemSet = value
                    Me.RaisePropertyChanged("fSimpleItemSet")
                End If
            End Set
        End Property
        Private _fSimpleItemSet As fSimpleItemSet
    
        ''' <summary>
        ''' Reference object for the same relation, stored and serialized separately from
        ''' fSimpleItemSet; neither setter updates the other.
        ''' </summary>
        <DataMember()>  _
        Public Property fSimpleItemSetReference() As EntityReferenceOffSimpleItemSetgP8H5mRr
            Get
                Return Me._fSimpleItemSetReference
            End Get
            Set
                If (Not (Me._fSimpleItemSetReference) Is value) Then
                    Me._fSimpleItemSetReference = value
                    Me.RaisePropertyChanged("fSimpleItemSetReference")
                End If
            End Set
        End Property
        Private _fSimpleItemSetReference As EntityReferenceOffSimpleItemSetgP8H5mRr
    
    #End Region

    End Class
End Namespace
