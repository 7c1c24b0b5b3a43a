' Calls a remote SOAP web service over HTTP and deserializes its replies. One operation returns
' the caller's address as a string, and the other returns a record of server request variables.
' AddressInfo offers each operation three ways: a blocking call, a Begin/End pair around an
' IAsyncResult, and an event-based Async call whose completion callback wraps the raw result array
' in typed event args and raises a Completed event. The endpoint comes from application settings
' at construction. The Url and UseDefaultCredentials setters share a flag, so default credentials
' switched on automatically for a local endpoint are switched off again when the URL moves
' elsewhere, unless the caller chose them explicitly.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GetIP
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these members, and the binding name ties
    ''' the SOAP method attributes below to one binding of the service.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AddressInfoSoap", [Namespace]:="http://tempuri.org/WhatIsMyIP/AddressInfo")>  _
    Public Class AddressInfo
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first GetAddressAsync call and reused by every later one, so each call
        ''' does not allocate a new delegate.
        ''' </summary>
        Private GetAddressOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetHeaderVariablesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True when the credential choice must be left alone: either the caller set
        ''' UseDefaultCredentials or the starting URL was not local. Only the Url setter reads it.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url rather than MyBase.Url runs the shadowing setter below.
            Me.Url = Global.SendMyIPAddress.My.MySettings.Default.SendMyIPAddress_GetIP_AddressInfo
            ' A localhost endpoint on ports 1024 to 5000 gets default credentials automatically.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Left false so that a later move to a non-local URL can undo the automatic
                ' credentials.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other endpoint counts as explicit, so the Url setter never changes
                ' credentials afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold. For example, built with a localhost URL on port
                ' 1234, credentials are on and the flag is false; setting a remote host then turns
                ' them off. If the caller had set UseDefaultCredentials in between, they stay as
                ' set.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays false and does not count
                    ' as an explicit choice.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even one that repeats the current value, marks the choice as
                ' explicit and stops the Url setter from touching it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GetAddressCompleted As GetAddressCompletedEventHandler
        
        '''<remarks/>
        Public Event GetHeaderVariablesCompleted As GetHeaderVariablesCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WhatIsMyIP/AddressInfo/GetAddress", RequestNamespace:="http://tempuri.org/WhatIsMyIP/AddressInfo", ResponseNamespace:="http://tempuri.org/WhatIsMyIP/AddressInfo", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAddress() As String
            ' The operation takes no parameters, hence the empty array. Invoke returns the
            ' deserialized response parts, and element 0 is the return value.
            Dim results() As Object = Me.Invoke("GetAddress", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginGetAddress(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The caller must later pass the returned IAsyncResult to EndGetAddress to get the
            ' string.
            Return Me.BeginInvoke("GetAddress", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetAddress(ByVal asyncResult As System.IAsyncResult) As String
            ' Takes the IAsyncResult returned by BeginGetAddress.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAddressAsync()
            Me.GetAddressAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAddressAsync(ByVal userState As Object)
            ' The delegate is created lazily and cached in the field above.
            If (Me.GetAddressOperationCompleted Is Nothing) Then
                Me.GetAddressOperationCompleted = AddressOf Me.OnGetAddressOperationCompleted
            End If
            ' When the call finishes, InvokeAsync calls the cached delegate with an
            ' InvokeCompletedEventArgs, which leads to OnGetAddressOperationCompleted.
            Me.InvokeAsync("GetAddress", New Object(-1) {}, Me.GetAddressOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives an Object because SendOrPostCallback is untyped. The cast below relies on
        ''' InvokeAsync passing InvokeCompletedEventArgs.
        ''' </summary>
        Private Sub OnGetAddressOperationCompleted(ByVal arg As Object)
            ' GetAddressCompletedEvent is the backing field Visual Basic creates for the event.
            ' With no handlers attached, nothing is built or raised.
            If (Not (Me.GetAddressCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the result array, error, cancel flag and user state into typed args.
                ' Errors are not thrown here; they surface when a handler reads Result.
                RaiseEvent GetAddressCompleted(Me, New GetAddressCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WhatIsMyIP/AddressInfo/GetHeaderVariables", RequestNamespace:="http://tempuri.org/WhatIsMyIP/AddressInfo", ResponseNamespace:="http://tempuri.org/WhatIsMyIP/AddressInfo", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetHeaderVariables() As HeaderVariables
            ' Same flow as GetAddress; element 0 is deserialized into a HeaderVariables instance.
            Dim results() As Object = Me.Invoke("GetHeaderVariables", New Object(-1) {})
            Return CType(results(0),HeaderVariables)
        End Function
        
        '''<remarks/>
        Public Function BeginGetHeaderVariables(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Pair with EndGetHeaderVariables to collect the result.
            Return Me.BeginInvoke("GetHeaderVariables", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetHeaderVariables(ByVal asyncResult As System.IAsyncResult) As HeaderVariables
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),HeaderVariables)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetHeaderVariablesAsync()
            ' Passes Nothing as the user state.
            Me.GetHeaderVariablesAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetHeaderVariablesAsync(ByVal userState As Object)
            ' Lazily caches the completion delegate, as GetAddressAsync does.
            If (Me.GetHeaderVariablesOperationCompleted Is Nothing) Then
                Me.GetHeaderVariablesOperationCompleted = AddressOf Me.OnGetHeaderVariablesOperationCompleted
            End If
            ' Completion runs OnGetHeaderVariablesOperationCompleted.
            Me.InvokeAsync("GetHeaderVariables", New Object(-1) {}, Me.GetHeaderVariablesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetHeaderVariablesOperationCompleted(ByVal arg As Object)
            ' Raises only when at least one handler is attached.
            If (Not (Me.GetHeaderVariablesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw results so that Result returns a typed HeaderVariables.
                RaiseEvent GetHeaderVariablesCompleted(Me, New GetHeaderVariablesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels the pending async call started with this
            ' userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Counts a URL as local when its host equals localhost, ignoring case, and its port is
        ''' between 1024 and 5000 inclusive.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and empty return false before parsing, because New Uri would throw on them.
            ' Other strings that are not absolute URIs still throw from the constructor.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' For example, port 8080 or a URL with no port, which gets the scheme's default such
            ' as 80, fails the range test, so even a localhost URL returns false.
            If (((wsUri.Port >= 1024)  _
                        AndAlso (wsUri.Port <= 5000))  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", true) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/WhatIsMyIP/AddressInfo"),  _
     System.SerializableAttribute()>  _
    Public Class HeaderVariables
        
        '''<remarks/>
        Public ALL_HTTP As String
        
        '''<remarks/>
        Public ALL_RAW As String
        
        '''<remarks/>
        Public APPL_MD_PATH As String
        
        '''<remarks/>
        Public APPL_PHYSICAL_PATH As String
        
        '''<remarks/>
        Public AUTH_TYPE As String
        
        '''<remarks/>
        Public AUTH_USER As String
        
        '''<remarks/>
        Public AUTH_PASSWORD As String
        
        '''<remarks/>
        Public LOGON_USER As String
        
        '''<remarks/>
        Public REMOTE_USER As String
        
        '''<remarks/>
        Public CERT_COOKIE As String
        
        '''<remarks/>
        Public CERT_FLAGS As String
        
        '''<remarks/>
        Public CERT_ISSUER As String
        
        '''<remarks/>
        Public CERT_KEYSIZE As String
        
        '''<remarks/>
        Public CERT_SECRETKEYSIZE As String
        
        '''<remarks/>
        Public CERT_SERIALNUMBER As String
        
        '''<remarks/>
        Public CERT_SERVER_ISSUER As String
        
        '''<remarks/>
        Public CERT_SERVER_SUBJECT As String
        
        '''<remarks/>
        Public CERT_SUBJECT As String
        
        '''<remarks/>
        Public CONTENT_LENGTH As String
        
        '''<remarks/>
        Public CONTENT_TYPE As String
        
        '''<remarks/>
        Public GATEWAY_INTERFACE As String
        
        '''<remarks/>
        Public HTTPS As String
        
        '''<remarks/>
        Public HTTPS_KEYSIZE As String
        
        '''<remarks/>
        Public HTTPS_SECRETKEYSIZE As String
        
        '''<remarks/>
        Public HTTPS_SERVER_ISSUER As String
        
        '''<remarks/>
        Public HTTPS_SERVER_SUBJECT As String
        
        '''<remarks/>
        Public INSTANCE_ID As String
        
        '''<remarks/>
        Public INSTANCE_META_PATH As String
        
        '''<remarks/>
        Public LOCAL_ADDR As String
        
        '''<remarks/>
        Public PATH_INFO As String
        
        '''<remarks/>
        Public PATH_TRANSLATED As String
        
        '''<remarks/>
        Public QUERY_STRING As String
        
        '''<remarks/>
        Public REMOTE_ADDR As String
        
        '''<remarks/>
        Public REMOTE_HOST As String
        
        '''<remarks/>
        Public REMOTE_PORT As String
        
        '''<remarks/>
        Public REQUEST_METHOD As String
        
        '''<remarks/>
        Public SCRIPT_NAME As String
        
        '''<remarks/>
        Public SERVER_NAME As String
        
        '''<remarks/>
        Public SERVER_PORT As String
        
        '''<remarks/>
        Public SERVER_PORT_SECURE As String
        
        '''<remarks/>
        Public SERVER_PROTOCOL As String
        
        '''<remarks/>
        Public SERVER_SOFTWARE As String
        
        '''<remarks/>
        Public URL As String
        
        '''<remarks/>
        Public HTTP_CONNECTION As String
        
        '''<remarks/>
        Public HTTP_ACCEPT As String
        
        '''<remarks/>
        Public HTTP_ACCEPT_ENCODING As String
        
        '''<remarks/>
        Public HTTP_ACCEPT_LANGUAGE As String
        
        '''<remarks/>
        Public HTTP_HOST As String
        
        '''<remarks/>
        Public HTTP_USER_AGENT As String
    End Class
    
    '''<remarks/>
    Public Class GetAddressCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw result array from the completed call; element 0 holds the operation's return
        ''' value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, namely the proxy's completion callback, creates
        ''' these.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed, wrapping the error, or if it was cancelled. Result is
                ' therefore only readable after success, and results(0) is not touched otherwise.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    Public Class GetHeaderVariablesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw result array; element 0 is the HeaderVariables reply.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Built only by OnGetHeaderVariablesOperationCompleted.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As HeaderVariables
            Get
                ' Same guard as in GetAddressCompletedEventArgs: failure or cancellation throws
                ' here instead of returning a value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),HeaderVariables)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    Public Delegate Sub GetAddressCompletedEventHandler(ByVal sender As Object, ByVal e As GetAddressCompletedEventArgs)
    
    '''<remarks/>
    Public Delegate Sub GetHeaderVariablesCompletedEventHandler(ByVal sender As Object, ByVal e As GetHeaderVariablesCompletedEventArgs)
    
End Namespace
