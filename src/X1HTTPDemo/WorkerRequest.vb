' Handles one X1 request for the terminal in slot xz, which the caller has already resolved. It
' sorts the request by path, stamps the last-contact time, and then does one of three things. A
' batch saves the transaction. An online punch is passed to Gestione_Timb_Online. A keepalive runs
' a file hand-off that keeps at most one file in flight per terminal. Array_TERM(xz).Waiting and
' FileSent carry that hand-off from one keepalive to the next: one keepalive offers a file's name
' and MD5, and a later one confirms it. Converti_Ingresso reads the same xz field, so it must run
' on the same Worker.
Imports System.Net
Imports System.Text
Imports System.IO

Namespace X1HTTPDemo
Partial Class Worker

    ''' <summary>
    ''' Handles one keepalive, online or batch request of the terminal in slot xz and appends its
    ''' reply lines to reply. False for any other path, for an unknown terminal and for an online
    ''' punch the portal could not check (the terminal keeps it for a later batch).
    ''' </summary>
    Private Function HandleMyRequest(ByVal request As HttpListenerRequest, ByVal reply As StringBuilder) As Boolean
        ' The path must equal a match string exactly. Any other path returns False before the
        ' terminal is looked at, so no folder or LastMsg.txt is touched.
        Select Case request.Url.AbsolutePath
            Case X1HTTPReply.keepalivematchstring
                messagetype = X1MessageType.KeepAlive
            Case X1HTTPReply.onlinematchstring
                messagetype = X1MessageType.Online
            Case X1HTTPReply.batchmatchstring
                messagetype = X1MessageType.Batch
            Case Else
                Return False
        End Select
        ' xz stays 0 when Listening_HTTP found no slot whose Mac_Address equals the mac parameter,
        ' including when the parameter is missing.
        If xz = 0 Then
            WriteToEventLog("Unknown terminal " & request.QueryString(X1HTTPReply.tag_mac), 0, "MyLog")
            Return False
        End If

        Dim Mac As String = Array_TERM(xz).Mac_Address
        Dim Gruppo As String = Array_TERM(xz).Group
        Dim Cartella As String = Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\"
        ' SENT, ERR and LOG are created only together with the terminal folder. LastMsg.txt and
        ' the SENT copies below are written into them.
        If Not Directory.Exists(Cartella) Then
            Directory.CreateDirectory(Cartella)
            Directory.CreateDirectory(Cartella & "SENT\")
            Directory.CreateDirectory(Cartella & "ERR\")
            Directory.CreateDirectory(Cartella & "LOG\")
        End If
        ' Fourteen digits: day, month, four-digit year, hour, minute, second. StartConnection
        ' reads LastMsg.txt back into LAST_MSG at start, so the last contact survives a restart.
        Dim MessaggioWrite As String = DateTime.Now.ToString("ddMMyyyyHHmmss")
        File.WriteAllText(Cartella & "LOG\LastMsg.txt", MessaggioWrite)
        Array_TERM(xz).LAST_MSG = MessaggioWrite

        Dim transaction As String = request.QueryString(X1HTTPReply.tag_trnsc)
        Select Case messagetype
            Case X1MessageType.Batch
                SaveToFile(transaction, Mac, Gruppo, xz)
                If X1HTTPReply.batchreply And X1HTTPReply.ack Then
                    reply.Append(X1HTTPReply.localtrsn & "=" & request.QueryString(X1HTTPReply.localtrsn) & vbCrLf)
                End If
            Case X1MessageType.Online
                ' The third argument is True whenever the query names the gate parameter, even
                ' with an empty value.
                Dim Risposta As String = Gestione_Timb_Online(transaction, False, request.QueryString(X1HTTPReply.tag_gate) IsNot Nothing)
                If Risposta = "FALSE" Then Return False
                reply.Append(Risposta & vbCrLf)
            Case Else
                If Array_TERM(xz).Waiting Then
                    ' The terminal confirms the file it received by its hash; until then it is sent again.
                    Dim Conferma As String = If(request.QueryString(X1HTTPReply.tag_fileok), request.QueryString(X1HTTPReply.tag_commandok))
                    ' The hash is recomputed from the file's current text. A missing confirmation
                    ' or a different hash leaves Waiting True, so the same file is offered again
                    ' further down.
                    If Conferma IsNot Nothing AndAlso request.QueryString(X1HTTPReply.tag_hash) = MD5CalcFile(File.ReadAllText(Array_TERM(xz).FileSent)) Then
                        ' The copy overwrites an earlier file of the same name in SENT. The
                        ' pending file is deleted only after the copy succeeds.
                        File.Copy(Array_TERM(xz).FileSent, Cartella & "SENT\" & Path.GetFileName(Array_TERM(xz).FileSent), True)
                        File.Delete(Array_TERM(xz).FileSent)
                        Array_TERM(xz).Waiting = False
                        Array_TERM(xz).FileSent = ""
                    End If
                End If
                ' New files are prepared only when nothing is pending. The steps run in this order
                ' so that the command.cmd written by Converti_Ana exists before the loop below
                ' looks for it.
                If Not Array_TERM(xz).Waiting Then
                    Copy_File_To_All(Mac, Gruppo)
                    Copy_File_To_Shared(Mac, Gruppo)
                    Gestione_Files_Lock()
                    Dim Utenti As String = RicercaParametriINI(Mac, "INPUT_ANA", Gruppo)
                    If Utenti <> "" AndAlso File.Exists(Cartella & Utenti) Then
                        ' WHITE_LIST "Y" passes an empty string, and anything else passes "Y".
                        ' TERM_NR goes through Val, so a non-numeric value gives 0.
                        Dim Conversione As New Converti_Ana(Cartella & Utenti, Cartella & "command.cmd", CInt(Val(RicercaParametriINI(Mac, "TERM_NR", Gruppo))), IIf(RicercaParametriINI(Mac, "WHITE_LIST", Gruppo) = "Y", "", "Y"), "", "", Cartella & "SENT\" & Utenti)
                        Conversione.Converti_File_Anagrafiche_CMD()
                    End If
                    Converti_Ingresso(Cartella, "INPUT_ALARM", "OUTPUT_ALARM")
                    Converti_Ingresso(Cartella, "INPUT_CAUS", "OUTPUT_CAUS")
                    ' The list order sets priority: relay.cmd, then command.cmd, then the alarm
                    ' and causal outputs. Only the first file that exists is sent. The rest wait
                    ' for later keepalives, after this one is confirmed. Empty INI values are
                    ' skipped.
                    For Each Nome As String In New String() {"relay.cmd", "command.cmd", RicercaParametriINI(Mac, "OUTPUT_ALARM", Gruppo), RicercaParametriINI(Mac, "OUTPUT_CAUS", Gruppo)}
                        If Nome <> "" AndAlso File.Exists(Cartella & Nome) Then
                            Array_TERM(xz).FileSent = Cartella & Nome
                            Array_TERM(xz).Waiting = True
                            Exit For
                        End If
                    Next
                End If
                If Array_TERM(xz).Waiting Then
                    ' Name and hash are sent with the first offer and again with every repeat
                    ' until the terminal confirms.
                    reply.Append(X1HTTPReply.tag_fileok & "=" & Path.GetFileName(Array_TERM(xz).FileSent) & vbCrLf)
                    reply.Append(X1HTTPReply.tag_hash & "=" & MD5CalcFile(File.ReadAllText(Array_TERM(xz).FileSent)) & vbCrLf)
                End If
                If RicercaParametriINI(Mac, "SEND_DATE_HOUR", Gruppo) = "ALWAYS" Then
                    Dim dt_Now As DateTime = DateTime.Now
                    Dim T_Offset As String = RicercaParametriINI(Mac, "OFFSET_HOUR", Gruppo)
                    ' OFFSET_HOUR counts minutes. For example, "-60" turns 00:30 into 23:30, which
                    ' also moves the date line back one day.
                    If T_Offset <> "" Then dt_Now = DateAdd(DateInterval.Minute, CDbl(T_Offset), dt_Now)
                    reply.Append(X1HTTPReply.tag_date & "=" & dt_Now.ToString("yyyyMMdd") & vbCrLf)
                    reply.Append(X1HTTPReply.tag_time & "=" & dt_Now.ToString("HHmmss") & vbCrLf)
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Converts the terminal's alarm or causal input file into its output file, then moves the
    ''' input into SENT.
    ''' </summary>
    Private Sub Converti_Ingresso(ByVal Cartella As String, ByVal Chiave_Input As String, ByVal Chiave_Output As String)
        Dim Mac As String = Array_TERM(xz).Mac_Address
        Dim Ingresso As String = RicercaParametriINI(Mac, Chiave_Input, Array_TERM(xz).Group)
        Dim Uscita As String = RicercaParametriINI(Mac, Chiave_Output, Array_TERM(xz).Group)
        ' Nothing is done when either key is empty or the input file does not exist.
        If Ingresso = "" OrElse Uscita = "" OrElse Not File.Exists(Cartella & Ingresso) Then Exit Sub
        If Chiave_Input = "INPUT_ALARM" Then
            Converti_File_Allarmi(Cartella & Ingresso, Cartella & Uscita, RicercaParametriINI(Mac, "ALL_RELE", Array_TERM(xz).Group), RicercaParametriINI(Mac, "ALL_FEST", Array_TERM(xz).Group))
        Else
            Converti_File_Causali(Cartella & Ingresso, Cartella & Uscita)
        End If
        ' The input moves to SENT only after conversion returns. If conversion throws, the input
        ' stays in place and is tried again on the next keepalive.
        File.Copy(Cartella & Ingresso, Cartella & "SENT\" & Ingresso, True)
        File.Delete(Cartella & Ingresso)
    End Sub

End Class
End Namespace
