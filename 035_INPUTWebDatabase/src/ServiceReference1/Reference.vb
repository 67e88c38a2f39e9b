' Defines the client-side data contracts and asynchronous completion argument types used when
' talking to a web service. EntityKey and EntityKeyMember are serializable records whose setters
' store a new value and raise PropertyChanged only when it is a different object reference, while
' RelatedEnd carries only the notification plumbing. The three CompletedEventArgs classes keep the
' raw result array alongside the error, cancellation flag and user state held by
' AsyncCompletedEventArgs. Their Result properties first rethrow any stored failure, then cast
' element zero of the array to the type each operation returns.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.ServiceModel


Namespace ServiceReference1

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="EntityKey", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data", IsReference:=true)>  _
    Partial Public Class EntityKey
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Backing store for EntityContainerName; the DataMember attribute sits on the property, so
        ''' serialization goes through the getter and setter rather than this field.
        ''' </summary>
        Private EntityContainerNameField As String
        
        ''' <summary>
        ''' Holds the members that make up the key; swapping in a new collection raises
        ''' PropertyChanged here, but adding or removing items only raises the collection's own
        ''' CollectionChanged event.
        ''' </summary>
        Private EntityKeyValuesField As System.Collections.ObjectModel.ObservableCollection(Of EntityKeyMember)
        
        Private EntitySetNameField As String
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EntityContainerName() As String
            Get
                Return Me.EntityContainerNameField
            End Get
            Set
                ' The test compares references, not text, so assigning an equal string that is a
                ' separate instance still counts as a change and raises the event, while assigning
                ' the same instance, or Nothing over Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.EntityContainerNameField, value) <> true) Then
                    Me.EntityContainerNameField = value
                    Me.RaisePropertyChanged("EntityContainerName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EntityKeyValues() As System.Collections.ObjectModel.ObservableCollection(Of EntityKeyMember)
            Get
                Return Me.EntityKeyValuesField
            End Get
            Set
                ' Same reference rule as the other setters: assigning the collection already held
                ' is ignored, and assigning Nothing over an existing collection clears it and
                ' notifies.
                If (Object.ReferenceEquals(Me.EntityKeyValuesField, value) <> true) Then
                    Me.EntityKeyValuesField = value
                    Me.RaisePropertyChanged("EntityKeyValues")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EntitySetName() As String
            Get
                Return Me.EntitySetNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EntitySetNameField, value) <> true) Then
                    Me.EntitySetNameField = value
                    Me.RaisePropertyChanged("EntitySetName")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Declaring the event makes Visual Basic add a hidden delegate field named
        ''' PropertyChangedEvent, which RaisePropertyChanged reads directly.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the delegate to a local first means a handler removed on another thread
            ' between the check and the call cannot turn the invocation into a null reference.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' With no subscribers the delegate is Nothing and the notification is simply skipped.
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(StructuralObject)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityObject)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(System.Collections.ObjectModel.ObservableCollection(Of EntityKeyMember))),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityKey)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityReferenceOffStatisticSetgP8H5mRr)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityReferenceOffManufacturerSetgP8H5mRr)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(RelatedEnd)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityReference)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityReferenceOffSimpleItemSetgP8H5mRr)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(fStatisticSet)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(fManufacturerSet)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(fFrequencySet)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(System.Collections.ObjectModel.ObservableCollection(Of fFrequencySet))),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(fSimpleItemSet)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(System.Collections.ObjectModel.ObservableCollection(Of fSimpleItemSet))),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="EntityKeyMember", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data")>  _
    Partial Public Class EntityKeyMember
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private KeyField As String
        
        ''' <summary>
        ''' Value is typed Object, so on deserialization the serializer can only resolve content to
        ''' types it knows, such as primitives and the types named in the KnownType attributes on
        ''' this class.
        ''' </summary>
        Private ValueField As Object
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Key() As String
            Get
                Return Me.KeyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.KeyField, value) <> true) Then
                    Me.KeyField = value
                    Me.RaisePropertyChanged("Key")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Value() As Object
            Get
                Return Me.ValueField
            End Get
            Set
                ' Because the comparison is by reference, value types behave surprisingly:
                ' assigning the Integer 5 twice boxes two separate objects, so both assignments
                ' raise the event.
                If (Object.ReferenceEquals(Me.ValueField, value) <> true) Then
                    Me.ValueField = value
                    Me.RaisePropertyChanged("Value")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="RelatedEnd", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityReferenceOffManufacturerSetgP8H5mRr)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityReferenceOffStatisticSetgP8H5mRr)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityReferenceOffSimpleItemSetgP8H5mRr)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityReference))>  _
    Partial Public Class RelatedEnd
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' RelatedEnd declares no data members of its own; no member here calls
        ''' RaisePropertyChanged, which stays available to derived types.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Partial Public Class GetSimpleItemSetsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw result array handed over by the service client; Result reads only element zero.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Exception, cancellation flag and user state go to the base class, which Result relies on
        ''' to decide whether reading is allowed.
        ''' </summary>
        Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<summary>
        '''Wird ausgelöst, wenn die Dienstoperation oder Dienstoperationen erfolgreich abgeschlossen werden.
        '''</summary>
        Public ReadOnly Property Result() As System.Collections.ObjectModel.ObservableCollection(Of fSimpleItemSet)
            Get
                ' RaiseExceptionIfNecessary throws if the call was cancelled or ended with an
                ' error, so the cast below is reached only after a successful call; handlers
                ' should check Error or Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element comes back as Nothing, while an element of any other type
                ' throws InvalidCastException.
                Return CType(Me.results(0),System.Collections.ObjectModel.ObservableCollection(Of fSimpleItemSet))
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Partial Public Class AddSimpleItemSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same layout as the other completion classes: the operation's return value sits in
        ''' element zero.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Passes failure and cancellation state to the base class so Result can rethrow it.
        ''' </summary>
        Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<summary>
        '''Wird ausgelöst, wenn die Dienstoperation oder Dienstoperationen erfolgreich abgeschlossen werden.
        '''</summary>
        Public ReadOnly Property Result() As Integer
            Get
                ' Throws instead of returning a default when the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                ' Under Visual Basic conversion rules a boxed Integer unboxes directly, a Nothing
                ' element yields 0, and a string such as "42" converts to 42 rather than failing.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Partial Public Class DefaultSimpleItemSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element zero holds the single item returned by the operation.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The base class stores exception, cancellation and user state for the check in Result.
        ''' </summary>
        Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<summary>
        '''Wird ausgelöst, wenn die Dienstoperation oder Dienstoperationen erfolgreich abgeschlossen werden.
        '''</summary>
        Public ReadOnly Property Result() As fSimpleItemSet
            Get
                ' Guards the cast so a failed or cancelled call surfaces as an exception when
                ' Result is read.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element passes through as Nothing, so callers should be ready for an
                ' absent item.
                Return CType(Me.results(0),fSimpleItemSet)
            End Get
        End Property
    End Class
End Namespace
