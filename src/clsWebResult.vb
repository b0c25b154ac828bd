' Splits a reply joined by a fixed separator: getResult gives the first part as a number or -1,
' and getExResult gives the second part or "".
Option Explicit On
Public Class clsWebResult

    Const REPLY_SEPERATOR As String = "*$_repl&^"

    Private webResult_ As String


    Public WriteOnly Property webResult() As Object
        Set(ByVal value As Object)
            webResult_ = value
        End Set
    End Property

    Public Function getResult() As Integer

        On Error GoTo L0

        Dim theReply() As String

        theReply = Split(webResult_, REPLY_SEPERATOR)
        ReDim Preserve theReply(0)

        If (IsNumeric(theReply(0))) Then
            ' Int drops any fraction, so "2.7" gives 2.
            Return Int(theReply(0))
        End If

L0:

        Return -1

    End Function

    Public Function getExResult() As String

        On Error GoTo L0

        Dim theReply() As String

        theReply = Split(webResult_, REPLY_SEPERATOR)
        ReDim Preserve theReply(1)

        Return theReply(1)

L0:

        Return ""

    End Function

End Class
