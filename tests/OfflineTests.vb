Imports System.Drawing
Imports System.IO
Imports Xunit

Public Class OfflineTests

    <Fact>
    Public Sub MinutesDiffIsServerMinusBox()
        Dim server As New clsTmSvr.cServer()
        ' The result is the server time minus the box time, in minutes: 10:30 − 10:05 gives 25.
        Assert.Equal("25", server.minutesDiff("15/12/2026 10:30", "15/12/2026 10:05"))
        ' The server time may also use a bar and seconds, as getServerDateTimeRaw returns it.
        Assert.Equal("25", server.minutesDiff("15/12/2026|10:30:00", "15/12/2026 10:05"))
        Assert.Equal("-25", server.minutesDiff("15/12/2026 09:40", "15/12/2026 10:05"))
        ' Month 00 is not a valid date, and the expected result is "-1".
        Assert.Equal("-1", server.minutesDiff("15/00/2026|10:30:00", "15/12/2026 10:05"))
    End Sub

    <Fact>
    Public Sub QRCreateWritesTheCodeAsJpeg()
        Dim qr As New clsTmSvr.clsQR()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
        Assert.True(qr.QRCreate("hello", sFile))
        Using image As New Bitmap(sFile)
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, image.RawFormat.Guid)
            Assert.Equal(580, image.Width)
            Assert.Equal(580, image.Height)
            ' The quiet zone is light; the finder pattern's corner, 4 modules in, is dark.
            Assert.True(image.GetPixel(10, 10).GetBrightness() > 0.5)
            Assert.True(image.GetPixel(90, 90).GetBrightness() < 0.5)
        End Using
        File.Delete(sFile)
        ' The folder in this path is never created, so the save is expected to fail and give
        ' False.
        Assert.False(qr.QRCreate("hello", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "qr.jpg")))
    End Sub

    <Fact>
    Public Sub GetUUIDGivesANewGuid()
        Dim web As New clsTmSvr.clsWebServer()
        Dim sId As String = web.getUUID()
        ' Thirty-two hex digits plus four hyphens give the 36 characters of the default Guid
        ' format.
        Assert.Equal(36, sId.Length)
        Assert.True(Guid.TryParse(sId, Nothing))
        Assert.NotEqual(sId, web.getUUID())
    End Sub

    <Fact>
    Public Sub Base64UsesCodePage1253()
        Dim web As New clsTmSvr.clsWebServer()
        ' "AB" is the bytes &H41 &H42. Those 16 bits are padded to 18, which gives three Base64
        ' characters and one "=".
        Assert.Equal("QUI=", web.strToBase64("AB"))
        ' Omega is the single byte &HD9 in code page 1253.
        Assert.Equal("2Q==", web.strToBase64("Ω"))
        Assert.Equal("Καλημέρα σας", web.base64ToStr(web.strToBase64("Καλημέρα σας")))
        ' Input that is not Base64 is expected to give an error text rather than throw.
        Assert.StartsWith("error cnv from Base64: ", web.base64ToStr("not base64!"))
    End Sub

    <Fact>
    Public Sub WebResultSplitsCodeAndExtraText()
        Dim result As New clsTmSvr.clsWebResult()
        result.webResult = "3.7*$_repl&^extra text"
        ' The code "3.7" is expected to give 3, so the fraction is dropped, not rounded.
        Assert.Equal(3, result.getResult())
        Assert.Equal("extra text", result.getExResult())
        result.webResult = "x*$_repl&^y"
        ' A code that is not a number is expected to give -1.
        Assert.Equal(-1, result.getResult())
    End Sub

End Class
