' Wraps a remote WCF service with four operations (DoWork, GetSimpleItemSets, AddSimpleItemSet,
' DefaultSimpleItemSet) that can be called only asynchronously, either as raw Begin/End pairs or
' as XxxAsync calls that end in a XxxCompleted event. An XxxAsync call hands three cached
' delegates to ClientBase.InvokeAsync. The private OnBeginXxx then calls the public BeginXxx,
' which goes through MyBase.Channel to the nested channel class and its string-named BeginInvoke.
' OnEndXxx packs the reply into an object array, and OnXxxCompleted turns that array into the
' event's arguments. OpenAsync and CloseAsync follow the same route against ICommunicationObject
' instead of the contract.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net
Imports System.Security
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace ServiceReference1
    
    ''' <summary>
    ''' The empty Namespace and the explicit Action strings below must agree with the service's
    ''' contract. ConfigurationName is the contract name that an endpoint element in the client
    ''' configuration has to give for the parameterless and name-based constructors to find it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="", ConfigurationName:="ServiceReference1.ServiceLorsatro")>  _
    Public Interface ServiceLorsatro
        
        ''' <summary>
        ''' AsyncPattern:=true joins BeginDoWork and EndDoWork into one operation, DoWork. The End
        ''' method carries no attribute because WCF pairs it with its Begin method by name. Action
        ''' and ReplyAction are the SOAP action values expected on the request and on the reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="urn:ServiceLorsatro/DoWork", ReplyAction:="urn:ServiceLorsatro/DoWorkResponse")>  _
        Function BeginDoWork(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        ''' <summary>
        ''' Takes the IAsyncResult returned by BeginDoWork. DoWork yields nothing but completion or
        ''' a fault, which EndDoWork surfaces as an exception.
        ''' </summary>
        Sub EndDoWork(ByVal result As System.IAsyncResult)
        
        ''' <summary>
        ''' Sends no parameters; the reply body is read back by EndGetSimpleItemSets.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="urn:ServiceLorsatro/GetSimpleItemSets", ReplyAction:="urn:ServiceLorsatro/GetSimpleItemSetsResponse")>  _
        Function BeginGetSimpleItemSets(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        ''' <summary>
        ''' The reply is deserialized straight into an ObservableCollection, so callers can bind to
        ''' it without copying it.
        ''' </summary>
        Function EndGetSimpleItemSets(ByVal result As System.IAsyncResult) As System.Collections.ObjectModel.ObservableCollection(Of INPUT___WebDatabase.ServiceReference1.fSimpleItemSet)
        
        ''' <summary>
        ''' The single fSimpleItemSet is serialized as the only parameter of the request message.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="urn:ServiceLorsatro/AddSimpleItemSet", ReplyAction:="urn:ServiceLorsatro/AddSimpleItemSetResponse")>  _
        Function BeginAddSimpleItemSet(ByVal value As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        ''' <summary>
        ''' The Integer returned here is whatever the service puts in the reply; nothing in this
        ''' client checks or interprets it.
        ''' </summary>
        Function EndAddSimpleItemSet(ByVal result As System.IAsyncResult) As Integer
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="urn:ServiceLorsatro/DefaultSimpleItemSet", ReplyAction:="urn:ServiceLorsatro/DefaultSimpleItemSetResponse")>  _
        Function BeginDefaultSimpleItemSet(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        ''' <summary>
        ''' Returns a single fSimpleItemSet taken from the reply of a parameterless request.
        ''' </summary>
        Function EndDefaultSimpleItemSet(ByVal result As System.IAsyncResult) As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet
    End Interface
    
    ''' <summary>
    ''' Implements the contract itself as well as inheriting ClientBase. That lets the private On*
    ''' helpers reach its own Begin/End methods through an interface cast. DebuggerStepThrough makes
    ''' the debugger step over these members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class ServiceLorsatroClient
        Inherits System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro)
        Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro
        
        ''' <summary>
        ''' Each operation owns three delegate fields: begin, end and completed. All start as
        ''' Nothing, are filled on the first XxxAsync call, and are then reused by every later call
        ''' on this client.
        ''' </summary>
        Private onBeginDoWorkDelegate As BeginOperationDelegate
        
        Private onEndDoWorkDelegate As EndOperationDelegate
        
        ''' <summary>
        ''' The completed callback is a SendOrPostCallback because InvokeAsync posts it to the
        ''' synchronization context captured when the XxxAsync method was called, not to the I/O
        ''' thread.
        ''' </summary>
        Private onDoWorkCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginGetSimpleItemSetsDelegate As BeginOperationDelegate
        
        Private onEndGetSimpleItemSetsDelegate As EndOperationDelegate
        
        Private onGetSimpleItemSetsCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginAddSimpleItemSetDelegate As BeginOperationDelegate
        
        Private onEndAddSimpleItemSetDelegate As EndOperationDelegate
        
        Private onAddSimpleItemSetCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginDefaultSimpleItemSetDelegate As BeginOperationDelegate
        
        Private onEndDefaultSimpleItemSetDelegate As EndOperationDelegate
        
        Private onDefaultSimpleItemSetCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Open and Close get the same three-field scheme, so opening and closing can be awaited
        ''' through events just like the contract operations.
        ''' </summary>
        Private onBeginOpenDelegate As BeginOperationDelegate
        
        Private onEndOpenDelegate As EndOperationDelegate
        
        Private onOpenCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginCloseDelegate As BeginOperationDelegate
        
        Private onEndCloseDelegate As EndOperationDelegate
        
        Private onCloseCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The endpoint, binding and address all come from configuration, found by the contract's
        ''' ConfigurationName.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' endpointConfigurationName selects a named endpoint element, which allows several
        ''' endpoints for this contract to coexist in configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes the binding from the named configuration entry but replaces its address with the
        ''' given string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but the address arrives already built as an
        ''' EndpointAddress.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Uses no configuration at all. For the CookieContainer setter to work, the supplied
        ''' binding must include an HttpCookieContainerBindingElement.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Cookie access goes through the IHttpCookieContainerManager that the inner channel
        ''' exposes only when the binding enables cookie container management. The client itself
        ''' stores no cookie state.
        ''' </summary>
        Public Property CookieContainer() As System.Net.CookieContainer
            Get
                ' The manager is looked up on every access rather than cached, so the property
                ' always reflects the current inner channel.
                Dim cookieContainerManager As System.ServiceModel.Channels.IHttpCookieContainerManager = Me.InnerChannel.GetProperty(Of System.ServiceModel.Channels.IHttpCookieContainerManager)()
                If (Not (cookieContainerManager) Is Nothing) Then
                    Return cookieContainerManager.CookieContainer
                Else
                    ' Nothing here is ambiguous: it is returned both when the binding lacks cookie
                    ' support and when the manager exists but no container has been assigned.
                    Return Nothing
                End If
            End Get
            Set
                Dim cookieContainerManager As System.ServiceModel.Channels.IHttpCookieContainerManager = Me.InnerChannel.GetProperty(Of System.ServiceModel.Channels.IHttpCookieContainerManager)()
                If (Not (cookieContainerManager) Is Nothing) Then
                    cookieContainerManager.CookieContainer = value
                Else
                    ' Unlike the getter, the setter does not fail quietly, so a misconfigured
                    ' binding is reported at the point where cookies are assigned.
                    Throw New System.InvalidOperationException("Unable to set the CookieContainer. Please make sure the binding contains an HttpCookieContainerBinding"& _ 
                            "Element.")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Uses plain AsyncCompletedEventArgs because DoWork has no result; only Error, Cancelled
        ''' and UserState are passed on.
        ''' </summary>
        Public Event DoWorkCompleted As EventHandler(Of System.ComponentModel.AsyncCompletedEventArgs)
        
        ''' <summary>
        ''' Each result-bearing event gets its own args type, built from the object array that the
        ''' matching OnEndXxx returns.
        ''' </summary>
        Public Event GetSimpleItemSetsCompleted As EventHandler(Of GetSimpleItemSetsCompletedEventArgs)
        
        Public Event AddSimpleItemSetCompleted As EventHandler(Of AddSimpleItemSetCompletedEventArgs)
        
        Public Event DefaultSimpleItemSetCompleted As EventHandler(Of DefaultSimpleItemSetCompletedEventArgs)
        
        ''' <summary>
        ''' Raised after OpenAsync finishes, with any failure reported in Error rather than thrown.
        ''' </summary>
        Public Event OpenCompleted As EventHandler(Of System.ComponentModel.AsyncCompletedEventArgs)
        
        ''' <summary>
        ''' Raised after CloseAsync finishes, carrying only error, cancellation and user state.
        ''' </summary>
        Public Event CloseCompleted As EventHandler(Of System.ComponentModel.AsyncCompletedEventArgs)
        
        ''' <summary>
        ''' Forwards to MyBase.Channel, the object that CreateChannel returns. Callers using
        ''' Begin/End directly get no Completed event and must call EndDoWork themselves to observe
        ''' faults.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginDoWork(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.BeginDoWork
            Return MyBase.Channel.BeginDoWork(callback, asyncState)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Sub EndDoWork(ByVal result As System.IAsyncResult) Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.EndDoWork
            MyBase.Channel.EndDoWork(result)
        End Sub
        
        ''' <summary>
        ''' Matches BeginOperationDelegate for InvokeAsync. inValues is ignored because DoWork takes
        ''' no parameters, and the call is routed through the interface cast to the public
        ''' BeginDoWork.
        ''' </summary>
        Private Function OnBeginDoWork(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return CType(Me,INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).BeginDoWork(callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Returns Nothing because DoWork has no outputs, so e.Results is never read in
        ''' OnDoWorkCompleted.
        ''' </summary>
        Private Function OnEndDoWork(ByVal result As System.IAsyncResult) As Object()
            CType(Me,INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).EndDoWork(result)
            Return Nothing
        End Function
        
        ''' <summary>
        ''' state is the InvokeAsyncCompletedEventArgs that ClientBase builds after the end delegate
        ''' runs. DoWorkCompletedEvent is VB's hidden backing field for the event. When nobody has
        ''' subscribed, no args are built and any error is silently dropped.
        ''' </summary>
        Private Sub OnDoWorkCompleted(ByVal state As Object)
            If (Not (Me.DoWorkCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs)
                RaiseEvent DoWorkCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as userState, so the completed event cannot
        ''' tell concurrent calls apart.
        ''' </summary>
        Public Overloads Sub DoWorkAsync()
            Me.DoWorkAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns as soon as the call is queued. userState flows unchanged to e.UserState, which
        ''' is how a handler can match concurrent calls to their results.
        ''' </summary>
        Public Overloads Sub DoWorkAsync(ByVal userState As Object)
            If (Me.onBeginDoWorkDelegate Is Nothing) Then
                Me.onBeginDoWorkDelegate = AddressOf Me.OnBeginDoWork
            End If
            If (Me.onEndDoWorkDelegate Is Nothing) Then
                Me.onEndDoWorkDelegate = AddressOf Me.OnEndDoWork
            End If
            If (Me.onDoWorkCompletedDelegate Is Nothing) Then
                Me.onDoWorkCompletedDelegate = AddressOf Me.OnDoWorkCompleted
            End If
            ' InvokeAsync calls the begin delegate with inValues (Nothing here). On completion it
            ' runs the end delegate, captures any exception it throws into e.Error, and posts the
            ' completed delegate with the resulting args.
            MyBase.InvokeAsync(Me.onBeginDoWorkDelegate, Nothing, Me.onEndDoWorkDelegate, Me.onDoWorkCompletedDelegate, userState)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginGetSimpleItemSets(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.BeginGetSimpleItemSets
            ' Goes straight to the channel; the returned IAsyncResult must later be passed to
            ' EndGetSimpleItemSets.
            Return MyBase.Channel.BeginGetSimpleItemSets(callback, asyncState)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndGetSimpleItemSets(ByVal result As System.IAsyncResult) As System.Collections.ObjectModel.ObservableCollection(Of INPUT___WebDatabase.ServiceReference1.fSimpleItemSet) Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.EndGetSimpleItemSets
            Return MyBase.Channel.EndGetSimpleItemSets(result)
        End Function
        
        ''' <summary>
        ''' Ignores inValues because the operation is parameterless; GetSimpleItemSetsAsync passes
        ''' Nothing for them.
        ''' </summary>
        Private Function OnBeginGetSimpleItemSets(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return CType(Me,INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).BeginGetSimpleItemSets(callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Wraps the collection as element 0 of the results array.
        ''' GetSimpleItemSetsCompletedEventArgs receives that array as e.Results, so the position
        ''' must stay 0.
        ''' </summary>
        Private Function OnEndGetSimpleItemSets(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As System.Collections.ObjectModel.ObservableCollection(Of INPUT___WebDatabase.ServiceReference1.fSimpleItemSet) = CType(Me,INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).EndGetSimpleItemSets(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' When there are no subscribers, the fetched collection is discarded without being wrapped
        ''' in event args.
        ''' </summary>
        Private Sub OnGetSimpleItemSetsCompleted(ByVal state As Object)
            If (Not (Me.GetSimpleItemSetsCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs)
                RaiseEvent GetSimpleItemSetsCompleted(Me, New GetSimpleItemSetsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        Public Overloads Sub GetSimpleItemSetsAsync()
            Me.GetSimpleItemSetsAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' The three delegates are created once and reused, so repeated calls do not allocate new
        ''' delegate instances.
        ''' </summary>
        Public Overloads Sub GetSimpleItemSetsAsync(ByVal userState As Object)
            If (Me.onBeginGetSimpleItemSetsDelegate Is Nothing) Then
                Me.onBeginGetSimpleItemSetsDelegate = AddressOf Me.OnBeginGetSimpleItemSets
            End If
            If (Me.onEndGetSimpleItemSetsDelegate Is Nothing) Then
                Me.onEndGetSimpleItemSetsDelegate = AddressOf Me.OnEndGetSimpleItemSets
            End If
            If (Me.onGetSimpleItemSetsCompletedDelegate Is Nothing) Then
                Me.onGetSimpleItemSetsCompletedDelegate = AddressOf Me.OnGetSimpleItemSetsCompleted
            End If
            ' No input values are needed, so Nothing is passed where AddSimpleItemSetAsync passes
            ' its one-element array.
            MyBase.InvokeAsync(Me.onBeginGetSimpleItemSetsDelegate, Nothing, Me.onEndGetSimpleItemSetsDelegate, Me.onGetSimpleItemSetsCompletedDelegate, userState)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginAddSimpleItemSet(ByVal value As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.BeginAddSimpleItemSet
            ' value is passed to the channel as is; this client neither validates nor copies it.
            Return MyBase.Channel.BeginAddSimpleItemSet(value, callback, asyncState)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndAddSimpleItemSet(ByVal result As System.IAsyncResult) As Integer Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.EndAddSimpleItemSet
            Return MyBase.Channel.EndAddSimpleItemSet(result)
        End Function
        
        ''' <summary>
        ''' inValues(0) is the element packed by New Object() {value} in AddSimpleItemSetAsync. If
        ''' parameters are ever added, the packing order there and the indexes here must change
        ''' together, or the CType cast will fail at run time.
        ''' </summary>
        Private Function OnBeginAddSimpleItemSet(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim value As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet = CType(inValues(0),INPUT___WebDatabase.ServiceReference1.fSimpleItemSet)
            Return CType(Me,INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).BeginAddSimpleItemSet(value, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' The Integer is boxed into element 0 of the results array, where
        ''' AddSimpleItemSetCompletedEventArgs reads it back.
        ''' </summary>
        Private Function OnEndAddSimpleItemSet(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Integer = CType(Me,INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).EndAddSimpleItemSet(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Error, Cancelled and UserState are copied next to e.Results, so a failed add still
        ''' raises the event, with Error set.
        ''' </summary>
        Private Sub OnAddSimpleItemSetCompleted(ByVal state As Object)
            If (Not (Me.AddSimpleItemSetCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs)
                RaiseEvent AddSimpleItemSetCompleted(Me, New AddSimpleItemSetCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        Public Overloads Sub AddSimpleItemSetAsync(ByVal value As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet)
            Me.AddSimpleItemSetAsync(value, Nothing)
        End Sub
        
        ''' <summary>
        ''' Unlike the parameterless operations, this one must carry its argument through
        ''' InvokeAsync, so value is wrapped in an object array.
        ''' </summary>
        Public Overloads Sub AddSimpleItemSetAsync(ByVal value As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet, ByVal userState As Object)
            If (Me.onBeginAddSimpleItemSetDelegate Is Nothing) Then
                Me.onBeginAddSimpleItemSetDelegate = AddressOf Me.OnBeginAddSimpleItemSet
            End If
            If (Me.onEndAddSimpleItemSetDelegate Is Nothing) Then
                Me.onEndAddSimpleItemSetDelegate = AddressOf Me.OnEndAddSimpleItemSet
            End If
            If (Me.onAddSimpleItemSetCompletedDelegate Is Nothing) Then
                Me.onAddSimpleItemSetCompletedDelegate = AddressOf Me.OnAddSimpleItemSetCompleted
            End If
            ' The one-element array built here is the inValues that OnBeginAddSimpleItemSet
            ' unpacks.
            MyBase.InvokeAsync(Me.onBeginAddSimpleItemSetDelegate, New Object() {value}, Me.onEndAddSimpleItemSetDelegate, Me.onAddSimpleItemSetCompletedDelegate, userState)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginDefaultSimpleItemSet(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.BeginDefaultSimpleItemSet
            Return MyBase.Channel.BeginDefaultSimpleItemSet(callback, asyncState)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndDefaultSimpleItemSet(ByVal result As System.IAsyncResult) As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.EndDefaultSimpleItemSet
            Return MyBase.Channel.EndDefaultSimpleItemSet(result)
        End Function
        
        ''' <summary>
        ''' Parameterless, like GetSimpleItemSets; the result comes back only through
        ''' EndDefaultSimpleItemSet.
        ''' </summary>
        Private Function OnBeginDefaultSimpleItemSet(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return CType(Me,INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).BeginDefaultSimpleItemSet(callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Places the single fSimpleItemSet at index 0, the slot
        ''' DefaultSimpleItemSetCompletedEventArgs is built from.
        ''' </summary>
        Private Function OnEndDefaultSimpleItemSet(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet = CType(Me,INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).EndDefaultSimpleItemSet(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' The event is raised on the synchronization context captured when
        ''' DefaultSimpleItemSetAsync was called.
        ''' </summary>
        Private Sub OnDefaultSimpleItemSetCompleted(ByVal state As Object)
            If (Not (Me.DefaultSimpleItemSetCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs)
                RaiseEvent DefaultSimpleItemSetCompleted(Me, New DefaultSimpleItemSetCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        Public Overloads Sub DefaultSimpleItemSetAsync()
            Me.DefaultSimpleItemSetAsync(Nothing)
        End Sub
        
        Public Overloads Sub DefaultSimpleItemSetAsync(ByVal userState As Object)
            If (Me.onBeginDefaultSimpleItemSetDelegate Is Nothing) Then
                Me.onBeginDefaultSimpleItemSetDelegate = AddressOf Me.OnBeginDefaultSimpleItemSet
            End If
            If (Me.onEndDefaultSimpleItemSetDelegate Is Nothing) Then
                Me.onEndDefaultSimpleItemSetDelegate = AddressOf Me.OnEndDefaultSimpleItemSet
            End If
            If (Me.onDefaultSimpleItemSetCompletedDelegate Is Nothing) Then
                Me.onDefaultSimpleItemSetCompletedDelegate = AddressOf Me.OnDefaultSimpleItemSetCompleted
            End If
            ' Same call shape as GetSimpleItemSetsAsync: no inValues, with userState passed
            ' through to the handler.
            MyBase.InvokeAsync(Me.onBeginDefaultSimpleItemSetDelegate, Nothing, Me.onEndDefaultSimpleItemSetDelegate, Me.onDefaultSimpleItemSetCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Casts to ICommunicationObject to reach ClientBase's asynchronous open. Opening works on
        ''' the communication object, not on a contract operation.
        ''' </summary>
        Private Function OnBeginOpen(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return CType(Me,System.ServiceModel.ICommunicationObject).BeginOpen(callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Open yields no value, so it returns Nothing, and OpenCompleted reports only error,
        ''' cancellation and state.
        ''' </summary>
        Private Function OnEndOpen(ByVal result As System.IAsyncResult) As Object()
            CType(Me,System.ServiceModel.ICommunicationObject).EndOpen(result)
            Return Nothing
        End Function
        
        Private Sub OnOpenCompleted(ByVal state As Object)
            If (Not (Me.OpenCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs)
                RaiseEvent OpenCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        Public Overloads Sub OpenAsync()
            Me.OpenAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Lets the client be opened without blocking the calling thread, with the outcome
        ''' delivered through OpenCompleted.
        ''' </summary>
        Public Overloads Sub OpenAsync(ByVal userState As Object)
            If (Me.onBeginOpenDelegate Is Nothing) Then
                Me.onBeginOpenDelegate = AddressOf Me.OnBeginOpen
            End If
            If (Me.onEndOpenDelegate Is Nothing) Then
                Me.onEndOpenDelegate = AddressOf Me.OnEndOpen
            End If
            If (Me.onOpenCompletedDelegate Is Nothing) Then
                Me.onOpenCompletedDelegate = AddressOf Me.OnOpenCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginOpenDelegate, Nothing, Me.onEndOpenDelegate, Me.onOpenCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Mirrors OnBeginOpen for closing, again through the ICommunicationObject interface.
        ''' </summary>
        Private Function OnBeginClose(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return CType(Me,System.ServiceModel.ICommunicationObject).BeginClose(callback, asyncState)
        End Function
        
        Private Function OnEndClose(ByVal result As System.IAsyncResult) As Object()
            CType(Me,System.ServiceModel.ICommunicationObject).EndClose(result)
            Return Nothing
        End Function
        
        Private Sub OnCloseCompleted(ByVal state As Object)
            If (Not (Me.CloseCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).InvokeAsyncCompletedEventArgs)
                RaiseEvent CloseCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        Public Overloads Sub CloseAsync()
            Me.CloseAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Closes asynchronously, so pending work is not blocked on the caller's thread; any
        ''' failure appears in CloseCompleted's Error.
        ''' </summary>
        Public Overloads Sub CloseAsync(ByVal userState As Object)
            If (Me.onBeginCloseDelegate Is Nothing) Then
                Me.onBeginCloseDelegate = AddressOf Me.OnBeginClose
            End If
            If (Me.onEndCloseDelegate Is Nothing) Then
                Me.onEndCloseDelegate = AddressOf Me.OnEndClose
            End If
            If (Me.onCloseCompletedDelegate Is Nothing) Then
                Me.onCloseCompletedDelegate = AddressOf Me.OnCloseCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginCloseDelegate, Nothing, Me.onEndCloseDelegate, Me.onCloseCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' ClientBase calls this to obtain the object behind MyBase.Channel, so every Begin/End
        ''' call above ends up in ServiceLorsatroClientChannel.
        ''' </summary>
        Protected Overrides Function CreateChannel() As INPUT___WebDatabase.ServiceReference1.ServiceLorsatro
            Return New ServiceLorsatroClientChannel(Me)
        End Function
        
        ''' <summary>
        ''' Each method names its operation with a string passed to ChannelBase.BeginInvoke and
        ''' EndInvoke. That string must match the contract method name, or the call fails at run
        ''' time.
        ''' </summary>
        Private Class ServiceLorsatroClientChannel
            Inherits System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro).ChannelBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro)
            Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro
            
            ''' <summary>
            ''' Binds the channel to its owning client, whose endpoint and binding it uses.
            ''' </summary>
            Public Sub New(ByVal client As System.ServiceModel.ClientBase(Of INPUT___WebDatabase.ServiceReference1.ServiceLorsatro))
                MyBase.New(client)
            End Sub
            
            Public Function BeginDoWork(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.BeginDoWork
                ' Declaring with upper bound -1 gives an empty array: DoWork sends no parameters,
                ' but BeginInvoke still needs an array.
                Dim _args(-1) As Object
                Dim _result As System.IAsyncResult = MyBase.BeginInvoke("DoWork", _args, callback, asyncState)
                Return _result
            End Function
            
            Public Sub EndDoWork(ByVal result As System.IAsyncResult) Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.EndDoWork
                Dim _args(-1) As Object
                ' The empty array stands for out or ref parameters, of which DoWork has none;
                ' EndInvoke rethrows any fault from the call.
                MyBase.EndInvoke("DoWork", _args, result)
            End Sub
            
            Public Function BeginGetSimpleItemSets(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.BeginGetSimpleItemSets
                Dim _args(-1) As Object
                ' Parameterless request, so the argument array stays empty.
                Dim _result As System.IAsyncResult = MyBase.BeginInvoke("GetSimpleItemSets", _args, callback, asyncState)
                Return _result
            End Function
            
            Public Function EndGetSimpleItemSets(ByVal result As System.IAsyncResult) As System.Collections.ObjectModel.ObservableCollection(Of INPUT___WebDatabase.ServiceReference1.fSimpleItemSet) Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.EndGetSimpleItemSets
                Dim _args(-1) As Object
                ' EndInvoke returns Object. The CType throws InvalidCastException if the
                ' deserialized reply is not this collection type.
                Dim _result As System.Collections.ObjectModel.ObservableCollection(Of INPUT___WebDatabase.ServiceReference1.fSimpleItemSet) = CType(MyBase.EndInvoke("GetSimpleItemSets", _args, result),System.Collections.ObjectModel.ObservableCollection(Of INPUT___WebDatabase.ServiceReference1.fSimpleItemSet))
                Return _result
            End Function
            
            Public Function BeginAddSimpleItemSet(ByVal value As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.BeginAddSimpleItemSet
                ' Upper bound 0 gives exactly one slot, and value at index 0 becomes the request's
                ' only parameter.
                Dim _args(0) As Object
                _args(0) = value
                Dim _result As System.IAsyncResult = MyBase.BeginInvoke("AddSimpleItemSet", _args, callback, asyncState)
                Return _result
            End Function
            
            Public Function EndAddSimpleItemSet(ByVal result As System.IAsyncResult) As Integer Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.EndAddSimpleItemSet
                Dim _args(-1) As Object
                ' Unboxes the Integer from EndInvoke's Object result.
                Dim _result As Integer = CType(MyBase.EndInvoke("AddSimpleItemSet", _args, result),Integer)
                Return _result
            End Function
            
            Public Function BeginDefaultSimpleItemSet(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.BeginDefaultSimpleItemSet
                Dim _args(-1) As Object
                ' Sends the DefaultSimpleItemSet request with no arguments.
                Dim _result As System.IAsyncResult = MyBase.BeginInvoke("DefaultSimpleItemSet", _args, callback, asyncState)
                Return _result
            End Function
            
            Public Function EndDefaultSimpleItemSet(ByVal result As System.IAsyncResult) As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet Implements INPUT___WebDatabase.ServiceReference1.ServiceLorsatro.EndDefaultSimpleItemSet
                Dim _args(-1) As Object
                ' Casts the reply object to fSimpleItemSet; any other type throws
                ' InvalidCastException.
                Dim _result As INPUT___WebDatabase.ServiceReference1.fSimpleItemSet = CType(MyBase.EndInvoke("DefaultSimpleItemSet", _args, result),INPUT___WebDatabase.ServiceReference1.fSimpleItemSet)
                Return _result
            End Function
        End Class
    End Class
End Namespace
