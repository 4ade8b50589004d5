' Stand-in for the electronic referral web service that 003_MedicUPU and 006_IZISUPU download from.
' An HTTP server on 127.0.0.1 that computes its answers from a folder of referral JSON files a person
' gives (one referral per *.json file, in the flat shape 003 reads; order = file name) and a file of
' deleted referral ids (one external_id per line). The folder and file are read again on every request,
' and every request is logged to standard output.
'   003: Basic auth against the user and password given at start (401 otherwise; none given: no check);
'        any path: {"total_rows":N,"offset":0,"rows":[...]} with the last `limit` referrals, each row
'        {"id":<file name>,"key":<n>,"value":[<referral>]}; limit=0 gives the count only;
'        a path containing "obrisan": the same envelope over the deleted ids, value {"WebMedicID":"<id>"}.
'   006: a query with p_from (no auth): p_to empty lists the keys >= p_from, {"items":[{"key":1},...]};
'        a path containing "obrisan" lists the deleted ids in the range, {"items":[{"WebMedicID":"<id>","key":1},...]};
'        p_from=i&p_to=j gives {"items":[{"LabUputnice":{"LabUputnica":{...,"value":{"patient":{...}}}},"key":i},...]}
'        with patient moved under value and ordered_tests joined with ",".
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module Program
    Public Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: ReferralService <port> <referral folder> [<deleted-ids file>|-] [<user> <password>]")
            Environment.Exit(2)
        End If
        Dim srv As New ReferralServer(CInt(args(0)), args(1), If(args.Length > 2 AndAlso args(2) <> "-", args(2), ""),
                                     If(args.Length > 3, args(3), ""), If(args.Length > 4, args(4), ""))
        srv.Start()
        Console.WriteLine(Now.ToString("s") & " listening on http://127.0.0.1:" & args(0) & "/ folder " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Public Class ReferralServer
    Private ReadOnly mListener As New HttpListener()
    Private ReadOnly mFolder As String, mDeletedFile As String, mAuth As String

    Public Sub New(ByVal port As Integer, ByVal folder As String, ByVal deletedFile As String, ByVal user As String, ByVal password As String)
        mFolder = folder
        mDeletedFile = deletedFile
        mAuth = If(user & password = "", "", "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(user & ":" & password)))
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
            Dim status As Integer = 200, body As String
            Try
                body = Answer(ctx.Request, status)
            Catch ex As Exception
                status = 500
                body = ex.Message
            End Try
            Console.WriteLine(Now.ToString("s") & " " & ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " -> " & status & " " & body.Length & " chars")
            Dim bytes() As Byte = New UTF8Encoding(False).GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.KeepAlive = False
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal req As HttpListenerRequest, ByRef status As Integer) As String
        Dim q = req.QueryString
        Dim files = Directory.GetFiles(mFolder, "*.json").OrderBy(Function(x) Path.GetFileName(x), StringComparer.Ordinal).ToList()
        Dim referrals As List(Of JObject) = files.Select(Function(f) JObject.Parse(File.ReadAllText(f))).ToList()
        If q("p_from") IsNot Nothing Then Return Answer006(req.Url.AbsolutePath, referrals, Val(q("p_from")), q("p_to"))

        If mAuth <> "" AndAlso req.Headers("Authorization") <> mAuth Then
            status = 401
            Return "{""error"":""unauthorized""}"
        End If
        Dim ids As New List(Of String), values As New List(Of JToken)
        If req.Url.AbsolutePath.IndexOf("obrisan", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim lines = If(mDeletedFile = "" OrElse Not File.Exists(mDeletedFile), New String() {}, File.ReadAllLines(mDeletedFile))
            ids = lines.Select(Function(x) x.Trim()).Where(Function(x) x <> "").ToList()
            values.AddRange(ids.Select(Function(id) New JObject(New JProperty("WebMedicID", id))))
        Else
            ids = files.Select(Function(f) Path.GetFileName(f)).ToList()
            values.AddRange(referrals.Select(Function(r) New JArray(r)))
        End If
        Dim limit As Integer = If(q("limit") Is Nothing, values.Count, Math.Min(CInt(Val(q("limit"))), values.Count))
        Dim rows As New JArray()
        For i = values.Count - limit To values.Count - 1
            rows.Add(New JObject(New JProperty("id", ids(i)), New JProperty("key", i + 1), New JProperty("value", values(i))))
        Next
        Return New JObject(New JProperty("total_rows", values.Count), New JProperty("offset", values.Count - limit), New JProperty("rows", rows)).ToString(Formatting.None)
    End Function

    ' 006: keys are the 1-based file order; the listing keeps "key" last and compact, as 006 reads it as text.
    ' A path containing "obrisan" lists the deleted ids in the key range: {"items":[{"WebMedicID":"<id>","key":n},...]}.
    Private Function Answer006(ByVal urlPath As String, ByVal referrals As List(Of JObject), ByVal pFrom As Double, ByVal pTo As String) As String
        Dim items As New JArray()
        If urlPath.IndexOf("obrisan", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim ids = If(mDeletedFile = "" OrElse Not File.Exists(mDeletedFile), New String() {}, File.ReadAllLines(mDeletedFile)).Select(Function(x) x.Trim()).Where(Function(x) x <> "").ToList()
            For k = Math.Max(1, CInt(pFrom)) To If(String.IsNullOrEmpty(pTo), ids.Count, Math.Min(CInt(Val(pTo)), ids.Count))
                items.Add(New JObject(New JProperty("WebMedicID", ids(k - 1)), New JProperty("key", k)))
            Next
            Return New JObject(New JProperty("items", items)).ToString(Formatting.None)
        End If
        For k = Math.Max(1, CInt(pFrom)) To If(String.IsNullOrEmpty(pTo), referrals.Count, Math.Min(CInt(Val(pTo)), referrals.Count))
            If String.IsNullOrEmpty(pTo) Then
                items.Add(New JObject(New JProperty("key", k)))
            Else
                Dim l As JObject = CType(referrals(k - 1).DeepClone(), JObject)
                Dim patient = l("patient")
                l.Remove("patient")
                If l("ordered_tests") IsNot Nothing AndAlso l("ordered_tests").Type = JTokenType.Array Then
                    l("ordered_tests") = String.Join(",", l("ordered_tests").Select(Function(x) CStr(x)))
                End If
                l.Add("value", New JObject(New JProperty("patient", patient)))
                items.Add(New JObject(New JProperty("LabUputnice", New JObject(New JProperty("LabUputnica", l))), New JProperty("key", k)))
            End If
        Next
        Return New JObject(New JProperty("items", items)).ToString(Formatting.None)
    End Function
End Class
