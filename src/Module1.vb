''' <summary>
''' Entry point that passes one site URL to cServer.getServerDateTimeRaw and keeps the string it
''' returns.
''' </summary>
Module Module1
    Public Sub main()
        Dim server As New cServer
        Dim r As String
        r = server.getServerDateTimeRaw("https://www.gsis.gr")
    End Sub
End Module
