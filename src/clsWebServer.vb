' Sends text payloads to a remote endpoint over HTTP and turns the replies into a result code and
' a message. WebSignFile, webmakeZreport and webExec encode their payload in Windows code page
' 1253, convert it to Base64 and post it through siteRequest. webRegisterDevice posts JSON through
' siteRequestRaw, which wraps the outcome in a clsCloudResult. Each request uses the siteCookies
' container, so cookies set by one response go out with later requests from the same instance. The
' public subs report through ByRef sResult and exResult: "-99" when there is no reply, or the
' negated Err.Number on a runtime error.
Imports System.IO
Imports System.Text
Imports System.Net

Public Class clsWebServer
    ''' <summary>
    ''' One cookie container shared by siteRequest and siteRequestRaw for the life of the instance.
    ''' </summary>
    Private siteCookies As New CookieContainer()

        ''' <summary>
        ''' Posts the Base64 form of a file and parses a reply whose first line is "code|message".
        ''' The Base64 text is written to a side file named sFile &amp; "b64", read back for
        ''' posting, and deleted once a reply has been handled.
        ''' </summary>
        Public Sub WebSignFile(ByVal sFile As String, ByVal sDestIP As String, ByRef sResult As String, ByRef exResult As String, ByRef sPayments As String)
            On Error GoTo errHandler
            Dim byContent() As Byte
            Dim enc1253 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1253)
            Dim sContent As String = File.ReadAllText(sFile, enc1253)
            byContent = enc1253.GetBytes(sContent)
            Dim sResponse As String
            Dim sBase64 As String = System.Convert.ToBase64String(byContent)
            File.WriteAllText(sFile & "b64", sBase64, enc1253)
            sContent = File.ReadAllText(sFile & "b64", enc1253)
            sResponse = siteRequest("http://" & sDestIP & "/example.txt", "POST", sContent)
            ' siteRequest returns Nothing on any failure. VB string comparison also treats an
            ' empty reply as equal to Nothing, so an empty body is reported as "Server not found"
            ' too.
            If sResponse = Nothing Then
                sResult = "-99"
                exResult = "Server not found"
                Kill(sFile & "b64")
                sFile = ""
                Exit Sub
            End If

            Dim sLines() As String = Split(sResponse, vbCrLf)
            ' Pads or truncates the reply to eight lines, so indexes 0 to 5 always exist. Missing
            ' lines are Nothing, and Len of Nothing is 0. Lines past the eighth are dropped.
            ReDim Preserve sLines(7)
            Dim sParts() As String = Split(sLines(0), "|")
            ' Ensures sParts(1) exists when the first line has no "|". A non-numeric code makes
            ' CDbl raise an error, which jumps to errHandler.
            ReDim Preserve sParts(1)
            ' Example: a first line of "0|OK" puts the whole "0|OK" in sResult and the next line
            ' in exResult. A first line of "5|Bad" gives sResult "5" and exResult "Bad".
            If CDbl(sParts(0)) = 0 Then
                sResult = sLines(0)
                exResult = sLines(1)
                For i As Integer = 0 To 3
                    If Len(sLines(i + 2)) > 0 Then
                        sPayments = sPayments & sLines(i + 2) & vbCrLf
                    End If
                Next
            Else
                sResult = sParts(0)
                exResult = sParts(1)
            End If
            Kill(sFile & "b64")
            sFile = ""
            Exit Sub
errHandler:
            exResult = Err.Description
            sResult = CStr(-Err.Number)
        End Sub

        ''' <summary>
        ''' Posts "makeZreport" followed by sScript in Base64. The reply is split on "~", and the
        ''' first part has its parentheses removed. Example: "(0)~done" gives sResult "0" and
        ''' exResult "done".
        ''' </summary>
        Public Sub webmakeZreport(ByVal sDestIP As String, ByVal sScript As String, ByRef sResult As String, ByRef exResult As String)
            On Error GoTo errHandler
            Dim byContent() As Byte
            Dim enc1253 As System.Text.Encoding
            Dim sContent As String = "makeZreport" & sScript
            enc1253 = System.Text.Encoding.GetEncoding(1253)
            byContent = enc1253.GetBytes(sContent)
            Dim sResponse As String
            Dim sBase64 As String = System.Convert.ToBase64String(byContent)
            sResponse = siteRequest("http://" & sDestIP & "/example.txt", "POST", sBase64)
            If sResponse = Nothing Then
                sResult = "-99"
                exResult = "Server not found"
                Exit Sub
            End If
            Dim sParts() As String = Split(sResponse, "~")
            ' Gives sParts(1) a slot when the reply has no "~"; that slot is then Nothing.
            ReDim Preserve sParts(1)
            sResult = Replace(Replace(sParts(0), "(", ""), ")", "")
            exResult = sParts(1)
            Exit Sub
errHandler:
            exResult = Err.Description
            sResult = CStr(-Err.Number)
        End Sub

        ''' <summary>
        ''' sResult is "0" when the POST to My.Settings.DevicesUrl returned a body, with that body
        ''' in exResult. It is "-99" on failure, with the exception message in exResult.
        ''' </summary>
        Public Sub webRegisterDevice(ByVal sJson As String, ByRef sResult As String, ByRef exResult As String)
            On Error GoTo errHandler
            Dim cloudResult As clsCloudResult = siteRequestRaw(My.Settings.DevicesUrl, sJson)
            sResult = CStr(cloudResult.iResult)
            exResult = cloudResult.exResult
            Exit Sub
errHandler:
            exResult = Err.Description
            sResult = CStr(-Err.Number)
        End Sub

        ''' <summary>
        ''' Returns a new GUID in its default hyphenated text form, or "-1" if creation throws.
        ''' </summary>
        Public Function getUUID() As String
            Try
                Return createUUID()
            Catch
                Return "-1"
            End Try
        End Function

        Private Function createUUID() As String
            Return Guid.NewGuid().ToString()
        End Function

        ''' <summary>
        ''' Posts sFields in Base64; reading the reply is left to clsWebResult's getResult and
        ''' getExResult.
        ''' </summary>
        Public Sub webExec(ByVal sDestIP As String, ByVal sScript As String, ByVal sFields As String, ByRef sResult As String, ByRef exResult As String)
            On Error GoTo errHandler
            Dim byContent() As Byte
            Dim enc1253 As System.Text.Encoding
            Dim sContent As String = sFields
            enc1253 = System.Text.Encoding.GetEncoding(1253)
            byContent = enc1253.GetBytes(sContent)
            Dim sResponse As String
            Dim sBase64 As String = System.Convert.ToBase64String(byContent)
            sResponse = siteRequest("http://" & sDestIP & "/example.txt", "POST", sBase64)
            If sResponse = Nothing Then
                sResult = "-99"
                exResult = "Server not found"
                Exit Sub
            End If
            Dim webResult As New clsWebResult()
            webResult.webResult = sResponse
            sResult = CStr(webResult.getResult())
            exResult = webResult.getExResult()
            webResult = Nothing
            Exit Sub
errHandler:
            exResult = Err.Description
            sResult = CStr(-Err.Number)
        End Sub

        ''' <summary>
        ''' Always sends a POST, with the body encoded by Encoding.Default and labeled as JSON. A
        ''' timeout of 5 * 60000 ms is five minutes. Any exception, including the WebException
        ''' GetResponse raises for an HTTP error status, yields iResult -99 and the exception text
        ''' instead of a body.
        ''' </summary>
        Public Function siteRequestRaw(ByVal url As String, ByVal data As String) As clsCloudResult
            Dim cloudResult As New clsCloudResult()
            Try
                Dim request As HttpWebRequest = CType(WebRequest.Create(url), System.Net.HttpWebRequest)

                request.Accept = "*/*"
                request.Timeout = 5 * 60000
                request.Method = "POST"
                request.UserAgent = "Mozilla/5.0 (Windows NT 6.1) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/41.0.2228.0 Safari/537.36"
                request.AllowAutoRedirect = True
                request.CookieContainer = siteCookies

                Dim response As HttpWebResponse
                ' With data Nothing, the request goes out with no body.
                If request.Method = "POST" AndAlso data IsNot Nothing Then
                    Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(data)

                    request.ContentType = "application/json"
                    request.ContentLength = bytes.Length
                    request.GetRequestStream().Write(bytes, 0, bytes.Length)
                End If

                response = CType(request.GetResponse(), System.Net.HttpWebResponse)
                cloudResult.exResult = New StreamReader(response.GetResponseStream()).ReadToEnd()
                response.Close()
                cloudResult.iResult = 0
                Return cloudResult

            Catch ex As Exception
                cloudResult.iResult = -99
                cloudResult.exResult = ex.Message
                Return cloudResult
            End Try
        End Function

        ''' <summary>
        ''' Returns the response body as text, or Nothing on any exception. A body is written only
        ''' for POST with non-Nothing data. The Static siteResult keeps its value between calls, but
        ''' every path assigns it before returning.
        ''' </summary>
        Public Function siteRequest(ByVal url As String, ByVal Method As String, Optional ByVal data As String = Nothing) As String
            Static siteResult As String
            Try
                ' Get the original HttpWebRequest object.
                Dim request As HttpWebRequest = CType(WebRequest.Create(url), System.Net.HttpWebRequest)

                request.Accept = "*/*"
                request.Timeout = 5 * 60000
                request.Method = Method      '"POST"   GET
                request.UserAgent = "Mozilla/5.0 (Windows NT 6.1) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/41.0.2228.0 Safari/537.36"
                request.AllowAutoRedirect = True
                request.CookieContainer = siteCookies

                ' The Base64 payloads the subs send are pure ASCII, so UTF-8 gives the same bytes
                ' here as code page 1253 would.
                If request.Method = "POST" AndAlso data IsNot Nothing Then
                    Dim encoding As New UTF8Encoding()
                    Dim bytes As Byte() = encoding.GetBytes(data)

                    request.ContentType = "application/x-www-form-urlencoded"
                    request.ContentLength = bytes.Length

                    request.GetRequestStream().Write(bytes, 0, bytes.Length)
                End If

                Dim response As HttpWebResponse = CType(request.GetResponse(), System.Net.HttpWebResponse)
                siteResult = New StreamReader(response.GetResponseStream()).ReadToEnd()
                response.Close()

                Return siteResult

            Catch ex As Exception
                siteResult = Nothing
                Exit Try

            End Try
            Return siteResult

        End Function

    ''' <summary>
    ''' Example: "A" encodes to byte 0x41 and then to "QQ==". On failure the function returns an
    ''' "error cnv to Base64" message string in place of Base64.
    ''' </summary>
    Public Function strToBase64(ByVal strPlain As String) As String
        Try

            Dim byContent() As Byte
            Dim enc1253 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1253)
            byContent = enc1253.GetBytes(strPlain)

            Return System.Convert.ToBase64String(byContent)
        Catch
            Return "error cnv to Base64: " & Err.Description
        End Try
    End Function
    ''' <summary>
    ''' Reverses strToBase64 through the same code page. Invalid Base64 returns an "error cnv from
    ''' Base64" message string.
    ''' </summary>
    Public Function base64ToStr(ByVal strBase64 As String) As String
        Try
            Dim enc1253 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1253)
            Dim byContent() As Byte
            byContent = System.Convert.FromBase64String(strBase64)

            Return enc1253.GetString(byContent)
        Catch
            Return "error cnv from Base64: " & Err.Description
        End Try
    End Function

End Class
