' Data contract for a statistics record tied to one fSimpleItemSet, holding counts, priority
' points and a usage date. Each figure comes in a nullable form and a non-nullable form with the
' Public suffix. Every setter stores the value and raises PropertyChanged via the inherited
' RaisePropertyChanged only on change, using Equals for value types and instance comparison for
' the navigation properties. All properties are DataMembers, so both forms of each figure are
' serialized.
Imports System.Runtime.Serialization
Imports System.Windows

Namespace ServiceReference1
    <DataContract(Name:="fStatisticSet", [Namespace]:="http://schemas.datacontract.org/2004/07/INPUT___WebDatabase.Web", IsReference:=True)>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Class fStatisticSet
        Inherits EntityObject
    
    #Region "Primitive Properties"
    
        ''' <summary>
        ''' Nullable count, where Nothing means no value and is distinct from 0. Going from Nothing
        ''' to 0 raises FoundCount, since Nothing does not equal 0.
        ''' </summary>
        <DataMember()>  _
        Public Property FoundCount() As Nullable(Of Integer)
            Get
                Return Me._FoundCount
            End Get
            Set
                If (Not Me._FoundCount.Equals(value)) Then
                    Me._FoundCount = value
                    Me.RaisePropertyChanged("FoundCount")
                End If
            End Set
        End Property
        Private _FoundCount As Nullable(Of Integer)
    
        ''' <summary>
        ''' Non-nullable partner of FoundCount. It starts at 0 and cannot hold Nothing, and neither
        ''' setter copies its value into the other.
        ''' </summary>
        <DataMember()>  _
        Public Property FoundCountPublic() As Integer
            Get
                Return Me._FoundCountPublic
            End Get
            Set
                If (Not Me._FoundCountPublic.Equals(value)) Then
                    Me._FoundCountPublic = value
                    Me.RaisePropertyChanged("FoundCountPublic")
                End If
            End Set
        End Property
        Private _FoundCountPublic As Integer
    
        <DataMember()>  _
        Public Property Id() As Integer
            Get
                Return Me._Id
            End Get
            Set
                ' Id defaults to 0, and Equals keeps repeated sets of the same Id silent.
                If (Not Me._Id.Equals(value)) Then
                    Me._Id = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        Private _Id As Integer
    
        <DataMember()>  _
        Public Property PriorityPoints() As Nullable(Of Integer)
            Get
                Return Me._PriorityPoints
            End Get
            Set
                ' Nullable Equals: 3 over 3 is silent, while 3 over Nothing raises PriorityPoints.
                If (Not Me._PriorityPoints.Equals(value)) Then
                    Me._PriorityPoints = value
                    Me.RaisePropertyChanged("PriorityPoints")
                End If
            End Set
        End Property
        Private _PriorityPoints As Nullable(Of Integer)
    
        <DataMember()>  _
        Public Property PriorityPointsPublic() As Integer
            Get
                Return Me._PriorityPointsPublic
            End Get
            Set
                ' Plain Integer, so assigning 0 over the default 0 raises nothing.
                If (Not Me._PriorityPointsPublic.Equals(value)) Then
                    Me._PriorityPointsPublic = value
                    Me.RaisePropertyChanged("PriorityPointsPublic")
                End If
            End Set
        End Property
        Private _PriorityPointsPublic As Integer
    
        <DataMember()>  _
        Public Property UsedCount() As Nullable(Of Integer)
            Get
                Return Me._UsedCount
            End Get
            Set
                ' Nullable, so 0 and Nothing are different values here, and switching between them
                ' raises UsedCount.
                If (Not Me._UsedCount.Equals(value)) Then
                    Me._UsedCount = value
                    Me.RaisePropertyChanged("UsedCount")
                End If
            End Set
        End Property
        Private _UsedCount As Nullable(Of Integer)
    
        <DataMember()>  _
        Public Property UsedCountPublic() As Integer
            Get
                Return Me._UsedCountPublic
            End Get
            Set
                If (Not Me._UsedCountPublic.Equals(value)) Then
                    Me._UsedCountPublic = value
                    Me.RaisePropertyChanged("UsedCountPublic")
                End If
            End Set
        End Property
        Private _UsedCountPublic As Integer
    
        ''' <summary>
        ''' Nullable date, where Nothing stands for no usage date; UsedDatePublic, by contrast,
        ''' always holds a Date.
        ''' </summary>
        <DataMember()>  _
        Public Property UsedDate() As Nullable(Of Date)
            Get
                Return Me._UsedDate
            End Get
            Set
                If (Not Me._UsedDate.Equals(value)) Then
                    Me._UsedDate = value
                    Me.RaisePropertyChanged("UsedDate")
                End If
            End Set
        End Property
        Private _UsedDate As Nullable(Of Date)
    
        <DataMember()>  _
        Public Property UsedDatePublic() As Date
            Get
                Return Me._UsedDatePublic
            End Get
            Set
                ' Date Equals compares ticks, so two values at the same instant are equal whatever
                ' their Kind. The field holds Date.MinValue until set.
                If (Not Me._UsedDatePublic.Equals(value)) Then
                    Me._UsedDatePublic = value
                    Me.RaisePropertyChanged("UsedDatePublic")
                End If
            End Set
        End Property
        Private _UsedDatePublic As Date
    
    #End Region
    
    #Region "Navigation Properties"
    
        ''' <summary>
        ''' Back link to the owning item, compared by instance. It is kept apart from
        ''' fSimpleItemSetReference below, which its setter does not touch.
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
    
        <DataMember()>  _
        Public Property fSimpleItemSetReference() As EntityReferenceOffSimpleItemSetgP8H5mRr
            Get
                Return Me._fSimpleItemSetReference
            End Get
            Set
                ' Only a different reference object raises fSimpleItemSetReference; Nothing over
                ' Nothing is silent.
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
