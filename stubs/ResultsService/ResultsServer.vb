' Stand-in for the results web service that 008_TorneVo posts to (POST /ords/ekarton/elab/v3/results,
' GET /ords/ekarton/elab/v3/orders). Listens on 127.0.0.1; keeps each accepted result JSON in a folder
' and answers the order status from those files and from a file of order statuses ("orderId;status").
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class ResultsServer
    Private ReadOnly m_Folder As String
    Private ReadOnly m_OrdersFile As String
    Private ReadOnly m_Listener As New HttpListener()

    Public Sub New(folder As String, ordersFile As String, port As Integer)
        m_Folder = folder
        m_OrdersFile = ordersFile
        Directory.CreateDirectory(folder)
        m_Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        m_Listener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
    End Sub

    Private Sub Listen()
        Do While m_Listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = m_Listener.GetContext()
            Catch
                Exit Do
            End Try
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
                Reply(ctx, 500, New JObject(New JProperty("message", ex.Message)))
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim urlPath = req.Url.AbsolutePath.TrimEnd("/"c)
        If req.HttpMethod = "POST" AndAlso urlPath.EndsWith("/ords/ekarton/elab/v3/results") Then
            Dim body As String
            Using sr As New StreamReader(req.InputStream, Encoding.UTF8)
                body = sr.ReadToEnd()
            End Using
            Console.WriteLine("POST results: " & body)
            Dim doc As JObject
            Try
                doc = JObject.Parse(body)
            Catch ex As Exception
                Reply(ctx, 400, Msg("Neispravan JSON: " & ex.Message)) : Return
            End Try
            Dim orderId = If(doc("orderId") Is Nothing, "", doc("orderId").ToString())
            If orderId = "" OrElse TypeOf doc("results") IsNot JArray Then
                Reply(ctx, 400, Msg("Nedostaje orderId ili results")) : Return
            End If
            Select Case OrderStatus(orderId)
                Case ""
                    Reply(ctx, 404, Msg("Nalog " & orderId & " nije pronađen"))
                Case "R"
                    Reply(ctx, 409, Msg("Nalog " & orderId & " već ima rezultate"))
                Case Else
                    File.WriteAllText(Path.Combine(m_Folder, FileKey(orderId) & "_" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & ".json"), body, New UTF8Encoding(False))
                    Reply(ctx, 200, Msg("Uspješno upisani rezultati naloga " & orderId))
            End Select
        ElseIf req.HttpMethod = "GET" AndAlso urlPath.EndsWith("/ords/ekarton/elab/v3/orders") Then
            Dim orderId = If(req.QueryString("p_order_id"), "")
            Console.WriteLine("GET orders: " & req.Url.Query)
            Dim items As New JArray()
            Dim status = OrderStatus(orderId)
            If orderId <> "" AndAlso status <> "" Then
                items.Add(New JObject(New JProperty("order_id", orderId), New JProperty("status", status)))
            End If
            Reply(ctx, 200, New JObject(New JProperty("items", items)))
        Else
            Reply(ctx, 404, Msg("Nepoznata putanja " & urlPath))
        End If
    End Sub

    ' "R" once a result for the order has been accepted, else the status the orders file gives, else "".
    Private Function OrderStatus(orderId As String) As String
        If Directory.GetFiles(m_Folder, FileKey(orderId) & "_*.json").Length > 0 Then Return "R"
        If m_OrdersFile <> "" AndAlso File.Exists(m_OrdersFile) Then
            For Each line In File.ReadAllLines(m_OrdersFile)
                Dim parts = line.Split(";"c)
                If parts.Length >= 2 AndAlso Not line.StartsWith("#") AndAlso parts(0).Trim() = orderId Then Return parts(1).Trim().ToUpperInvariant()
            Next
        End If
        Return ""
    End Function

    Private Shared Function FileKey(orderId As String) As String
        For Each c In Path.GetInvalidFileNameChars().Concat({"*"c, "?"c})
            orderId = orderId.Replace(c, "_"c)
        Next
        Return orderId
    End Function

    Private Shared Function Msg(text As String) As JObject
        Return New JObject(New JProperty("message", text))
    End Function

    Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, json As JObject)
        Dim bytes = Encoding.UTF8.GetBytes(json.ToString(Newtonsoft.Json.Formatting.None))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Class
