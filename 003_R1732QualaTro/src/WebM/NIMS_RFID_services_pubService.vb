Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WebM
    
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NIMS_RFID_services_pubServiceSoap", [Namespace]:="http://localhost/NIMS_RFID/services/pub/getName")>  _
    Public Class NIMS_RFID_services_pubService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The delegate is built on the first async call and then passed to every InvokeAsync call,
        ''' so each completion is routed back to OnGetNameOperationCompleted.
        ''' </summary>
        Private GetNameOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once credentials are assigned through the public property, or when the
        ''' starting address is not local; the Url setter reads it before clearing credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The address comes from an application-scoped setting, so it cannot be changed per
            ' user at run time.
            Me.Url = Global.R1732___QualaTro.My.MySettings.Default.QualaTro_WebM_NIMS_RFID_services_pubService
            ' Default credentials are switched on only for a local address, and flagged as not
            ' chosen explicitly so a later move off local can undo them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that a change of address can also adjust credentials; because it
        ''' shadows rather than overrides, code that holds the object typed as
        ''' SoapHttpClientProtocol sets the base property directly and skips this step.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are cleared only when they were set automatically and the new
                ' address is not local; an explicit choice is kept.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Assigned through MyBase so the flag stays False; going through
                    ' Me.UseDefaultCredentials would mark the choice as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The old address is tested above before it is replaced here, so these two steps
                ' must stay in this order.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any explicit assignment, even False, stops the Url setter from changing
                ' credentials afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GetNameCompleted As GetNameCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/NIMS_RFID/services/pub/getName/GetName", RequestNamespace:="http://localhost/NIMS_RFID/services/pub/getName", ResponseNamespace:="http://localhost/NIMS_RFID/services/pub/getName", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetName(ByVal SSN As String) As __PersonInfo
            ' Invoke sends a synchronous SOAP request carrying the single argument and returns the
            ' deserialized response parts; SOAP faults and transport errors reach the caller as
            ' exceptions from this call.
            Dim results() As Object = Me.Invoke("GetName", New Object() {SSN})
            ' The response has one part, so element 0 holds the person.
            Return CType(results(0),__PersonInfo)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetNameAsync(ByVal SSN As String)
            Me.GetNameAsync(SSN, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetNameAsync(ByVal SSN As String, ByVal userState As Object)
            ' The callback delegate is created once and reused by every later async call.
            If (Me.GetNameOperationCompleted Is Nothing) Then
                Me.GetNameOperationCompleted = AddressOf Me.OnGetNameOperationCompleted
            End If
            ' userState identifies this call to CancelAsync and comes back in the completed
            ' event's arguments; the one-argument overload passes Nothing.
            Me.InvokeAsync("GetName", New Object() {SSN}, Me.GetNameOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetNameOperationCompleted(ByVal arg As Object)
            ' With no subscribers the completed result, including any error, is dropped.
            If (Not (Me.GetNameCompletedEvent) Is Nothing) Then
                ' InvokeAsync hands the callback an InvokeCompletedEventArgs as its state object.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancel flag and user state are copied into typed arguments so
                ' handlers can read Result without casting.
                RaiseEvent GetNameCompleted(Me, New GetNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending call that was started with the same userState object.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' For example, a local address with an explicit port of 8080 returns True, while a local
        ''' address with no port uses the scheme default of 80 and returns False, as does any other
        ''' host.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address makes this constructor throw UriFormatException,
            ' which then escapes from the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both tests must pass, and the host comparison ignores case.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace

Namespace WebM

    '''<remarks>The person that GetName answers with.</remarks>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://localhost/NIMS_RFID/services/pub/getName")>  _
    Partial Public Class __PersonInfo
        ''' <summary>
        ''' Filled by XML deserialization from response elements with the same names; an element
        ''' that is missing leaves its field as Nothing.
        ''' </summary>
        Public FirstName As String
        Public LastName As String
    End Class

    '''<remarks/>
    Public Delegate Sub GetNameCompletedEventHandler(ByVal sender As Object, ByVal e As GetNameCompletedEventArgs)

    '''<remarks/>
    Partial Public Class GetNameCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the raw response parts; Result reads only the first one.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, cancel flag and user state that
            ' RaiseExceptionIfNecessary checks.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As __PersonInfo
            Get
                ' Throws a TargetInvocationException that wraps the call's error, or an
                ' InvalidOperationException if the call was cancelled, so Result can be read only
                ' after the call succeeds.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), __PersonInfo)
            End Get
        End Property
    End Class
End Namespace
