' Stand-in for the ThoughtWorks.QRCode library (QRCodeEncoder, QRCodeDecoder, QRCodeBitmapImage),
' which no package registry here serves. Only the members 001_QRCode's clsQRCode calls; the
' encoding and decoding is done by ZXing.Net.
Imports System.Drawing
Imports ZXing
Imports ZXing.QrCode
Imports ZXing.QrCode.Internal

Namespace Codec

    Public Class QRCodeEncoder

        Public Enum ENCODE_MODE
            ALPHA_NUMERIC
            NUMERIC
            [BYTE]
        End Enum

        Public Enum ERROR_CORRECTION
            L
            M
            Q
            H
        End Enum

        Public Property QRCodeEncodeMode As ENCODE_MODE = ENCODE_MODE.BYTE
        Public Property QRCodeErrorCorrect As ERROR_CORRECTION = ERROR_CORRECTION.M
        Public Property QRCodeScale As Integer = 4
        ' 0 lets the encoder pick the smallest version that holds the text.
        Public Property QRCodeVersion As Integer = 7

        ' One black square of QRCodeScale x QRCodeScale pixels per dark module, no quiet zone.
        ' ZXing picks the segment mode itself; a text the chosen mode cannot hold is refused.
        Public Function Encode(content As String) As Bitmap
            Dim allowed As String = Nothing
            If QRCodeEncodeMode = ENCODE_MODE.NUMERIC Then allowed = "0123456789"
            If QRCodeEncodeMode = ENCODE_MODE.ALPHA_NUMERIC Then allowed = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ $%*+-./:"
            If allowed IsNot Nothing AndAlso content.Any(Function(c) allowed.IndexOf(c) < 0) Then
                Throw New ArgumentException("Text does not fit encode mode " & QRCodeEncodeMode.ToString())
            End If
            Dim levels = {ErrorCorrectionLevel.L, ErrorCorrectionLevel.M, ErrorCorrectionLevel.Q, ErrorCorrectionLevel.H}
            Dim opt As New QrCodeEncodingOptions With {.Margin = 0, .CharacterSet = "utf-8", .DisableECI = True,
                .ErrorCorrection = levels(QRCodeErrorCorrect)}
            If QRCodeVersion > 0 Then opt.QrVersion = QRCodeVersion
            Dim m = New BarcodeWriterGeneric With {.Format = BarcodeFormat.QR_CODE, .Options = opt}.Encode(content)
            Dim s As Integer = QRCodeScale
            Dim bmp As New Bitmap(m.Width * s, m.Height * s)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                For y = 0 To m.Height - 1
                    For x = 0 To m.Width - 1
                        If m(x, y) Then g.FillRectangle(Brushes.Black, x * s, y * s, s, s)
                    Next
                Next
            End Using
            Return bmp
        End Function

    End Class

    Public Class QRCodeDecoder

        Public Function decode(image As Data.QRCodeBitmapImage) As String
            Dim reader As New BarcodeReader()
            reader.Options.PossibleFormats = {BarcodeFormat.QR_CODE}
            reader.Options.TryHarder = True
            reader.Options.CharacterSet = "utf-8"
            Dim result = reader.Decode(image.Bitmap)
            If result Is Nothing Then Throw New InvalidOperationException("No QR code found in the image")
            Return result.Text
        End Function

    End Class

End Namespace

Namespace Codec.Data

    Public Class QRCodeBitmapImage

        Friend ReadOnly Bitmap As Bitmap

        Public Sub New(bitmap As Bitmap)
            Me.Bitmap = bitmap
        End Sub

    End Class

End Namespace
