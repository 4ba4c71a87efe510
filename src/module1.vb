' Runs a one-shot local TCP service that answers a single software-check request by querying a
' SOAP web service and sending back a semicolon-separated result. Main listens on loopback,
' accepts one client and runs a fixed exchange: an opcode handshake, a two-byte length, the
' request body, the reply, then a closing word. Between receiving and replying, Splitstr_to_array
' turns the body into module-level fields, and DoSoftwareCheck calls GetSoftwareCall, which
' retries MakeGetSoftwareServiceCall. MakeResponse then fills SendData, which Main sends. All
' stages share module-level state (RecvData, recvString, OpCode, the request fields, status and
' SendData), so the order of these calls matters.
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.IO

Module Module1

    ''' <summary>
    ''' Main serves exactly one connection and then returns. Each stage is wrapped so that a failure
    ''' is written to the log, any open socket is closed and the method exits.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        Try
            ' The log goes to the current working directory, not necessarily the executable's
            ' folder. LogFileName must be set here before the first WriteLog call.
            LogFileName = Directory.GetCurrentDirectory & "\MWS.txt"
            WriteLog("======================New log started for MWS===================")
            ' Binding to the loopback address means only processes on the same machine can
            ' connect, on port 12709.
            Dim localEndpoint As IPEndPoint = New IPEndPoint(IPAddress.Loopback, 12709)
            Dim clientSocket As Socket
            Dim listenerSocket As Socket
            Dim upperBound As Integer
            Try
                listenerSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
            Catch createError As Exception
                WriteLog("create socket exception, description: " & createError.ToString)
                Return
            End Try

            Try
                listenerSocket.Bind(localEndpoint)
            Catch bindError As Exception
                WriteLog("Socket bind exception, description: " & bindError.ToString)
                listenerSocket.Close()
                Return
            End Try
            WriteLog("Succssfully bind")
            Try
                ' The backlog of 1 matches the single client this method accepts.
                listenerSocket.Listen(1)
            Catch listenError As Exception
                WriteLog("Socket listen exception, description: " & listenError.ToString)
                listenerSocket.Close()
                Return
            End Try
            WriteLog("Successfully listen")

            WriteLog("waiting for connecting")
            Try
                ' Accept blocks until a client connects. Nothing else runs until then.
                clientSocket = listenerSocket.Accept
            Catch acceptError As Exception
                WriteLog("Socket accept exception, description: " & acceptError.ToString)
                listenerSocket.Close()
                Return
            End Try
            Try
                WriteLog("Successfully accept")
                Try
                    ' The listener is closed right after the first accept, so any later connection
                    ' attempt is refused and the process handles one session only.
                    listenerSocket.Close()
                Catch closeError As Exception
                    WriteLog("original sock close exception, description: " & closeError.ToString)
                    clientSocket.Close()
                    Return
                End Try

                '-----------------------first communicate,receive opcode and send ok-----------------------
                WriteLog("-------------first communicate log---------------")
                Try
                    ' RecvData must already be allocated by module state. The size passed to
                    ' Receive is its upper bound, which is the array length minus one.
                    upperBound = UBound(RecvData)

                    RecvDataLen = clientSocket.Receive(RecvData, upperBound, SocketFlags.None)
                    If RecvDataLen = 0 Then
                        WriteLog("Recv data length is 0")
                        clientSocket.Close()
                        Return
                    End If

                    ' array_to_array takes its copy length from RecvDataLen rather than from its
                    ' argument, and leaves the decoded opcode in recvString.
                    array_to_array(RecvDataLen - 1)

                Catch opcodeError As Exception
                    WriteLog("first recv opcode error:" + opcodeError.ToString)
                    clientSocket.Close()
                    Return
                End Try

                Try
                    OpCode = recvString
                    WriteLog("first recv data:" + recvString)
                    ' Only the software-check opcode gets the "ok" reply. Any other opcode is just
                    ' logged here and the exchange continues until the Select below rejects it.
                    If OpCode = OpCode_softwarecheck Then
                        outputs = "ok"
                        SendData = Encoding.ASCII.GetBytes(outputs)
                        ' For "ok" this gives 2, the number of ASCII bytes to send.
                        SendDataLen = UBound(SendData) + 1
                        Dim sendcount As Integer = clientSocket.Send(SendData, SendDataLen, SocketFlags.None)
                        WriteLog("first send data len:" & sendcount)

                    Else
                        WriteLog("first error")
                    End If
                Catch senderr As Exception
                    WriteLog("first send ok error: " + senderr.ToString)
                    clientSocket.Close()
                    Return
                End Try


                '-------receive the request length-----------------------
                WriteLog("---------------------second commucicate log-----------------")
                Try
                    ReDim RecvData(10)

                    ' The request length arrives as two bytes, low byte first. The buffer of 11
                    ' zeroed bytes means that a lone first byte leaves RecvData(1) at 0.
                    RecvDataLen = clientSocket.Receive(RecvData, 2, SocketFlags.None)
                    WriteLog("second RecvDataLen;" & RecvDataLen)
                    If RecvDataLen = 0 Then
                        WriteLog("Recv data length is 0")
                        clientSocket.Close()
                        Return
                    End If


                    ' Little-endian decoding: bytes 44 and 1 give 44 + 1 * 256 = 300, and the
                    ' largest possible length is 255 + 255 * 256 = 65535.
                    RecvDataLen = RecvData(0) + RecvData(1) * 256

                    WriteLog("second recv data:" & RecvDataLen)

                    ' The buffer is sized to exactly the announced length, so the loop below can
                    ' stop when it is full. A length of 0 gives an empty array.
                    ReDim RecvData(RecvDataLen - 1)
                Catch arrError As Exception
                    WriteLog("second recv length error:" + arrError.ToString())
                    clientSocket.Close()
                    Return
                End Try


                WriteLog("---------------------third commucicate log-----------------")
                Try
                    upperBound = UBound(RecvData)

                    ' One Receive call may return only part of the request, so it is called until the
                    ' announced length has arrived or the client closes.
                    RecvDataLen = 0
                    Do
                        ' Each call writes at the current offset and asks only for the remaining
                        ' bytes. For 300 bytes, a first return of 200 makes the next call ask for
                        ' 100 at offset 200.
                        Dim receivedCount As Integer = clientSocket.Receive(RecvData, RecvDataLen, upperBound + 1 - RecvDataLen, SocketFlags.None)
                        If receivedCount = 0 Then Exit Do
                        RecvDataLen = RecvDataLen + receivedCount
                    Loop Until RecvDataLen > upperBound
                    WriteLog("third RecvDataLen:" & RecvDataLen)
                    ' With an announced length of 0, upperBound is -1 and Receive is asked for 0
                    ' bytes and returns 0, so the session ends here.
                    If RecvDataLen = 0 Then
                        WriteLog("Recv data length is 0")
                        clientSocket.Close()
                        Return
                    End If

                    ' The whole buffer is decoded, so the string always has the announced length.
                    recvString = Encoding.ASCII.GetString(RecvData)

                    WriteLog("thrird recv data:" + recvString)

                Catch requestError As Exception
                    WriteLog("Socket third recv exception, description: " & requestError.ToString)
                    clientSocket.Close()
                    Return
                End Try
                WriteLog("Socket recv successfully")


                '
                ' handle operation codes
                '
                Try
                    ' When the body does not have exactly 15 fields, Splitstr_to_array only logs
                    ' and returns. The request fields keep their earlier values and Main carries
                    ' on.
                    Splitstr_to_array()
                Catch splitError As Exception
                    WriteLog("split exception, description: " & splitError.ToString)
                    clientSocket.Close()
                    Return
                End Try
                WriteLog("-----------------------------------log for softwarecheck------------------------")
                ' An "AP" originator is sent to the service as "MSU" and selects the AP registry
                ' key name. For any other originator, pszkeyName keeps its existing value.
                If originatorField = "AP" Then
                    originatorField = "MSU"
                    pszkeyName = pszkeyNameAP
                End If
                Dim LocalMachineRegistryKey As RegistryKey = Registry.LocalMachine
                Dim SWRegistrySubKey As RegistryKey
                ' The key is opened under HKEY_LOCAL_MACHINE read-only, because it is only read.
                SWRegistrySubKey = LocalMachineRegistryKey.OpenSubKey(pszkeyName, False)
                If SWRegistrySubKey Is Nothing Then
                    WriteLog("Error:Can not find the registry key ")
                    clientSocket.Close()
                    Return
                Else
                    ' GetValue returns Nothing when the named value does not exist in the key.
                    If SWRegistrySubKey.GetValue("WebserviceURL") Is Nothing Then
                        WriteLog("Error:can not find the registry string WebserviceURL in the registry")
                        clientSocket.Close()
                        Return
                    Else
                        WebserviceURL = SWRegistrySubKey.GetValue("WebserviceURL")
                        ' A value that exists but is empty is also treated as fatal for the
                        ' session.
                        If WebserviceURL = "" Then
                            WriteLog("Error: webservice URL is Null")
                            clientSocket.Close()
                            Return
                        End If
                        WriteLog("webservice URL:" + WebserviceURL)
                    End If
                End If
                ' This point is reached only when the key opened and the value was found, because
                ' every other path has already returned.
                SWRegistrySubKey.Close()
                LocalMachineRegistryKey.Close()

                '
                ' handle different operation codes
                '
                Try
                    ' OpCode still holds the value from the first exchange. Only the
                    ' software-check opcode leads to a reply.
                    Select Case OpCode
                        Case OpCode_softwarecheck
                            ' DoSoftwareCheck ends in MakeResponse, which leaves SendData and
                            ' SendDataLen ready for the send below.
                            DoSoftwareCheck()
                        Case Else
                            WriteLog("Unsupported Opcode.")
                            clientSocket.Close()
                            Return
                    End Select
                Catch svrErr As Exception
                    WriteLog("softwarecheck exception, description: " & svrErr.ToString)
                    clientSocket.Close()
                    Return
                End Try

                WriteLog("--------------log for third send data-------------------------------------")
                Try

                    ' Send may report fewer bytes than requested. A mismatch is logged but not
                    ' retried.
                    Dim sendcount As Integer = clientSocket.Send(SendData, SendDataLen, SocketFlags.None)

                    If sendcount <> SendDataLen Then
                        WriteLog("send data length wrong")
                    Else
                        WriteLog("send data length" & SendDataLen)
                    End If
                Catch sendErr As Exception
                    WriteLog("Socket third  send exception, description: " & sendErr.ToString)
                    clientSocket.Close()
                    Return
                End Try
                WriteLog("send data successful")


                '   last recv data
                ReDim RecvData(3)
                ' The client is expected to send a four-byte closing word. Both branches close the
                ' socket, and only "Exit" is logged differently.
                RecvDataLen = clientSocket.Receive(RecvData, 4, SocketFlags.None)
                recvString = Encoding.ASCII.GetString(RecvData)
                WriteLog("last recv data:" + recvString)

                If recvString = "Exit" Then
                    clientSocket.Close()
                    WriteLog("MWS Exit")
                    Return
                Else
                    clientSocket.Close()
                    Return
                End If

            Catch handleError As Exception
                WriteLog("Error, description: " & handleError.ToString)
                clientSocket.Close()
                Return
            End Try
        Catch topError As Exception
            WriteLog("System error, error description: " & topError.ToString)
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Turns the result of GetSoftwareCall into strErrMsg, resultTag and status, then builds the
    ''' reply. A successful call that returns an empty model number is reported as device not found.
    ''' </summary>
    Public Sub DoSoftwareCheck()
        Try
            If GetSoftwareCall() Then
                If modelNumberField = "" Then
                    ' the web service did not find the device.
                    strErrMsg = "Device is not found"
                    resultTag = False
                    status = MWSStatus.MWS_WEBSERVICE_NOT_FOUND_DEVICE

                Else
                    strErrMsg = ""
                    resultTag = True
                    status = MWSStatus.MWS_SUCCESS

                End If

            Else
                ' On failure, GetSoftwareCall has already set the error text, resultTag and
                ' status. Here the model and availability are cleared so the reply carries an
                ' empty model.
                modelNumberField = ""
                newSoftwareAvailableField = False
                ' web service get error and no response from DB. 
            End If

            ' MakeResponse runs on both success and failure, so a reply is always prepared unless
            ' an exception occurs.
            MakeResponse()
        Catch softerr As Exception
            ' This handler writes to the console rather than the log file. SendData then keeps
            ' whatever it held before, and Main still sends it.
            Console.WriteLine("Call software check exception, description: " & softerr.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Tries the service up to CallAttempts times with a 5-second wait between attempts, then
    ''' copies the selected output into the module fields. For example, CallAttempts = 3 gives at
    ''' most three calls and two waits, while a value of 1 or less gives exactly one call.
    ''' </summary>
    Public Function GetSoftwareCall() As Boolean
        Dim ExitLoop As Boolean
        Dim LoopCounter As Integer
        Dim LoopFinishSeconds As Long
        Dim LoopStartSeconds As Long
        Dim ServiceCallError As System.Exception = New System.Exception
        LoopCounter = 1
        Do Until ExitLoop
            ' Timer counts seconds since midnight. Storing it in a Long rounds to whole seconds,
            ' so the logged durations are approximate.
            LoopStartSeconds = Timer
            ServiceCallError = MakeGetSoftwareServiceCall()
            LoopFinishSeconds = Timer

            If ServiceCallError Is Nothing Then
                WriteLog("Successful web service call took " & LoopFinishSeconds - LoopStartSeconds & " seconds... " & Now)
                ExitLoop = True
            Else
                WriteLog("Error occured during web service call.  Error description is: " & ServiceCallError.Message)
                WriteLog("Error stack trace is: " & ServiceCallError.StackTrace)
                WriteLog("Call took " & LoopFinishSeconds - LoopStartSeconds & " seconds... " & Now)
                WriteLog("Loop number is: " & LoopCounter)
                ' An unknown ServerType also lands here every time, because
                ' MakeGetSoftwareServiceCall returns an error for it, so it is retried like any
                ' other failure.
                If LoopCounter >= CallAttempts Then
                    ExitLoop = True
                Else
                    LoopCounter = LoopCounter + 1
                    Wait_Monitor(5)
                End If
            End If
        Loop

        If ServiceCallError Is Nothing Then
            ' The null check looks at the output object that belongs to the current ServerType.
            ' "PROD" uses WebServiceGetSoftwareOutput, and "TEST" uses
            ' WebServiceGetSoftwareOutputProd.
            If (ServerType = "PROD" And WebServiceGetSoftwareOutput Is Nothing) Or (ServerType = "TEST" And WebServiceGetSoftwareOutputProd Is Nothing) Then

                WriteLog("Error:Return an null WebOuput object.WebOutput object reference is not set to an instance of an object.")
                strErrMsg = "sever no response"
                resultTag = False
                status = MWSStatus.MWS_WEBSERVICE_NO_RESPONSE
                GetSoftwareCall = False
                Exit Function
            Else
                WriteLog("Web Service Call Repsonse Data:")
                Select Case ServerType
                    Case "PROD"
                        carrierNameField = WebServiceGetSoftwareOutput.carrierName
                        modelNumberField = WebServiceGetSoftwareOutput.modelNumber
                        newSoftwareAvailableField = WebServiceGetSoftwareOutput.newSoftwareAvailable
                        releaseNotesURLField = WebServiceGetSoftwareOutput.releaseNotesURL
                        softwareComponentsField = WebServiceGetSoftwareOutput.softwareComponents
                        softwarePhoneMatrixField = WebServiceGetSoftwareOutput.softwarePhoneMatrix
                        WriteLog("carrierNameField=" & carrierNameField)
                        WriteLog("modelNumberField=" & modelNumberField)
                        WriteLog("newSoftwareAvailableField=" & newSoftwareAvailableField)
                        WriteLog("releaseNotesURLField:" & releaseNotesURLField)
                        WriteLog("softwareComponentsField=" & softwareComponentsField)
                        WriteLog("softwarePhoneMatrixField=" & softwarePhoneMatrixField)
                    Case "TEST"
                        carrierNameField = WebServiceGetSoftwareOutputProd.carrierName
                        modelNumberField = WebServiceGetSoftwareOutputProd.modelNumber
                        ' The Boolean reads as "True" or "False", and MakeResponse compares with "true".
                        newSoftwareAvailableField = LCase(WebServiceGetSoftwareOutputProd.newSoftwareAvailable)
                        releaseNotesURLField = WebServiceGetSoftwareOutputProd.releaseNotesURL
                        softwareComponentsField = WebServiceGetSoftwareOutputProd.softwareComponents

                        softwarePhoneMatrixField = WebServiceGetSoftwareOutputProd.softwarePhoneMatrix

                        WriteLog("carrierNameField=" & carrierNameField)
                        WriteLog("modelNumberField:" & modelNumberField)
                        WriteLog("newSoftwareAvailableField:" & newSoftwareAvailableField)
                        WriteLog("releaseNotesURLField:" & releaseNotesURLField)
                        WriteLog("softwareComponentsField:" & softwareComponentsField)
                        WriteLog("softwarePhoneMatrixField:" & softwarePhoneMatrixField)

                End Select

                ' True means only that the call succeeded and returned an object. Whether the
                ' device was found is decided by DoSoftwareCheck from modelNumberField.
                GetSoftwareCall = True
            End If
        Else
            WriteLog("Error occured during web service call.  Error description is: " & ServiceCallError.Message)
            strErrMsg = "Error occured during web service call"
            resultTag = False
            status = MWSStatus.MWS_WEBSERVICE_ERROR
            GetSoftwareCall = False

        End If

    End Function

    ''' <summary>
    ''' Waits by polling Timer and pumping the message queue with DoEvents, so the thread stays busy
    ''' during the wait. Seconds is only read.
    ''' </summary>
    Public Sub Wait_Monitor(ByRef Seconds As Double)
        Try
            Dim StartTime As System.Double
            ' Worked example across midnight: starting at 86398 and reading 2 gives (2 - 86398 +
            ' 86400) Mod 86400 = 4 seconds elapsed.
            StartTime = Timer
            Do
                System.Windows.Forms.Application.DoEvents()
            ' Timer starts again from 0 at midnight, so the difference is taken modulo a day.
            Loop Until (Timer - StartTime + 86400) Mod 86400 >= Seconds
        Catch waitError As Exception
            Console.WriteLine("Wait_Monitor exception, description:" & waitError.ToString)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing on success and the caught exception on failure. A fresh client, input and
    ''' output are created on every attempt. Only SystemException is caught here, and any other
    ''' exception propagates to DoSoftwareCheck's handler.
    ''' </summary>
    Public Function MakeGetSoftwareServiceCall() As Exception
        Try
            ' The certificate callback is set process-wide on every call. It accepts a server
            ' certificate only when there are no SSL policy errors.
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf CheckValidationResult)
            ' Idle connections are dropped after 10000 milliseconds.
            ServicePointManager.MaxServicePointIdleTime = 10000

            Select Case ServerType
                Case "PROD"
                    WebServiceGetSoftware = New WebReferenceGetSoftware.getsoftware
                    WebServiceGetSoftwareInput = New WebReferenceGetSoftware.WebInput
                    WebServiceGetSoftwareOutput = New WebReferenceGetSoftware.WebOutput
                    LocalCredentialCache = New CredentialCache
                    ' Basic credentials are registered for the client's own Url, using the login
                    ' and password held in module state.
                    LocalCredentialCache.Add(New Uri(WebServiceGetSoftware.Url), "Basic", New NetworkCredential(LDAPUserLogin, LDAPUserPassword))
                    ' The request body is sent at once instead of waiting for an HTTP 100-Continue
                    ' response first.
                    System.Net.ServicePointManager.Expect100Continue = False
                    WebServiceGetSoftware.Credentials = LocalCredentialCache
                    ' The timeout is 300000 milliseconds, which is five minutes per attempt.
                    ' Together with the retries, the worst case is about CallAttempts times five
                    ' minutes plus the 5-second waits.
                    WebServiceGetSoftware.Timeout = 300000
                    ' GetLocalProxy returns Nothing if building the proxy failed.
                    WebServiceGetSoftware.Proxy = GetLocalProxy()

                    WebServiceGetSoftwareInput.apflex = apflexField
                    WebServiceGetSoftwareInput.aplogo = aplogoField
                    WebServiceGetSoftwareInput.apresourceflex = apresourceflexField
                    WebServiceGetSoftwareInput.apsecuresetup = apsecuresetupField
                    WebServiceGetSoftwareInput.apsetup = apsetupField
                    WebServiceGetSoftwareInput.apversion = apversionField
                    WebServiceGetSoftwareInput.bootloader = bootloaderField
                    WebServiceGetSoftwareInput.firmware = firmwareField
                    WebServiceGetSoftwareInput.flex = flexField
                    WebServiceGetSoftwareInput.kjava = kjavaField
                    WebServiceGetSoftwareInput.lang = langField
                    WebServiceGetSoftwareInput.originator = originatorField
                    WebServiceGetSoftwareInput.pri = priField
                    WebServiceGetSoftwareInput.rofs = rofsField
                    WebServiceGetSoftwareInput.rofsextension = rofsextensionField

                    WriteLog("Below is the request arument value.")
                    WriteLog("apflexField=" & WebServiceGetSoftwareInput.apflex)
                    WriteLog("aplogoField=" & WebServiceGetSoftwareInput.aplogo)
                    WriteLog("apresourceflexField=" & WebServiceGetSoftwareInput.apresourceflex)
                    WriteLog("apsecuresetupField=" & WebServiceGetSoftwareInput.apsecuresetup)
                    WriteLog("apsetupField=" & WebServiceGetSoftwareInput.apsetup)
                    WriteLog("apversionField=" & WebServiceGetSoftwareInput.apversion)
                    WriteLog("bootloaderField=" & WebServiceGetSoftwareInput.bootloader)
                    WriteLog("firmwareField=" & WebServiceGetSoftwareInput.firmware)
                    WriteLog("flexField=" & WebServiceGetSoftwareInput.flex)
                    WriteLog("kjavaField=" & WebServiceGetSoftwareInput.kjava)
                    WriteLog("langField=" & WebServiceGetSoftwareInput.lang)
                    WriteLog("originatorField=" & WebServiceGetSoftwareInput.originator)
                    WriteLog("priField=" & WebServiceGetSoftwareInput.pri)
                    WriteLog("rofsField=" & WebServiceGetSoftwareInput.rofs)
                    WriteLog("rofsextensionField=" & WebServiceGetSoftwareInput.rofsextension)

                    ' This replaces the empty WebOutput created above. The result may be Nothing,
                    ' and GetSoftwareCall checks for that.
                    WebServiceGetSoftwareOutput = WebServiceGetSoftware.service(WebServiceGetSoftwareInput)

                    If WebServiceGetSoftwareOutput Is Nothing Then
                        WriteLog("return an null WebServiceGetSoftwareOutput object")
                    End If
                    ' Nothing here signals success even when the output is Nothing. That case is
                    ' reported separately by GetSoftwareCall.
                    MakeGetSoftwareServiceCall = Nothing
                Case "TEST"

                    ' The "TEST" case uses the WebReferenceGetSoftwareProd classes and writes
                    ' WebServiceGetSoftwareOutputProd, which GetSoftwareCall reads for "TEST".
                    WebServiceGetSoftwareProd = New WebReferenceGetSoftwareProd.getSoftware
                    WebServiceGetSoftwareInputProd = New WebReferenceGetSoftwareProd.WebInput
                    WebServiceGetSoftwareOutputProd = New WebReferenceGetSoftwareProd.WebOutput
                    LocalCredentialCache = New CredentialCache
                    LocalCredentialCache.Add(New Uri(WebServiceGetSoftwareProd.Url), "Basic", New NetworkCredential(LDAPUserLogin, LDAPUserPassword))
                    System.Net.ServicePointManager.Expect100Continue = False
                    WebServiceGetSoftwareProd.Credentials = LocalCredentialCache
                    WebServiceGetSoftwareProd.Timeout = 300000
                    WebServiceGetSoftwareProd.Proxy = GetLocalProxy()

                    WebServiceGetSoftwareInputProd.apflex = apflexField
                    WebServiceGetSoftwareInputProd.aplogo = aplogoField
                    WebServiceGetSoftwareInputProd.apresourceflex = apresourceflexField
                    WebServiceGetSoftwareInputProd.apsecuresetup = apsecuresetupField
                    WebServiceGetSoftwareInputProd.apsetup = apsetupField
                    WebServiceGetSoftwareInputProd.apversion = apversionField
                    WebServiceGetSoftwareInputProd.bootloader = bootloaderField
                    WebServiceGetSoftwareInputProd.firmware = firmwareField
                    WebServiceGetSoftwareInputProd.flex = flexField
                    WebServiceGetSoftwareInputProd.kjava = kjavaField
                    WebServiceGetSoftwareInputProd.lang = langField
                    WebServiceGetSoftwareInputProd.originator = originatorField
                    WebServiceGetSoftwareInputProd.pri = priField
                    WebServiceGetSoftwareInputProd.rofs = rofsField
                    WebServiceGetSoftwareInputProd.rofsextension = rofsextensionField

                    WebServiceGetSoftwareOutputProd = WebServiceGetSoftwareProd.service(WebServiceGetSoftwareInputProd)
                    MakeGetSoftwareServiceCall = Nothing
                Case Else

                    ' An unrecognised ServerType is returned as an error rather than thrown, so
                    ' the retry loop handles it.
                    MakeGetSoftwareServiceCall = New Exception("no valid type.")
            End Select
        Catch fail As SystemException
            MakeGetSoftwareServiceCall = fail
            WriteLog("MakeGetSoftwareServiceCall exception,description: " & fail.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Builds the default system proxy with the current user's credentials. If that throws, the
    ''' error is logged and the function returns Nothing.
    ''' </summary>
    Public Function GetLocalProxy() As WebProxy

        Try
            Dim localProxy As WebProxy = WebProxy.GetDefaultProxy()
            localProxy.Credentials = CredentialCache.DefaultCredentials

            GetLocalProxy = localProxy
        Catch proxyErr As Exception
            WriteLog("GetLocalProxy exception, description: " & proxyErr.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Used as the HTTPS certificate check. It returns True only when SslPolicyErrors is None.
    ''' </summary>
    Public Function CheckValidationResult(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        CheckValidationResult = (sslPolicyErrors = System.Net.Security.SslPolicyErrors.None)
    End Function

    ''' <summary>
    ''' Opens the log in append mode on every call, creating it if needed. It writes an ASCII
    ''' timestamp, the text and a CRLF, then closes the file. Characters outside ASCII are written
    ''' as '?'. An empty input produces an empty array, so only the timestamp and line break are
    ''' written. Exceptions from opening the file reach the caller.
    ''' </summary>
    Public Sub WriteLog(ByVal input As String)
        Dim timeStamp As String
        Dim Bytes() As Byte
        Dim writeFile As New FileStream(LogFileName, FileMode.Append)
        Dim logEncoding As New ASCIIEncoding
        ' DateString and TimeString use the month-day-year and 24-hour formats, followed by a
        ' space.
        timeStamp = DateString & " " & TimeString & " "
        ReDim Bytes(timeStamp.Length() - 1)
        logEncoding.GetBytes(timeStamp, 0, timeStamp.Length, Bytes, 0)
        writeFile.Write(Bytes, 0, Bytes.Length)

        ReDim Bytes(input.Length() - 1)
        logEncoding.GetBytes(input, 0, input.Length, Bytes, 0)
        writeFile.Write(Bytes, 0, Bytes.Length)

        ReDim Bytes(vbCrLf.Length() - 1)
        logEncoding.GetBytes(vbCrLf, 0, vbCrLf.Length, Bytes, 0)
        writeFile.Write(Bytes, 0, Bytes.Length)
        writeFile.Close()
    End Sub

    ''' <summary>
    ''' Expects exactly 15 fields separated by ";" (14 separators), in the fixed order below. Empty
    ''' fields are accepted, but a trailing ";" makes 16 fields and the input is rejected.
    ''' </summary>
    Public Sub Splitstr_to_array()

        Dim sArray() As String

        sArray = Split(recvString, ";")
        If sArray.Length <> 15 Then
            WriteLog("error recevice number,pls check try again ")
            Return
        End If
        apflexField = sArray(0)
        aplogoField = sArray(1)
        apresourceflexField = sArray(2)
        apsecuresetupField = sArray(3)
        apsetupField = sArray(4)
        apversionField = sArray(5)
        bootloaderField = sArray(6)
        firmwareField = sArray(7)
        flexField = sArray(8)
        kjavaField = sArray(9)
        langField = sArray(10)
        originatorField = sArray(11)
        priField = sArray(12)
        rofsField = sArray(13)
        rofsextensionField = sArray(14)
    End Sub

    ''' <summary>
    ''' Copies only the bytes actually received out of the larger RecvData buffer before decoding.
    ''' For example, 5 received bytes give a 5-character recvString with no trailing zero
    ''' characters.
    ''' </summary>
    Public Sub array_to_array(ByVal len As Integer)
        RecvD = New Byte(RecvDataLen - 1) {}
        For i As Integer = 0 To RecvDataLen - 1
            RecvD(i) = RecvData(i)
        Next i
        recvString = Encoding.ASCII.GetString(RecvD)
    End Sub

    ' make the resposne message before send to MSU.
    Public Sub MakeResponse()
        If newSoftwareAvailableField = "true" Then
            outputs = modelNumberField + ";true;" + strErrMsg
        Else
            ' After a failed or empty call, the availability field is left blank rather than set
            ' to "false".
            If status = MWSStatus.MWS_WEBSERVICE_NO_RESPONSE Or status = MWSStatus.MWS_WEBSERVICE_ERROR Then
                outputs = modelNumberField + ";;" + strErrMsg
            Else
                outputs = modelNumberField + ";false;" + strErrMsg

            End If

        End If

        Dim message As String = ""

        ' These are the numeric codes sent to the client. Any other status leaves message empty,
        ' so the reply ends with ";true;" or ";false;".
        Select Case status
            Case MWSStatus.MWS_SUCCESS
                message = "0"
            Case MWSStatus.MWS_WEBSERVICE_NOT_FOUND_DEVICE
                message = "2"
            Case MWSStatus.MWS_WEBSERVICE_NO_RESPONSE
                message = "3"
            Case MWSStatus.MWS_WEBSERVICE_ERROR
                message = "4"
        End Select

        If resultTag = "true" Then
            outputs = outputs + ";true;" + message
        Else
            outputs = outputs + ";false;" + message
        End If
        ' ASCII encodes one byte per character, so the string length equals the number of bytes
        ' Main sends.
        SendDataLen = outputs.Length
        SendData = System.Text.Encoding.ASCII.GetBytes(outputs)
    End Sub
End Module
