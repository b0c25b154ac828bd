' Reads a web server's clock from the Date header of an HTTP response and measures how far it is
' from a local date and time, in minutes. getServerDateTimeRaw gets the response through
' siteRequest and turns the header into "dd/mm/yyyy|hh:mm:ss" text. siteRequest follows redirects
' and keeps cookies in one container per instance. minutesDiff takes text in the "dd/mm/yyyy
' hh:mm" layout, which getDateTime reads by fixed positions. A failed request or a missing header
' gives "-1|-1", and an unreadable pair in minutesDiff gives "-1".
Option Explicit On

Imports System.Net


Public Class cServer


    ''' <summary>
    ''' Shared by every request from this instance, redirect re-requests included, so cookies set by
    ''' an earlier response are sent back.
    ''' </summary>
    Private siteCookies As New CookieContainer()

    Public Function getServerDateTimeRaw(ByVal URL As String) As String

        Dim bRet As Boolean = False
        Dim theHeaders As WebHeaderCollection
        Dim sHead() As String
        Dim sRet As String
        Dim i As Integer
        Dim sMonth As String
        Dim sDay As String
        Dim sYear As String
        Dim sHour As String
        Dim sMin As String
        Dim sDate As String
        Dim sTime As String
        Dim sDT() As String
        Dim nHour As Integer
        Dim hResp As HttpWebResponse

        hResp = siteRequest(URL, "GET")

        If (hResp Is Nothing) Then
            Return "-1|-1"
        End If

        theHeaders = hResp.Headers

        For i = 0 To theHeaders.Count - 1
            If theHeaders.Keys(i) = "Date" Then
                ' The header looks like "Sun, 06 Nov 1994 08:49:37 GMT", so splitting on ", "
                ' leaves date and time in sDT(1). ReDim Preserve pads the array to two elements so
                ' that index exists even without a comma.
                sDT = Split(theHeaders(i), ", ")
                ReDim Preserve sDT(1)
                bRet = True
                Exit For
            End If
        Next

        If bRet Then
            sHead = Split(sDT(1), " ")
            sMonth = nMonth(sHead(1), "00")
            sDay = sHead(0)
            sYear = sHead(2)
            sHour = Split(sHead(3), ":")(0)
            nHour = CInt(sHour)
            sHour = Format(nHour, "00")
            ' Mid from position 3 keeps the colon and seconds: "08:49:37" gives ":49:37", so the
            ' result reads "06/11/1994|08:49:37", still in GMT as sent.
            sMin = Mid(sHead(3), 3)
            sDate = sDay & "/" & sMonth & "/" & sYear
            sTime = sHour & sMin
            sRet = sDate & "|" & sTime
        Else
            sRet = "-1|-1"
        End If

        Return sRet

    End Function


    Private Function siteRequest(ByVal url As String, ByVal Method As String) As HttpWebResponse

        Dim Req As HttpWebRequest
        Dim Resp As HttpWebResponse

        ' The redirect check below compares addresses with this trailing slash trimmed off.
        If Not (Right(url, 1) = "/") Then
            url = url & "/"
        End If

        Try
            Req = WebRequest.Create(url)

            Req.Accept = "*/*"
            ' Milliseconds, so 30 seconds.
            Req.Timeout = 30000
            Req.Method = Method
            Req.UserAgent = "Mozilla/5.0 (Windows NT 6.1) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/41.0.2228.0 Safari/537.36"

            Req.AllowAutoRedirect = True
            Req.CookieContainer = siteCookies

            ' GetResponse throws a WebException for error statuses as well as network failures.
            ' The catch then logs it, and Resp comes back as Nothing.
            Resp = Req.GetResponse()

            ' Closed at once, since getServerDateTimeRaw only reads the headers.
            Resp.Close()

            ' After a redirect the final address is requested again, so callers get that address's
            ' response; one that differs only by the trailing slash is already final.
            If (LCase(Resp.ResponseUri.AbsoluteUri).TrimEnd("/"c) <> LCase(url).TrimEnd("/"c)) Then
                Return siteRequest(Resp.ResponseUri.AbsoluteUri, "GET")
            End If

        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

        Return Resp

    End Function

    Private Function nMonth(ByRef sMonth As String, ByVal sOutFormat As String) As String

        On Error GoTo L0
        Dim mmCalc As Byte = 0

        ' Any year gives a parseable date; only the month is kept, by English names and the
        ' Gregorian calendar as in the header, whatever the till's culture.
        mmCalc = Date.Parse(sMonth & " 1, 2220", Globalization.CultureInfo.InvariantCulture).Month
        Return Format(mmCalc, sOutFormat)
L0:
        ' An unparseable month returns the format string itself, "00" for getServerDateTimeRaw.
        Return sOutFormat
    End Function

    Public Function minutesDiff(ByVal sServerDateTime As String, ByVal sBoxDateTime As String) As String


        On Error GoTo L0

        Dim boxDateTime As Date
        Dim serverDateTime As Date
        Dim theDiff As TimeSpan
        Dim dDiff As Double
        Dim strDiff As String

        boxDateTime = getDateTime(sBoxDateTime)
        serverDateTime = getDateTime(sServerDateTime)

        ' Positive when the server is ahead: server 08:49 and box 08:30 on the same day give 19.
        theDiff = serverDateTime.Subtract(boxDateTime)

        dDiff = theDiff.TotalMinutes()

        ' Both dates have zero seconds, so the text is a whole number of minutes.
        strDiff = dDiff.ToString()

        Return strDiff

L0:

        Return "-1"
    End Function


    Private Function getDateTime(ByVal sDateTime As String) As Date

        'dd/mm/yyyy hh:mm

        On Error GoTo L0

        Dim sDay As String
        Dim sMonth As String
        Dim sYear As String
        Dim sHour As String
        Dim sMin As String
        Dim dtCalc As Date


        ' Fixed positions: "06/11/1994|08:49:37" yields 1994, 11, 06, 08 and 49. Position 11 and
        ' any seconds are ignored, so the raw server text also fits.
        sYear = Mid(sDateTime, 7, 4)
        sMonth = Mid(sDateTime, 4, 2)
        sDay = Left(sDateTime, 2)
        sHour = Mid(sDateTime, 12, 2)
        sMin = Mid(sDateTime, 15, 2)


        ' The string parts convert to Integer here; a non-numeric or out-of-range part raises an
        ' error.
        dtCalc = New Date(sYear, sMonth, sDay, sHour, sMin, 0)

        Return dtCalc

L0:
        ' A malformed date reaches minutesDiff as an error, which gives "-1" there.
        Err.Raise(Err.Number)

    End Function

End Class
