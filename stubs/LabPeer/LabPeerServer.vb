' Stand-in for the lab peer (HL7 2.3.1 over TCP) that 007_TelreNix and 002_HELUPU send ORU^R01 results to.
' Listens on 127.0.0.1 (or the loopback address given), takes each framed message (VT ... FS CR), keeps
' it in a folder as NNNN.hl7 (one segment a line) and answers with an ACK built from the message's MSH:
' "Message accepted" in MSH-15 (accept), plus "Message denied" in MSH-16 (partial), or "Message rejected" (refuse).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class LabPeerServer
    Private Const VT As Char = ChrW(11), FS As Char = ChrW(28), CR As Char = ChrW(13)
    Private ReadOnly m_Folder As String
    Private ReadOnly m_Listener As TcpListener
    Private m_Count As Integer
    Public ReadOnly Property Mode As String

    Public Sub New(port As Integer, folder As String, mode As String, Optional address As IPAddress = Nothing)
        m_Folder = folder
        Me.Mode = LCase(mode)
        If Me.Mode <> "accept" AndAlso Me.Mode <> "partial" AndAlso Me.Mode <> "refuse" Then Throw New ArgumentException("mode: accept, partial or refuse")
        Directory.CreateDirectory(folder)
        m_Count = Directory.GetFiles(folder, "*.hl7").Length
        m_Listener = New TcpListener(If(address, IPAddress.Loopback), port)
    End Sub

    Public Sub Start()
        m_Listener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        m_Listener.Stop()
    End Sub

    Private Sub Listen()
        Do
            Dim client As TcpClient
            Try
                client = m_Listener.AcceptTcpClient()
            Catch
                Exit Do
            End Try
            Try
                Using client
                    Serve(client.GetStream())
                End Using
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        Loop
    End Sub

    ' Reads one frame, keeps it and answers; the sender closes the connection after the answer.
    Private Sub Serve(stream As NetworkStream)
        Dim buf(32000) As Byte, text As New StringBuilder()
        Do
            Dim n = stream.Read(buf, 0, buf.Length)
            If n = 0 Then Return
            text.Append(Encoding.GetEncoding(28591).GetString(buf, 0, n))
            Dim s = text.ToString(), i = s.IndexOf(VT), j = s.IndexOf(FS & CR)
            If i >= 0 AndAlso j > i Then
                Dim msg = s.Substring(i + 1, j - i - 1)
                m_Count += 1
                Dim file = Path.Combine(m_Folder, m_Count.ToString("0000") & ".hl7")
                IO.File.WriteAllText(file, msg.Replace(CR, vbCrLf), Encoding.GetEncoding(28591))
                Dim answer = Acknowledge(msg)
                Console.WriteLine("received " & file & ", answered " & answer.Split(CR)(0))
                Dim b = Encoding.ASCII.GetBytes(VT & answer & FS & CR)
                stream.Write(b, 0, b.Length)
                Return
            End If
        Loop
    End Sub

    Private Function Acknowledge(msg As String) As String
        Dim msh = msg.Split(CR)(0).Split("|"c)
        Dim f = Function(k As Integer) If(msh.Length > k, msh(k), "")
        Dim id = f(9)
        Dim accept = If(Mode = "refuse", "Message rejected", "Message accepted")
        Dim denied = If(Mode = "partial", "Message denied", "")
        Dim code = If(Mode = "accept", "AA", If(Mode = "partial", "AE", "AR"))
        Return "MSH|^~\&|" & f(4) & "|" & f(5) & "|" & f(2) & "|" & f(3) & "|" & Now.ToString("yyyyMMddHHmmss") &
            "||ACK|" & id & "|P|2.3.1|||" & accept & "|" & denied & "|" & CR & "MSA|" & code & "|" & id & CR
    End Function
End Class
