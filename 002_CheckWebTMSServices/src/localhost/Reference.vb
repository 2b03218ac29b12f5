' Wraps a SOAP table-reservation web service so callers can log in and out, extend a session,
' create, update and cancel reservations, and change allotments, either blocking or
' asynchronously. It also defines the Resv, AllotTable and ResvTable classes that travel as XML
' inside those calls. Each blocking method packs its arguments, in declaration order, into an
' Object array for Invoke and unpacks the array that comes back: index 0 is the Long result and
' later indexes refill ByRef arguments. Each Async method hands the same array to InvokeAsync with
' a cached callback, which raises the matching Completed event only if a handler is attached.
' Every operation except Login takes a sessionID, and Login fills one through its ByRef argument.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace localhost
    
    ''' <summary>
    ''' Derives from SoapHttpClientProtocol, which does the HTTP transport, SOAP serialization and
    ''' asynchronous bookkeeping. WebServiceBinding names the binding that the methods belong to,
    ''' and DebuggerStepThrough makes the debugger step over these members instead of into them. The
    ''' Url and UseDefaultCredentials shadows share one flag: default credentials that the
    ''' constructor turns on for a localhost endpoint are turned off again when Url moves to another
    ''' host, unless the caller has set UseDefaultCredentials itself.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WebTMSServicesSoap", [Namespace]:="http://www.tablebooking.example/")>  _
    Public Class WebTMSServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached delegate that LoginAsync hands to InvokeAsync. It stays Nothing until the first
        ''' LoginAsync call creates it and is then reused for every later call on this instance. The
        ''' six fields that follow do the same for their own operations.
        ''' </summary>
        Private LoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogoutOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExtendSessionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateResvOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateResvOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelResvOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ChangeAllotmentOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credential mode counts as decided, either because the caller assigned
        ''' UseDefaultCredentials or because the constructor found a non-local endpoint. While it is
        ''' False, the Url setter may turn default credentials off when the endpoint leaves
        ''' localhost.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Starts from the endpoint stored in the CheckWebTMSServices_localhost_WebTMSServices
        ''' application setting and chooses the credential mode from that endpoint.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowing Url setter below rather than straight to the base
            ' property.
            Me.Url = My.MySettings.Default.CheckWebTMSServices_localhost_WebTMSServices
            ' Local case: localhost on a port of 1024 or higher sends the current user's default
            ' credentials.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the assignment above, because that setter sets this flag to
                ' True. Resetting it records that the credentials were chosen automatically, so a
                ' later move to a remote Url can undo them. In the other order the flag would stay
                ' True and the Url setter would never turn them off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Remote endpoint: credentials keep the base default and count as decided, so
                ' later Url changes never touch them.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Declared Shadows rather than Overrides, so this logic runs only when the property is
        ''' reached through a WebTMSServices reference. Assigning through a base-class reference
        ''' sets the URL without the credential check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Turns default credentials off only when all three conditions hold: the current
                ' URL is local, the flag is False, and the new URL is not local. For example, if
                ' the constructor picked localhost on port 8080, assigning a URL on another host
                ' clears them. Assigning localhost on port 9090 leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned after the test because the test reads the old value from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even one that repeats the current value, marks the credentials as chosen
        ''' by the caller. After that the Url setter leaves them alone.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from OnLoginOperationCompleted once a LoginAsync call finishes. Its arguments
        ''' carry the service results, any error, the cancelled flag and the caller's userState. The
        ''' six events below follow the same pattern for their operations.
        ''' </summary>
        Public Event LoginCompleted As LoginCompletedEventHandler
        
        Public Event LogoutCompleted As LogoutCompletedEventHandler
        
        Public Event ExtendSessionCompleted As ExtendSessionCompletedEventHandler
        
        Public Event CreateResvCompleted As CreateResvCompletedEventHandler
        
        Public Event UpdateResvCompleted As UpdateResvCompletedEventHandler
        
        Public Event CancelResvCompleted As CancelResvCompletedEventHandler
        
        Public Event ChangeAllotmentCompleted As ChangeAllotmentCompletedEventHandler
        
        ''' <summary>
        ''' Sent as document/literal SOAP with wrapped parameters. This attribute supplies the
        ''' action header and the namespaces of the request and response wrapper elements. The
        ''' wrapper's child elements are named after the parameters, so renaming a parameter changes
        ''' the message on the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tablebooking.example/Login", RequestNamespace:="http://www.tablebooking.example/", ResponseNamespace:="http://www.tablebooking.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal userName As String, ByVal password As String, ByRef sessionID As String) As Long
            ' The current sessionID value goes into the request as well as coming back, because a
            ' ByRef argument is placed in the argument array like any input.
            Dim results() As Object = Me.Invoke("Login", New Object() {userName, password, sessionID})
            ' Index 1 holds the first output parameter, which is written back to the caller's
            ' variable through ByRef.
            sessionID = CType(results(1),String)
            ' Index 0 is the method's return value, unboxed by CType. A SOAP fault makes Invoke
            ' throw before this point, so on failure the caller's sessionID variable keeps its old
            ' value.
            Return CType(results(0),Long)
        End Function
        
        ''' <summary>
        ''' Convenience overload that supplies no userState, so the completion event reports
        ''' UserState as Nothing.
        ''' </summary>
        Public Overloads Sub LoginAsync(ByVal userName As String, ByVal password As String, ByVal sessionID As String)
            Me.LoginAsync(userName, password, sessionID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Here sessionID is ByVal, so the session ID the service returns never reaches the
        ''' caller's variable. It arrives only inside the Results handed to LoginCompleted.
        ''' </summary>
        Public Overloads Sub LoginAsync(ByVal userName As String, ByVal password As String, ByVal sessionID As String, ByVal userState As Object)
            ' Creates the delegate on first use only, so an instance allocates one delegate per
            ' operation however many calls it makes.
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            ' Returns at once. The base class runs the request and later calls the callback with
            ' an InvokeCompletedEventArgs that describes the outcome, and userState identifies
            ' this particular call, for example to CancelAsync.
            Me.InvokeAsync("Login", New Object() {userName, password, sessionID}, Me.LoginOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Takes the outcome as Object because that is the SendOrPostCallback signature.
        ''' </summary>
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            ' LoginCompletedEvent is the delegate field that Visual Basic declares behind the
            ' LoginCompleted event. When no handler is attached it is Nothing, and the outcome is
            ' dropped without building event arguments.
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                ' The cast holds because the base class passes this type to callbacks registered
                ' through InvokeAsync.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error and Cancelled are forwarded side by side, so a handler should
                ' look at Error and Cancelled before trusting anything read from Results.
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tablebooking.example/Logout", RequestNamespace:="http://www.tablebooking.example/", ResponseNamespace:="http://www.tablebooking.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Logout(ByVal sessionID As String) As Long
            ' Logout has no output parameters, so only the Long at index 0 is read.
            Dim results() As Object = Me.Invoke("Logout", New Object() {sessionID})
            Return CType(results(0),Long)
        End Function
        
        ''' <summary>
        ''' Same shape as the Login overloads: no userState, so the event reports Nothing.
        ''' </summary>
        Public Overloads Sub LogoutAsync(ByVal sessionID As String)
            Me.LogoutAsync(sessionID, Nothing)
        End Sub
        
        ''' <summary>
        ''' The callback is cached exactly as for Login, and the single sessionID element is the
        ''' whole request.
        ''' </summary>
        Public Overloads Sub LogoutAsync(ByVal sessionID As String, ByVal userState As Object)
            If (Me.LogoutOperationCompleted Is Nothing) Then
                Me.LogoutOperationCompleted = AddressOf Me.OnLogoutOperationCompleted
            End If
            Me.InvokeAsync("Logout", New Object() {sessionID}, Me.LogoutOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises LogoutCompleted only when a handler is attached, passing the outcome through
        ''' unchanged.
        ''' </summary>
        Private Sub OnLogoutOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogoutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LogoutCompleted(Me, New LogoutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tablebooking.example/ExtendSession", RequestNamespace:="http://www.tablebooking.example/", ResponseNamespace:="http://www.tablebooking.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExtendSession(ByVal sessionID As String) As Long
            ' Same shape as Logout; only the SOAP action and the operation name passed to Invoke
            ' differ.
            Dim results() As Object = Me.Invoke("ExtendSession", New Object() {sessionID})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub ExtendSessionAsync(ByVal sessionID As String)
            Me.ExtendSessionAsync(sessionID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily creates and reuses the ExtendSession callback, then starts the call without
        ''' waiting.
        ''' </summary>
        Public Overloads Sub ExtendSessionAsync(ByVal sessionID As String, ByVal userState As Object)
            If (Me.ExtendSessionOperationCompleted Is Nothing) Then
                Me.ExtendSessionOperationCompleted = AddressOf Me.OnExtendSessionOperationCompleted
            End If
            Me.InvokeAsync("ExtendSession", New Object() {sessionID}, Me.ExtendSessionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Drops the outcome when nothing is subscribed to ExtendSessionCompleted.
        ''' </summary>
        Private Sub OnExtendSessionOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExtendSessionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExtendSessionCompleted(Me, New ExtendSessionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The Resv object and each element of the ResvTable array are written into the request by
        ''' XmlSerializer through their public properties. reserveID and accountNo are both sent and
        ''' returned.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tablebooking.example/CreateResv", RequestNamespace:="http://www.tablebooking.example/", ResponseNamespace:="http://www.tablebooking.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateResv(ByVal sessionID As String, ByVal resv As Resv, ByVal resvTable() As ResvTable, ByRef reserveID As Integer, ByRef accountNo As String) As Long
            Dim results() As Object = Me.Invoke("CreateResv", New Object() {sessionID, resv, resvTable, reserveID, accountNo})
            ' Indexes follow the order of the ByRef parameters. If the response unpacks to {5L,
            ' 42, "A-7"}, then reserveID becomes 42, accountNo becomes "A-7" and the method
            ' returns 5.
            reserveID = CType(results(1),Integer)
            accountNo = CType(results(2),String)
            Return CType(results(0),Long)
        End Function
        
        ''' <summary>
        ''' In the Async forms reserveID and accountNo are ByVal. Their returned values reach the
        ''' caller only through the Results in CreateResvCompleted, at the same indexes 1 and 2.
        ''' </summary>
        Public Overloads Sub CreateResvAsync(ByVal sessionID As String, ByVal resv As Resv, ByVal resvTable() As ResvTable, ByVal reserveID As Integer, ByVal accountNo As String)
            Me.CreateResvAsync(sessionID, resv, resvTable, reserveID, accountNo, Nothing)
        End Sub
        
        ''' <summary>
        ''' The argument array must keep the same order as in CreateResv, because the base class
        ''' maps positions to the wrapped message's parameter elements.
        ''' </summary>
        Public Overloads Sub CreateResvAsync(ByVal sessionID As String, ByVal resv As Resv, ByVal resvTable() As ResvTable, ByVal reserveID As Integer, ByVal accountNo As String, ByVal userState As Object)
            If (Me.CreateResvOperationCompleted Is Nothing) Then
                Me.CreateResvOperationCompleted = AddressOf Me.OnCreateResvOperationCompleted
            End If
            Me.InvokeAsync("CreateResv", New Object() {sessionID, resv, resvTable, reserveID, accountNo}, Me.CreateResvOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises CreateResvCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnCreateResvOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateResvCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateResvCompleted(Me, New CreateResvCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tablebooking.example/UpdateResv", RequestNamespace:="http://www.tablebooking.example/", ResponseNamespace:="http://www.tablebooking.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateResv(ByVal sessionID As String, ByVal webResvID As String, ByVal resv As Resv, ByVal resvTable() As ResvTable) As Long
            ' All four arguments are input only, and just the Long result at index 0 comes back.
            Dim results() As Object = Me.Invoke("UpdateResv", New Object() {sessionID, webResvID, resv, resvTable})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub UpdateResvAsync(ByVal sessionID As String, ByVal webResvID As String, ByVal resv As Resv, ByVal resvTable() As ResvTable)
            Me.UpdateResvAsync(sessionID, webResvID, resv, resvTable, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts UpdateResv with a cached callback. The Resv and ResvTable objects are serialized
        ''' when the request is built, not when this method returns.
        ''' </summary>
        Public Overloads Sub UpdateResvAsync(ByVal sessionID As String, ByVal webResvID As String, ByVal resv As Resv, ByVal resvTable() As ResvTable, ByVal userState As Object)
            If (Me.UpdateResvOperationCompleted Is Nothing) Then
                Me.UpdateResvOperationCompleted = AddressOf Me.OnUpdateResvOperationCompleted
            End If
            Me.InvokeAsync("UpdateResv", New Object() {sessionID, webResvID, resv, resvTable}, Me.UpdateResvOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards the outcome to UpdateResvCompleted handlers, if there are any.
        ''' </summary>
        Private Sub OnUpdateResvOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateResvCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateResvCompleted(Me, New UpdateResvCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tablebooking.example/CancelResv", RequestNamespace:="http://www.tablebooking.example/", ResponseNamespace:="http://www.tablebooking.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelResv(ByVal sessionID As String, ByVal webResvID As String, ByVal cancelCode As String, ByVal cancelReason As String) As Long
            ' Passes the two codes as plain strings. Nothing here checks them, and only the Long
            ' result is returned.
            Dim results() As Object = Me.Invoke("CancelResv", New Object() {sessionID, webResvID, cancelCode, cancelReason})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub CancelResvAsync(ByVal sessionID As String, ByVal webResvID As String, ByVal cancelCode As String, ByVal cancelReason As String)
            Me.CancelResvAsync(sessionID, webResvID, cancelCode, cancelReason, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the CancelResv callback on first use and then starts the call.
        ''' </summary>
        Public Overloads Sub CancelResvAsync(ByVal sessionID As String, ByVal webResvID As String, ByVal cancelCode As String, ByVal cancelReason As String, ByVal userState As Object)
            If (Me.CancelResvOperationCompleted Is Nothing) Then
                Me.CancelResvOperationCompleted = AddressOf Me.OnCancelResvOperationCompleted
            End If
            Me.InvokeAsync("CancelResv", New Object() {sessionID, webResvID, cancelCode, cancelReason}, Me.CancelResvOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises CancelResvCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnCancelResvOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelResvCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelResvCompleted(Me, New CancelResvCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.tablebooking.example/ChangeAllotment", RequestNamespace:="http://www.tablebooking.example/", ResponseNamespace:="http://www.tablebooking.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ChangeAllotment(ByVal sessionID As String, ByVal resvDate As Date, ByVal allotTable() As AllotTable, ByVal bNew As Boolean) As Long
            ' resvDate and bNew are value types, boxed into the Object array. XmlSerializer writes
            ' the Date as a full XML dateTime, time part included.
            Dim results() As Object = Me.Invoke("ChangeAllotment", New Object() {sessionID, resvDate, allotTable, bNew})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub ChangeAllotmentAsync(ByVal sessionID As String, ByVal resvDate As Date, ByVal allotTable() As AllotTable, ByVal bNew As Boolean)
            Me.ChangeAllotmentAsync(sessionID, resvDate, allotTable, bNew, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts ChangeAllotment asynchronously with its cached callback.
        ''' </summary>
        Public Overloads Sub ChangeAllotmentAsync(ByVal sessionID As String, ByVal resvDate As Date, ByVal allotTable() As AllotTable, ByVal bNew As Boolean, ByVal userState As Object)
            If (Me.ChangeAllotmentOperationCompleted Is Nothing) Then
                Me.ChangeAllotmentOperationCompleted = AddressOf Me.OnChangeAllotmentOperationCompleted
            End If
            Me.InvokeAsync("ChangeAllotment", New Object() {sessionID, resvDate, allotTable, bNew}, Me.ChangeAllotmentOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Drops the outcome when nothing is subscribed to ChangeAllotmentCompleted.
        ''' </summary>
        Private Sub OnChangeAllotmentOperationCompleted(ByVal arg As Object)
            If (Not (Me.ChangeAllotmentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ChangeAllotmentCompleted(Me, New ChangeAllotmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which finds the pending call started with the same userState
        ''' and aborts it.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Counts a URL as local only when its host is spelled localhost, in any letter case, and
        ''' its port is 1024 or above. Null gives False before any Uri is built.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws UriFormatException for relative or malformed text, and that exception
            ' passes out of the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' When the URL omits the port, the scheme's default is used: an http localhost URL
            ' without a port gets 80 and yields False, while port 8080 yields True. A numeric
            ' loopback address yields False because only the host text is compared.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Record sent to CreateResv and UpdateResv. XmlSerializer writes each public read/write
    ''' property as a child element with exactly the property's name, in the service namespace.
    ''' Renaming or re-casing a property therefore changes the wire format.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.tablebooking.example/")>  _
    Public Class Resv
        
        ''' <summary>
        ''' Private backing fields, one per property, holding values exactly as assigned. Nothing
        ''' checks lengths, ranges or formats before they are sent.
        ''' </summary>
        Private reserveCodeField As String
        
        ''' <summary>
        ''' Boolean and numeric fields start at False or 0 and are always written to the XML,
        ''' because value types cannot be Nothing. String fields left at Nothing have their elements
        ''' omitted.
        ''' </summary>
        Private receiveEmailField As Boolean
        
        Private webReserveNoField As String
        
        Private webResvIDField As String
        
        Private webLoginIDField As String
        
        Private rewriteCardNoField As String
        
        Private outletCodeField As String
        
        ''' <summary>
        ''' reserveDate and reserveTime are both full Date values, and each is serialized as a
        ''' complete dateTime with both date and time parts.
        ''' </summary>
        Private reserveDateField As Date
        
        Private mealPeriodCodeField As Integer
        
        Private reserveTimeField As Date
        
        Private shareTableField As Short
        
        Private reserveTypeField As String
        
        Private accountNoField As String
        
        Private holderNoField As String
        
        Private salutationField As String
        
        Private firstNameField As String
        
        Private lastNameField As String
        
        Private chineseNameField As String
        
        Private contactPersonField As String
        
        Private contactPhoneField As String
        
        Private phoneMobileField As String
        
        Private phoneBusinessField As String
        
        Private phoneHomeField As String
        
        Private receiveSMSField As Boolean
        
        Private smsContactField As String
        
        Private faxField As String
        
        Private emailField As String
        
        ''' <summary>
        ''' Short fields such as this one hold -32768 to 32767, and nothing here rejects negative
        ''' values.
        ''' </summary>
        Private noOfAdultField As Short
        
        Private noOfChildrenField As Short
        
        Private tableType1Field As String
        
        Private tableType2Field As String
        
        Private tableType3Field As String
        
        Private tableType4Field As String
        
        Private tableType5Field As String
        
        Private remarkField As String
        
        Private cpl1Field As String
        
        Private cpl2Field As String
        
        Private cpl3Field As String
        
        ''' <summary>
        ''' Plain get/set pair. Every property in this class follows the same shape, with no
        ''' validation or side effects.
        ''' </summary>
        Public Property reserveCode() As String
            Get
                Return Me.reserveCodeField
            End Get
            Set
                Me.reserveCodeField = value
            End Set
        End Property
        
        Public Property receiveEmail() As Boolean
            Get
                Return Me.receiveEmailField
            End Get
            Set
                Me.receiveEmailField = value
            End Set
        End Property
        
        Public Property webReserveNo() As String
            Get
                Return Me.webReserveNoField
            End Get
            Set
                Me.webReserveNoField = value
            End Set
        End Property
        
        Public Property webResvID() As String
            Get
                Return Me.webResvIDField
            End Get
            Set
                Me.webResvIDField = value
            End Set
        End Property
        
        Public Property webLoginID() As String
            Get
                Return Me.webLoginIDField
            End Get
            Set
                Me.webLoginIDField = value
            End Set
        End Property
        
        Public Property rewriteCardNo() As String
            Get
                Return Me.rewriteCardNoField
            End Get
            Set
                Me.rewriteCardNoField = value
            End Set
        End Property
        
        Public Property outletCode() As String
            Get
                Return Me.outletCodeField
            End Get
            Set
                Me.outletCodeField = value
            End Set
        End Property
        
        Public Property reserveDate() As Date
            Get
                Return Me.reserveDateField
            End Get
            Set
                Me.reserveDateField = value
            End Set
        End Property
        
        Public Property mealPeriodCode() As Integer
            Get
                Return Me.mealPeriodCodeField
            End Get
            Set
                Me.mealPeriodCodeField = value
            End Set
        End Property
        
        Public Property reserveTime() As Date
            Get
                Return Me.reserveTimeField
            End Get
            Set
                Me.reserveTimeField = value
            End Set
        End Property
        
        Public Property shareTable() As Short
            Get
                Return Me.shareTableField
            End Get
            Set
                Me.shareTableField = value
            End Set
        End Property
        
        Public Property reserveType() As String
            Get
                Return Me.reserveTypeField
            End Get
            Set
                Me.reserveTypeField = value
            End Set
        End Property
        
        Public Property accountNo() As String
            Get
                Return Me.accountNoField
            End Get
            Set
                Me.accountNoField = value
            End Set
        End Property
        
        Public Property holderNo() As String
            Get
                Return Me.holderNoField
            End Get
            Set
                Me.holderNoField = value
            End Set
        End Property
        
        Public Property salutation() As String
            Get
                Return Me.salutationField
            End Get
            Set
                Me.salutationField = value
            End Set
        End Property
        
        Public Property firstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
            End Set
        End Property
        
        Public Property lastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
            End Set
        End Property
        
        Public Property chineseName() As String
            Get
                Return Me.chineseNameField
            End Get
            Set
                Me.chineseNameField = value
            End Set
        End Property
        
        Public Property contactPerson() As String
            Get
                Return Me.contactPersonField
            End Get
            Set
                Me.contactPersonField = value
            End Set
        End Property
        
        Public Property contactPhone() As String
            Get
                Return Me.contactPhoneField
            End Get
            Set
                Me.contactPhoneField = value
            End Set
        End Property
        
        Public Property phoneMobile() As String
            Get
                Return Me.phoneMobileField
            End Get
            Set
                Me.phoneMobileField = value
            End Set
        End Property
        
        Public Property phoneBusiness() As String
            Get
                Return Me.phoneBusinessField
            End Get
            Set
                Me.phoneBusinessField = value
            End Set
        End Property
        
        Public Property phoneHome() As String
            Get
                Return Me.phoneHomeField
            End Get
            Set
                Me.phoneHomeField = value
            End Set
        End Property
        
        Public Property receiveSMS() As Boolean
            Get
                Return Me.receiveSMSField
            End Get
            Set
                Me.receiveSMSField = value
            End Set
        End Property
        
        Public Property smsContact() As String
            Get
                Return Me.smsContactField
            End Get
            Set
                Me.smsContactField = value
            End Set
        End Property
        
        Public Property fax() As String
            Get
                Return Me.faxField
            End Get
            Set
                Me.faxField = value
            End Set
        End Property
        
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        Public Property noOfAdult() As Short
            Get
                Return Me.noOfAdultField
            End Get
            Set
                Me.noOfAdultField = value
            End Set
        End Property
        
        Public Property noOfChildren() As Short
            Get
                Return Me.noOfChildrenField
            End Get
            Set
                Me.noOfChildrenField = value
            End Set
        End Property
        
        Public Property tableType1() As String
            Get
                Return Me.tableType1Field
            End Get
            Set
                Me.tableType1Field = value
            End Set
        End Property
        
        Public Property tableType2() As String
            Get
                Return Me.tableType2Field
            End Get
            Set
                Me.tableType2Field = value
            End Set
        End Property
        
        Public Property tableType3() As String
            Get
                Return Me.tableType3Field
            End Get
            Set
                Me.tableType3Field = value
            End Set
        End Property
        
        Public Property tableType4() As String
            Get
                Return Me.tableType4Field
            End Get
            Set
                Me.tableType4Field = value
            End Set
        End Property
        
        Public Property tableType5() As String
            Get
                Return Me.tableType5Field
            End Get
            Set
                Me.tableType5Field = value
            End Set
        End Property
        
        Public Property remark() As String
            Get
                Return Me.remarkField
            End Get
            Set
                Me.remarkField = value
            End Set
        End Property
        
        Public Property cpl1() As String
            Get
                Return Me.cpl1Field
            End Get
            Set
                Me.cpl1Field = value
            End Set
        End Property
        
        Public Property cpl2() As String
            Get
                Return Me.cpl2Field
            End Get
            Set
                Me.cpl2Field = value
            End Set
        End Property
        
        Public Property cpl3() As String
            Get
                Return Me.cpl3Field
            End Get
            Set
                Me.cpl3Field = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Element type of the array that ChangeAllotment sends. Its five properties are serialized as
    ''' elements named exactly like the properties, with numeric fields always present.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.tablebooking.example/")>  _
    Public Class AllotTable
        
        Private tableCoverField As Integer
        
        Private remainAllotmentField As Integer
        
        Private allotmentTypeField As Integer
        
        ''' <summary>
        ''' Full Date, so it is sent with both date and time parts even if only one of them is set.
        ''' </summary>
        Private mpTimeField As Date
        
        Private outletCodeField As String
        
        ''' <summary>
        ''' Like every property in this class, a bare accessor with no checks.
        ''' </summary>
        Public Property tableCover() As Integer
            Get
                Return Me.tableCoverField
            End Get
            Set
                Me.tableCoverField = value
            End Set
        End Property
        
        Public Property remainAllotment() As Integer
            Get
                Return Me.remainAllotmentField
            End Get
            Set
                Me.remainAllotmentField = value
            End Set
        End Property
        
        Public Property allotmentType() As Integer
            Get
                Return Me.allotmentTypeField
            End Get
            Set
                Me.allotmentTypeField = value
            End Set
        End Property
        
        Public Property mpTime() As Date
            Get
                Return Me.mpTimeField
            End Get
            Set
                Me.mpTimeField = value
            End Set
        End Property
        
        Public Property outletCode() As String
            Get
                Return Me.outletCodeField
            End Get
            Set
                Me.outletCodeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Element type of the array that CreateResv and UpdateResv send, serialized the same way as
    ''' Resv. ReturnStatus, Capacity and TableNo start with a capital letter, unlike the other
    ''' properties. XML element names are case-sensitive, so that casing is part of the message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.tablebooking.example/")>  _
    Public Class ResvTable
        
        Private webResvIDField As String
        
        ''' <summary>
        ''' The Short fields here range from -32768 to 32767 and are always serialized, defaulting
        ''' to 0.
        ''' </summary>
        Private sectionIDField As Short
        
        Private reserveCoverField As Short
        
        Private occupiedCoverField As Short
        
        ''' <summary>
        ''' Long, so it holds 64-bit values, unlike the Short fields around it.
        ''' </summary>
        Private returnStatusField As Long
        
        Private capacityField As Short
        
        Private tableNoField As String
        
        ''' <summary>
        ''' Simple accessors over the fields above; none of them validates or converts its value.
        ''' </summary>
        Public Property webResvID() As String
            Get
                Return Me.webResvIDField
            End Get
            Set
                Me.webResvIDField = value
            End Set
        End Property
        
        Public Property sectionID() As Short
            Get
                Return Me.sectionIDField
            End Get
            Set
                Me.sectionIDField = value
            End Set
        End Property
        
        Public Property reserveCover() As Short
            Get
                Return Me.reserveCoverField
            End Get
            Set
                Me.reserveCoverField = value
            End Set
        End Property
        
        Public Property occupiedCover() As Short
            Get
                Return Me.occupiedCoverField
            End Get
            Set
                Me.occupiedCoverField = value
            End Set
        End Property
        
        Public Property ReturnStatus() As Long
            Get
                Return Me.returnStatusField
            End Get
            Set
                Me.returnStatusField = value
            End Set
        End Property
        
        Public Property Capacity() As Short
            Get
                Return Me.capacityField
            End Get
            Set
                Me.capacityField = value
            End Set
        End Property
        
        Public Property TableNo() As String
            Get
                Return Me.tableNoField
            End Get
            Set
                Me.tableNoField = value
            End Set
        End Property
    End Class
    
End Namespace
