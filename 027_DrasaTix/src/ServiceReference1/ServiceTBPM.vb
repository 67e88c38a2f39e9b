' Defines the synchronous client-side WCF contract for a remote service that handles users,
' categories, projects, sprints, issues, messages and timestamps, with each method mapped to one
' SOAP action under urn:ServiceTBPM. A generated client or channel implements this interface, and
' every call serializes its arguments, waits for the reply and deserializes the result into the
' User, Project, Sprint, Issue, Message or Timestamp types. LoginUser returns a User, which is the
' same type most other operations take as CurrentUser. Data forms a chain: sprints are added under
' a ProjectId, issues under a SprintId and messages under an IssueId. Option Strict On forbids
' implicit narrowing conversions, so callers must convert the Integer and Long results explicitly.
Option Strict On
Option Explicit On


Namespace ServiceReference1
    
    ''' <summary>
    ''' This contract comes from service reference tooling, and regenerating it replaces manual
    ''' edits. ConfigurationName must match the contract name of an endpoint in the application
    ''' configuration, or the client cannot be created.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="", ConfigurationName:="ServiceReference1.ServiceTBPM")>  _
    Public Interface ServiceTBPM
        
        ''' <summary>
        ''' Action and ReplyAction must equal the server's values exactly, or the server rejects the
        ''' message. Parameter names are sent as element names, so renaming a parameter breaks the
        ''' call even when its type stays the same.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetServerDate", ReplyAction:="urn:ServiceTBPM/GetServerDateResponse")>  _
        Function GetServerDate() As Date
        
        ''' <summary>
        ''' Takes no arguments and no CurrentUser, just like GetServerDate, and returns its answer
        ''' as a plain String instead of a structured version type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/DatabaseServerVersion", ReplyAction:="urn:ServiceTBPM/DatabaseServerVersionResponse")>  _
        Function DatabaseServerVersion() As String
        
        ''' <summary>
        ''' Every operation here is request-reply and synchronous. A Sub returns only after the
        ''' server has replied, so calling it from a form blocks the UI for that time.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/CopyFromOldDb", ReplyAction:="urn:ServiceTBPM/CopyFromOldDbResponse")>  _
        Sub CopyFromOldDb(ByVal CurrentUser As User, ByVal JustMerge As Boolean)
        
        ''' <summary>
        ''' The signature is identical to CopyFromOldDb, so the server tells the two apart only by
        ''' the Action header. Swapping the two Action strings would compile cleanly but run the
        ''' other server operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/CopyFromOldDb2", ReplyAction:="urn:ServiceTBPM/CopyFromOldDb2Response")>  _
        Sub CopyFromOldDb2(ByVal CurrentUser As User, ByVal JustMerge As Boolean)
        
        ''' <summary>
        ''' Returns its state as free text. Because the copy Subs block the calling thread until the
        ''' reply arrives, this can only be read during a copy from a different thread than the one
        ''' waiting on the copy.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/CopyFromOldDbState", ReplyAction:="urn:ServiceTBPM/CopyFromOldDbStateResponse")>  _
        Function CopyFromOldDbState() As String
        
        ''' <summary>
        ''' Sends the whole Project object, not just an id, together with the user and a category
        ''' string. The result comes back as one String, so any structure in it is not checked by
        ''' the contract.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetProjectAsHtml", ReplyAction:="urn:ServiceTBPM/GetProjectAsHtmlResponse")>  _
        Function GetProjectAsHtml(ByVal CurrentUser As User, ByVal Project As Project, ByVal SelectedCategory As String) As String
        
        ''' <summary>
        ''' Unlike GetProjectAsHtml, it takes no Project, so its input is only the user and the
        ''' category string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetFullRekursivList", ReplyAction:="urn:ServiceTBPM/GetFullRekursivListResponse")>  _
        Function GetFullRekursivList(ByVal CurrentUser As User, ByVal SelectedCategory As String) As String
        
        ''' <summary>
        ''' The Integer result carries no declared meaning in the contract, so callers must
        ''' interpret it the way the server defines it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/RemoveUserByID", ReplyAction:="urn:ServiceTBPM/RemoveUserByIDResponse")>  _
        Function RemoveUserByID(ByVal Id As Integer, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' Takes no CurrentUser, unlike the other Add operations. UserDate is a Date value type, so
        ''' it cannot be Nothing; in VB an unset Date is midnight of 1 January in year 1, and that
        ''' value is what gets sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/AddUserName", ReplyAction:="urn:ServiceTBPM/AddUserNameResponse")>  _
        Function AddUserName(ByVal NickName As String, ByVal UserDate As Date) As Integer
        
        ''' <summary>
        ''' Most operations take a CurrentUser argument, and that User object is serialized whole
        ''' with every such call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/LoginUser", ReplyAction:="urn:ServiceTBPM/LoginUserResponse")>  _
        Function LoginUser(ByVal NickName As String, ByVal Password As String) As User
        
        ''' <summary>
        ''' Takes no CurrentUser, and the filter is a single String. The returned array is a
        ''' reference type and may be Nothing, and a For Each over Nothing throws
        ''' NullReferenceException.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetUsers", ReplyAction:="urn:ServiceTBPM/GetUsersResponse")>  _
        Function GetUsers(ByVal NickNameOrEmpty As String) As User()
        
        ''' <summary>
        ''' Both parameters are of type User and are distinguished only by their element names.
        ''' Swapping the two arguments at a call site still compiles and still sends a request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveUser", ReplyAction:="urn:ServiceTBPM/SaveUserResponse")>  _
        Function SaveUser(ByVal User As User, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' The batch saves return only a Boolean, while the single saves return an Integer, so no
        ''' per-item result comes back.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveUsers", ReplyAction:="urn:ServiceTBPM/SaveUsersResponse")>  _
        Function SaveUsers(ByVal Users() As User, ByVal CurrentUser As User) As Boolean
        
        ''' <summary>
        ''' Identifies the category only by its String value, with no numeric id.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/DeleteCategory", ReplyAction:="urn:ServiceTBPM/DeleteCategoryResponse")>  _
        Function DeleteCategory(ByVal Category As String, ByVal CurrentUser As User) As Boolean
        
        ''' <summary>
        ''' The returned String() may be Nothing, so check it before looping over it or reading its
        ''' Length.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetCategories", ReplyAction:="urn:ServiceTBPM/GetCategoriesResponse")>  _
        Function GetCategories(ByVal CurrentUser As User) As String()
        
        ''' <summary>
        ''' The parameter is spelled ID here but Id in RemoveUserByID, RemoveSprintByID and
        ''' RemoveIssueByID. Since parameter names become element names, this casing is part of the
        ''' wire contract and must stay as it is.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/RemoveProjectByID", ReplyAction:="urn:ServiceTBPM/RemoveProjectByIDResponse")>  _
        Function RemoveProjectByID(ByVal ID As Integer, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' Parameter order differs between the Add operations. Here CurrentUser comes before
        ''' UserDate and Category, while AddSprintName and AddIssueName take it last.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/AddProjectName", ReplyAction:="urn:ServiceTBPM/AddProjectNameResponse")>  _
        Function AddProjectName(ByVal Title As String, ByVal CurrentUser As User, ByVal UserDate As Date, ByVal Category As String) As Integer
        
        ''' <summary>
        ''' The Project returned here is the same type that GetSprints and GetProjectAsHtml take
        ''' whole.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetProjectById", ReplyAction:="urn:ServiceTBPM/GetProjectByIdResponse")>  _
        Function GetProjectById(ByVal ProjectId As Integer, ByVal CurrentUser As User) As Project
        
        ''' <summary>
        ''' Follows the same by-id pattern as GetProjectById: an integer key first, then
        ''' CurrentUser.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetSprintById", ReplyAction:="urn:ServiceTBPM/GetSprintByIdResponse")>  _
        Function GetSprintById(ByVal SprintId As Integer, ByVal CurrentUser As User) As Sprint
        
        ''' <summary>
        ''' Returns a single Issue, the type that GetMessages and GetMessagesByDate take as their
        ''' parent argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetIssueById", ReplyAction:="urn:ServiceTBPM/GetIssueByIdResponse")>  _
        Function GetIssueById(ByVal IssueId As Integer, ByVal CurrentUser As User) As Issue
        
        ''' <summary>
        ''' GetLastMessageTick takes no CurrentUser, unlike GetMessageById.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetLastMessageTick", ReplyAction:="urn:ServiceTBPM/GetLastMessageTickResponse")>  _
        Function GetLastMessageTick(ByVal IssueId As Integer) As Long
        
        ''' <summary>
        ''' Needs a message id, which differs from the issue id that GetLastMessageTick takes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetMessageById", ReplyAction:="urn:ServiceTBPM/GetMessageByIdResponse")>  _
        Function GetMessageById(ByVal MessageId As Integer, ByVal CurrentUser As User) As Message
        
        ''' <summary>
        ''' The only read operation for timestamps in this contract; there is no list, add or remove
        ''' operation for them.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetTimestampById", ReplyAction:="urn:ServiceTBPM/GetTimestampByIdResponse")>  _
        Function GetTimestampById(ByVal TimestampId As Integer, ByVal CurrentUser As User) As Timestamp
        
        ''' <summary>
        ''' SelectedCategory comes before CurrentUser here, while GetProjects takes CurrentUser
        ''' before SelectedCategory.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetUsersByCategory", ReplyAction:="urn:ServiceTBPM/GetUsersByCategoryResponse")>  _
        Function GetUsersByCategory(ByVal SelectedCategory As String, ByVal CurrentUser As User) As User()
        
        ''' <summary>
        ''' GetUserById takes CurrentUser, but GetUsers and LoginUser, which also return User data,
        ''' do not.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetUserById", ReplyAction:="urn:ServiceTBPM/GetUserByIdResponse")>  _
        Function GetUserById(ByVal UserId As Integer, ByVal CurrentUser As User) As User
        
        ''' <summary>
        ''' Has three positional parameters, two of which are Strings. Mixing up TitleOrEmpty and
        ''' SelectedCategory compiles without error and sends the wrong filter.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetProjects", ReplyAction:="urn:ServiceTBPM/GetProjectsResponse")>  _
        Function GetProjects(ByVal TitleOrEmpty As String, ByVal CurrentUser As User, ByVal SelectedCategory As String) As Project()
        
        ''' <summary>
        ''' Sends the whole Project, including everything it holds, and gets back a single Integer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveProject", ReplyAction:="urn:ServiceTBPM/SaveProjectResponse")>  _
        Function SaveProject(ByVal Project As Project, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' Named SaveProjectList, while the other batch saves are SaveUsers, SaveSprints,
        ''' SaveIssues and SaveMessages. The Action string must keep this name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveProjectList", ReplyAction:="urn:ServiceTBPM/SaveProjectListResponse")>  _
        Function SaveProjectList(ByVal Projects() As Project, ByVal CurrentUser As User) As Boolean
        
        ''' <summary>
        ''' Same shape as the other Remove operations: an id first, then CurrentUser, returning an
        ''' Integer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/RemoveSprintByID", ReplyAction:="urn:ServiceTBPM/RemoveSprintByIDResponse")>  _
        Function RemoveSprintByID(ByVal Id As Integer, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' Identifies the parent project by its integer id, while GetSprints takes the whole
        ''' Project object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/AddSprintName", ReplyAction:="urn:ServiceTBPM/AddSprintNameResponse")>  _
        Function AddSprintName(ByVal Title As String, ByVal ProjectId As Integer, ByVal UserDate As Date, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' GetSprints, GetIssues, GetMessages and GetMessagesByDate take the parent object itself
        ''' and no CurrentUser. The whole parent is serialized into the request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetSprints", ReplyAction:="urn:ServiceTBPM/GetSprintsResponse")>  _
        Function GetSprints(ByVal TitleOrEmpty As String, ByVal Project As Project) As Sprint()
        
        ''' <summary>
        ''' Single save returning an Integer, like SaveProject and SaveIssue.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveSprint", ReplyAction:="urn:ServiceTBPM/SaveSprintResponse")>  _
        Function SaveSprint(ByVal Sprint As Sprint, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' An empty or Nothing array is still sent. The single Boolean result cannot show which
        ''' sprint failed.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveSprints", ReplyAction:="urn:ServiceTBPM/SaveSprintsResponse")>  _
        Function SaveSprints(ByVal Sprints() As Sprint, ByVal CurrentUser As User) As Boolean
        
        ''' <summary>
        ''' Takes the issue id as the first argument and CurrentUser as the second.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/RemoveIssueByID", ReplyAction:="urn:ServiceTBPM/RemoveIssueByIDResponse")>  _
        Function RemoveIssueByID(ByVal Id As Integer, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' Identifies the parent sprint by its integer id, so the new issue is tied to a sprint
        ''' without sending the Sprint object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/AddIssueName", ReplyAction:="urn:ServiceTBPM/AddIssueNameResponse")>  _
        Function AddIssueName(ByVal Title As String, ByVal SprintId As Integer, ByVal UserDate As Date, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' Sends the whole Sprint object as the parent, which makes this request grow with the size
        ''' of that object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetIssues", ReplyAction:="urn:ServiceTBPM/GetIssuesResponse")>  _
        Function GetIssues(ByVal TitleOrEmpty As String, ByVal Sprint As Sprint) As Issue()
        
        ''' <summary>
        ''' Sends the whole Issue object, including everything it holds.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveIssue", ReplyAction:="urn:ServiceTBPM/SaveIssueResponse")>  _
        Function SaveIssue(ByVal Issue As Issue, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' Like the other batch saves, it returns one Boolean for the whole array.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveIssues", ReplyAction:="urn:ServiceTBPM/SaveIssuesResponse")>  _
        Function SaveIssues(ByVal Issues() As Issue, ByVal CurrentUser As User) As Boolean
        
        ''' <summary>
        ''' Uses the same Remove shape as the operations for users, projects, sprints and issues.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/RemoveMessageByID", ReplyAction:="urn:ServiceTBPM/RemoveMessageByIDResponse")>  _
        Function RemoveMessageByID(ByVal Id As Integer, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' AddMessageName takes a full Message, unlike the other Add operations, which take only a
        ''' title.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/AddMessageName", ReplyAction:="urn:ServiceTBPM/AddMessageNameResponse")>  _
        Function AddMessageName(ByVal UserNewMsg As Message, ByVal IssueId As Integer, ByVal UserDate As Date, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' DateFrom and DateTo are sent as xs:dateTime with their DateTime kind, so local and UTC
        ''' values are not interchangeable.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetMessagesByDate", ReplyAction:="urn:ServiceTBPM/GetMessagesByDateResponse")>  _
        Function GetMessagesByDate(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal OrderAscending As Boolean, ByVal Issue As Issue) As Message()
        
        ''' <summary>
        ''' Same parent argument as GetMessagesByDate but filtered by a title string instead of a
        ''' date range, and it has no ordering flag.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/GetMessages", ReplyAction:="urn:ServiceTBPM/GetMessagesResponse")>  _
        Function GetMessages(ByVal TitleOrEmpty As String, ByVal Issue As Issue) As Message()
        
        ''' <summary>
        ''' The Action spells TimeStamp with a capital S, while the parameter type is Timestamp. The
        ''' Action text must match the server exactly, so it cannot be made consistent with the type
        ''' name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveTimeStamp", ReplyAction:="urn:ServiceTBPM/SaveTimeStampResponse")>  _
        Function SaveTimeStamp(ByVal TimeStamp As Timestamp, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' Unlike AddMessageName, it takes no IssueId or UserDate, only the Message and
        ''' CurrentUser.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveMessage", ReplyAction:="urn:ServiceTBPM/SaveMessageResponse")>  _
        Function SaveMessage(ByVal Message As Message, ByVal CurrentUser As User) As Integer
        
        ''' <summary>
        ''' The last batch save, returning only a Boolean for the whole Messages array.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServiceTBPM/SaveMessages", ReplyAction:="urn:ServiceTBPM/SaveMessagesResponse")>  _
        Function SaveMessages(ByVal Messages() As Message, ByVal CurrentUser As User) As Boolean
    End Interface
    
End Namespace
