' Holds a numeric result code and a text value, each a read-write property over a private field
' with no checks.
Option Explicit On
Public Class clsCloudResult

    Private iResult_ As Integer
    Private exResult_ As String

    Public Property iResult() As Integer
        Get
            Return iResult_
        End Get
        Set(ByVal value As Integer)
            iResult_ = value
        End Set
    End Property

    Public Property exResult() As String
        Get
            Return exResult_
        End Get
        Set(ByVal value As String)
            exResult_ = value
        End Set
    End Property

End Class
