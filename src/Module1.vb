Module Module1
    ''' <summary>
    ''' Makes one getServerDateTimeRaw call; the returned value is never read.
    ''' </summary>
    Public Sub main()
        Dim sever As New cServer
        Dim r As String
        r = sever.getServerDateTimeRaw("https://www.gsis.gr")
    End Sub
End Module
