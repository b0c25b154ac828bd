' Stand-in, not a device: a plain HTTP server that answers as clsTmSvr's callers read the replies of
' the fiscal signing device (POST /example.txt), of a web server's clock (any GET, read from the
' Date header) and of the cloud device registry (POST /api/Devices/). Written from those callers.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

Public Class DeviceStub

    Const REPLY_SEPERATOR As String = "*$_repl&^"

    Private ReadOnly listener As New HttpListener()
    Private documentsSinceZ As Integer
    Private documentsSigned As Integer
    Private devicesRegistered As Integer

    Public Sub New(ByVal sPrefix As String)
        listener.Prefixes.Add(sPrefix)
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub Close()
        listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch
                Exit Do
            End Try
            Dim iStatus As Integer = 200
            Dim sReply As String = Answer(context.Request, iStatus)
            Dim byReply() As Byte = Encoding.UTF8.GetBytes(sReply)
            context.Response.StatusCode = iStatus
            context.Response.ContentLength64 = byReply.Length
            context.Response.OutputStream.Write(byReply, 0, byReply.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal request As HttpListenerRequest, ByRef iStatus As Integer) As String
        If request.HttpMethod <> "POST" Then Return "clsTmSvr stand-in"
        Dim sBody As String = New StreamReader(request.InputStream).ReadToEnd()
        If request.Url.AbsolutePath = "/api/Devices/" Then Return RegisterDevice(sBody, iStatus)

        Dim byContent() As Byte = Convert.FromBase64String(sBody)
        Dim sContent As String = Encoding.GetEncoding(1253).GetString(byContent)

        If sContent.StartsWith("makeZreport") Then
            Dim nDocuments As Integer = documentsSinceZ
            documentsSinceZ = 0
            Return "(0)~Z report: " & nDocuments & " documents"
        End If

        If sContent.Contains(vbLf) OrElse sContent.Contains(vbCr) Then
            If String.IsNullOrWhiteSpace(sContent) Then Return "2|Empty document"
            documentsSinceZ += 1
            documentsSigned += 1
            Dim sHash As String = BitConverter.ToString(SHA1.Create().ComputeHash(byContent)).Replace("-", "")
            Dim sLines As New List(Of String) From {"0|" & sHash, "Document " & documentsSigned}
            For Each sLine As String In sContent.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                If sLine.StartsWith("PAY") AndAlso sLines.Count < 6 Then sLines.Add(sLine)
            Next
            Return String.Join(vbCrLf, sLines)
        End If

        If sContent = "" Then Return "1" & REPLY_SEPERATOR & "No fields"
        Return "0" & REPLY_SEPERATOR & "Done: " & sContent
    End Function

    Private Function RegisterDevice(ByVal sJson As String, ByRef iStatus As Integer) As String
        Dim serializer As New JavaScriptSerializer()
        Dim device As Dictionary(Of String, Object) = Nothing
        Try
            device = TryCast(serializer.DeserializeObject(sJson), Dictionary(Of String, Object))
        Catch ex As ArgumentException
            ' Not JSON: answered 400 below.
        End Try
        If device Is Nothing Then
            iStatus = 400
            Return "The body is not a JSON object"
        End If
        devicesRegistered += 1
        device("id") = devicesRegistered
        iStatus = 201
        Return serializer.Serialize(device)
    End Function

End Class

Module Program

    Sub Main(ByVal args() As String)
        Dim sPrefix As String = If(args.Length > 0, args(0), "http://127.0.0.1:8080/")
        Dim stub As New DeviceStub(sPrefix)
        Console.WriteLine("Stand-in listening on " & sPrefix)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
