' Holds the client-side data contracts for users and Entity Framework keys, and the proxy that
' calls the ServiceTBPM service. User, EntityKey and EntityKeyMember keep their state in private
' fields exposed through DataMember properties. Each setter stores a value and raises
' PropertyChanged only when the new value differs from the old one, compared by Equals for value
' types and by reference for strings, arrays and objects. DataContractSerializer reads and writes
' these properties whenever a message crosses the wire, so the setters also run while a reply is
' being deserialized. ServiceTBPMClient forwards each operation unchanged to the channel of its
' ClientBase, sending these objects as arguments and returning them as results, and most
' operations also take the caller's User as CurrentUser.
Namespace ServiceReference1
    
    ''' <summary>
    ''' Instances travel as the data contract named User in the namespace given here, and both name
    ''' and namespace must match the service side or the serializer will not map the XML to this
    ''' class. IsReference makes DataContractSerializer write an instance once with an id and refer
    ''' back to it, so the same User reached twice in one object graph becomes one shared object
    ''' again when read, and cycles can be serialized. RaisePropertyChanged is inherited, since this
    ''' class declares none.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="User", [Namespace]:="http://schemas.datacontract.org/2004/07/TBPM.Web", IsReference:=true)>  _
    Public Class User
        Inherits EntityObject
        
        ''' <summary>
        ''' Each backing field starts at its type's default and is changed only through its property
        ''' setter. OptionalField lets a formatter that honors Serializable read a stream that lacks
        ''' the field. DataContractSerializer ignores these fields and works through the DataMember
        ''' properties instead, which have no Order and so are written in alphabetical order of
        ''' name.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActiveField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActiveAdminField As Boolean
        
        ''' <summary>
        ''' Nullable, so a missing birthday is Nothing rather than a placeholder date; DateCreated
        ''' and DateModified always hold a Date and read as Date.MinValue on a new instance.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BirthdayField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CategoriesField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompanyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateCreatedField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateModifiedField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmailField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FirstNameField As String
        
        ''' <summary>
        ''' Defaults to 0, so a User that has never received an Id from the service reads as Id 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InstantMessengersField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LanguageField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NicknameField As String
        
        ''' <summary>
        ''' Held and serialized as a plain String like every other text member, so whatever is
        ''' assigned here goes out in each message that carries this User.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PasswordField As String
        
        ''' <summary>
        ''' Permission and Sex are plain Integers; this class gives their values no meaning and
        ''' accepts any Integer.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PermissionField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PhoneField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SexField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UserNoteField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WebsiteField As String
        
        '''<summary>
        '''Gets or sets the Active value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Active() As Boolean
            Get
                Return Me.ActiveField
            End Get
            Set
                ' Boolean Equals compares values, so assigning True to a property that is already
                ' True stores nothing and raises nothing; only a real change notifies listeners.
                If (Me.ActiveField.Equals(value) <> true) Then
                    Me.ActiveField = value
                    ' The literal must match the property name exactly; a misspelled name would
                    ' still raise the notification, but a listener waiting for Active would not
                    ' react to it.
                    Me.RaisePropertyChanged("Active")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the ActiveAdmin value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ActiveAdmin() As Boolean
            Get
                Return Me.ActiveAdminField
            End Get
            Set
                ' Because DataContractSerializer assigns values through these setters, a reply
                ' that carries ActiveAdmin as True passes this test on the freshly created object
                ' and raises the notification during deserialization.
                If (Me.ActiveAdminField.Equals(value) <> true) Then
                    Me.ActiveAdminField = value
                    Me.RaisePropertyChanged("ActiveAdmin")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Birthday value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Birthday() As System.Nullable(Of Date)
            Get
                Return Me.BirthdayField
            End Get
            Set
                ' Nullable Equals treats two Nothing values as equal and otherwise compares the
                ' dates: Nothing to Nothing raises nothing, Nothing to a date raises Birthday, and
                ' going from a date back to Nothing raises it again.
                If (Me.BirthdayField.Equals(value) <> true) Then
                    Me.BirthdayField = value
                    Me.RaisePropertyChanged("Birthday")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Categories value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Categories() As String
            Get
                Return Me.CategoriesField
            End Get
            Set
                ' Strings are compared by reference, not by text. If Categories holds "A" and a
                ' different String instance with the same characters "A" is assigned, the test
                ' fails, the new instance is stored and Categories is raised even though the text
                ' did not change.
                If (Object.ReferenceEquals(Me.CategoriesField, value) <> true) Then
                    Me.CategoriesField = value
                    Me.RaisePropertyChanged("Categories")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Company value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Company() As String
            Get
                Return Me.CompanyField
            End Get
            Set
                ' Assigning Nothing over Nothing, or the very instance already held, does nothing
                ' because ReferenceEquals returns True; any String replacing Nothing raises
                ' Company.
                If (Object.ReferenceEquals(Me.CompanyField, value) <> true) Then
                    Me.CompanyField = value
                    Me.RaisePropertyChanged("Company")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the DateCreated value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DateCreated() As Date
            Get
                Return Me.DateCreatedField
            End Get
            Set
                ' Date Equals compares ticks only and ignores Kind. A value with the same ticks
                ' but a different Kind counts as equal, so the field keeps its old Kind and no
                ' event is raised.
                If (Me.DateCreatedField.Equals(value) <> true) Then
                    Me.DateCreatedField = value
                    Me.RaisePropertyChanged("DateCreated")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the DateModified value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DateModified() As Date
            Get
                Return Me.DateModifiedField
            End Get
            Set
                ' No setter here touches DateModified when other properties change; it changes
                ' only when a caller or the deserializer assigns a different value.
                If (Me.DateModifiedField.Equals(value) <> true) Then
                    Me.DateModifiedField = value
                    Me.RaisePropertyChanged("DateModified")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Email value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Email() As String
            Get
                Return Me.EmailField
            End Get
            Set
                ' No format check is made; any String, including Nothing, is stored as long as it
                ' is a different reference from the current one.
                If (Object.ReferenceEquals(Me.EmailField, value) <> true) Then
                    Me.EmailField = value
                    Me.RaisePropertyChanged("Email")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the FirstName value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FirstName() As String
            Get
                Return Me.FirstNameField
            End Get
            Set
                ' The getter returns the stored reference itself. Because String is immutable, a
                ' caller cannot change FirstName through that reference and must assign a new
                ' value instead.
                If (Object.ReferenceEquals(Me.FirstNameField, value) <> true) Then
                    Me.FirstNameField = value
                    Me.RaisePropertyChanged("FirstName")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Id value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Id() As Integer
            Get
                Return Me.IdField
            End Get
            Set
                ' On a new User the field is 0, so assigning 0 raises nothing, while assigning 7
                ' stores it and raises Id; assigning 7 a second time is then a no-op.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the InstantMessengers value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property InstantMessengers() As String
            Get
                Return Me.InstantMessengersField
            End Get
            Set
                ' Nothing is trimmed or normalized before the reference test, so a value that
                ' differs only by surrounding spaces is stored exactly as given.
                If (Object.ReferenceEquals(Me.InstantMessengersField, value) <> true) Then
                    Me.InstantMessengersField = value
                    Me.RaisePropertyChanged("InstantMessengers")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Language value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Language() As String
            Get
                Return Me.LanguageField
            End Get
            Set
                ' The stored String is sent to the service as it is; this class does not check it
                ' against any list of languages.
                If (Object.ReferenceEquals(Me.LanguageField, value) <> true) Then
                    Me.LanguageField = value
                    Me.RaisePropertyChanged("Language")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the LastName value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastName() As String
            Get
                Return Me.LastNameField
            End Get
            Set
                ' FirstName and LastName are stored and notified separately, so assigning both
                ' raises two events in the order the caller assigns them.
                If (Object.ReferenceEquals(Me.LastNameField, value) <> true) Then
                    Me.LastNameField = value
                    Me.RaisePropertyChanged("LastName")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Nickname value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Nickname() As String
            Get
                Return Me.NicknameField
            End Get
            Set
                ' LoginUser, AddUserName and GetUsers on the client take nickname values as
                ' separate String arguments and do not read this property.
                If (Object.ReferenceEquals(Me.NicknameField, value) <> true) Then
                    Me.NicknameField = value
                    Me.RaisePropertyChanged("Nickname")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Password value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Password() As String
            Get
                Return Me.PasswordField
            End Get
            Set
                ' A new reference raises Password like any other member; the property does no
                ' masking or other special handling on get or set.
                If (Object.ReferenceEquals(Me.PasswordField, value) <> true) Then
                    Me.PasswordField = value
                    Me.RaisePropertyChanged("Password")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Permission value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Permission() As Integer
            Get
                Return Me.PermissionField
            End Get
            Set
                ' Integer Equals is a plain numeric comparison: going from 0 to 2 raises
                ' Permission, and assigning 2 again raises nothing.
                If (Me.PermissionField.Equals(value) <> true) Then
                    Me.PermissionField = value
                    Me.RaisePropertyChanged("Permission")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Phone value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Phone() As String
            Get
                Return Me.PhoneField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PhoneField, value) <> true) Then
                    Me.PhoneField = value
                    Me.RaisePropertyChanged("Phone")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Sex value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Sex() As Integer
            Get
                Return Me.SexField
            End Get
            Set
                ' Any Integer is accepted, including negative values, because no range is enforced
                ' here.
                If (Me.SexField.Equals(value) <> true) Then
                    Me.SexField = value
                    Me.RaisePropertyChanged("Sex")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the UserNote value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserNote() As String
            Get
                Return Me.UserNoteField
            End Get
            Set
                ' May be Nothing or of any length; this class sets no length limit.
                If (Object.ReferenceEquals(Me.UserNoteField, value) <> true) Then
                    Me.UserNoteField = value
                    Me.RaisePropertyChanged("UserNote")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Website value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Website() As String
            Get
                Return Me.WebsiteField
            End Get
            Set
                ' Website sorts last by name, so under the default ordering it is written after
                ' every other member declared in User.
                If (Object.ReferenceEquals(Me.WebsiteField, value) <> true) Then
                    Me.WebsiteField = value
                    Me.RaisePropertyChanged("Website")
                End If
            End Set
        End Property
    End Class
    
    '''<summary>
    '''Object representing the EntityKey that is the key to an object managed by the Entity Framework.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="EntityKey", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data", IsReference:=true)>  _
    Public Class EntityKey
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Keeps the elements of an incoming EntityKey that match no DataMember here, so they can
        ''' be written back when the same object is sent again; NonSerialized keeps this buffer out
        ''' of binary serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EntityContainerNameField As String
        
        ''' <summary>
        ''' EntityContainerName, EntitySetName and these key members together make up the key;
        ''' nothing here checks that they agree with each other or that the array is non-empty.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EntityKeyValuesField() As EntityKeyMember
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EntitySetNameField As String
        
        ''' <summary>
        ''' Implements IExtensibleDataObject: DataContractSerializer fills this property when
        ''' reading and writes its contents back out when writing.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Unlike the DataMember setters, this one stores the value unconditionally and
                ' raises no PropertyChanged.
                Me.extensionDataField = value
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the EntityContainerName value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EntityContainerName() As String
            Get
                Return Me.EntityContainerNameField
            End Get
            Set
                ' EntityKey derives from Object rather than EntityObject, so it declares its own
                ' PropertyChanged and RaisePropertyChanged, which this setter calls with the same
                ' reference test used for the User strings.
                If (Object.ReferenceEquals(Me.EntityContainerNameField, value) <> true) Then
                    Me.EntityContainerNameField = value
                    Me.RaisePropertyChanged("EntityContainerName")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the EntityKeyValues value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EntityKeyValues() As EntityKeyMember()
            Get
                Return Me.EntityKeyValuesField
            End Get
            Set
                ' The array is compared by reference. Replacing an element inside the current
                ' array raises no EntityKeyValues event, while assigning a new array with
                ' identical contents does.
                If (Object.ReferenceEquals(Me.EntityKeyValuesField, value) <> true) Then
                    Me.EntityKeyValuesField = value
                    Me.RaisePropertyChanged("EntityKeyValues")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the EntitySetName value.
        '''</summary>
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
        ''' Listeners bound through INotifyPropertyChanged subscribe to this event; it is declared
        ''' here because the base class is Object.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so only this class and its subclasses raise the event; the name passed in
        ''' becomes PropertyChangedEventArgs.PropertyName.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when no handler is attached, so no null check is needed.
            ' Otherwise handlers run synchronously with this instance as sender, before the setter
            ' returns.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<summary>
    '''Object representing a key member with a key-value pair that is the key to an object managed by the Entity Framework.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="EntityKeyMember", [Namespace]:="http://schemas.datacontract.org/2004/07/System.Data"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityObject)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(StructuralObject)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(User)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Project)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(User())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Sprint)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Issue)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Message)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Timestamp)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Project())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Sprint())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Issue())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Message())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(String())),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityKey)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(EntityKeyMember()))>  _
    Public Class EntityKeyMember
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The same kind of extension buffer as in EntityKey: unknown incoming members are held
        ''' here and written back on the next send.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' The name half of one key entry; together with ValueField it forms one element of
        ''' EntityKey.EntityKeyValues.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KeyField As String
        
        ''' <summary>
        ''' Declared as Object, so the serializer writes the runtime type along with each value. The
        ''' KnownType list on this class names the entity, array and key types that can be resolved
        ''' when such a value is read, and DataContractSerializer throws for a type it cannot
        ''' resolve.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValueField As Object
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Key value.
        '''</summary>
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
        
        '''<summary>
        '''Gets or sets the Value value.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Value() As Object
            Get
                Return Me.ValueField
            End Get
            Set
                ' Reference comparison on Object: assigning the Integer 5 twice creates two
                ' different boxes, so each assignment stores the new box and raises Value even
                ' though the number is the same.
                If (Object.ReferenceEquals(Me.ValueField, value) <> true) Then
                    Me.ValueField = value
                    Me.RaisePropertyChanged("Value")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The same raise helper as in EntityKey, kept separate because EntityKeyMember also
        ''' derives directly from Object.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
  
    ''' <summary>
    ''' Every operation is a synchronous pass-through to MyBase.Channel, the proxy that ClientBase
    ''' builds for the ServiceTBPM contract. The channel is created on first use, each call blocks
    ''' until a reply or fault arrives, and exceptions from the channel reach the caller unchanged.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class ServiceTBPMClient
        Inherits System.ServiceModel.ClientBase(Of DrasaTix.ServiceReference1.ServiceTBPM)
        Implements DrasaTix.ServiceReference1.ServiceTBPM
        
        ''' <summary>
        ''' Reads the endpoint for this contract from configuration; ClientBase throws
        ''' InvalidOperationException if no endpoint matches or more than one does.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks the configured endpoint whose name equals endpointConfigurationName, using its
        ''' binding and address.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Uses the named configured endpoint but replaces its address with remoteAddress, which is
        ''' given as a URI string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the String overload, but takes a ready-made EndpointAddress, which can also
        ''' carry identity and headers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration at all, because both binding and address are supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no User argument; the Date is whatever the service puts in its reply.
        ''' </summary>
        Public Function GetServerDate() As Date Implements DrasaTix.ServiceReference1.ServiceTBPM.GetServerDate
            Return MyBase.Channel.GetServerDate
        End Function
        
        ''' <summary>
        ''' The String comes back from the service and is passed through unchanged.
        ''' </summary>
        Public Function DatabaseServerVersion() As String Implements DrasaTix.ServiceReference1.ServiceTBPM.DatabaseServerVersion
            Return MyBase.Channel.DatabaseServerVersion
        End Function
        
        ''' <summary>
        ''' No value comes back; CurrentUser and JustMerge are forwarded exactly as received.
        ''' </summary>
        Public Sub CopyFromOldDb(ByVal CurrentUser As DrasaTix.ServiceReference1.User, ByVal JustMerge As Boolean) Implements DrasaTix.ServiceReference1.ServiceTBPM.CopyFromOldDb
            MyBase.Channel.CopyFromOldDb(CurrentUser, JustMerge)
        End Sub
        
        ''' <summary>
        ''' Has the same signature as CopyFromOldDb but is a separate service operation; this client
        ''' imposes no order between the two.
        ''' </summary>
        Public Sub CopyFromOldDb2(ByVal CurrentUser As DrasaTix.ServiceReference1.User, ByVal JustMerge As Boolean) Implements DrasaTix.ServiceReference1.ServiceTBPM.CopyFromOldDb2
            MyBase.Channel.CopyFromOldDb2(CurrentUser, JustMerge)
        End Sub
        
        ''' <summary>
        ''' A separate call with no arguments; nothing in this client ties its String result to any
        ''' particular CopyFromOldDb call.
        ''' </summary>
        Public Function CopyFromOldDbState() As String Implements DrasaTix.ServiceReference1.ServiceTBPM.CopyFromOldDbState
            Return MyBase.Channel.CopyFromOldDbState
        End Function
        
        ''' <summary>
        ''' The whole Project object is serialized into the request along with CurrentUser and
        ''' SelectedCategory, and the String reply is returned unchanged.
        ''' </summary>
        Public Function GetProjectAsHtml(ByVal CurrentUser As DrasaTix.ServiceReference1.User, ByVal Project As DrasaTix.ServiceReference1.Project, ByVal SelectedCategory As String) As String Implements DrasaTix.ServiceReference1.ServiceTBPM.GetProjectAsHtml
            Return MyBase.Channel.GetProjectAsHtml(CurrentUser, Project, SelectedCategory)
        End Function
        
        ''' <summary>
        ''' Sends only the category string and the user; the String result comes back as the service
        ''' sent it.
        ''' </summary>
        Public Function GetFullRekursivList(ByVal CurrentUser As DrasaTix.ServiceReference1.User, ByVal SelectedCategory As String) As String Implements DrasaTix.ServiceReference1.ServiceTBPM.GetFullRekursivList
            Return MyBase.Channel.GetFullRekursivList(CurrentUser, SelectedCategory)
        End Function
        
        ''' <summary>
        ''' Id identifies the user to remove, and CurrentUser is sent with all its data members. The
        ''' Integer result is returned as the service sent it.
        ''' </summary>
        Public Function RemoveUserByID(ByVal Id As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.RemoveUserByID
            Return MyBase.Channel.RemoveUserByID(Id, CurrentUser)
        End Function
        
        ''' <summary>
        ''' Unlike the other Add operations, this one takes no CurrentUser.
        ''' </summary>
        Public Function AddUserName(ByVal NickName As String, ByVal UserDate As Date) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.AddUserName
            Return MyBase.Channel.AddUserName(NickName, UserDate)
        End Function
        
        ''' <summary>
        ''' Sends both strings in the request and returns whatever User the reply carries, which is
        ''' Nothing if the service sends none.
        ''' </summary>
        Public Function LoginUser(ByVal NickName As String, ByVal Password As String) As DrasaTix.ServiceReference1.User Implements DrasaTix.ServiceReference1.ServiceTBPM.LoginUser
            Return MyBase.Channel.LoginUser(NickName, Password)
        End Function
        
        ''' <summary>
        ''' NickNameOrEmpty is forwarded as given; this client does no filtering of its own.
        ''' </summary>
        Public Function GetUsers(ByVal NickNameOrEmpty As String) As DrasaTix.ServiceReference1.User() Implements DrasaTix.ServiceReference1.ServiceTBPM.GetUsers
            Return MyBase.Channel.GetUsers(NickNameOrEmpty)
        End Function
        
        ''' <summary>
        ''' The Integer reply is returned as is; the client does not copy it back into User.Id.
        ''' </summary>
        Public Function SaveUser(ByVal User As DrasaTix.ServiceReference1.User, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveUser
            Return MyBase.Channel.SaveUser(User, CurrentUser)
        End Function
        
        ''' <summary>
        ''' The whole array goes out in one request, and Nothing or an empty array is forwarded
        ''' without a check.
        ''' </summary>
        Public Function SaveUsers(ByVal Users() As DrasaTix.ServiceReference1.User, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Boolean Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveUsers
            Return MyBase.Channel.SaveUsers(Users, CurrentUser)
        End Function
        
        ''' <summary>
        ''' Forwards the category name and user; the Boolean reply is returned unchanged.
        ''' </summary>
        Public Function DeleteCategory(ByVal Category As String, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Boolean Implements DrasaTix.ServiceReference1.ServiceTBPM.DeleteCategory
            Return MyBase.Channel.DeleteCategory(Category, CurrentUser)
        End Function
        
        Public Function GetCategories(ByVal CurrentUser As DrasaTix.ServiceReference1.User) As String() Implements DrasaTix.ServiceReference1.ServiceTBPM.GetCategories
            Return MyBase.Channel.GetCategories(CurrentUser)
        End Function
        
        Public Function RemoveProjectByID(ByVal ID As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.RemoveProjectByID
            Return MyBase.Channel.RemoveProjectByID(ID, CurrentUser)
        End Function
        
        ''' <summary>
        ''' Argument order differs from AddSprintName and AddIssueName: here CurrentUser comes
        ''' before the date and the category comes last.
        ''' </summary>
        Public Function AddProjectName(ByVal Title As String, ByVal CurrentUser As DrasaTix.ServiceReference1.User, ByVal UserDate As Date, ByVal Category As String) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.AddProjectName
            Return MyBase.Channel.AddProjectName(Title, CurrentUser, UserDate, Category)
        End Function
        
        ''' <summary>
        ''' The Get…ById operations all send an id plus CurrentUser and return the deserialized
        ''' object, which is Nothing if the reply carries none.
        ''' </summary>
        Public Function GetProjectById(ByVal ProjectId As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As DrasaTix.ServiceReference1.Project Implements DrasaTix.ServiceReference1.ServiceTBPM.GetProjectById
            Return MyBase.Channel.GetProjectById(ProjectId, CurrentUser)
        End Function
        
        Public Function GetSprintById(ByVal SprintId As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As DrasaTix.ServiceReference1.Sprint Implements DrasaTix.ServiceReference1.ServiceTBPM.GetSprintById
            Return MyBase.Channel.GetSprintById(SprintId, CurrentUser)
        End Function
        
        Public Function GetIssueById(ByVal IssueId As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As DrasaTix.ServiceReference1.Issue Implements DrasaTix.ServiceReference1.ServiceTBPM.GetIssueById
            Return MyBase.Channel.GetIssueById(IssueId, CurrentUser)
        End Function
        
        ''' <summary>
        ''' Sends only the issue id and no CurrentUser; the Long result is returned unchanged.
        ''' </summary>
        Public Function GetLastMessageTick(ByVal IssueId As Integer) As Long Implements DrasaTix.ServiceReference1.ServiceTBPM.GetLastMessageTick
            Return MyBase.Channel.GetLastMessageTick(IssueId)
        End Function
        
        Public Function GetMessageById(ByVal MessageId As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As DrasaTix.ServiceReference1.Message Implements DrasaTix.ServiceReference1.ServiceTBPM.GetMessageById
            Return MyBase.Channel.GetMessageById(MessageId, CurrentUser)
        End Function
        
        Public Function GetTimestampById(ByVal TimestampId As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As DrasaTix.ServiceReference1.Timestamp Implements DrasaTix.ServiceReference1.ServiceTBPM.GetTimestampById
            Return MyBase.Channel.GetTimestampById(TimestampId, CurrentUser)
        End Function
        
        Public Function GetUsersByCategory(ByVal SelectedCategory As String, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As DrasaTix.ServiceReference1.User() Implements DrasaTix.ServiceReference1.ServiceTBPM.GetUsersByCategory
            Return MyBase.Channel.GetUsersByCategory(SelectedCategory, CurrentUser)
        End Function
        
        Public Function GetUserById(ByVal UserId As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As DrasaTix.ServiceReference1.User Implements DrasaTix.ServiceReference1.ServiceTBPM.GetUserById
            Return MyBase.Channel.GetUserById(UserId, CurrentUser)
        End Function
        
        ''' <summary>
        ''' TitleOrEmpty and SelectedCategory are forwarded untouched together with the caller's
        ''' User.
        ''' </summary>
        Public Function GetProjects(ByVal TitleOrEmpty As String, ByVal CurrentUser As DrasaTix.ServiceReference1.User, ByVal SelectedCategory As String) As DrasaTix.ServiceReference1.Project() Implements DrasaTix.ServiceReference1.ServiceTBPM.GetProjects
            Return MyBase.Channel.GetProjects(TitleOrEmpty, CurrentUser, SelectedCategory)
        End Function
        
        Public Function SaveProject(ByVal Project As DrasaTix.ServiceReference1.Project, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveProject
            Return MyBase.Channel.SaveProject(Project, CurrentUser)
        End Function
        
        ''' <summary>
        ''' A single request carries the whole Projects array.
        ''' </summary>
        Public Function SaveProjectList(ByVal Projects() As DrasaTix.ServiceReference1.Project, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Boolean Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveProjectList
            Return MyBase.Channel.SaveProjectList(Projects, CurrentUser)
        End Function
        
        Public Function RemoveSprintByID(ByVal Id As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.RemoveSprintByID
            Return MyBase.Channel.RemoveSprintByID(Id, CurrentUser)
        End Function
        
        Public Function AddSprintName(ByVal Title As String, ByVal ProjectId As Integer, ByVal UserDate As Date, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.AddSprintName
            Return MyBase.Channel.AddSprintName(Title, ProjectId, UserDate, CurrentUser)
        End Function
        
        ''' <summary>
        ''' Takes the parent Project as a full object rather than an id, so its serialized contents
        ''' travel with the request.
        ''' </summary>
        Public Function GetSprints(ByVal TitleOrEmpty As String, ByVal Project As DrasaTix.ServiceReference1.Project) As DrasaTix.ServiceReference1.Sprint() Implements DrasaTix.ServiceReference1.ServiceTBPM.GetSprints
            Return MyBase.Channel.GetSprints(TitleOrEmpty, Project)
        End Function
        
        Public Function SaveSprint(ByVal Sprint As DrasaTix.ServiceReference1.Sprint, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveSprint
            Return MyBase.Channel.SaveSprint(Sprint, CurrentUser)
        End Function
        
        Public Function SaveSprints(ByVal Sprints() As DrasaTix.ServiceReference1.Sprint, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Boolean Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveSprints
            Return MyBase.Channel.SaveSprints(Sprints, CurrentUser)
        End Function
        
        Public Function RemoveIssueByID(ByVal Id As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.RemoveIssueByID
            Return MyBase.Channel.RemoveIssueByID(Id, CurrentUser)
        End Function
        
        Public Function AddIssueName(ByVal Title As String, ByVal SprintId As Integer, ByVal UserDate As Date, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.AddIssueName
            Return MyBase.Channel.AddIssueName(Title, SprintId, UserDate, CurrentUser)
        End Function
        
        ''' <summary>
        ''' Like GetSprints, this takes the parent as a full object and no CurrentUser.
        ''' </summary>
        Public Function GetIssues(ByVal TitleOrEmpty As String, ByVal Sprint As DrasaTix.ServiceReference1.Sprint) As DrasaTix.ServiceReference1.Issue() Implements DrasaTix.ServiceReference1.ServiceTBPM.GetIssues
            Return MyBase.Channel.GetIssues(TitleOrEmpty, Sprint)
        End Function
        
        Public Function SaveIssue(ByVal Issue As DrasaTix.ServiceReference1.Issue, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveIssue
            Return MyBase.Channel.SaveIssue(Issue, CurrentUser)
        End Function
        
        Public Function SaveIssues(ByVal Issues() As DrasaTix.ServiceReference1.Issue, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Boolean Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveIssues
            Return MyBase.Channel.SaveIssues(Issues, CurrentUser)
        End Function
        
        Public Function RemoveMessageByID(ByVal Id As Integer, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.RemoveMessageByID
            Return MyBase.Channel.RemoveMessageByID(Id, CurrentUser)
        End Function
        
        ''' <summary>
        ''' Takes a whole Message object plus the issue id and date, where the other Add operations
        ''' take a title string.
        ''' </summary>
        Public Function AddMessageName(ByVal UserNewMsg As DrasaTix.ServiceReference1.Message, ByVal IssueId As Integer, ByVal UserDate As Date, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.AddMessageName
            Return MyBase.Channel.AddMessageName(UserNewMsg, IssueId, UserDate, CurrentUser)
        End Function
        
        ''' <summary>
        ''' DateFrom, DateTo and OrderAscending are forwarded without any check that DateFrom comes
        ''' before DateTo.
        ''' </summary>
        Public Function GetMessagesByDate(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal OrderAscending As Boolean, ByVal Issue As DrasaTix.ServiceReference1.Issue) As DrasaTix.ServiceReference1.Message() Implements DrasaTix.ServiceReference1.ServiceTBPM.GetMessagesByDate
            Return MyBase.Channel.GetMessagesByDate(DateFrom, DateTo, OrderAscending, Issue)
        End Function
        
        Public Function GetMessages(ByVal TitleOrEmpty As String, ByVal Issue As DrasaTix.ServiceReference1.Issue) As DrasaTix.ServiceReference1.Message() Implements DrasaTix.ServiceReference1.ServiceTBPM.GetMessages
            Return MyBase.Channel.GetMessages(TitleOrEmpty, Issue)
        End Function
        
        ''' <summary>
        ''' The only timestamp save on this client; there is no list variant.
        ''' </summary>
        Public Function SaveTimeStamp(ByVal TimeStamp As DrasaTix.ServiceReference1.Timestamp, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveTimeStamp
            Return MyBase.Channel.SaveTimeStamp(TimeStamp, CurrentUser)
        End Function
        
        Public Function SaveMessage(ByVal Message As DrasaTix.ServiceReference1.Message, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Integer Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveMessage
            Return MyBase.Channel.SaveMessage(Message, CurrentUser)
        End Function
        
        Public Function SaveMessages(ByVal Messages() As DrasaTix.ServiceReference1.Message, ByVal CurrentUser As DrasaTix.ServiceReference1.User) As Boolean Implements DrasaTix.ServiceReference1.ServiceTBPM.SaveMessages
            ' Like SaveUsers, SaveProjectList, SaveSprints and SaveIssues, this sends the whole
            ' array in one request and returns the service's Boolean unchanged.
            Return MyBase.Channel.SaveMessages(Messages, CurrentUser)
        End Function
    End Class
End Namespace
