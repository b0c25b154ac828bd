' Renders text as a QR code with QRCoder at error-correction level Q and saves it as a JPEG file.
' True means the file was saved; False means any step raised an error.
Option Explicit On

Imports QRCoder
Imports System.Drawing

Public Class clsQR

    Public Function QRCreate(ByVal sQRData As String, ByVal fQRBitmap As String) As Boolean

        On Error GoTo L0

        Dim Generator As QRCodeGenerator = New QRCodeGenerator()
        Dim cData As QRCodeData = Generator.CreateQrCode(sQRData, QRCodeGenerator.ECCLevel.Q, False)
        Dim qRCode As QRCode = New QRCode(cData)
        ' Each QR module becomes 20 pixels square.
        Dim theBm As Bitmap = qRCode.GetGraphic(20)
        theBm.Save(fQRBitmap, System.Drawing.Imaging.ImageFormat.Jpeg)
        theBm.Dispose()
        qRCode.Dispose()
        Return True

L0:
        Return False

    End Function

End Class
