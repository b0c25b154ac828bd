' Signs a document file on the device as a point-of-sale program does:
' Example.exe <device address> <document file>
Module Example

    Sub Main(ByVal args() As String)
        Dim web As New clsTmSvr.clsWebServer()
        Dim sResult As String = ""
        Dim exResult As String = ""
        Dim sPayments As String = ""
        web.WebSignFile(args(1), args(0), sResult, exResult, sPayments)
        Console.WriteLine("Result: " & sResult)
        Console.WriteLine("Extra: " & exResult)
        Console.Write(sPayments)
    End Sub

End Module
