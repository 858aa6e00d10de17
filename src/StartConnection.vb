Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Partial Public Class ZGATE

    ''' <summary>
    ''' Loads the terminals of the INI with what OnStop saved, starts the INI timer, then sets the
    ''' alert mails, the GONG polling, the E-Link listener (porta.txt) and the X1 listener
    ''' (port.txt) going, each on a thread of its own.
    ''' </summary>
    Private Sub StartConnection()
        Dim strPath As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)
        listener = New HttpListener
        Try
            ' Slot 0 is never a terminal; each INI section whose header holds ":" gets a slot.
            ReDim Array_TERM(0)
            Array_TERM(0).Mac_Address = ""
            For Each Riga As String In File.ReadAllText(strPath & "\" & APP_NAME & ".ini").Split(Chr(13))
                If Riga.Trim.StartsWith("[") And Riga.Trim.EndsWith("]") And Riga.Trim.Contains(":") Then
                    ReDim Preserve Array_TERM(Array_TERM.Count)
                    Array_TERM(Array_TERM.Count - 1).Mac_Address = Mid(Riga.Trim, 2, Riga.Trim.Length - 2)
                    Carica_ini_Parametri(Array_TERM(Array_TERM.Count - 1).Lista_Parametri)
                End If
            Next
            Carica_File_Ini()
            For i As Integer = 1 To Array_TERM.Count - 1
                Array_TERM(i).Tipo = RicercaParametriINI(Array_TERM(i).Mac_Address, "TYPE", Array_TERM(i).Group)
                Array_TERM(i).LastBadge_OK = GetINIString("LASTBADGE", "", Array_TERM(i).Mac_Address)
                Array_TERM(i).Gate_Status = GetINIString("GATE_STATUS", "", Array_TERM(i).Mac_Address)
                If File.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\LastMsg.txt") Then
                    Array_TERM(i).LAST_MSG = File.ReadAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\LastMsg.txt").Trim
                End If
                Array_TERM(i).GNG_LASTRUN = Now
            Next
            SSL_DISABLED = GetINIString("SSL_DISABLED", "", "GLOBAL")
            AZI_GNG_ANA = GetINIString("AZI_GNG_ANA", "", "GLOBAL")

            ' The first check loads format.dat and switches the timer on.
            Check_Ini = New Timers.Timer(5000)
            AddHandler Check_Ini.Elapsed, AddressOf Check_Refresh_Ini
            Check_Refresh_Ini()

            For i As Integer = 1 To Array_TERM.Count - 1
                If RicercaParametriINI(Array_TERM(i).Mac_Address, "EMAIL_ENABLED", Array_TERM(i).Group) = "Y" Then
                    Array_TERM(i).Thread = True
                    Avvia(AddressOf New CheckEmail(i).Verifica_Terminale)
                End If
            Next

            If File.Exists(strPath & "\cmdgong.prm") Then
                PRM_Running = True
                bInviaRicevi_GNG = True
                Dim Gong As New GONG(CInt(Val(GetINIString("GNG_KEEP_ALIVE_INTERVAL", "1", "GLOBAL"))))
                ' Polling starts once the terminals of cmdgong.prm are registered.
                Dim Lettura_PRM As Thread = Avvia(AddressOf Gong.CheckPRM)
                Avvia(Sub()
                          Lettura_PRM.Join()
                          Gong.InviaRicevi()
                      End Sub)
            End If

            If File.Exists(strPath & "\porta.txt") Then
                TCP_PORT = File.ReadAllText(strPath & "\porta.txt").Trim
                listener_TCP = New TcpListener(IPAddress.Any, CInt(TCP_PORT))
                listener_TCP.Start()
                Stop_Elink = False
                Avvia(AddressOf New E_Link(listener_TCP, TCP_PORT).Listening)
                WriteToEventLog("Start Tcp Listening on port " & TCP_PORT, 0, strPath & "\Log_ELINK.txt")
            End If

            If File.Exists(strPath & "\port.txt") Then
                listener.Prefixes.Add("http://*:" & File.ReadAllText(strPath & "\port.txt").Trim & "/")
                listener.Start()
                Avvia(AddressOf Listening_HTTP)
                WriteToEventLog("Start Listening.", 0, "MyLog")
            End If
        Catch ex As Exception
            WriteToEventLog("StartConnection " & ex.ToString, 0, "MyLog")
        End Try
    End Sub

    ''' <summary>
    ''' Hands each X1 request to a Worker on a thread of its own, with the slot of the terminal
    ''' named by its mac parameter (0 when none is).
    ''' </summary>
    Private Sub Listening_HTTP()
        Try
            While listener.IsListening
                Dim context As HttpListenerContext = listener.GetContext()
                Dim mac As String = context.Request.QueryString(X1HTTPReply.tag_mac)
                Dim index As Integer = 0
                For i As Integer = 1 To Array_TERM.Count - 1
                    If mac <> "" And Array_TERM(i).Mac_Address = mac Then index = i
                Next
                Avvia(AddressOf New X1HTTPDemo.Worker(context, httpreply, index).ProcessRequest)
            End While
        Catch ex As Exception
            If listener.IsListening Then WriteToEventLog("Listening " & ex.Message, 0, "MyLog")
        End Try
    End Sub

    ''' <summary>
    ''' Starts work on a background thread, which does not keep the service alive once it stops.
    ''' </summary>
    Private Shared Function Avvia(ByVal Lavoro As ThreadStart) As Thread
        Dim Filo As New Thread(Lavoro)
        Filo.IsBackground = True
        Filo.Start()
        Return Filo
    End Function

End Class
