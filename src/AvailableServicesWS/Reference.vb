' Wraps a SOAP web service with two remote operations behind a client class built on
' SoapHttpClientProtocol. Each operation has a blocking method that returns the first response
' element as a String, and two async overloads that pass the same parameters to InvokeAsync. The
' async results come back through a private callback, which raises a typed Completed event. The
' constructor reads the endpoint from application settings and turns on default credentials for a
' localhost endpoint. A flag shared by the Url and UseDefaultCredentials properties lets a later
' move to a non-local endpoint undo that automatic choice.
Option Strict On
Option Explicit On


Namespace AvailableServicesWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AvailableServicesSoap", [Namespace]:="http://www.ixrozo.cz/")>  _
    Public Class AvailableServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Built on the first async call and reused by every later call. It routes the base class's
        ''' completion notice to OnNominatimOperationCompleted.
        ''' </summary>
        Private NominatimOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CountryByXYOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor switched default credentials on by itself. Any
        ''' assignment through the shadowed UseDefaultCredentials property sets it to true, and so
        ''' does a non-local URL at construction.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' This assignment runs through the shadowed Url setter below, so the credential check
            ' there also runs once during construction.
            Me.Url = My.MySettings.Default.GpsPositions2Rides_AvailableServicesWS_AvailableServices
            ' For example, a URL with host localhost and port 8080 passes the test, so default
            ' credentials are switched on.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other URL the credentials keep the base default. The flag is still
                ' marked as explicit, so the Url setter never overrides it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' This undoes only the automatic choice. It needs an old local URL, no explicit
                ' credential setting and a new non-local URL. MyBase is used so the flag stays
                ' false, and moving back to a local URL later does not switch credentials on
                ' again.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' The URL is stored only after the check, because the check compares the old
                ' MyBase.Url with the incoming value.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment, even of the current value, marks the choice as explicit. Code
                ' that assigns through a base-class reference skips this shadowed setter and
                ' leaves the flag unchanged.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event NominatimCompleted As NominatimCompletedEventHandler
        
        Public Event CountryByXYCompleted As CountryByXYCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.ixrozo.cz/Nominatim", RequestNamespace:="http://www.ixrozo.cz/", ResponseNamespace:="http://www.ixrozo.cz/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Nominatim(ByVal AuthToken As String, ByVal Jazyk As String, ByVal CId As Integer, ByVal Calls As Integer) As String
            ' The argument order must match the operation's parameters. The String cast is written
            ' out because Option Strict forbids implicit narrowing from Object.
            Dim results() As Object = Me.Invoke("Nominatim", New Object() {AuthToken, Jazyk, CId, Calls})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub NominatimAsync(ByVal AuthToken As String, ByVal Jazyk As String, ByVal CId As Integer, ByVal Calls As Integer)
            Me.NominatimAsync(AuthToken, Jazyk, CId, Calls, Nothing)
        End Sub
        
        Public Overloads Sub NominatimAsync(ByVal AuthToken As String, ByVal Jazyk As String, ByVal CId As Integer, ByVal Calls As Integer, ByVal userState As Object)
            If (Me.NominatimOperationCompleted Is Nothing) Then
                Me.NominatimOperationCompleted = AddressOf Me.OnNominatimOperationCompleted
            End If
            ' userState comes back unchanged in the Completed event arguments. The same value is
            ' passed to CancelAsync to cancel this call.
            Me.InvokeAsync("Nominatim", New Object() {AuthToken, Jazyk, CId, Calls}, Me.NominatimOperationCompleted, userState)
        End Sub
        
        Private Sub OnNominatimOperationCompleted(ByVal arg As Object)
            ' NominatimCompletedEvent is the event's hidden backing field. It is Nothing when no
            ' handler is attached, and then the completion is dropped without notice.
            If (Not (Me.NominatimCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results are not read here, so a failed or cancelled call surfaces only when a
                ' handler reads Result.
                RaiseEvent NominatimCompleted(Me, New NominatimCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.ixrozo.cz/CountryByXY", RequestNamespace:="http://www.ixrozo.cz/", ResponseNamespace:="http://www.ixrozo.cz/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CountryByXY(ByVal AuthToken As String, ByVal Jazyk As String, ByVal CompanyId As Integer) As String
            ' The three arguments are sent in this order. The first response element is returned
            ' as a String.
            Dim results() As Object = Me.Invoke("CountryByXY", New Object() {AuthToken, Jazyk, CompanyId})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CountryByXYAsync(ByVal AuthToken As String, ByVal Jazyk As String, ByVal CompanyId As Integer)
            Me.CountryByXYAsync(AuthToken, Jazyk, CompanyId, Nothing)
        End Sub
        
        Public Overloads Sub CountryByXYAsync(ByVal AuthToken As String, ByVal Jazyk As String, ByVal CompanyId As Integer, ByVal userState As Object)
            If (Me.CountryByXYOperationCompleted Is Nothing) Then
                Me.CountryByXYOperationCompleted = AddressOf Me.OnCountryByXYOperationCompleted
            End If
            Me.InvokeAsync("CountryByXY", New Object() {AuthToken, Jazyk, CompanyId}, Me.CountryByXYOperationCompleted, userState)
        End Sub
        
        Private Sub OnCountryByXYOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the completion is ignored, the same as for Nominatim.
            If (Not (Me.CountryByXYCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CountryByXYCompleted(Me, New CountryByXYCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Passes the userState token of a pending async call to the base class, which cancels it.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns true only for host localhost, in any letter case, with a port of 1024 or above.
        ''' A local URL on port 80 gives false, and Nothing gives false before any parsing. A
        ''' relative or malformed URL makes New Uri throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class NominatimCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws before the results are touched: the stored error if the call failed, or
                ' an InvalidOperationException if it was cancelled.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class CountryByXYCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Same guard as in NominatimCompletedEventArgs: the stored error or the
                ' cancellation is raised before element 0 is cast.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
    Public Delegate Sub NominatimCompletedEventHandler(ByVal sender As Object, ByVal e As NominatimCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
    Public Delegate Sub CountryByXYCompletedEventHandler(ByVal sender As Object, ByVal e As CountryByXYCompletedEventArgs)
    
End Namespace
