Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports Xunit

''' <summary>
''' Runs the real clsWebServer and cServer against the stand-in in stubs/, a new one on a free
''' port for each test, so that its counts start at zero.
''' </summary>
Public Class DeviceTests
    Implements IDisposable

    Private ReadOnly sDestIP As String = "127.0.0.1:" & FreePort()
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so these field initializers give
    ''' every test its own port and a stub that is already listening before the test body runs.
    ''' Dispose then closes that stub.
    ''' </summary>
    Private ReadOnly stub As New DeviceStub.DeviceStub("http://" & sDestIP & "/")
    Private ReadOnly web As New clsTmSvr.clsWebServer()
    Private sResult As String
    Private exResult As String

    ''' <summary>
    ''' Binding to port 0 lets the operating system pick an unused loopback port. The port is read
    ''' and then released for the stub to claim.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        stub.Close()
    End Sub

    ''' <summary>
    ''' The text is written in code page 1253, the same code page the stub uses to decode what it
    ''' receives. A new Guid in the name keeps parallel tests from sharing a file.
    ''' </summary>
    Private Function WriteDocument(ByVal sText As String) As String
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        File.WriteAllText(sFile, sText, Text.Encoding.GetEncoding(1253))
        Return sFile
    End Function

    <Fact>
    Public Sub WebSignFileReturnsResultAndPayments()
        ' Two PAY lines are mixed with other lines. The stub replies with the hash line, then the
        ' document number, then only the lines that begin with PAY.
        Dim sFile As String = WriteDocument("Receipt 7" & vbCrLf & "PAY cash 10.00" & vbCrLf & "Total 12.00" & vbCrLf & "PAY card 2.00" & vbCrLf)
        ' The stub hashes the decoded bytes it receives, so a matching SHA1 shows the file's bytes
        ' reached it unchanged.
        Dim sHash As String = BitConverter.ToString(SHA1.Create().ComputeHash(File.ReadAllBytes(sFile))).Replace("-", "")
        Dim sPayments As String = ""
        web.WebSignFile(sFile, sDestIP, sResult, exResult, sPayments)
        Assert.Equal("0|" & sHash, sResult)
        Assert.Equal("Document 1", exResult)
        Assert.Equal("PAY cash 10.00" & vbCrLf & "PAY card 2.00" & vbCrLf, sPayments)
        ' The test expects that no file named after the document with b64 appended is left behind.
        Assert.False(File.Exists(sFile & "b64"))
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub WebSignFileReportsFailures()
        ' Whitespace with a line break takes the stub's empty-document branch, which replies
        ' "2|Empty document". The code goes to sResult and the text after the bar goes to
        ' exResult.
        Dim sFile As String = WriteDocument("   " & vbCrLf)
        web.WebSignFile(sFile, sDestIP, sResult, exResult, "")
        Assert.Equal("2", sResult)
        Assert.Equal("Empty document", exResult)

        web.WebSignFile(sFile & ".missing", sDestIP, sResult, exResult, "")
        Assert.Equal("-53", sResult)
        Assert.Contains(".missing", exResult)

        ' Once the stub is closed, nothing listens on the port, and the call is expected to report
        ' -99 rather than throw.
        stub.Close()
        web.WebSignFile(sFile, sDestIP, sResult, exResult, "")
        Assert.Equal("-99", sResult)
        Assert.Equal("Server not found", exResult)
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub ZReportCountsDocumentsSinceTheLast()
        Dim sFile As String = WriteDocument("Receipt 8" & vbCrLf)
        ' After one signed document the first Z report counts 1. The stub then resets its count,
        ' so the second report counts 0.
        web.WebSignFile(sFile, sDestIP, sResult, exResult, "")
        web.webmakeZreport(sDestIP, "", sResult, exResult)
        Assert.Equal("0", sResult)
        Assert.Equal("Z report: 1 documents", exResult)
        web.webmakeZreport(sDestIP, "", sResult, exResult)
        Assert.Equal("Z report: 0 documents", exResult)
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub WebExecReadsTheReply()
        ' With no line break the stub takes the field branch and replies "0", the separator, then
        ' "Done: drawer=1". webExec is expected to split that reply into code and text.
        web.webExec(sDestIP, "", "drawer=1", sResult, exResult)
        Assert.Equal("0", sResult)
        Assert.Equal("Done: drawer=1", exResult)
        web.webExec(sDestIP, "", "", sResult, exResult)
        Assert.Equal("1", sResult)
        Assert.Equal("No fields", exResult)
    End Sub

    <Fact>
    Public Sub ServerDateTimeComesFromTheDateHeader()
        Dim server As New clsTmSvr.cServer()
        ' The till's culture is saved so the switch to ar-SA can be undone right after the call.
        Dim tillCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The month name in the header is English whatever the till's language and calendar.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ar-SA")
        Dim sRaw As String = server.getServerDateTimeRaw("http://" & sDestIP)
        Threading.Thread.CurrentThread.CurrentCulture = tillCulture
        ' The Date header is in GMT, so the parsed value is compared with UtcNow and allowed five
        ' seconds of drift.
        Dim serverTime As Date = Date.ParseExact(sRaw, "dd/MM/yyyy|HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Assert.InRange((Date.UtcNow - serverTime).TotalSeconds, -5, 5)
        stub.Close()
        Assert.Equal("-1|-1", server.getServerDateTimeRaw("http://" & sDestIP))

        ' A server that sends "/time/" on to "/time" is asked twice, not without end; it stops
        ' answering after ten requests.
        Dim sTimeIP As String = "127.0.0.1:" & FreePort()
        Dim timeServer As New HttpListener()
        timeServer.Prefixes.Add("http://" & sTimeIP & "/")
        timeServer.Start()
        ' nRequests is written by the task and read by the test once the call has returned.
        Dim nRequests As Integer = 0
        Threading.Tasks.Task.Run(Sub()
                                     Do While nRequests < 10
                                         Dim context As HttpListenerContext = timeServer.GetContext()
                                         nRequests += 1
                                         ' Any other path is answered 200 with an empty body, so
                                         ' one redirect is followed by one final answer, which
                                         ' gives the expected two requests.
                                         If context.Request.Url.AbsolutePath = "/time/" Then context.Response.Redirect("/time")
                                         context.Response.Close()
                                     Loop
                                     timeServer.Close()
                                 End Sub)
        Assert.Matches("^\d\d/\d\d/\d{4}\|\d\d:\d\d:\d\d$", server.getServerDateTimeRaw("http://" & sTimeIP & "/time"))
        Assert.Equal(2, nRequests)
        ' The task may still be waiting in GetContext. Closing the listener here ends that wait.
        timeServer.Close()
    End Sub

    <Fact>
    Public Sub SiteRequestReturnsTheBody()
        Assert.Equal("clsTmSvr stand-in", web.siteRequest("http://" & sDestIP & "/", "GET"))
        stub.Close()
        ' A request the client cannot complete is expected to give Nothing rather than an
        ' exception.
        Assert.Null(web.siteRequest("http://" & sDestIP & "/", "GET"))
    End Sub

    <Fact>
    Public Sub WebRegisterDeviceGetsTheNextId()
        ' Pointing the setting at this test's stub makes webRegisterDevice post there.
        clsTmSvr.My.MySettings.Default("DevicesUrl") = "http://" & sDestIP & "/api/Devices/"
        web.webRegisterDevice("{""serial"":""A1""}", sResult, exResult)
        Assert.Equal("0", sResult)
        ' The stub adds "id" after the keys it received, and JavaScriptSerializer writes them in
        ' that order, so the whole string can be compared.
        Assert.Equal("{""serial"":""A1"",""id"":1}", exResult)
        web.webRegisterDevice("{""serial"":""B2""}", sResult, exResult)
        Assert.Equal("{""serial"":""B2"",""id"":2}", exResult)
        ' The stub answers 400 to a body that is not a JSON object. The test expects -99, with the
        ' status in the text.
        web.webRegisterDevice("not json", sResult, exResult)
        Assert.Equal("-99", sResult)
        Assert.Contains("400", exResult)
    End Sub

End Class
