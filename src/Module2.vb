' Holds program-wide state that the software-check code shares through module-level fields: the
' SOAP client instances with their request and response objects, copies of request and response
' values, status and error text, a retry count and fixed-size byte buffers. Nothing here runs by
' itself, so each default below is the state other code starts from. The value fields take the
' names of the WebInput and WebOutput backing fields, for example apflexField for the apflex
' property.
Imports System.Net
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Getsoftware.WebReferenceGetSoftware


Module Module2

    'SAS Varaibles
    Public RecvDataLen As Integer
    Public SendDataLen As Integer

    ''' <summary>
    ''' Values are set explicitly and 1 is unused, so the integer 1 converted to this type matches
    ''' no named member.
    ''' </summary>
    Enum MWSStatus As Integer
        MWS_SUCCESS = 0
        MWS_WEBSERVICE_NOT_FOUND_DEVICE = 2
        MWS_WEBSERVICE_NO_RESPONSE = 3
        MWS_WEBSERVICE_ERROR = 4
    End Enum

    'For Web Service
    Public LocalCredentialCache As CredentialCache
    Public LDAPUserLogin As String = "<ldap-user>"
    Public LDAPUserPassword As String = "<ldap-password>"

    Public OpCode_BCS As String = "3" 'varies per application
    Public ServerType As String = "PROD"
    Public OpCode As String = ""
    Public OpCode_softwarecheck As String = "NewSoftwareCheck"

    ''' <summary>
    ''' Declared without bounds, so it stays Nothing until code assigns or ReDims it.
    ''' </summary>
    Public RecvD() As Byte
    Public recvString As String = ""
    Public outputs As String = ""

    ''' <summary>
    ''' The numbers are upper indexes, not lengths: RecvData holds 31 bytes and SendData holds 6144.
    ''' </summary>
    Public RecvData(30) As Byte
    Public SendData(6143) As Byte


    ''' <summary>
    ''' getsoftware copies WebserviceURL in its constructor, so WebserviceURL must be set before
    ''' New getsoftware.
    ''' </summary>
    Public WebServiceGetSoftware As WebReferenceGetSoftware.getsoftware
    Public WebServiceGetSoftwareInput As WebReferenceGetSoftware.WebInput
    Public WebServiceGetSoftwareOutput As WebReferenceGetSoftware.WebOutput

    ''' <summary>
    ''' These share member names with the fields above but have a different WebOutput, so each
    ''' client needs its own input and output fields.
    ''' </summary>
    Public WebServiceGetSoftwareProd As WebReferenceGetSoftwareProd.getSoftware
    Public WebServiceGetSoftwareInputProd As WebReferenceGetSoftwareProd.WebInput
    Public WebServiceGetSoftwareOutputProd As WebReferenceGetSoftwareProd.WebOutput

    Public apflexField As String
    Public aplogoField As String
    Public apresourceflexField As String
    Public apsecuresetupField As String
    Public apsetupField As String
    Public apversionField As String
    Public bootloaderField As String
    Public firmwareField As String
    Public flexField As String
    Public kjavaField As String
    Public langField As String
    Public originatorField As String
    Public priField As String
    Public rofsField As String
    Public rofsextensionField As String

    Public carrierNameField As String = ""
    Public modelNumberField As String = ""
    ''' <summary>
    ''' String here because the PROD client's WebOutput returns a String; the TEST client's returns
    ''' a Boolean.
    ''' </summary>
    Public newSoftwareAvailableField As String
    Public releaseNotesURLField As String = ""
    Public softwareComponentsField As String
    Public strErrMsg As String = ""
    Public resultTag As Boolean = False
    Public softwarePhoneMatrixField As String = ""
    Public CallAttempts As Integer = 3 'as per request from PM
    Public WebserviceURL As String = ""
    ''' <summary>
    ''' Starts as MWS_SUCCESS, because an enum field with no initializer holds 0.
    ''' </summary>
    Public status As MWSStatus
    Public LogFileName As String
    Public pszkeyName As String = "SOFTWARE\\Pritatro\\MSU"
    Public pszkeyNameAP As String = "SOFTWARE\\ZalleVo"




End Module
