' Wraps one SOAP operation, service, in a client class and defines the request and response
' classes it exchanges. A caller fills a WebInput and calls service. The base
' SoapHttpClientProtocol then sends it as the webInput element of a wrapped literal message, posts
' it to Url and turns the result element back into a WebOutput. The same call can also run through
' Beginservice and Endservice, or through serviceAsync, whose completion reaches serviceCompleted
' handlers as a serviceCompletedEventArgs. The endpoint comes from Module2's WebserviceURL when
' the client is constructed, which makes that field state shared with the rest of the program.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WebReferenceGetSoftware
    
    ''' <summary>
    ''' SOAP client that ServerType "PROD" uses. Its types share names with
    ''' WebReferenceGetSoftwareProd, and Module2 imports only this namespace, so an unqualified
    ''' WebInput or WebOutput there means these.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SAS_3.6.2_getLatestSoftware_V1.0Port", [Namespace]:="http://msu.corp.example/SoftwareCheck/SAS_3.6.2_getLatestSoftware_V1.0")>  _
    Public Class getsoftware
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback handed to InvokeAsync. It is created on the first serviceAsync call and reused
        ''' by every later call on this instance.
        ''' </summary>
        Private serviceOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The base constructor runs first so the protocol defaults exist, and only then is Url
        ''' assigned. To retarget an instance that already exists, assign its Url directly.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = WebserviceURL
        End Sub

        ''' <summary>
        ''' Raised only for calls started through serviceAsync; results of Beginservice are
        ''' collected through Endservice instead.
        ''' </summary>
        Public Event serviceCompleted As serviceCompletedEventHandler

        ''' <summary>
        ''' The empty first argument sends an empty SOAPAction. Wrapped style puts webInput inside
        ''' an element named service in the request namespace and expects the reply wrapped the same
        ''' way, with the WebOutput in a child element named result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://msu.corp.example/SoftwareCheck/SAS_3.6.2_getLatestSoftware_V1.0", ResponseNamespace:="http://msu.corp.example/SoftwareCheck/SAS_3.6.2_getLatestSoftware_V1.0", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function service(<System.Xml.Serialization.XmlElementAttribute("webInput")> ByVal webInput As WebInput) As <System.Xml.Serialization.XmlElementAttribute("result")> WebOutput
            ' Invoke blocks until the reply arrives and returns the operation's outputs in order,
            ' so index 0 is the return value. A SOAP fault from the server surfaces here as a
            ' SoapException and a transport failure as a WebException, and nothing is returned.
            Dim results() As Object = Me.Invoke("service", New Object() {webInput})
            ' CType passes a Nothing result through as Nothing, so a caller must check before
            ' reading properties.
            Return CType(results(0),WebOutput)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking. The callback fires when the call ends, and
        ''' asyncState comes back on the returned IAsyncResult.
        ''' </summary>
        Public Function Beginservice(ByVal webInput As WebInput, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("service", New Object() {webInput}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Takes the IAsyncResult that Beginservice returned on this instance. It waits if the call
        ''' is still running and rethrows any fault or transport error here rather than in
        ''' Beginservice.
        ''' </summary>
        Public Function Endservice(ByVal asyncResult As System.IAsyncResult) As WebOutput
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),WebOutput)
        End Function
        
        ''' <summary>
        ''' Shortcut that passes Nothing as userState to the overload below.
        ''' </summary>
        Public Overloads Sub serviceAsync(ByVal webInput As WebInput)
            Me.serviceAsync(webInput, Nothing)
        End Sub
        
        Public Overloads Sub serviceAsync(ByVal webInput As WebInput, ByVal userState As Object)
            ' Lazy creation keeps one delegate per instance instead of one per call.
            If (Me.serviceOperationCompleted Is Nothing) Then
                Me.serviceOperationCompleted = AddressOf Me.OnserviceOperationCompleted
            End If
            ' Returns at once; when the exchange ends, the base class invokes
            ' serviceOperationCompleted with an InvokeCompletedEventArgs. userState is handed back
            ' unchanged in that argument and is the token CancelAsync uses to find this call.
            Me.InvokeAsync("service", New Object() {webInput}, Me.serviceOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for serviceAsync; it repackages the base class's outcome into the
        ''' typed event arguments.
        ''' </summary>
        Private Sub OnserviceOperationCompleted(ByVal arg As Object)
            ' serviceCompletedEvent is the hidden delegate field behind the serviceCompleted
            ' event. When no handler is attached, the outcome, including any error, is dropped
            ' without notice.
            If (Not (Me.serviceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass through untouched; the cast to
                ' WebOutput waits until a handler reads Result.
                RaiseEvent serviceCompleted(Me, New serviceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base method with the same behaviour. A cancelled call still completes
        ''' through serviceCompleted, with Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' Request body. Each of its fifteen properties is a String marked IsNullable, so a property
    ''' left as Nothing is still sent, as an empty element flagged xsi:nil, rather than left out.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="java:com.example.webservice.xmlparser")>  _
    Public Class WebInput
        
        ''' <summary>
        ''' The backing fields carry the same names as Module2's fields but are private to each
        ''' instance, so values have to be copied in through the properties.
        ''' </summary>
        Private apflexField As String
        
        Private aplogoField As String
        
        Private apresourceflexField As String
        
        Private apsecuresetupField As String
        
        Private apsetupField As String
        
        Private apversionField As String
        
        Private bootloaderField As String
        
        Private firmwareField As String
        
        Private flexField As String
        
        Private kjavaField As String
        
        Private langField As String
        
        Private originatorField As String
        
        Private priField As String
        
        Private rofsField As String
        
        Private rofsextensionField As String
        
        ''' <summary>
        ''' Example: a new WebInput with only firmware set sends firmware with its text and the
        ''' other fourteen elements as nil.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property apflex() As String
            Get
                Return Me.apflexField
            End Get
            Set
                Me.apflexField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property aplogo() As String
            Get
                Return Me.aplogoField
            End Get
            Set
                Me.aplogoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property apresourceflex() As String
            Get
                Return Me.apresourceflexField
            End Get
            Set
                Me.apresourceflexField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property apsecuresetup() As String
            Get
                Return Me.apsecuresetupField
            End Get
            Set
                Me.apsecuresetupField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property apsetup() As String
            Get
                Return Me.apsetupField
            End Get
            Set
                Me.apsetupField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property apversion() As String
            Get
                Return Me.apversionField
            End Get
            Set
                Me.apversionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property bootloader() As String
            Get
                Return Me.bootloaderField
            End Get
            Set
                Me.bootloaderField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property firmware() As String
            Get
                Return Me.firmwareField
            End Get
            Set
                Me.firmwareField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property flex() As String
            Get
                Return Me.flexField
            End Get
            Set
                Me.flexField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property kjava() As String
            Get
                Return Me.kjavaField
            End Get
            Set
                Me.kjavaField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property lang() As String
            Get
                Return Me.langField
            End Get
            Set
                Me.langField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property originator() As String
            Get
                Return Me.originatorField
            End Get
            Set
                Me.originatorField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property pri() As String
            Get
                Return Me.priField
            End Get
            Set
                Me.priField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property rofs() As String
            Get
                Return Me.rofsField
            End Get
            Set
                Me.rofsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property rofsextension() As String
            Get
                Return Me.rofsextensionField
            End Get
            Set
                Me.rofsextensionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Response body with twelve String properties. An element missing from the reply leaves its
    ''' property Nothing, and a nil element also reads as Nothing, so callers check before using the
    ''' text. Flags such as isMSUSupported, newSoftwareAvailable and sameSoftwareAvailable arrive as
    ''' text and need a string comparison rather than a Boolean test.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="java:com.example.webservice.xmlparser")>  _
    Public Class WebOutput
        
        ''' <summary>
        ''' Shares names with several Module2 fields, such as carrierNameField and
        ''' softwarePhoneMatrixField, but these fields are per instance and private.
        ''' </summary>
        Private carrierNameField As String
        
        Private flexModelNumberField As String
        
        Private isMSUSupportedField As String
        
        Private modelNameField As String
        
        Private modelNumberField As String
        
        Private newSoftwareAvailableField As String
        
        Private phoneFamilyField As String
        
        Private productField As String
        
        Private releaseNotesURLField As String
        
        Private sameSoftwareAvailableField As String
        
        Private softwareComponentsField As String
        
        Private softwarePhoneMatrixField As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property carrierName() As String
            Get
                Return Me.carrierNameField
            End Get
            Set
                Me.carrierNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property flexModelNumber() As String
            Get
                Return Me.flexModelNumberField
            End Get
            Set
                Me.flexModelNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property isMSUSupported() As String
            Get
                Return Me.isMSUSupportedField
            End Get
            Set
                Me.isMSUSupportedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property modelName() As String
            Get
                Return Me.modelNameField
            End Get
            Set
                Me.modelNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property modelNumber() As String
            Get
                Return Me.modelNumberField
            End Get
            Set
                Me.modelNumberField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Typed String here, while the other namespace's WebOutput uses Boolean for the same
        ''' element, so code serving both clients cannot read the two properties the same way.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property newSoftwareAvailable() As String
            Get
                Return Me.newSoftwareAvailableField
            End Get
            Set
                Me.newSoftwareAvailableField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property phoneFamily() As String
            Get
                Return Me.phoneFamilyField
            End Get
            Set
                Me.phoneFamilyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property product() As String
            Get
                Return Me.productField
            End Get
            Set
                Me.productField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property releaseNotesURL() As String
            Get
                Return Me.releaseNotesURLField
            End Get
            Set
                Me.releaseNotesURLField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sameSoftwareAvailable() As String
            Get
                Return Me.sameSoftwareAvailableField
            End Get
            Set
                Me.sameSoftwareAvailableField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property softwareComponents() As String
            Get
                Return Me.softwareComponentsField
            End Get
            Set
                Me.softwareComponentsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property softwarePhoneMatrix() As String
            Get
                Return Me.softwarePhoneMatrixField
            End Get
            Set
                Me.softwarePhoneMatrixField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Signature for serviceCompleted handlers; sender is the client instance that started the
    ''' call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
    Public Delegate Sub serviceCompletedEventHandler(ByVal sender As Object, ByVal e As serviceCompletedEventArgs)
    
    ''' <summary>
    ''' Typed completion data for serviceAsync. It carries the raw result array plus the base
    ''' class's error, cancellation and user-state fields.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
    Public Class serviceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, such as OnserviceOperationCompleted, can build
        ''' one.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is stored as given and not inspected here; Result does the checking before
            ' it is read.
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As WebOutput
            Get
                ' Throws InvalidOperationException if the call was cancelled and a
                ' TargetInvocationException wrapping Error if it failed, so index 0 is read only
                ' after a successful exchange.
                Me.RaiseExceptionIfNecessary
                ' Same position rule as Invoke: the first output is the operation's return value.
                Return CType(Me.results(0),WebOutput)
            End Get
        End Property
    End Class
End Namespace
