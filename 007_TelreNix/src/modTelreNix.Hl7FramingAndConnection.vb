Imports ADODB

Partial Module modTelreNix

    Public Const SCD As String = "^"
    Public g_StatusRez As STATUSREZ
    Public g_LISMsgID As Long

    ''' <summary>
    ''' Sets the HL7 framing characters: VT starts a message, FS CR ends it, CR ends a segment and
    ''' "|" separates fields; ACK is the acknowledge control character.
    ''' </summary>
    Public Sub InitConst()
        SB = Chr(11)
        EB = Chr(28)
        cR = Chr(13)
        SPIPE = "|"
        ACK = Chr(6)
    End Sub

    ''' <summary>
    ''' Makes the framing characters readable in the log.
    ''' </summary>
    Public Function ReplaceConst(ByVal s As String) As String
        ReplaceConst = Replace(Replace(Replace(s, SB, "<VT>"), EB, "<FS>"), cR, "<CR>")
    End Function

    ''' <summary>
    ''' Display of a transfer; a service has no window to show it in.
    ''' </summary>
    Public Sub ShowTransferUpu(ByVal sIn As String, ByVal sOut As String)
    End Sub

    ''' <summary>
    ''' Per-tick initialisation; nothing beyond the connection opened by the caller is needed.
    ''' </summary>
    Public Sub app_init()
    End Sub

    Public Function OpenConn() As Boolean
        CloseConn()

        On Error Resume Next

        conn = New ADODB.Connection
        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If

        conn.CommandTimeout = 60
        conn.ConnectionTimeout = 60
        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If

        conn.Open("Provider=Sqloledb;Initial Catalog=" & DBName & ";Server=" & SQLServerName & ";" &
                  "Use Procedure for Prepare=0;UID=sa;PWD=" & saPWD)

        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " Greška pri uspostavljanju konekcije na laboratorijsku bazu: " & Err.Number & " - " & Err.Description)
        Else
            WF(g_LogFile, Now & " Uspostavljena konekcija na laboratorijsku bazu: SQLServer=" & SQLServerName & " DBName=" & DBName)
        End If

        On Error GoTo 0

        If conn.State = ObjectStateEnum.adStateOpen Then
            OpenConn = True
            g_bConnOpen = True
        Else
            conn = Nothing
            g_bConnOpen = False
        End If

    End Function

    Public Sub CloseConn()
        On Error Resume Next

        If Not conn Is Nothing Then
            If conn.State <> ObjectStateEnum.adStateClosed Then
                conn.Close()
                If Err.Number <> 0 Then
                    WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
                    Err.Clear()
                End If
            End If
        End If

        On Error GoTo 0
        conn = Nothing
    End Sub

End Module
