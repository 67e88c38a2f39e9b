' Carries one frequency record between client and service as a data contract, with eleven
' primitive values and two links back to an owning fSimpleItemSet. Every setter follows one
' pattern: compare the incoming value with the backing field, store it only when it differs, then
' pass the property's name as a string to the inherited RaisePropertyChanged. The class holds
' state only; nothing is computed, and no setter depends on another, so properties can be assigned
' in any order.
Imports System.Runtime.Serialization
Imports System.Windows

Namespace ServiceReference1
    ''' <summary>
    ''' Data contract for a frequency entry. IsReference keeps identity, so the back link to
    ''' fSimpleItemSet does not cause endless serialization.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <DataContract(Name:="fFrequencySet", [Namespace]:="http://schemas.datacontract.org/2004/07/INPUT___WebDatabase.Web", IsReference:=True)>  _
    Public Class fFrequencySet
        Inherits EntityObject
    
    #Region "Primitive Properties"
    
        ''' <summary>
        ''' DataMember without a Name uses the property name as the wire name, so renaming any of
        ''' these properties changes the contract and stops it matching the service side.
        ''' </summary>
        <DataMember()>  _
        Public Property EnvelopeActive() As Boolean
            Get
                Return Me._EnvelopeActive
            End Get
            Set
                ' Boolean.Equals compares values, so assigning the current value is a no-op: with
                ' the field False, setting False stores nothing and notifies nothing, while
                ' setting True stores it and passes "EnvelopeActive" on.
                If (Not Me._EnvelopeActive.Equals(value)) Then
                    Me._EnvelopeActive = value
                    ' The name is a literal string and must match the property name exactly; a
                    ' rename that misses this string leaves listeners hearing the old name.
                    Me.RaisePropertyChanged("EnvelopeActive")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Backing fields start at their type defaults (False, 0, 0.0, Nothing), so a first
        ''' assignment of a default value raises no notification.
        ''' </summary>
        Private _EnvelopeActive As Boolean
    
        <DataMember()>  _
        Public Property Frequency() As Double
            Get
                Return Me._Frequency
            End Get
            Set
                ' Double.Equals treats NaN as equal to NaN and 0.0 as equal to -0.0. Setting
                ' either of these over its counterpart raises no notification.
                If (Not Me._Frequency.Equals(value)) Then
                    Me._Frequency = value
                    Me.RaisePropertyChanged("Frequency")
                End If
            End Set
        End Property
        Private _Frequency As Double
    
        <DataMember()>  _
        Public Property Id() As Integer
            Get
                Return Me._Id
            End Get
            Set
                ' Integer.Equals means setting Id to 0 on a fresh object is silent, because the
                ' field already holds 0; only a non-zero Id triggers "Id".
                If (Not Me._Id.Equals(value)) Then
                    Me._Id = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        Private _Id As Integer
    
        <DataMember()>  _
        Public Property IsRunning() As Boolean
            Get
                Return Me._IsRunning
            End Get
            Set
                If (Not Me._IsRunning.Equals(value)) Then
                    Me._IsRunning = value
                    Me.RaisePropertyChanged("IsRunning")
                End If
            End Set
        End Property
        Private _IsRunning As Boolean
    
        <DataMember()>  _
        Public Property IsSelected() As Boolean
            Get
                Return Me._IsSelected
            End Get
            Set
                If (Not Me._IsSelected.Equals(value)) Then
                    Me._IsSelected = value
                    Me.RaisePropertyChanged("IsSelected")
                End If
            End Set
        End Property
        Private _IsSelected As Boolean
    
        <DataMember()>  _
        Public Property IsVisible() As Boolean
            Get
                Return Me._IsVisible
            End Get
            Set
                If (Not Me._IsVisible.Equals(value)) Then
                    Me._IsVisible = value
                    Me.RaisePropertyChanged("IsVisible")
                End If
            End Set
        End Property
        Private _IsVisible As Boolean
    
        <DataMember()>  _
        Public Property MeasureValuePercent() As Double
            Get
                Return Me._MeasureValuePercent
            End Get
            Set
                ' Like Frequency, this uses Double.Equals. No range is enforced here, so any
                ' Double, including negative values or values over 100, is stored.
                If (Not Me._MeasureValuePercent.Equals(value)) Then
                    Me._MeasureValuePercent = value
                    Me.RaisePropertyChanged("MeasureValuePercent")
                End If
            End Set
        End Property
        Private _MeasureValuePercent As Double
    
        <DataMember()>  _
        Public Property PowerPercent() As Double
            Get
                Return Me._PowerPercent
            End Get
            Set
                ' PowerPercent uses the same Double.Equals rules as Frequency and, like
                ' MeasureValuePercent, accepts any Double without a range check.
                If (Not Me._PowerPercent.Equals(value)) Then
                    Me._PowerPercent = value
                    Me.RaisePropertyChanged("PowerPercent")
                End If
            End Set
        End Property
        Private _PowerPercent As Double
    
        <DataMember()>  _
        Public Property Time() As Long
            Get
                Return Me._Time
            End Get
            Set
                ' Time is a Long, and any value is accepted without checks.
                If (Not Me._Time.Equals(value)) Then
                    Me._Time = value
                    Me.RaisePropertyChanged("Time")
                End If
            End Set
        End Property
        Private _Time As Long
    
        <DataMember()>  _
        Public Property WaveForm() As Integer
            Get
                Return Me._WaveForm
            End Get
            Set
                ' WaveForm is stored as a plain Integer. No set of allowed values is checked here.
                If (Not Me._WaveForm.Equals(value)) Then
                    Me._WaveForm = value
                    Me.RaisePropertyChanged("WaveForm")
                End If
            End Set
        End Property
        Private _WaveForm As Integer
    
        <DataMember()>  _
        Public Property WobblePercent() As Double
            Get
                Return Me._WobblePercent
            End Get
            Set
                ' WobblePercent follows the same Double.Equals rules, so NaN over NaN or -0.0 over
                ' 0.0 stays silent, and no range is enforced.
                If (Not Me._WobblePercent.Equals(value)) Then
                    Me._WobblePercent = value
                    Me.RaisePropertyChanged("WobblePercent")
                End If
            End Set
        End Property
        Private _WobblePercent As Double
    
    #End Region
    
    #Region "Navigation Properties"
    
        ''' <summary>
        ''' This is the back link to the owning item. Setting it does not touch
        ''' fSimpleItemSetReference, so the two can disagree.
        ''' </summary>
        <DataMember()>  _
        Public Property fSimpleItemSet() As fSimpleItemSet
            Get
                Return Me._fSimpleItemSet
            End Get
            Set
                ' This compares with Is, by reference rather than content: a different
                ' fSimpleItemSet instance holding identical data counts as a change and is stored,
                ' while reassigning the same instance, or Nothing over Nothing, does nothing.
                If (Not (Me._fSimpleItemSet) Is value) Then
                    Me._fSimpleItemSet = value
                    Me.RaisePropertyChanged("fSimpleItemSet")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Holds the object itself; with IsReference on the contract, a shared owner is written
        ''' once and referred to by id, so many entries can point at one owner instance.
        ''' </summary>
        Private _fSimpleItemSet As fSimpleItemSet
    
        ''' <summary>
        ''' A second DataMember for the owner, typed as EntityReferenceOffSimpleItemSetgP8H5mRr; it
        ''' is serialized alongside fSimpleItemSet and set independently of it.
        ''' </summary>
        <DataMember()>  _
        Public Property fSimpleItemSetReference() As EntityReferenceOffSimpleItemSetgP8H5mRr
            Get
                Return Me._fSimpleItemSetReference
            End Get
            Set
                ' Same reference test as the fSimpleItemSet setter: only assigning a different
                ' instance, or switching between Nothing and an instance, stores the value and
                ' raises "fSimpleItemSetReference".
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
