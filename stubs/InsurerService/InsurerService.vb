' Stand-in for the health insurer's web service that 005_RFZO asks for insurance data. An HTTP server
' on 127.0.0.1 answering from a file of insured persons a person gives (a JSON array, one object per
' person, with the keys of the JSON API below; read again on every request). Every request is logged.
'   JSON API (Api-Key header checked against the key given at start, else 401):
'     POST .../GetInsuranceDataF and .../GetInsuranceDataFObv with {"zk":..}, {"lbo":..} or both:
'     the person whose brojZk/lbo match all given values, answered with the keys of that call; {} if none.
'   SOAP 1.1 (RzzoServiceClient) at .../RzzoService: GetInsuranceDataF, GetInsuranceDataL (the lbo of a
'     card number), CheckConnection and GetInsuranceDataFObv, in namespace http://service.rzzo.rs/.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module Program
    Public Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: InsurerService <persons.json> <Api-Key> [<port>]")
            Environment.Exit(2)
        End If
        Dim port As Integer = If(args.Length > 2, CInt(args(2)), 58005)
        Dim srv As New InsurerServer(port, args(0), args(1))
        srv.Start()
        Console.WriteLine(Now.ToString("s") & " listening on http://127.0.0.1:" & port & "/ persons " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Public Class InsurerServer
    Private Const Ns As String = "http://service.rzzo.rs/"
    ' SOAP element name = JSON key, in the order of the SOAP types (response, responseObv).
    Private Shared ReadOnly FFields() As String = {"broj=broj", "broj_ZK_nosilac=brojZkNnosilac", "broj_zk=brojZk", "datum_odjave=datumOdjave",
        "datum_ponistavanja=datumPonistavanja", "filijala=filijala", "ime=ime", "ime_nosioca=imeNosioca", "ispostava=ispostava", "jmbg=jmbg",
        "jmbg_nosioca=jmbgNosioca", "lbo=lbo", "lbo_nosilac=lboNosilac", "oo=oo", "opstina=opstina", "overena_do=overenaDo", "poo=poo",
        "prezime=prezime", "prezime_nosioca=prezimeNosioca", "srednje_ime=srednjeIme", "srodstvo=srodstvo", "trajno=trajno", "ulica=ulica",
        "up=up", "=ooCR"}
    Private Shared ReadOnly ObvFields() As String = {"lbo=lbo", "jmbg=jmbg", "ime=ime", "prezime=prezime", "oo=oo", "poo=poo", "broj_zk=brojZk",
        "overena_do=overenaDo", "trajno=trajno", "datum_ponistavanja=datumPonistavanja", "filijala=filijala", "ispostava=ispostava", "up=up",
        "drzava_oznaka=drzavaoznaka", "drzava_naziv=drzavanaziv", "obveznik_pib_jmbg=obveznikPibJmbg", "obveznik_naziv=obveznikNaziv",
        "obveznik_sediste=obveznikSediste"}
    Private ReadOnly mListener As New HttpListener()
    Private ReadOnly mPersonsFile As String, mApiKey As String

    Public Sub New(ByVal port As Integer, ByVal personsFile As String, ByVal apiKey As String)
        mPersonsFile = personsFile
        mApiKey = apiKey
        mListener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        mListener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Close()
    End Sub

    Private Sub Listen()
        Do While mListener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = mListener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Dim status As Integer = 200, body As String, received As String = "", contentType As String = "application/json; charset=utf-8"
            Try
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    received = r.ReadToEnd()
                End Using
                body = Answer(ctx.Request, received, status, contentType)
            Catch ex As Exception
                ' A failure on the SOAP path, such as a malformed envelope or an unreadable
                ' persons file, comes back as status 500 with the bare exception text as the body.
                ' SOAP 1.1 over HTTP instead requires a 500 whose body is a SOAP envelope holding
                ' a Fault element.
                status = 500
                body = ex.Message
            End Try
            Console.WriteLine(Now.ToString("s") & " " & ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " " & received.Replace(vbCrLf, " ") & " -> " & status & " " & body)
            Dim bytes() As Byte = New UTF8Encoding(False).GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = contentType
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal req As HttpListenerRequest, ByVal received As String, ByRef status As Integer, ByRef contentType As String) As String
        Dim persons As JArray = JArray.Parse(File.ReadAllText(mPersonsFile))
        Dim path As String = req.Url.AbsolutePath
        If path.EndsWith("/RzzoService") Then
            contentType = "text/xml; charset=utf-8"
            Return AnswerSoap(persons, XDocument.Parse(received))
        End If
        Dim fields() As String
        If path.EndsWith("/GetInsuranceDataF") Then
            fields = FFields
        ElseIf path.EndsWith("/GetInsuranceDataFObv") Then
            fields = ObvFields
        Else
            status = 404
            Return "{""message"":""not found""}"
        End If
        If req.Headers("Api-Key") <> mApiKey Then
            status = 401
            Return "{""message"":""invalid Api-Key""}"
        End If
        Dim q As JObject = JObject.Parse(received)
        Dim p As JObject = Find(persons, CStr(q("lbo")), CStr(q("zk")))
        Dim reply As New JObject()
        If p IsNot Nothing Then
            For Each f In fields
                Dim key As String = f.Split("="c)(1)
                If p(key) IsNot Nothing Then reply.Add(key, p(key))
            Next
        End If
        Return reply.ToString(Formatting.None)
    End Function

    Private Function AnswerSoap(ByVal persons As JArray, ByVal envelope As XDocument) As String
        Dim call1 As XElement = envelope.Root.Elements().First(Function(e) e.Name.LocalName = "Body").Elements().First()
        Dim req As XElement = call1.Element("req")
        Dim result As Object
        Select Case call1.Name.LocalName
            Case "CheckConnection"
                result = "true"
            Case "GetInsuranceDataL"
                Dim p = Find(persons, Nothing, CStr(call1.Element("zk")))
                result = If(p Is Nothing, Nothing, CStr(p("lbo")))
            Case Else
                Dim p = Find(persons, CStr(req.Element("lbo")), CStr(req.Element("zk")))
                If p Is Nothing Then
                    result = Nothing
                Else
                    result = (From f In If(call1.Name.LocalName = "GetInsuranceDataFObv", ObvFields, FFields)
                              Let names = f.Split("="c) Where names(0) <> "" AndAlso p(names(1)) IsNot Nothing
                              Select New XElement(names(0), CStr(p(names(1))))).ToArray()
                End If
        End Select
        Dim soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim wrapper As New XElement(XName.Get(call1.Name.LocalName & "Response", Ns))
        If result IsNot Nothing Then wrapper.Add(New XElement("return", result))
        Return New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "s", soap), New XElement(soap + "Body", wrapper)).ToString(SaveOptions.DisableFormatting)
    End Function

    ' The person whose lbo and brojZk match every value given (Nothing if none is given or none matches).
    Private Shared Function Find(ByVal persons As JArray, ByVal lbo As String, ByVal zk As String) As JObject
        If String.IsNullOrEmpty(lbo) AndAlso String.IsNullOrEmpty(zk) Then Return Nothing
        Return persons.OfType(Of JObject)().FirstOrDefault(
            Function(p) (String.IsNullOrEmpty(lbo) OrElse CStr(p("lbo")) = lbo) AndAlso (String.IsNullOrEmpty(zk) OrElse CStr(p("brojZk")) = zk))
    End Function
End Class
