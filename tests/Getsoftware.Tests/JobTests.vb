Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' Each test starts Getsoftware.exe as the README does, in a working directory and registry of its
' own, drives it with stubs/MsuClient and serves it with stubs/SoftwareService. Port 12709 is fixed,
' so the tests, all in this one class, run one after another.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' SetUrl turns this relative key into nested folders under registry/LocalMachine/software in
    ''' workDir, and MONO_REGISTRY_PATH points the program at that registry.
    ''' </summary>
    Const Msu As String = "pritatro/msu"
    ' firmware, flex and originator go in fields 8, 9 and 12 of the 15.
    Const Request As String = ";;;;;;;{0};{1};;en;{2};;;"
    ''' <summary>
    ''' This is the folder of the test assembly, where Getsoftware.exe, MsuClient.exe and
    ''' SoftwareService.exe are looked for.
    ''' </summary>
    Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own GUID-named folder
    ''' holding its log and registry, and Dispose deletes it.
    ''' </summary>
    ReadOnly workDir As String = Path.Combine(Path.GetTempPath(), "getsoftware-" & Guid.NewGuid().ToString("N"))
    ReadOnly serviceUrl As String
    Dim service As Process

    Sub New()
        Directory.CreateDirectory(workDir)
        ' Binding port 0 lets the OS choose a free loopback port; stopping the probe releases it
        ' so that StartService can start SoftwareService on it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' The service's prefix is the root URL, and HttpListener matches every path under a
        ' prefix, so requests to /SoftwareCheck still reach it.
        serviceUrl = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/SoftwareCheck"
        probe.Stop()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' The service is killed before its folder is deleted; StopService returns at once when no
        ' service was started.
        StopService()
        Directory.Delete(workDir, True)
    End Sub

    ' Writes the key's values.xml; a url of Nothing leaves WebserviceURL out.
    Sub SetUrl(key As String, url As String)
        Dim folder = Path.Combine(workDir, "registry", "LocalMachine", "software", key)
        Directory.CreateDirectory(folder)
        ' The file follows Mono's file-based registry layout, so the program sees WebserviceURL
        ' under LocalMachine\software\<key>; a url of "" writes an empty value.
        File.WriteAllText(Path.Combine(folder, "values.xml"), "<values>" &
            If(url Is Nothing, "", "<value name=""WebserviceURL"" type=""string"">" & url & "</value>") & "</values>")
    End Sub

    Function Start(command As String, arguments As String) As Process
        Dim info As New ProcessStartInfo(command, arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = workDir}
        ' MONO_IOMAP=all lets Mono resolve paths without regard to case or backslashes.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(workDir, "registry")
        Return Process.Start(info)
    End Function

    Sub StartService()
        service = Start("mono", """" & Path.Combine(Bin, "SoftwareService.exe") & """ " & New Uri(serviceUrl).Port)
        ' This waits for the service's "listening on" line, so no request is sent before the
        ' listener has started.
        service.StandardOutput.ReadLine()
    End Sub

    ' What the service printed, one line a request it answered.
    Function StopService() As String
        ' Returning "" when no service was started is what UnsupportedOpcode compares against.
        If service Is Nothing OrElse service.HasExited Then Return ""
        service.Kill()
        service.WaitForExit()
        ' The output read after the kill holds only lines printed after the "listening" line that
        ' StartService already read.
        Return service.StandardOutput.ReadToEnd()
    End Function

    Function Log() As String
        Return File.ReadAllText(Path.Combine(workDir, "MWS.txt"))
    End Function

    ' Starts the program, waits until it listens, sends the request and returns what the client printed.
    Function Check(message As String, Optional opcode As String = "NewSoftwareCheck", Optional split As Boolean = False) As String
        ' Several Checks run in one test, so the log from the previous run is deleted first;
        ' otherwise the wait below could match that run's "waiting for connecting".
        File.Delete(Path.Combine(workDir, "MWS.txt"))
        ' xvfb-run runs the program under a virtual X server, and -a chooses a free display
        ' number.
        Dim program = Start("xvfb-run", "-a mono """ & Path.Combine(Bin, "Getsoftware.exe") & """")
        Dim waited = Stopwatch.StartNew()
        ' This polls every 100 ms and fails the test after 60 s.
        Do Until File.Exists(Path.Combine(workDir, "MWS.txt")) AndAlso Log().Contains("waiting for connecting")
            Assert.True(waited.Elapsed.TotalSeconds < 60, "the program did not start listening")
            Threading.Thread.Sleep(100)
        Loop
        ' The message is quoted but the opcode is not, so an opcode must contain no spaces.
        Dim client = Start("mono", """" & Path.Combine(Bin, "MsuClient.exe") & """ """ & message & """ " & opcode & If(split, " split", ""))
        Dim output = client.StandardOutput.ReadToEnd()
        client.WaitForExit()
        ' The program must exit by itself within 60 s after the client has sent Exit.
        Assert.True(program.WaitForExit(60000), "the program did not exit")
        Return output
    End Function

    <Fact>
    Public Sub KnownDeviceGetsItsModelAndWhetherNewerSoftwareExists()
        SetUrl(Msu, serviceUrl)
        StartService()
        Assert.Contains("reply: A100;true;;true;0", Check(String.Format(Request, "1.0.0", "FLEX-A100", "MSU")))
        ' Firmware 2.0.1 sets the second reply field to false; the service reports newer software
        ' whenever the sent firmware differs from the latest firmware it lists.
        Assert.Contains("reply: A100;false;;true;0", Check(String.Format(Request, "2.0.1", "FLEX-A100", "MSU")))
        ' A request that arrives in two TCP segments is read whole.
        Assert.Contains("reply: B200;true;;true;0", Check(String.Format(Request, "1.0.0", "FLEX-B200", "MSU"), split:=True))
        ' Each Check deletes MWS.txt, so these two assertions read the log of the split run only.
        Assert.Contains("webservice URL:" & serviceUrl, Log())
        Assert.Contains("MWS Exit", Log())
    End Sub

    <Fact>
    Public Sub UnknownDeviceIsNotFound()
        SetUrl(Msu, serviceUrl)
        StartService()
        ' For an unknown flex the service returns an empty model with false, and the program turns
        ' that into "Device is not found" with code 2.
        Assert.Contains("reply: ;false;Device is not found;false;2", Check(String.Format(Request, "1.0.0", "FLEX-Z999", "MSU")))
    End Sub

    <Fact>
    Public Sub UnreachableServiceIsCalledThreeTimesFiveSecondsApart()
        SetUrl(Msu, serviceUrl)
        ' No service is started, so nothing listens on serviceUrl; three failed calls with two 5 s
        ' pauses take at least 10 s.
        Dim clock = Stopwatch.StartNew()
        Assert.Contains("reply: ;;Error occured during web service call;false;4", Check(String.Format(Request, "1.0.0", "FLEX-A100", "MSU")))
        Assert.True(clock.Elapsed.TotalSeconds >= 10, "no 5 s pauses between the calls")
        Assert.Contains("Loop number is: 3", Log())
        Assert.DoesNotContain("Loop number is: 4", Log())
    End Sub

    <Fact>
    Public Sub ServiceAnsweringNoResultIsNoResponse()
        SetUrl(Msu, serviceUrl)
        StartService()
        ' An empty flex makes the service send a serviceResponse without a result element, which
        ' is logged as a null output and answered with code 3.
        Assert.Contains("reply: ;;sever no response;false;3", Check(String.Format(Request, "1.0.0", "", "MSU")))
        Assert.Contains("Error:Return an null WebOuput object", Log())
    End Sub

    <Fact>
    Public Sub OriginatorApReadsTheZalleVoKeyAndIsSentAsMsu()
        ' Only the zallevo key is written, so the successful AP reply shows that this key was
        ' read.
        SetUrl("zallevo", serviceUrl)
        StartService()
        Assert.Contains("reply: A100;true;;true;0", Check(String.Format(Request, "1.0.0", "FLEX-A100", "AP")))
        Assert.Contains("originator=MSU flex=FLEX-A100", StopService())
    End Sub

    <Fact>
    Public Sub UnsupportedOpcodeGetsNoOkAndNoReply()
        SetUrl(Msu, serviceUrl)
        StartService()
        Dim output = Check(String.Format(Request, "1.0.0", "FLEX-A100", "MSU"), "OldSoftwareCheck")
        Assert.Contains("no ok", output)
        Assert.Contains("no reply", output)
        Assert.Contains("Unsupported Opcode.", Log())
        ' An empty string shows that the service answered no request.
        Assert.Equal("", StopService())
    End Sub

    ' 14 fields: none is taken, so the service is asked with the empty fields of a new process.
    <Fact>
    Public Sub RequestOfOtherThanFifteenFieldsGoesOnWithEmptyFields()
        SetUrl(Msu, serviceUrl)
        StartService()
        ' Thirteen semicolons give 14 fields, while Request has fourteen and gives 15.
        Assert.Contains("reply: ;;sever no response;false;3", Check(";;;;;;;1.0.0;FLEX-A100;;en;MSU;;"))
        Assert.Contains("error recevice number,pls check try again", Log())
    End Sub

    <Theory>
    <InlineData("pritatro", Nothing, "Error:Can not find the registry key")>
    <InlineData(Msu, Nothing, "Error:can not find the registry string WebserviceURL in the registry")>
    <InlineData(Msu, "", "Error: webservice URL is Null")>
    Public Sub MissingRegistrySettingIsLoggedAndGetsNoReply(key As String, url As String, errorLine As String)
        ' Writing only the parent key pritatro leaves pritatro/msu missing; Msu with Nothing
        ' writes the key without WebserviceURL; "" writes an empty WebserviceURL.
        SetUrl(key, url)
        ' No service is started, and every case is expected to end with no reply.
        Assert.Contains("no reply", Check(String.Format(Request, "1.0.0", "FLEX-A100", "MSU")))
        Assert.Contains(errorLine, Log())
    End Sub
End Class
