' Defines the data contracts that this client exchanges with a service. A base class keeps XML
' elements the contracts do not declare and raises change notifications. An entity base adds a
' key, and the record classes describe projects, sprints, issues, messages and timing values. Each
' record keeps one private backing field per value and exposes it through a DataMember property.
' The setter stores a value only when it differs from the current one, then raises PropertyChanged
' with the property's own name. The DataContractSerializer reads and writes through these
' properties, so deserializing runs the same setters a caller would. Records refer to one another
' through integer id properties such as ProjectSet_Id, not through object references.
Namespace ServiceReference1
    
    ''' <summary>
    ''' Serializable lets the binary formatter handle the class, and DebuggerStepThrough makes the
    ''' debugger step over these accessors. Because DataContract sets IsReference, the
    ''' DataContractSerializer writes each object once and refers back to it by id, so shared or
    ''' cyclic graphs keep their object identity. The KnownType list lets a payload declared as this
    ''' base carry any listed subclass. A new entity subclass must be added here and on
    ''' EntityObject, or the serializer rejects it where a base type is expected.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="StructuralObject", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses", IsReference:=true),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityObject)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Project)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Sprint)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Issue)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Message)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Timestamp)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(User))>  _
    Public Class StructuralObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps this field out of binary serialization, so only the data-contract
        ''' path preserves unknown elements. After a binary round trip the field is left as Nothing.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' The DataContractSerializer fills this with any elements the payload holds that these
        ''' contracts do not declare, and writes them back out on the next serialization. Those
        ''' values therefore survive a read, modify and send cycle on this client. Browsable(False)
        ''' hides the property from designers and property grids.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' No PropertyChanged is raised here, unlike the DataMember setters in the
                ' subclasses, so bindings are not told when the extension data is replaced.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Raised by RaisePropertyChanged after a setter has stored a changed value. Listeners use
        ''' the name in the event args to decide which property to refresh.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every DataMember setter in the subclasses calls this after assigning its field. The
        ''' string passed must match the property name exactly, because listeners match on it and
        ''' the compiler does not check it. Renaming a property means updating its string as well.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent with no handlers attached does nothing, so setters run during
            ' deserialization, before anyone subscribes, cause no error. Handlers run
            ' synchronously on the setter's thread, before the setter returns.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<summary>
    '''No documentation is available.
    '''</summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="EntityObject", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data.Objects.DataClasses", IsReference:=true),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Project)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Sprint)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Issue)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Message)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Timestamp)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(User))>  _
    Public Class EntityObject
        Inherits StructuralObject
        
        ''' <summary>
        ''' OptionalField lets the binary formatter accept a stream that lacks this field and leave
        ''' it at its default. Each DataMember backing field in these classes carries the same
        ''' attribute.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EntityKeyField As EntityKey
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EntityKey() As EntityKey
            Get
                ' The getter has no side effects and raises no event. Only the setter below can
                ' notify listeners.
                Return Me.EntityKeyField
            End Get
            Set
                ' The comparison uses ReferenceEquals rather than value equality. A different
                ' object with equal contents therefore still counts as a change and raises
                ' PropertyChanged.
                If (Object.ReferenceEquals(Me.EntityKeyField, value) <> true) Then
                    Me.EntityKeyField = value
                    ' The event fires only after the field is updated, so a handler that reads
                    ' EntityKey sees the new value.
                    Me.RaisePropertyChanged("EntityKey")
                End If
            End Set
        End Property
    End Class
    
    '''<summary>
    '''No documentation is available.
    '''</summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Project", [Namespace]:="http://schemas.datacontract.org/2004/07/TBPM.Web", IsReference:=true)>  _
    Public Class Project
        Inherits EntityObject
        
        ''' <summary>
        ''' The DataContractSerializer writes EntityKey from the base class first, then this class's
        ''' members in alphabetical order. That is also their declaration order, so reordering the
        ''' declarations does not change the wire format. For a value-typed field such as this
        ''' Boolean, a missing element leaves the default, here False. An absent value cannot be
        ''' told apart from one sent as False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActiveField As Boolean
        
        ''' <summary>
        ''' A String member starts as Nothing and stays Nothing when the element is absent, so
        ''' readers must allow for Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CategoryField As String
        
        ''' <summary>
        ''' Nullable, so a missing or nil value stays Nothing instead of turning into 0. The other
        ''' Integer members of this class fall back to 0 instead.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CauseField As System.Nullable(Of Integer)
        
        ''' <summary>
        ''' Nullable, unlike the Date members of Timestamp, so an unknown creation time stays
        ''' Nothing rather than becoming Date.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateCreatedField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' A plain Integer, so a Project built on the client without assigning Id is sent with 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdField As Integer
        
        ''' <summary>
        ''' Stored exactly as given. Nothing here rejects negative or very large values, because the
        ''' setter only checks for a change.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PriorityPointsField As Integer
        
        ''' <summary>
        ''' Any Integer is accepted, and these classes give no meaning to particular values.
        ''' Checking which values are allowed is not done here.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As Integer
        
        ''' <summary>
        ''' Carried as a plain Integer rather than an object reference, so the serializer writes
        ''' only the number and never a nested object.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Timestamp_IdField As Integer
        
        ''' <summary>
        ''' Subject to the reference comparison described at the Category setter, like every String
        ''' member here.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TitleField As String
        
        ''' <summary>
        ''' Another integer link, stored like Timestamp_Id. A missing element leaves 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UserSet_IdField As Integer
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Active() As Boolean
            Get
                Return Me.ActiveField
            End Get
            Set
                ' Boolean.Equals compares values, so assigning the current value neither writes
                ' nor notifies. For example, if Active is already True, setting True again does
                ' nothing, while setting False stores it and raises "Active".
                If (Me.ActiveField.Equals(value) <> true) Then
                    Me.ActiveField = value
                    Me.RaisePropertyChanged("Active")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Category() As String
            Get
                Return Me.CategoryField
            End Get
            Set
                ' ReferenceEquals on strings means only the identical instance is skipped, and
                ' Nothing over Nothing is also skipped. A distinct String with the same text, such
                ' as one just read from an input box, still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.CategoryField, value) <> true) Then
                    Me.CategoryField = value
                    Me.RaisePropertyChanged("Category")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cause() As System.Nullable(Of Integer)
            Get
                Return Me.CauseField
            End Get
            Set
                ' Nullable.Equals compares by value. Nothing to Nothing counts as equal and is
                ' skipped, Nothing to 0 is a change, and 5 to 5 is skipped.
                If (Me.CauseField.Equals(value) <> true) Then
                    Me.CauseField = value
                    Me.RaisePropertyChanged("Cause")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DateCreated() As System.Nullable(Of Date)
            Get
                Return Me.DateCreatedField
            End Get
            Set
                ' Date equality compares only the tick count. Two values for the same instant with
                ' different Kind count as equal, so the stored Kind is not replaced.
                If (Me.DateCreatedField.Equals(value) <> true) Then
                    Me.DateCreatedField = value
                    Me.RaisePropertyChanged("DateCreated")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                ' Same reference-based check as Category. Replacing a description with an
                ' identical but separate string still notifies.
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                ' Integer equality by value. Because the field already defaults to 0, assigning 0
                ' to a new Project raises nothing.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PriorityPoints() As Integer
            Get
                Return Me.PriorityPointsField
            End Get
            Set
                ' Assigning the same number again, such as 8 over 8, is skipped. Any other
                ' Integer, including a negative one, is stored and notifies.
                If (Me.PriorityPointsField.Equals(value) <> true) Then
                    Me.PriorityPointsField = value
                    Me.RaisePropertyChanged("PriorityPoints")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property State() As Integer
            Get
                Return Me.StateField
            End Get
            Set
                ' Only an actual change notifies. Moving State from 2 to 3 raises "State", but
                ' assigning 3 again does not.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Timestamp_Id() As Integer
            Get
                Return Me.Timestamp_IdField
            End Get
            Set
                ' Value comparison on the id. Setting 0 on a fresh object raises nothing, because
                ' 0 is already the default.
                If (Me.Timestamp_IdField.Equals(value) <> true) Then
                    Me.Timestamp_IdField = value
                    Me.RaisePropertyChanged("Timestamp_Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Title() As String
            Get
                Return Me.TitleField
            End Get
            Set
                ' Title uses the reference comparison, so notification depends on the String
                ' instance, not on its text.
                If (Object.ReferenceEquals(Me.TitleField, value) <> true) Then
                    Me.TitleField = value
                    Me.RaisePropertyChanged("Title")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserSet_Id() As Integer
            Get
                Return Me.UserSet_IdField
            End Get
            Set
                ' The last member in wire order for Project. Same Integer change check as the
                ' other ids.
                If (Me.UserSet_IdField.Equals(value) <> true) Then
                    Me.UserSet_IdField = value
                    Me.RaisePropertyChanged("UserSet_Id")
                End If
            End Set
        End Property
    End Class
    
    '''<summary>
    '''No documentation is available.
    '''</summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Sprint", [Namespace]:="http://schemas.datacontract.org/2004/07/TBPM.Web", IsReference:=true)>  _
    Public Class Sprint
        Inherits EntityObject
        
        ''' <summary>
        ''' Sprint has the same members and setter logic as Project, minus Category and plus
        ''' ProjectSet_Id. Members are matched by element name and each class declares its own
        ''' copies, so a change to one class's members does not carry over to the others.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActiveField As Boolean
        
        ''' <summary>
        ''' Nullable like Project's Cause. A missing value stays Nothing rather than 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CauseField As System.Nullable(Of Integer)
        
        ''' <summary>
        ''' Nullable Date. A missing value stays Nothing instead of Date.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateCreatedField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PriorityPointsField As Integer
        
        ''' <summary>
        ''' An integer link sorted between PriorityPoints and State on the wire. A payload without
        ''' it leaves 0, which the setter does not reject.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProjectSet_IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Timestamp_IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TitleField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UserSet_IdField As Integer
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Active() As Boolean
            Get
                Return Me.ActiveField
            End Get
            Set
                ' Same value check as Project.Active. Repeating the current value causes no event.
                If (Me.ActiveField.Equals(value) <> true) Then
                    Me.ActiveField = value
                    Me.RaisePropertyChanged("Active")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cause() As System.Nullable(Of Integer)
            Get
                Return Me.CauseField
            End Get
            Set
                ' Nothing to Nothing and equal numbers are skipped. Any change between Nothing and
                ' a number, or between two numbers, notifies.
                If (Me.CauseField.Equals(value) <> true) Then
                    Me.CauseField = value
                    Me.RaisePropertyChanged("Cause")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DateCreated() As System.Nullable(Of Date)
            Get
                Return Me.DateCreatedField
            End Get
            Set
                If (Me.DateCreatedField.Equals(value) <> true) Then
                    Me.DateCreatedField = value
                    Me.RaisePropertyChanged("DateCreated")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                ' A reference comparison, so equal text held in a separate String instance still
                ' notifies.
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                ' Value comparison. A new Sprint given Id 0 raises nothing.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PriorityPoints() As Integer
            Get
                Return Me.PriorityPointsField
            End Get
            Set
                If (Me.PriorityPointsField.Equals(value) <> true) Then
                    Me.PriorityPointsField = value
                    Me.RaisePropertyChanged("PriorityPoints")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ProjectSet_Id() As Integer
            Get
                Return Me.ProjectSet_IdField
            End Get
            Set
                ' Stores the new link and raises "ProjectSet_Id" only if the number differs.
                ' Nothing here checks that the number matches any Project.
                If (Me.ProjectSet_IdField.Equals(value) <> true) Then
                    Me.ProjectSet_IdField = value
                    Me.RaisePropertyChanged("ProjectSet_Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property State() As Integer
            Get
                Return Me.StateField
            End Get
            Set
                ' Any Integer is accepted. Only a value different from the stored one notifies.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Timestamp_Id() As Integer
            Get
                Return Me.Timestamp_IdField
            End Get
            Set
                If (Me.Timestamp_IdField.Equals(value) <> true) Then
                    Me.Timestamp_IdField = value
                    Me.RaisePropertyChanged("Timestamp_Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Title() As String
            Get
                Return Me.TitleField
            End Get
            Set
                ' Same reference rule as the other String setters.
                If (Object.ReferenceEquals(Me.TitleField, value) <> true) Then
                    Me.TitleField = value
                    Me.RaisePropertyChanged("Title")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserSet_Id() As Integer
            Get
                Return Me.UserSet_IdField
            End Get
            Set
                ' Same Integer change check as the other ids in this class.
                If (Me.UserSet_IdField.Equals(value) <> true) Then
                    Me.UserSet_IdField = value
                    Me.RaisePropertyChanged("UserSet_Id")
                End If
            End Set
        End Property
    End Class
    
    '''<summary>
    '''No documentation is available.
    '''</summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Issue", [Namespace]:="http://schemas.datacontract.org/2004/07/TBPM.Web", IsReference:=true)>  _
    Public Class Issue
        Inherits EntityObject
        
        ''' <summary>
        ''' Issue repeats Sprint's shape, swapping ProjectSet_Id for SprintSet_Id and adding Kind.
        ''' Wire order is again alphabetical, with Kind between Id and PriorityPoints.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActiveField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CauseField As System.Nullable(Of Integer)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateCreatedField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdField As Integer
        
        ''' <summary>
        ''' A raw Integer with no range check. A missing element leaves 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KindField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PriorityPointsField As Integer
        
        ''' <summary>
        ''' An integer link. As with the other ids, the serializer writes just the number.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SprintSet_IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Timestamp_IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TitleField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UserSet_IdField As Integer
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Active() As Boolean
            Get
                Return Me.ActiveField
            End Get
            Set
                ' Boolean value comparison. Repeated assignments are silent.
                If (Me.ActiveField.Equals(value) <> true) Then
                    Me.ActiveField = value
                    Me.RaisePropertyChanged("Active")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cause() As System.Nullable(Of Integer)
            Get
                Return Me.CauseField
            End Get
            Set
                ' Nullable value comparison. For example, 4 to Nothing notifies, and Nothing to
                ' Nothing does not.
                If (Me.CauseField.Equals(value) <> true) Then
                    Me.CauseField = value
                    Me.RaisePropertyChanged("Cause")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DateCreated() As System.Nullable(Of Date)
            Get
                Return Me.DateCreatedField
            End Get
            Set
                ' Compares ticks only. An equal instant with a different Kind is not stored.
                If (Me.DateCreatedField.Equals(value) <> true) Then
                    Me.DateCreatedField = value
                    Me.RaisePropertyChanged("DateCreated")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                ' A reference comparison on the String, as in the other classes.
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Kind() As Integer
            Get
                Return Me.KindField
            End Get
            Set
                ' Setting Kind from 1 to 2 raises "Kind", and setting 2 again does not. No other
                ' member is touched.
                If (Me.KindField.Equals(value) <> true) Then
                    Me.KindField = value
                    Me.RaisePropertyChanged("Kind")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PriorityPoints() As Integer
            Get
                Return Me.PriorityPointsField
            End Get
            Set
                ' Stored as given, since the setter only checks for a change.
                If (Me.PriorityPointsField.Equals(value) <> true) Then
                    Me.PriorityPointsField = value
                    Me.RaisePropertyChanged("PriorityPoints")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SprintSet_Id() As Integer
            Get
                Return Me.SprintSet_IdField
            End Get
            Set
                ' Changing the link notifies under the exact name "SprintSet_Id". Bindings depend
                ' on that string matching the property name.
                If (Me.SprintSet_IdField.Equals(value) <> true) Then
                    Me.SprintSet_IdField = value
                    Me.RaisePropertyChanged("SprintSet_Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property State() As Integer
            Get
                Return Me.StateField
            End Get
            Set
                ' The same change-only rule as the other State setters.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Timestamp_Id() As Integer
            Get
                Return Me.Timestamp_IdField
            End Get
            Set
                If (Me.Timestamp_IdField.Equals(value) <> true) Then
                    Me.Timestamp_IdField = value
                    Me.RaisePropertyChanged("Timestamp_Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Title() As String
            Get
                Return Me.TitleField
            End Get
            Set
                ' Only a different String instance, or a change to or from Nothing, notifies.
                If (Object.ReferenceEquals(Me.TitleField, value) <> true) Then
                    Me.TitleField = value
                    Me.RaisePropertyChanged("Title")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserSet_Id() As Integer
            Get
                Return Me.UserSet_IdField
            End Get
            Set
                ' Value comparison on the id. The default 0 is kept silently.
                If (Me.UserSet_IdField.Equals(value) <> true) Then
                    Me.UserSet_IdField = value
                    Me.RaisePropertyChanged("UserSet_Id")
                End If
            End Set
        End Property
    End Class
    
    '''<summary>
    '''No documentation is available.
    '''</summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Message", [Namespace]:="http://schemas.datacontract.org/2004/07/TBPM.Web", IsReference:=true)>  _
    Public Class Message
        Inherits EntityObject
        
        ''' <summary>
        ''' Message has no Cause, Description, PriorityPoints, State or Timestamp_Id. It adds
        ''' DateEdited, IssueSet_Id, MessageContent and UserReads.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActiveField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateCreatedField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Nullable, so a message with no edit time keeps Nothing rather than a placeholder date.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateEditedField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdField As Integer
        
        ''' <summary>
        ''' An integer link, serialized as a bare number. A missing element leaves 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IssueSet_IdField As Integer
        
        ''' <summary>
        ''' A free-text body kept as a single String. Its length and content are not checked here.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MessageContentField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TitleField As String
        
        ''' <summary>
        ''' A single String, not a collection, and this class does not interpret what it contains.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UserReadsField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UserSet_IdField As Integer
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Active() As Boolean
            Get
                Return Me.ActiveField
            End Get
            Set
                ' Boolean value comparison. Setting the current value again is silent.
                If (Me.ActiveField.Equals(value) <> true) Then
                    Me.ActiveField = value
                    Me.RaisePropertyChanged("Active")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DateCreated() As System.Nullable(Of Date)
            Get
                Return Me.DateCreatedField
            End Get
            Set
                ' Nullable Date compared by ticks. Nothing to Nothing is skipped.
                If (Me.DateCreatedField.Equals(value) <> true) Then
                    Me.DateCreatedField = value
                    Me.RaisePropertyChanged("DateCreated")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DateEdited() As System.Nullable(Of Date)
            Get
                Return Me.DateEditedField
            End Get
            Set
                ' Assigning Nothing to an edit time that has a value notifies. Assigning an equal
                ' instant does not.
                If (Me.DateEditedField.Equals(value) <> true) Then
                    Me.DateEditedField = value
                    Me.RaisePropertyChanged("DateEdited")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                ' Value comparison. A new Message left at Id 0 raises nothing.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IssueSet_Id() As Integer
            Get
                Return Me.IssueSet_IdField
            End Get
            Set
                ' Notifies only when the linked number actually changes.
                If (Me.IssueSet_IdField.Equals(value) <> true) Then
                    Me.IssueSet_IdField = value
                    Me.RaisePropertyChanged("IssueSet_Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MessageContent() As String
            Get
                Return Me.MessageContentField
            End Get
            Set
                ' The body is compared by reference. Replacing it with identical text in a new
                ' String still raises "MessageContent".
                If (Object.ReferenceEquals(Me.MessageContentField, value) <> true) Then
                    Me.MessageContentField = value
                    Me.RaisePropertyChanged("MessageContent")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Title() As String
            Get
                Return Me.TitleField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TitleField, value) <> true) Then
                    Me.TitleField = value
                    Me.RaisePropertyChanged("Title")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserReads() As String
            Get
                Return Me.UserReadsField
            End Get
            Set
                ' The reference check applies here too. Rebuilding the same text as a new String
                ' counts as a change.
                If (Object.ReferenceEquals(Me.UserReadsField, value) <> true) Then
                    Me.UserReadsField = value
                    Me.RaisePropertyChanged("UserReads")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserSet_Id() As Integer
            Get
                Return Me.UserSet_IdField
            End Get
            Set
                ' The last member in wire order for Message. Same Integer change check as the
                ' other ids.
                If (Me.UserSet_IdField.Equals(value) <> true) Then
                    Me.UserSet_IdField = value
                    Me.RaisePropertyChanged("UserSet_Id")
                End If
            End Set
        End Property
    End Class
    
    '''<summary>
    '''No documentation is available.
    '''</summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Timestamp", [Namespace]:="http://schemas.datacontract.org/2004/07/TBPM.Web", IsReference:=true)>  _
    Public Class Timestamp
        Inherits EntityObject
        
        ''' <summary>
        ''' Timestamp holds read, write, planned and real timing values. Unlike the other records,
        ''' all of its Date fields are non-nullable, and it adds two Double hour counts.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdField As Integer
        
        ''' <summary>
        ''' A non-nullable Date. If the element is absent the value is Date.MinValue, so readers
        ''' cannot tell "never set" from that minimum date.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastReadField As Date
        
        ''' <summary>
        ''' A plain Integer link. A missing element gives 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastReadByUser_IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastWriteField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastWriteByUser_IdField As Integer
        
        ''' <summary>
        ''' A non-nullable Date like LastRead. The class itself does not require PlannedEnd to be
        ''' later than PlannedStart.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PlannedEndField As Date
        
        ''' <summary>
        ''' A Double kept exactly as received, with no rounding or range check, so fractional and
        ''' negative hours are both stored.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PlannedManHoursField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PlannedStartField As Date
        
        ''' <summary>
        ''' A non-nullable Date. An end that has not been reached cannot be expressed as Nothing,
        ''' only as Date.MinValue or some chosen value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RealEndField As Date
        
        ''' <summary>
        ''' A Double with the same lack of range checks as PlannedManHours.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RealManHoursField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RealStartField As Date
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastRead() As Date
            Get
                Return Me.LastReadField
            End Get
            Set
                ' Date equality compares ticks only. Setting the same instant with a different
                ' Kind keeps the old value and raises nothing.
                If (Me.LastReadField.Equals(value) <> true) Then
                    Me.LastReadField = value
                    Me.RaisePropertyChanged("LastRead")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastReadByUser_Id() As Integer
            Get
                Return Me.LastReadByUser_IdField
            End Get
            Set
                ' Value comparison. Setting 7 over 7 is skipped, and any other number notifies.
                If (Me.LastReadByUser_IdField.Equals(value) <> true) Then
                    Me.LastReadByUser_IdField = value
                    Me.RaisePropertyChanged("LastReadByUser_Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastWrite() As Date
            Get
                Return Me.LastWriteField
            End Get
            Set
                ' The same tick-only comparison as LastRead.
                If (Me.LastWriteField.Equals(value) <> true) Then
                    Me.LastWriteField = value
                    Me.RaisePropertyChanged("LastWrite")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastWriteByUser_Id() As Integer
            Get
                Return Me.LastWriteByUser_IdField
            End Get
            Set
                ' Notifies only on a different Integer.
                If (Me.LastWriteByUser_IdField.Equals(value) <> true) Then
                    Me.LastWriteByUser_IdField = value
                    Me.RaisePropertyChanged("LastWriteByUser_Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PlannedEnd() As Date
            Get
                Return Me.PlannedEndField
            End Get
            Set
                ' Notifies only when the instant changes. No ordering against PlannedStart is
                ' checked here.
                If (Me.PlannedEndField.Equals(value) <> true) Then
                    Me.PlannedEndField = value
                    Me.RaisePropertyChanged("PlannedEnd")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PlannedManHours() As Double
            Get
                Return Me.PlannedManHoursField
            End Get
            Set
                ' Double.Equals treats NaN as equal to NaN and 0.0 as equal to -0.0. Setting NaN
                ' over NaN, or -0.0 over 0.0, therefore raises nothing, although the = operator
                ' would call NaN unequal to itself.
                If (Me.PlannedManHoursField.Equals(value) <> true) Then
                    Me.PlannedManHoursField = value
                    Me.RaisePropertyChanged("PlannedManHours")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PlannedStart() As Date
            Get
                Return Me.PlannedStartField
            End Get
            Set
                ' A tick-based comparison like the other Date setters. The end date is not
                ' consulted.
                If (Me.PlannedStartField.Equals(value) <> true) Then
                    Me.PlannedStartField = value
                    Me.RaisePropertyChanged("PlannedStart")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RealEnd() As Date
            Get
                Return Me.RealEndField
            End Get
            Set
                ' Assigning Date.MinValue over a real end date counts as a change and raises
                ' "RealEnd".
                If (Me.RealEndField.Equals(value) <> true) Then
                    Me.RealEndField = value
                    Me.RaisePropertyChanged("RealEnd")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RealManHours() As Double
            Get
                Return Me.RealManHoursField
            End Get
            Set
                ' The same Double.Equals rules as PlannedManHours. For example, 7.5 over 7.5 is
                ' silent, and 7.5 over 7.25 notifies.
                If (Me.RealManHoursField.Equals(value) <> true) Then
                    Me.RealManHoursField = value
                    Me.RaisePropertyChanged("RealManHours")
                End If
            End Set
        End Property
        
        '''<summary>
        '''No documentation is available.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RealStart() As Date
            Get
                Return Me.RealStartField
            End Get
            Set
                ' The last member in wire order for Timestamp. It follows the same
                ' change-then-notify sequence as every other DataMember setter.
                If (Me.RealStartField.Equals(value) <> true) Then
                    Me.RealStartField = value
                    Me.RaisePropertyChanged("RealStart")
                End If
            End Set
        End Property
    End Class
    
End Namespace
