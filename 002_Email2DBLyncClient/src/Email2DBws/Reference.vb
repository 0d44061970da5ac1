' Wraps a remote SOAP web service as a .NET client: each of its twenty operations gets a blocking
' method, two asynchronous overloads, a private completion handler and a completion event. Every
' operation sends only strings and reads back one string, which the server returns as the first
' result element. An asynchronous call goes from the Async overload into the base InvokeAsync with
' a cached callback, then into the matching On...OperationCompleted handler, which raises the
' public Completed event only when someone has subscribed. The endpoint comes from application
' settings. A flag shared by the constructor, Url and UseDefaultCredentials decides whether the
' process's default credentials are dropped when the URL moves away from a local high port.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Email2DBws
    
    ''' <summary>
    ''' The binding name and namespace here must match what the service publishes, because each
    ''' operation's request and response elements below are qualified with the same namespace. If
    ''' that namespace changes on the server, every call fails to deserialize, so these values must
    ''' change together. DebuggerStepThrough makes the debugger step over this class's members. The
    ''' designer category makes the IDE open the file as code.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Email2DBWSSoap", [Namespace]:="http://www.mailstore-vendor.example/webservices")>  _
    Public Class Email2DBWS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' This delegate and the nineteen like it below each hold one operation's completion
        ''' callback. Each is created on the first Async call for its operation and then reused, so
        ''' repeated calls do not allocate a new delegate. Each field is used only by its own Async
        ''' overload and is passed to the base InvokeAsync, which calls it when the request
        ''' finishes.
        ''' </summary>
        Private TestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddMessageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddMessageAndHeadersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddMessageFromEdgeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddToLogOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAccountsXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAccountsXMLWithoutTriggersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTriggersXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetUsersXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFoldersXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetOrganizationUsageForMonthOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetOrganizationXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsNewMessageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PostToServerOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFromServerOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateOrganizationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateOrganizationTrialAccountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteOrganizationOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether the caller, rather than the constructor, decided the credential setting.
        ''' While it is False, the Url setter may switch default credentials off when the endpoint
        ''' leaves localhost. Once it is True, a URL change never touches credentials again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor runs first, so the base Url and credential properties exist
            ' before this class reads or writes them.
            MyBase.New
            ' This assignment goes through the shadowing Url setter. MyBase.Url is still Nothing
            ' at this point, so IsLocalFileSystemWebService returns False, AndAlso short-circuits,
            ' and the setter just stores the value without parsing it.
            Me.Url = Global.Email2DBLyncClient.MySettings.Default.Email2DBLyncClient_Email2DBws_Email2DBWS
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowing setter, which also sets the explicit flag to
                ' True as a side effect.
                Me.UseDefaultCredentials = true
                ' This must come after the line above, because that setter has just flagged the
                ' choice as explicit. Resetting the flag to False marks default credentials as the
                ' constructor's own choice, so a later move to a remote Url can still turn them
                ' off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local URL leaves default credentials at the base class value and treats
                ' that value as explicit, so later Url changes never alter it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows hides the base property instead of overriding it. Code that holds this object
        ''' through a SoapHttpClientProtocol or WebClientProtocol reference sets the base Url
        ''' directly and skips the credential check below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writing the base property directly keeps the explicit flag False. Nothing in
                    ' this setter ever turns default credentials back on, so moving back to
                    ' localhost later leaves them off.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base Url is replaced only after the check, because the check has to read the
                ' previous URL.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadowed for the same reason as Url, so the class can record that the caller chose a
        ''' value. Assignments made through a base-type reference skip the flag.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' The value is passed through unchanged, and both True and False are accepted.
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even one that repeats the current value, marks the setting as
                ' explicit. From then on the Url setter leaves credentials alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event TestCompleted As TestCompletedEventHandler
        
        '''<remarks/>
        Public Event AddMessageCompleted As AddMessageCompletedEventHandler
        
        '''<remarks/>
        Public Event AddMessageAndHeadersCompleted As AddMessageAndHeadersCompletedEventHandler
        
        '''<remarks/>
        Public Event AddMessageFromEdgeCompleted As AddMessageFromEdgeCompletedEventHandler
        
        '''<remarks/>
        Public Event AddToLogCompleted As AddToLogCompletedEventHandler
        
        '''<remarks/>
        Public Event GetAccountsXMLCompleted As GetAccountsXMLCompletedEventHandler
        
        '''<remarks/>
        Public Event GetAccountsXMLWithoutTriggersCompleted As GetAccountsXMLWithoutTriggersCompletedEventHandler
        
        '''<remarks/>
        Public Event GetTriggersXMLCompleted As GetTriggersXMLCompletedEventHandler
        
        '''<remarks/>
        Public Event GetUsersXMLCompleted As GetUsersXMLCompletedEventHandler
        
        '''<remarks/>
        Public Event GetFoldersXMLCompleted As GetFoldersXMLCompletedEventHandler
        
        '''<remarks/>
        Public Event GetOrganizationUsageForMonthCompleted As GetOrganizationUsageForMonthCompletedEventHandler
        
        '''<remarks/>
        Public Event GetOrganizationXMLCompleted As GetOrganizationXMLCompletedEventHandler
        
        '''<remarks/>
        Public Event IsNewMessageCompleted As IsNewMessageCompletedEventHandler
        
        '''<remarks/>
        Public Event PostToServerCompleted As PostToServerCompletedEventHandler
        
        '''<remarks/>
        Public Event GetFromServerCompleted As GetFromServerCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateOrganizationCompleted As UpdateOrganizationCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateOrganizationTrialAccountCompleted As UpdateOrganizationTrialAccountCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateUserCompleted As UpdateUserCompletedEventHandler
        
        '''<remarks/>
        Public Event DeleteUserCompleted As DeleteUserCompletedEventHandler
        
        '''<remarks/>
        Public Event DeleteOrganizationCompleted As DeleteOrganizationCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/Test", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Test(ByVal Authentication As String) As String
            ' Invoke serializes the argument into a wrapped document-literal request whose single
            ' child element is named Authentication. It then blocks the calling thread until the
            ' HTTP response arrives. A SOAP fault from the server surfaces as a SoapException, and
            ' transport failures surface as WebException, so callers on a UI thread should prefer
            ' TestAsync.
            Dim results() As Object = Me.Invoke("Test", New Object() {Authentication})
            ' The results array holds the deserialized out and return values in declaration order,
            ' and this operation has only a return value, so index 0 is it. If the server sends no
            ' value, the cast yields Nothing instead of throwing.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub TestAsync(ByVal Authentication As String)
            ' Passing Nothing as userState means the call cannot be told apart from other
            ' stateless calls in the completion args or singled out for CancelAsync.
            Me.TestAsync(Authentication, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub TestAsync(ByVal Authentication As String, ByVal userState As Object)
            ' The callback is built lazily once per proxy instance. Without this check a fresh
            ' delegate would be made on every call, which still works but allocates each time.
            If (Me.TestOperationCompleted Is Nothing) Then
                Me.TestOperationCompleted = AddressOf Me.OnTestOperationCompleted
            End If
            ' InvokeAsync returns at once. The base class runs the request and later hands an
            ' InvokeCompletedEventArgs to the cached callback. userState is passed through
            ' untouched and comes back in the completion args. It is also the key that CancelAsync
            ' uses to find this call.
            Me.InvokeAsync("Test", New Object() {Authentication}, Me.TestOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once for each finished TestAsync call, whether it succeeded, failed or was
        ''' cancelled. Its argument is the object the base class built for the callback.
        ''' </summary>
        Private Sub OnTestOperationCompleted(ByVal arg As Object)
            ' TestCompletedEvent is the hidden delegate field that VB creates for the
            ' TestCompleted event, and it is Nothing while no handler is attached. In that case
            ' the outcome, including any error, is not reported anywhere.
            If (Not (Me.TestCompletedEvent) Is Nothing) Then
                ' The base class always hands the callback an InvokeCompletedEventArgs, so this
                ' narrowing cast does not fail for calls started by TestAsync.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The generic completion data is copied into the operation's typed args: the raw
                ' results array, any exception, the cancel flag and the caller's userState.
                ' Handlers read the outcome from there, not from the proxy.
                RaiseEvent TestCompleted(Me, New TestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/AddMessage", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddMessage(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal MimeText As String) As String
            ' The five arguments are sent as child elements in this exact order. Reordering the
            ' array or the parameters would put values into the wrong elements on the server,
            ' since the names come from the method signature.
            Dim results() As Object = Me.Invoke("AddMessage", New Object() {UserName, Password, AccountID, TriggerID, MimeText})
            ' The server's single return value is index 0, converted to String. Any meaning of
            ' that text, such as a status or an identifier, is decided by the server, not by this
            ' proxy.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddMessageAsync(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal MimeText As String)
            ' This overload exists so callers who need neither cancellation nor correlation can
            ' skip the state argument.
            Me.AddMessageAsync(UserName, Password, AccountID, TriggerID, MimeText, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddMessageAsync(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal MimeText As String, ByVal userState As Object)
            ' The AddMessage callback is shared by all of this proxy's AddMessage calls.
            ' Individual calls are told apart only by their userState.
            If (Me.AddMessageOperationCompleted Is Nothing) Then
                Me.AddMessageOperationCompleted = AddressOf Me.OnAddMessageOperationCompleted
            End If
            ' If a call is still pending with the same non-Nothing userState, the base class
            ' rejects this call. Each concurrent call that needs its own identity needs its own
            ' state object.
            Me.InvokeAsync("AddMessage", New Object() {UserName, Password, AccountID, TriggerID, MimeText}, Me.AddMessageOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This adapts the base class's untyped callback into the AddMessageCompleted event, and it
        ''' does so only for calls that AddMessageAsync started.
        ''' </summary>
        Private Sub OnAddMessageOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, the result is dropped here and never reaches the
            ' caller.
            If (Not (Me.AddMessageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The handler receives this proxy as sender, so one handler can serve several
                ' proxy instances.
                RaiseEvent AddMessageCompleted(Me, New AddMessageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/AddMessageAndHeaders", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddMessageAndHeaders(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal MimeText As String, ByVal Headers As String) As String
            ' This matches AddMessage but adds a sixth element, Headers, after MimeText. Both are
            ' sent as plain strings inside the SOAP body, so a large MIME text makes the request
            ' large too.
            Dim results() As Object = Me.Invoke("AddMessageAndHeaders", New Object() {UserName, Password, AccountID, TriggerID, MimeText, Headers})
            ' The single string result is taken from index 0 of the deserialized results.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddMessageAndHeadersAsync(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal MimeText As String, ByVal Headers As String)
            ' Forwards with no userState, so the completion args carry Nothing for it.
            Me.AddMessageAndHeadersAsync(UserName, Password, AccountID, TriggerID, MimeText, Headers, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddMessageAndHeadersAsync(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal MimeText As String, ByVal Headers As String, ByVal userState As Object)
            ' Lazily caches the AddMessageAndHeaders callback for reuse across calls.
            If (Me.AddMessageAndHeadersOperationCompleted Is Nothing) Then
                Me.AddMessageAndHeadersOperationCompleted = AddressOf Me.OnAddMessageAndHeadersOperationCompleted
            End If
            ' The argument array must stay in the same order as the synchronous method's array,
            ' because both map onto the same request element sequence.
            Me.InvokeAsync("AddMessageAndHeaders", New Object() {UserName, Password, AccountID, TriggerID, MimeText, Headers}, Me.AddMessageAndHeadersOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs after an AddMessageAndHeadersAsync request completes, fails or is cancelled.
        ''' </summary>
        Private Sub OnAddMessageAndHeadersOperationCompleted(ByVal arg As Object)
            ' This skips all work when nothing subscribes to AddMessageAndHeadersCompleted.
            If (Not (Me.AddMessageAndHeadersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through unchanged into the
                ' operation's own args type.
                RaiseEvent AddMessageAndHeadersCompleted(Me, New AddMessageAndHeadersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/AddMessageFromEdge", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddMessageFromEdge(ByVal Authentication As String, ByVal MimeText As String) As String
            ' Only two elements are sent, Authentication and MimeText. Unlike AddMessage, this
            ' operation sends no user name, password, account or trigger arguments.
            Dim results() As Object = Me.Invoke("AddMessageFromEdge", New Object() {Authentication, MimeText})
            ' Returns the server's string from the first result slot, or Nothing if none was sent.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddMessageFromEdgeAsync(ByVal Authentication As String, ByVal MimeText As String)
            ' Convenience overload that passes no state object.
            Me.AddMessageFromEdgeAsync(Authentication, MimeText, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddMessageFromEdgeAsync(ByVal Authentication As String, ByVal MimeText As String, ByVal userState As Object)
            ' Creates the AddMessageFromEdge completion delegate only on the first asynchronous
            ' call.
            If (Me.AddMessageFromEdgeOperationCompleted Is Nothing) Then
                Me.AddMessageFromEdgeOperationCompleted = AddressOf Me.OnAddMessageFromEdgeOperationCompleted
            End If
            ' The request is queued and this method returns. The outcome arrives later through
            ' OnAddMessageFromEdgeOperationCompleted.
            Me.InvokeAsync("AddMessageFromEdge", New Object() {Authentication, MimeText}, Me.AddMessageFromEdgeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the base callback into the AddMessageFromEdgeCompleted event.
        ''' </summary>
        Private Sub OnAddMessageFromEdgeOperationCompleted(ByVal arg As Object)
            ' Does nothing unless a handler is attached, so an unobserved failure goes unreported.
            If (Not (Me.AddMessageFromEdgeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the event with the typed args built from the invocation outcome.
                RaiseEvent AddMessageFromEdgeCompleted(Me, New AddMessageFromEdgeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/AddToLog", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddToLog(ByVal Authentication As String, ByVal MessageText As String, ByVal MessageRecordNo As String, ByVal MessageUID As String, ByVal OrganizationID As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal Source As String, ByVal NodeName As String, ByVal NodeType As String) As String
            ' AddToLog has the longest argument list of the logging calls: ten strings, from
            ' Authentication to NodeType. They map by position onto request elements, and because
            ' every parameter has the same type, passing two arguments in swapped order still
            ' compiles but sends wrong data.
            Dim results() As Object = Me.Invoke("AddToLog", New Object() {Authentication, MessageText, MessageRecordNo, MessageUID, OrganizationID, AccountID, TriggerID, Source, NodeName, NodeType})
            ' The reply is read from index 0 as a string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddToLogAsync(ByVal Authentication As String, ByVal MessageText As String, ByVal MessageRecordNo As String, ByVal MessageUID As String, ByVal OrganizationID As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal Source As String, ByVal NodeName As String, ByVal NodeType As String)
            ' Supplies Nothing as the state object and otherwise forwards all ten arguments
            ' unchanged.
            Me.AddToLogAsync(Authentication, MessageText, MessageRecordNo, MessageUID, OrganizationID, AccountID, TriggerID, Source, NodeName, NodeType, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddToLogAsync(ByVal Authentication As String, ByVal MessageText As String, ByVal MessageRecordNo As String, ByVal MessageUID As String, ByVal OrganizationID As String, ByVal AccountID As String, ByVal TriggerID As String, ByVal Source As String, ByVal NodeName As String, ByVal NodeType As String, ByVal userState As Object)
            ' Caches the AddToLog callback on first use.
            If (Me.AddToLogOperationCompleted Is Nothing) Then
                Me.AddToLogOperationCompleted = AddressOf Me.OnAddToLogOperationCompleted
            End If
            ' The ten values travel in the same order as in the blocking AddToLog, followed by the
            ' callback and the caller's state.
            Me.InvokeAsync("AddToLog", New Object() {Authentication, MessageText, MessageRecordNo, MessageUID, OrganizationID, AccountID, TriggerID, Source, NodeName, NodeType}, Me.AddToLogOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handles completion of an AddToLogAsync request.
        ''' </summary>
        Private Sub OnAddToLogOperationCompleted(ByVal arg As Object)
            ' An unsubscribed AddToLogCompleted event means the completion, and any error, is
            ' discarded.
            If (Not (Me.AddToLogCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the outcome in AddToLogCompletedEventArgs and raises the event with this
                ' proxy as sender.
                RaiseEvent AddToLogCompleted(Me, New AddToLogCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/GetAccountsXML", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAccountsXML(ByVal UserName As String, ByVal Password As String) As String
            ' Sends UserName and Password as the two request elements and blocks for the reply.
            ' The reply comes back as one string and is not parsed here, so any XML it holds must
            ' be read by the caller.
            Dim results() As Object = Me.Invoke("GetAccountsXML", New Object() {UserName, Password})
            ' The returned text is passed back exactly as received.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAccountsXMLAsync(ByVal UserName As String, ByVal Password As String)
            ' Omits the state object. Use the three-argument overload when calls must be cancelled
            ' or correlated.
            Me.GetAccountsXMLAsync(UserName, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAccountsXMLAsync(ByVal UserName As String, ByVal Password As String, ByVal userState As Object)
            ' Lazily creates the GetAccountsXML completion delegate.
            If (Me.GetAccountsXMLOperationCompleted Is Nothing) Then
                Me.GetAccountsXMLOperationCompleted = AddressOf Me.OnGetAccountsXMLOperationCompleted
            End If
            ' The credentials and the caller's state are queued for sending, and the method
            ' returns before any response.
            Me.InvokeAsync("GetAccountsXML", New Object() {UserName, Password}, Me.GetAccountsXMLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the finished GetAccountsXML request from the base class.
        ''' </summary>
        Private Sub OnGetAccountsXMLOperationCompleted(ByVal arg As Object)
            ' Skips raising the event when no handler is listening.
            If (Not (Me.GetAccountsXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the outcome to GetAccountsXMLCompleted subscribers.
                RaiseEvent GetAccountsXMLCompleted(Me, New GetAccountsXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/GetAccountsXMLWithoutTriggers", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAccountsXMLWithoutTriggers(ByVal UserName As String, ByVal Password As String) As String
            ' Same arguments as GetAccountsXML but a different SOAP action. The server
            ' distinguishes the two by operation name, not by parameters.
            Dim results() As Object = Me.Invoke("GetAccountsXMLWithoutTriggers", New Object() {UserName, Password})
            ' Returns the first result element as a string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAccountsXMLWithoutTriggersAsync(ByVal UserName As String, ByVal Password As String)
            ' Forwards with a Nothing state object.
            Me.GetAccountsXMLWithoutTriggersAsync(UserName, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAccountsXMLWithoutTriggersAsync(ByVal UserName As String, ByVal Password As String, ByVal userState As Object)
            ' Creates the callback for this operation once and keeps it.
            If (Me.GetAccountsXMLWithoutTriggersOperationCompleted Is Nothing) Then
                Me.GetAccountsXMLWithoutTriggersOperationCompleted = AddressOf Me.OnGetAccountsXMLWithoutTriggersOperationCompleted
            End If
            ' Queues the two-argument request with the cached callback.
            Me.InvokeAsync("GetAccountsXMLWithoutTriggers", New Object() {UserName, Password}, Me.GetAccountsXMLWithoutTriggersOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when a GetAccountsXMLWithoutTriggersAsync request ends.
        ''' </summary>
        Private Sub OnGetAccountsXMLWithoutTriggersOperationCompleted(ByVal arg As Object)
            ' Nothing is raised unless the event has at least one handler.
            If (Not (Me.GetAccountsXMLWithoutTriggersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the results, error, cancel flag and state into the typed args and raises
                ' the event.
                RaiseEvent GetAccountsXMLWithoutTriggersCompleted(Me, New GetAccountsXMLWithoutTriggersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/GetTriggersXML", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTriggersXML(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String) As String
            ' Sends the credentials followed by AccountID as the third element.
            Dim results() As Object = Me.Invoke("GetTriggersXML", New Object() {UserName, Password, AccountID})
            ' Index 0 holds the server's returned string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetTriggersXMLAsync(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String)
            ' Passes Nothing as state to the full overload.
            Me.GetTriggersXMLAsync(UserName, Password, AccountID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetTriggersXMLAsync(ByVal UserName As String, ByVal Password As String, ByVal AccountID As String, ByVal userState As Object)
            ' Cached on first use so later calls reuse the same callback.
            If (Me.GetTriggersXMLOperationCompleted Is Nothing) Then
                Me.GetTriggersXMLOperationCompleted = AddressOf Me.OnGetTriggersXMLOperationCompleted
            End If
            ' Order here is UserName, Password, AccountID, the same as in the blocking call.
            Me.InvokeAsync("GetTriggersXML", New Object() {UserName, Password, AccountID}, Me.GetTriggersXMLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for GetTriggersXMLAsync requests.
        ''' </summary>
        Private Sub OnGetTriggersXMLOperationCompleted(ByVal arg As Object)
            ' Exits without notice when no one has subscribed to GetTriggersXMLCompleted.
            If (Not (Me.GetTriggersXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetTriggersXMLCompleted with the typed outcome.
                RaiseEvent GetTriggersXMLCompleted(Me, New GetTriggersXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/GetUsersXML", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUsersXML(ByVal UserName As String, ByVal Password As String) As String
            ' A two-string request with UserName then Password, answered by one string.
            Dim results() As Object = Me.Invoke("GetUsersXML", New Object() {UserName, Password})
            ' Casts the first result to String.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetUsersXMLAsync(ByVal UserName As String, ByVal Password As String)
            ' Forwards with no userState.
            Me.GetUsersXMLAsync(UserName, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetUsersXMLAsync(ByVal UserName As String, ByVal Password As String, ByVal userState As Object)
            ' Creates the GetUsersXML callback once for this proxy.
            If (Me.GetUsersXMLOperationCompleted Is Nothing) Then
                Me.GetUsersXMLOperationCompleted = AddressOf Me.OnGetUsersXMLOperationCompleted
            End If
            ' Starts the request and returns at once.
            Me.InvokeAsync("GetUsersXML", New Object() {UserName, Password}, Me.GetUsersXMLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called by the base class when a GetUsersXMLAsync call finishes.
        ''' </summary>
        Private Sub OnGetUsersXMLOperationCompleted(ByVal arg As Object)
            ' Without handlers, the outcome is silently dropped.
            If (Not (Me.GetUsersXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Delivers the outcome to GetUsersXMLCompleted handlers.
                RaiseEvent GetUsersXMLCompleted(Me, New GetUsersXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/GetFoldersXML", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFoldersXML(ByVal UserName As String, ByVal Password As String) As String
            ' Same two-credential request shape as GetUsersXML, sent under the GetFoldersXML
            ' action.
            Dim results() As Object = Me.Invoke("GetFoldersXML", New Object() {UserName, Password})
            ' Returns the reply text from the first result slot.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetFoldersXMLAsync(ByVal UserName As String, ByVal Password As String)
            ' Overload with no state object.
            Me.GetFoldersXMLAsync(UserName, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetFoldersXMLAsync(ByVal UserName As String, ByVal Password As String, ByVal userState As Object)
            ' Lazily caches the GetFoldersXML completion delegate.
            If (Me.GetFoldersXMLOperationCompleted Is Nothing) Then
                Me.GetFoldersXMLOperationCompleted = AddressOf Me.OnGetFoldersXMLOperationCompleted
            End If
            ' Queues the asynchronous request with the caller's state.
            Me.InvokeAsync("GetFoldersXML", New Object() {UserName, Password}, Me.GetFoldersXMLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the finished GetFoldersXML request.
        ''' </summary>
        Private Sub OnGetFoldersXMLOperationCompleted(ByVal arg As Object)
            ' Returns early when GetFoldersXMLCompleted has no subscribers.
            If (Not (Me.GetFoldersXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetFoldersXMLCompleted with the typed args.
                RaiseEvent GetFoldersXMLCompleted(Me, New GetFoldersXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/GetOrganizationUsageForMonth", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetOrganizationUsageForMonth(ByVal UserName As String, ByVal Password As String, ByVal OrganizationName As String, ByVal DateInMonth As String) As String
            ' DateInMonth is sent as a string, so the proxy neither formats nor checks the date.
            ' Whatever text the caller builds is what the server must parse, and a
            ' culture-specific format on the client could therefore be read differently on the
            ' server.
            Dim results() As Object = Me.Invoke("GetOrganizationUsageForMonth", New Object() {UserName, Password, OrganizationName, DateInMonth})
            ' Returns the server's answer from index 0.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetOrganizationUsageForMonthAsync(ByVal UserName As String, ByVal Password As String, ByVal OrganizationName As String, ByVal DateInMonth As String)
            ' Forwards the four arguments with Nothing as state.
            Me.GetOrganizationUsageForMonthAsync(UserName, Password, OrganizationName, DateInMonth, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetOrganizationUsageForMonthAsync(ByVal UserName As String, ByVal Password As String, ByVal OrganizationName As String, ByVal DateInMonth As String, ByVal userState As Object)
            ' Builds the completion delegate for this operation on first use.
            If (Me.GetOrganizationUsageForMonthOperationCompleted Is Nothing) Then
                Me.GetOrganizationUsageForMonthOperationCompleted = AddressOf Me.OnGetOrganizationUsageForMonthOperationCompleted
            End If
            ' The four strings are queued in the same order as the blocking call.
            Me.InvokeAsync("GetOrganizationUsageForMonth", New Object() {UserName, Password, OrganizationName, DateInMonth}, Me.GetOrganizationUsageForMonthOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handles completion of GetOrganizationUsageForMonthAsync.
        ''' </summary>
        Private Sub OnGetOrganizationUsageForMonthOperationCompleted(ByVal arg As Object)
            ' Nothing happens when the completed event has no handler.
            If (Not (Me.GetOrganizationUsageForMonthCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the outcome into the typed args and raises the event.
                RaiseEvent GetOrganizationUsageForMonthCompleted(Me, New GetOrganizationUsageForMonthCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/GetOrganizationXML", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetOrganizationXML(ByVal UserName As String, ByVal Password As String, ByVal OrganizationName As String) As String
            ' Sends the credentials and OrganizationName, in that order.
            Dim results() As Object = Me.Invoke("GetOrganizationXML", New Object() {UserName, Password, OrganizationName})
            ' The single string reply comes from the first result element.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetOrganizationXMLAsync(ByVal UserName As String, ByVal Password As String, ByVal OrganizationName As String)
            ' Passes Nothing as state.
            Me.GetOrganizationXMLAsync(UserName, Password, OrganizationName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetOrganizationXMLAsync(ByVal UserName As String, ByVal Password As String, ByVal OrganizationName As String, ByVal userState As Object)
            ' Caches the GetOrganizationXML callback.
            If (Me.GetOrganizationXMLOperationCompleted Is Nothing) Then
                Me.GetOrganizationXMLOperationCompleted = AddressOf Me.OnGetOrganizationXMLOperationCompleted
            End If
            ' Queues the request and returns at once.
            Me.InvokeAsync("GetOrganizationXML", New Object() {UserName, Password, OrganizationName}, Me.GetOrganizationXMLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called when a GetOrganizationXMLAsync request ends.
        ''' </summary>
        Private Sub OnGetOrganizationXMLOperationCompleted(ByVal arg As Object)
            ' An absent handler means the result is discarded.
            If (Not (Me.GetOrganizationXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetOrganizationXMLCompleted with the outcome.
                RaiseEvent GetOrganizationXMLCompleted(Me, New GetOrganizationXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/IsNewMessage", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsNewMessage(ByVal AccountID As String, ByVal UID As String, ByVal Source As String) As String
            ' Unlike most operations here, IsNewMessage sends no credential arguments, only
            ' AccountID, UID and Source. The answer is returned as a string, not a Boolean, so the
            ' caller has to interpret the text.
            Dim results() As Object = Me.Invoke("IsNewMessage", New Object() {AccountID, UID, Source})
            ' Returns the raw text from the first result element.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub IsNewMessageAsync(ByVal AccountID As String, ByVal UID As String, ByVal Source As String)
            ' No-state overload.
            Me.IsNewMessageAsync(AccountID, UID, Source, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub IsNewMessageAsync(ByVal AccountID As String, ByVal UID As String, ByVal Source As String, ByVal userState As Object)
            ' Lazily creates the IsNewMessage callback.
            If (Me.IsNewMessageOperationCompleted Is Nothing) Then
                Me.IsNewMessageOperationCompleted = AddressOf Me.OnIsNewMessageOperationCompleted
            End If
            ' Sends the three identifiers asynchronously, in the same order as the blocking call.
            Me.InvokeAsync("IsNewMessage", New Object() {AccountID, UID, Source}, Me.IsNewMessageOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for IsNewMessageAsync.
        ''' </summary>
        Private Sub OnIsNewMessageOperationCompleted(ByVal arg As Object)
            ' Skips the event when nothing listens.
            If (Not (Me.IsNewMessageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises IsNewMessageCompleted with the typed args.
                RaiseEvent IsNewMessageCompleted(Me, New IsNewMessageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/PostToServer", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PostToServer(ByVal PageName As String, ByVal UserName As String, ByVal Password As String, ByVal QueryString As String, ByVal XML As String) As String
            ' PageName comes first, then the credentials, then QueryString and the XML body. All
            ' five are plain strings, so a QueryString or XML value containing markup is escaped
            ' by the serializer, not by the caller.
            Dim results() As Object = Me.Invoke("PostToServer", New Object() {PageName, UserName, Password, QueryString, XML})
            ' Returns the server's reply string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub PostToServerAsync(ByVal PageName As String, ByVal UserName As String, ByVal Password As String, ByVal QueryString As String, ByVal XML As String)
            ' Forwards the five arguments with Nothing as state.
            Me.PostToServerAsync(PageName, UserName, Password, QueryString, XML, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PostToServerAsync(ByVal PageName As String, ByVal UserName As String, ByVal Password As String, ByVal QueryString As String, ByVal XML As String, ByVal userState As Object)
            ' Creates the PostToServer callback once.
            If (Me.PostToServerOperationCompleted Is Nothing) Then
                Me.PostToServerOperationCompleted = AddressOf Me.OnPostToServerOperationCompleted
            End If
            ' Queues the five-element request with the caller's state.
            Me.InvokeAsync("PostToServer", New Object() {PageName, UserName, Password, QueryString, XML}, Me.PostToServerOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when a PostToServerAsync call completes.
        ''' </summary>
        Private Sub OnPostToServerOperationCompleted(ByVal arg As Object)
            ' Drops the outcome if no handler is attached.
            If (Not (Me.PostToServerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises PostToServerCompleted with the outcome.
                RaiseEvent PostToServerCompleted(Me, New PostToServerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/GetFromServer", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFromServer(ByVal PageName As String, ByVal UserName As String, ByVal Password As String, ByVal QueryString As String) As String
            ' The read counterpart of PostToServer: it sends the same first four elements and has
            ' no XML body.
            Dim results() As Object = Me.Invoke("GetFromServer", New Object() {PageName, UserName, Password, QueryString})
            ' Index 0 holds the returned string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetFromServerAsync(ByVal PageName As String, ByVal UserName As String, ByVal Password As String, ByVal QueryString As String)
            ' Overload without state.
            Me.GetFromServerAsync(PageName, UserName, Password, QueryString, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetFromServerAsync(ByVal PageName As String, ByVal UserName As String, ByVal Password As String, ByVal QueryString As String, ByVal userState As Object)
            ' Caches the GetFromServer completion delegate.
            If (Me.GetFromServerOperationCompleted Is Nothing) Then
                Me.GetFromServerOperationCompleted = AddressOf Me.OnGetFromServerOperationCompleted
            End If
            ' Starts the asynchronous request.
            Me.InvokeAsync("GetFromServer", New Object() {PageName, UserName, Password, QueryString}, Me.GetFromServerOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handles completion of GetFromServerAsync.
        ''' </summary>
        Private Sub OnGetFromServerOperationCompleted(ByVal arg As Object)
            ' Nothing is raised without subscribers.
            If (Not (Me.GetFromServerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetFromServerCompleted with the typed args.
                RaiseEvent GetFromServerCompleted(Me, New GetFromServerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/UpdateOrganization", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateOrganization(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String, ByVal EmailAddress As String, ByVal MaxUsers As String, ByVal MaxMessagesPerMonth As String, ByVal TrialAccount As String, ByVal DefaultUserName As String, ByVal DefaultUserPassword As String, ByVal DefaultUserFullName As String, ByVal UTCOffsetMins As String) As String
            ' Eleven strings are sent in a fixed order. The numeric and flag values, MaxUsers,
            ' MaxMessagesPerMonth, TrialAccount and UTCOffsetMins, travel as text. For example, an
            ' offset of minus 300 minutes must be passed as "-300", and the server decides how to
            ' parse it.
            Dim results() As Object = Me.Invoke("UpdateOrganization", New Object() {MyUserName, MyPassword, OrganizationName, EmailAddress, MaxUsers, MaxMessagesPerMonth, TrialAccount, DefaultUserName, DefaultUserPassword, DefaultUserFullName, UTCOffsetMins})
            ' Returns the server's reply from the first result slot.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateOrganizationAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String, ByVal EmailAddress As String, ByVal MaxUsers As String, ByVal MaxMessagesPerMonth As String, ByVal TrialAccount As String, ByVal DefaultUserName As String, ByVal DefaultUserPassword As String, ByVal DefaultUserFullName As String, ByVal UTCOffsetMins As String)
            ' Forwards all eleven values with Nothing as state.
            Me.UpdateOrganizationAsync(MyUserName, MyPassword, OrganizationName, EmailAddress, MaxUsers, MaxMessagesPerMonth, TrialAccount, DefaultUserName, DefaultUserPassword, DefaultUserFullName, UTCOffsetMins, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateOrganizationAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String, ByVal EmailAddress As String, ByVal MaxUsers As String, ByVal MaxMessagesPerMonth As String, ByVal TrialAccount As String, ByVal DefaultUserName As String, ByVal DefaultUserPassword As String, ByVal DefaultUserFullName As String, ByVal UTCOffsetMins As String, ByVal userState As Object)
            ' Lazily caches the UpdateOrganization callback.
            If (Me.UpdateOrganizationOperationCompleted Is Nothing) Then
                Me.UpdateOrganizationOperationCompleted = AddressOf Me.OnUpdateOrganizationOperationCompleted
            End If
            ' The eleven values are queued in the same order as the blocking call, so the two
            ' overloads stay interchangeable.
            Me.InvokeAsync("UpdateOrganization", New Object() {MyUserName, MyPassword, OrganizationName, EmailAddress, MaxUsers, MaxMessagesPerMonth, TrialAccount, DefaultUserName, DefaultUserPassword, DefaultUserFullName, UTCOffsetMins}, Me.UpdateOrganizationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for UpdateOrganizationAsync.
        ''' </summary>
        Private Sub OnUpdateOrganizationOperationCompleted(ByVal arg As Object)
            ' Exits when UpdateOrganizationCompleted has no handlers.
            If (Not (Me.UpdateOrganizationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the event with the copied outcome.
                RaiseEvent UpdateOrganizationCompleted(Me, New UpdateOrganizationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/UpdateOrganizationTrialAccount", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateOrganizationTrialAccount(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String, ByVal TrialAccount As String, ByVal TrialExpires As String, ByVal MaxUsers As String, ByVal MaxMessagesPerMonth As String) As String
            ' Seven strings, with TrialExpires sent as text in whatever format the caller chooses.
            Dim results() As Object = Me.Invoke("UpdateOrganizationTrialAccount", New Object() {MyUserName, MyPassword, OrganizationName, TrialAccount, TrialExpires, MaxUsers, MaxMessagesPerMonth})
            ' Returns index 0 as a string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateOrganizationTrialAccountAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String, ByVal TrialAccount As String, ByVal TrialExpires As String, ByVal MaxUsers As String, ByVal MaxMessagesPerMonth As String)
            ' Passes Nothing as state.
            Me.UpdateOrganizationTrialAccountAsync(MyUserName, MyPassword, OrganizationName, TrialAccount, TrialExpires, MaxUsers, MaxMessagesPerMonth, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateOrganizationTrialAccountAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String, ByVal TrialAccount As String, ByVal TrialExpires As String, ByVal MaxUsers As String, ByVal MaxMessagesPerMonth As String, ByVal userState As Object)
            ' Creates this operation's callback once.
            If (Me.UpdateOrganizationTrialAccountOperationCompleted Is Nothing) Then
                Me.UpdateOrganizationTrialAccountOperationCompleted = AddressOf Me.OnUpdateOrganizationTrialAccountOperationCompleted
            End If
            ' Queues the seven-element request.
            Me.InvokeAsync("UpdateOrganizationTrialAccount", New Object() {MyUserName, MyPassword, OrganizationName, TrialAccount, TrialExpires, MaxUsers, MaxMessagesPerMonth}, Me.UpdateOrganizationTrialAccountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when UpdateOrganizationTrialAccountAsync finishes.
        ''' </summary>
        Private Sub OnUpdateOrganizationTrialAccountOperationCompleted(ByVal arg As Object)
            ' Skips raising when nothing subscribes.
            If (Not (Me.UpdateOrganizationTrialAccountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises UpdateOrganizationTrialAccountCompleted with the outcome.
                RaiseEvent UpdateOrganizationTrialAccountCompleted(Me, New UpdateOrganizationTrialAccountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/UpdateUser", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUser(ByVal MyUserName As String, ByVal MyPassword As String, ByVal UserName As String, ByVal FullName As String, ByVal Password As String, ByVal Administrator As String, ByVal EmailAddresses As String) As String
            ' MyUserName and MyPassword come first, then the target user's fields. Administrator
            ' and EmailAddresses are plain strings, so any list format inside EmailAddresses is
            ' left to the caller and the server.
            Dim results() As Object = Me.Invoke("UpdateUser", New Object() {MyUserName, MyPassword, UserName, FullName, Password, Administrator, EmailAddresses})
            ' Returns the reply string from the first result element.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateUserAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal UserName As String, ByVal FullName As String, ByVal Password As String, ByVal Administrator As String, ByVal EmailAddresses As String)
            ' Overload without state.
            Me.UpdateUserAsync(MyUserName, MyPassword, UserName, FullName, Password, Administrator, EmailAddresses, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateUserAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal UserName As String, ByVal FullName As String, ByVal Password As String, ByVal Administrator As String, ByVal EmailAddresses As String, ByVal userState As Object)
            ' Lazily caches the UpdateUser callback.
            If (Me.UpdateUserOperationCompleted Is Nothing) Then
                Me.UpdateUserOperationCompleted = AddressOf Me.OnUpdateUserOperationCompleted
            End If
            ' Queues the seven values in the same order as the blocking call.
            Me.InvokeAsync("UpdateUser", New Object() {MyUserName, MyPassword, UserName, FullName, Password, Administrator, EmailAddresses}, Me.UpdateUserOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for UpdateUserAsync.
        ''' </summary>
        Private Sub OnUpdateUserOperationCompleted(ByVal arg As Object)
            ' Drops the outcome without subscribers.
            If (Not (Me.UpdateUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises UpdateUserCompleted.
                RaiseEvent UpdateUserCompleted(Me, New UpdateUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/DeleteUser", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteUser(ByVal MyUserName As String, ByVal MyPassword As String, ByVal UserName As String) As String
            ' Sends the caller's own credentials followed by the name of the user to remove.
            Dim results() As Object = Me.Invoke("DeleteUser", New Object() {MyUserName, MyPassword, UserName})
            ' Returns the reply from index 0.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteUserAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal UserName As String)
            ' Passes Nothing as state.
            Me.DeleteUserAsync(MyUserName, MyPassword, UserName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteUserAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal UserName As String, ByVal userState As Object)
            ' Creates the DeleteUser callback once.
            If (Me.DeleteUserOperationCompleted Is Nothing) Then
                Me.DeleteUserOperationCompleted = AddressOf Me.OnDeleteUserOperationCompleted
            End If
            ' Starts the asynchronous delete request.
            Me.InvokeAsync("DeleteUser", New Object() {MyUserName, MyPassword, UserName}, Me.DeleteUserOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when a DeleteUserAsync request ends.
        ''' </summary>
        Private Sub OnDeleteUserOperationCompleted(ByVal arg As Object)
            ' Nothing is raised when no handler is attached.
            If (Not (Me.DeleteUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises DeleteUserCompleted with the outcome.
                RaiseEvent DeleteUserCompleted(Me, New DeleteUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.mailstore-vendor.example/webservices/DeleteOrganization", RequestNamespace:="http://www.mailstore-vendor.example/webservices", ResponseNamespace:="http://www.mailstore-vendor.example/webservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteOrganization(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String) As String
            ' Same shape as DeleteUser, but the third element is OrganizationName.
            Dim results() As Object = Me.Invoke("DeleteOrganization", New Object() {MyUserName, MyPassword, OrganizationName})
            ' Returns the reply string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DeleteOrganizationAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String)
            ' Overload without state.
            Me.DeleteOrganizationAsync(MyUserName, MyPassword, OrganizationName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DeleteOrganizationAsync(ByVal MyUserName As String, ByVal MyPassword As String, ByVal OrganizationName As String, ByVal userState As Object)
            ' Lazily caches the DeleteOrganization callback.
            If (Me.DeleteOrganizationOperationCompleted Is Nothing) Then
                Me.DeleteOrganizationOperationCompleted = AddressOf Me.OnDeleteOrganizationOperationCompleted
            End If
            ' Queues the three-element request.
            Me.InvokeAsync("DeleteOrganization", New Object() {MyUserName, MyPassword, OrganizationName}, Me.DeleteOrganizationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for DeleteOrganizationAsync, the last of the twenty operations.
        ''' </summary>
        Private Sub OnDeleteOrganizationOperationCompleted(ByVal arg As Object)
            ' Skips raising when DeleteOrganizationCompleted has no subscribers.
            If (Not (Me.DeleteOrganizationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises DeleteOrganizationCompleted with the typed args.
                RaiseEvent DeleteOrganizationCompleted(Me, New DeleteOrganizationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' The base CancelAsync is protected, so this public wrapper is how callers reach it.
            ' It cancels the pending call started with the same userState, and that call's
            ' completion args then report Cancelled. Calls started through the overloads that pass
            ' Nothing share no distinct key, so this cannot target one of them individually.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as local only when its host is the text localhost and its port is 1024 or
        ''' higher. The constructor and the Url setter use this test to decide whether default
        ''' credentials belong to the constructor.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL counts as not local, and returning here avoids New Uri throwing on it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed string makes New Uri throw UriFormatException, and the
            ' exception reaches whoever set Url or constructed the proxy.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host, or a port below 1024, is not treated as local.
            Return false
        End Function
    End Class
    
End Namespace
