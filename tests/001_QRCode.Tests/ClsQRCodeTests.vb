Imports System.IO
Imports Xunit

Public Class ClsQRCodeTests

    <Fact>
    Public Sub EncodeThenDecodeGivesTheTextBack()
        ' A fresh GUID in the file name keeps runs from overwriting each other's bitmap in the
        ' shared temp folder.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "qr001_" & Guid.NewGuid().ToString("N") & ".bmp")
        Dim q As New QRCode.clsQRCode With {.Version = 5, .Scale = 2,
            .ErrorCorection = QRCode.clsQRCode.ERROR_CORECTION.Q, .EncodeMode = QRCode.clsQRCode.ENCODE_MODE._BYTE}
        Try
            ' The text mixes Latin letters with diacritics and Cyrillic, so the round trip checks
            ' that non-ASCII text survives BYTE mode.
            Dim text = "LAB-2024-000123 Petrović Љубица"
            ' On success, encode returns the path it wrote to.
            Assert.Equal(path, q.encode(text, path))
            ' version 5 has 37 modules a side, two pixels each
            Using bmp As New System.Drawing.Bitmap(path)
                ' The width is exactly modules times Scale only because the encoder draws no quiet
                ' zone.
                Assert.Equal(74, bmp.Width)
            End Using
            Assert.Equal(text, q.decode(path))
        Finally
            ' The bitmap is deleted even when an assertion fails.
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub EncodeIntoMissingFolderGivesEmpty()
        ' The GUID-named folder is never created, so writing fails; encode reports this as an
        ' empty string rather than throwing.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "qr001_" & Guid.NewGuid().ToString("N"), "code.bmp")
        Assert.Equal("", New QRCode.clsQRCode().encode("LAB-2024-000123", path))
    End Sub

End Class
