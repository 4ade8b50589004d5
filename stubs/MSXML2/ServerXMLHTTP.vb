' Stand-in for the COM class MSXML2.ServerXMLHTTP.6.0 (Microsoft XML Core Services), which
' CreateObject finds by its ProgId in a DLL of the program's folder. Only the members that
' 005_RFZO and 008_TorneVo call, over HttpWebRequest; the request is always synchronous.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

<ProgId("MSXML2.ServerXMLHTTP.6.0")>
Public Class ServerXMLHTTP60
    Private m_Request As HttpWebRequest
    Private m_ClientCert As String = ""
    Private m_Status As Integer
    Private m_ResponseText As String = ""

    Public Sub open(bstrMethod As String, bstrUrl As String, Optional varAsync As Object = False)
        m_Request = CType(WebRequest.Create(bstrUrl), HttpWebRequest)
        m_Request.Method = bstrMethod
        ' ServerXMLHTTP's default timeouts: 60 s to connect, 30 s to send and to receive.
        m_Request.Timeout = 60000
        m_Request.ReadWriteTimeout = 30000
        m_Status = 0
        m_ResponseText = ""
    End Sub

    Public Sub setRequestHeader(bstrHeader As String, bstrValue As String)
        If String.Equals(bstrHeader, "Content-Type", StringComparison.OrdinalIgnoreCase) Then
            m_Request.ContentType = bstrValue
        Else
            m_Request.Headers(bstrHeader) = bstrValue
        End If
    End Sub

    ' Option 3 (SXH_OPTION_SELECT_CLIENT_SSL_CERT): "LOCATION\Store name\Subject" of a client certificate.
    Public Sub setOption(lOption As Integer, varValue As Object)
        ' Every option other than 3 is silently ignored here, whereas ServerXMLHTTP applies its
        ' other options too, such as the server certificate error flags.
        If lOption = 3 Then m_ClientCert = CStr(varValue)
    End Sub

    Public Sub send(Optional varBody As Object = Nothing)
        Dim sBody As String = If(varBody Is Nothing, "", CStr(varBody))
        AddClientCertificate()
        If m_Request.Method <> "GET" Then
            If m_Request.ContentType Is Nothing Then m_Request.ContentType = "text/plain; charset=UTF-8"
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(sBody)
            m_Request.ContentLength = bytes.Length
            Try
                Using s As Stream = m_Request.GetRequestStream()
                    s.Write(bytes, 0, bytes.Length)
                End Using
            Catch ex As WebException
                Throw AsComError(ex)
            End Try
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(m_Request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        Catch ex As WebException
            Throw AsComError(ex)
        End Try
        Using resp
            m_Status = CInt(resp.StatusCode)
            Dim enc As Encoding = Encoding.UTF8
            If resp.CharacterSet <> "" Then
                Try
                    enc = Encoding.GetEncoding(resp.CharacterSet)
                Catch ex As ArgumentException
                End Try
            End If
            Using r As New StreamReader(resp.GetResponseStream(), enc)
                m_ResponseText = r.ReadToEnd()
            End Using
        End Using
    End Sub

    Public ReadOnly Property Status As Integer
        Get
            Return m_Status
        End Get
    End Property

    Public ReadOnly Property responseText As String
        Get
            Return m_ResponseText
        End Get
    End Property

    ' Transport failures come back as WinHTTP's HRESULTs, as ServerXMLHTTP raises them.
    Private Function AsComError(ex As WebException) As COMException
        ' Every non-timeout failure, an unresolved host name included, gets this one HRESULT,
        ' where ServerXMLHTTP raises a distinct WinHTTP code per cause.
        Return New COMException(ex.Message, If(ex.Status = WebExceptionStatus.Timeout, &H80072EE2, &H80072EFD))
    End Function

    Private Sub AddClientCertificate()
        Dim parts() As String = m_ClientCert.Split("\"c)
        If parts.Length <> 3 Then Exit Sub
        Dim store As New X509Store(If(parts(1) = "Other People", "AddressBook", parts(1)),
                                   If(parts(0).ToUpperInvariant() = "LOCAL_MACHINE", StoreLocation.LocalMachine, StoreLocation.CurrentUser))
        store.Open(OpenFlags.ReadOnly)
        For Each c As X509Certificate2 In store.Certificates.Find(X509FindType.FindBySubjectName, parts(2), False)
            m_Request.ClientCertificates.Add(c)
        Next
        store.Close()
    End Sub
End Class
