' Wraps the ThoughtWorks QRCode encoder and decoder in a COM-visible class, so COM clients can
' write a QR code to an image file and read text back from one. Scale, encode mode, version and
' error correction are kept in fields and copied onto a fresh encoder on each encode call, so they
' must be set before encode. Encode reports failure by returning an empty string, while decode
' lets errors from loading or decoding the image reach the caller.
Imports ThoughtWorks.QRCode
Imports ThoughtWorks.QRCode.Codec
Imports ThoughtWorks.QRCode.Codec.Data

''' <summary>
''' These GUIDs repeat the ClassId, InterfaceId and EventsId constants below and fix the identity
''' that COM clients register and bind to.
''' </summary>
<ComClass("2ef7796e-e8fa-437c-a126-76ce7b2d860b", "e5e612a4-7228-4864-8793-909f6f957089", "0cfb52d9-ac96-4d2b-af34-2ab8002f51e4")> _
Public Class clsQRCode

    Public Const ClassId As String = "2ef7796e-e8fa-437c-a126-76ce7b2d860b"
    Public Const InterfaceId As String = "e5e612a4-7228-4864-8793-909f6f957089"
    Public Const EventsId As String = "0cfb52d9-ac96-4d2b-af34-2ab8002f51e4"

    ''' <summary>
    ''' Each value is mapped to the library's matching enum inside encode.
    ''' </summary>
    Enum ERROR_CORECTION
        L
        M
        Q
        H
    End Enum

    Enum ENCODE_MODE
        _ALPHA_NUMERIC
        _BYTE
        _NUMERIC
    End Enum

    ''' <summary>
    ''' Defaults are scale 4, byte mode, version 7 and correction level M.
    ''' </summary>
    Private p_scale As Int16 = 4
    Private p_encodeMode As ENCODE_MODE = ENCODE_MODE._BYTE

    Private p_version As Int16 = 7
    Private p_errorCorection As ERROR_CORECTION = ERROR_CORECTION.M

    Public Property Scale As Int16
        Get
            Return p_scale
        End Get
        Set(ByVal value As Int16)
            p_scale = value
        End Set
    End Property


    Public Property EncodeMode As ENCODE_MODE
        Get
            Return p_encodeMode
        End Get
        Set(ByVal value As ENCODE_MODE)
            p_encodeMode = value
        End Set
    End Property

    Public Property Version As Int16
        Get
            Return p_version
        End Get
        Set(ByVal value As Int16)
            p_version = value
        End Set
    End Property

    Public Property ErrorCorection As ERROR_CORECTION
        Get
            Return p_errorCorection
        End Get
        Set(ByVal value As ERROR_CORECTION)
            p_errorCorection = value
        End Set
    End Property

    'Method Encodes a QRCode
    Public Function encode(ByVal text As String, ByVal path As String) As String
        'return the path

        Dim return_path As String = ""

        Dim image As System.Drawing.Image
        Dim encoder As New QRCodeEncoder

        'Select Encode Mode

        Select Case p_encodeMode
            Case ENCODE_MODE._ALPHA_NUMERIC
                encoder.QRCodeEncodeMode = Codec.QRCodeEncoder.ENCODE_MODE.ALPHA_NUMERIC
            Case ENCODE_MODE._NUMERIC
                encoder.QRCodeEncodeMode = Codec.QRCodeEncoder.ENCODE_MODE.NUMERIC
            Case ENCODE_MODE._BYTE
                encoder.QRCodeEncodeMode = Codec.QRCodeEncoder.ENCODE_MODE.BYTE
        End Select

        'Select Error Correction Method

        Select Case p_errorCorection
            Case ERROR_CORECTION.H
                encoder.QRCodeErrorCorrect = Codec.QRCodeEncoder.ERROR_CORRECTION.H
            Case ERROR_CORECTION.L
                encoder.QRCodeErrorCorrect = Codec.QRCodeEncoder.ERROR_CORRECTION.L
            Case ERROR_CORECTION.Q
                encoder.QRCodeErrorCorrect = Codec.QRCodeEncoder.ERROR_CORRECTION.Q
            Case ERROR_CORECTION.M
                encoder.QRCodeErrorCorrect = Codec.QRCodeEncoder.ERROR_CORRECTION.M
        End Select

        'Set Scale

        encoder.QRCodeScale = p_scale

        'Set QRCode Version

        encoder.QRCodeVersion = p_version

        ' Any exception from encoding or saving yields an empty string, so callers must test for
        ' empty rather than catch.
        Try
            image = encoder.Encode(text)
            Using image
                ' The image is always written as BMP, whatever extension the path has.
                image.Save(path, System.Drawing.Imaging.ImageFormat.Bmp)
            End Using
            return_path = path
        Catch ex As Exception
            return_path = ""
        End Try

        Return return_path

    End Function

    'Only Decodes QRCodes from a image path
    Public Function decode(ByVal path As String) As String
        Dim str_output As String

        ' Disposing the bitmap releases the file once it is decoded; a missing or unreadable file
        ' throws to the caller.
        Using bmp As New System.Drawing.Bitmap(path)

            Dim decoder As New Codec.QRCodeDecoder
            Dim str_qrcodeContent As String = decoder.decode(New Codec.Data.QRCodeBitmapImage(bmp))

            str_output = str_qrcodeContent
        End Using

        Return str_output

    End Function

End Class
