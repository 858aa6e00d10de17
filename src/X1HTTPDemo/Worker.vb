' Handles one HTTP request from a terminal and writes the reply. It also holds helpers that
' convert alarm and causal files, move shared files between terminals and run online badge checks
' against a SOAP web service. A Worker is built per request with the listener context and an index
' xz into the shared Array_TERM table. ProcessRequest logs the call, lets HandleMyRequest fill the
' reply text, and on keepalive requests may append a pending file. Per-terminal state such as
' Waiting, FileSent, GawOffline and LastBadge_OK lives in Array_TERM at xz, and every setting is
' read through RicercaParametriINI keyed by that terminal's MAC address and group.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Linq
Imports System.ServiceProcess
Imports System.Threading

Namespace X1HTTPDemo
Partial Class Worker

    Private context As HttpListenerContext
    ''' <summary>
    ''' The instance created here is replaced by the constructor argument, and closesocket and
    ''' delayreply are read below as shared members of X1HTTPReply rather than through this field.
    ''' </summary>
    Private httpoptions As New X1HTTPReply
    ''' <summary>
    ''' Index into Array_TERM for the terminal this request belongs to; every per-terminal read and
    ''' write in the class uses it, so it must be a valid index before any method runs.
    ''' </summary>
    Private xz As Integer
    Private messagetype As X1MessageType

    Public Sub New(context As HttpListenerContext, replyoptions As X1HTTPReply, Index As Integer)
        Me.context = context
        Me.httpoptions = replyoptions
        xz = Index
    End Sub

    ''' <summary>
    ''' Replaces the literal four-character text backslash-r-backslash-n (VB strings have no
    ''' escapes) with a real CRLF, so "A\r\nB" becomes two lines.
    ''' </summary>
    Private Function ConvertCrLf(message As String) As String
        Return message.Replace("\r\n", vbCrLf)
    End Function

    ''' <summary>
    ''' Every path ends in one of three ways: a 404, a body written and closed, or, when
    ''' HandleMyRequest declines and closesocket is off, no reply at all. Any exception aborts the
    ''' connection.
    ''' </summary>
    Public Sub ProcessRequest()
        Dim errorMessage As String = ""

        Try

            Dim m As String = context.Request.HttpMethod + " " + context.Request.Url.ToString()

            WriteToEventLog(m, 1, "MyLog")
            Dim response As HttpListenerResponse

            ' Browser icon requests get an empty 404 and never reach HandleMyRequest, so they do
            ' not touch terminal state.
            If context.Request.RawUrl = "/favicon.ico" Then
                response = context.Response
                response.ContentType = "text/plain"
                response.StatusCode = HttpStatusCode.NotFound
                response.Close()

                WriteToEventLog("Not Found", 1, "MyLog")

            Else

                ' The reply always starts with the APP_NAME line, and HandleMyRequest appends the
                ' rest to the same builder.
                Dim reply As New StringBuilder()
                reply.Append(APP_NAME + vbCrLf)


                Dim requestStatus As Boolean = HandleMyRequest(context.Request, reply)

                ' On a false result the response is closed with 404 only when closesocket is set.
                ' Otherwise nothing is written and the response is left open.
                If Not requestStatus Then
                    If X1HTTPReply.closesocket Then
                        context.Response.StatusCode = HttpStatusCode.NotFound
                        response = context.Response
                        response.ContentType = "text/plain"
                        response.Close()
                        WriteToEventLog("Not Found", 1, "MyLog")
                    Else
                        WriteToEventLog("Request ignored", 1, "MyLog")
                    End If

                Else
                    ' Encoding.Default uses the system ANSI code page, so bytes.Length is a byte
                    ' count and can differ from the character count of the reply.
                    Dim bytes = System.Text.Encoding.Default.GetBytes(reply.ToString())
                    Dim bytes2 As Byte()

                    Dim b_keepalive As Boolean = False
                    ' A keepalive carries the pending file only while the terminal is marked
                    ' Waiting and FileSent names a file, and only when the URL contains
                    ' "/keepalive?".
                    If Array_TERM(xz).Waiting = True And Array_TERM(xz).FileSent <> "" Then
                        b_keepalive = True
                    End If

                    If b_keepalive = True AndAlso context.Request.RawUrl.Contains("/keepalive?") Then
                        Dim fs As FileStream = New FileStream(Array_TERM(xz).FileSent, FileMode.Open, FileAccess.Read)
                        Dim r As BinaryReader = New BinaryReader(fs)
                        Dim filelength As Long = bytes.Length + fs.Length
                        ' The buffer holds the reply text followed by the whole file, for example
                        ' 30 reply bytes plus a 100-byte file gives 130 bytes with the file
                        ' starting at index 30.
                        bytes2 = New Byte(filelength - 1) {}

                        Dim t = 0
                        For j = 0 To bytes.Length - 1
                            bytes2.SetValue(bytes(t), t)
                            t += 1
                        Next

                        ' The Finally releases the file handle even if a read fails, so the next
                        ' keepalive can open the same file again.
                        Try
                            For i = 0 To fs.Length - 1
                                bytes2(t) = r.ReadByte()
                                t += 1
                            Next
                        Finally
                            r.Close()
                            fs.Close()
                        End Try
                    Else
                        bytes2 = New Byte(bytes.Length - 1) {}
                        For i = 0 To bytes.Length - 1
                            bytes2.SetValue(bytes(i), i)
                        Next
                    End If


                    response = context.Response
                    response.ContentType = "text/plain"
                    ' The length is fixed before the first write because HttpListener sends
                    ' headers once body data starts flowing.
                    response.ContentLength64 = bytes2.Length

                    ' The reply is written in 10-byte chunks with a one-second pause after each,
                    ' for example 25 bytes go out as two chunks over two seconds followed by the
                    ' last 5 bytes.
                    If X1HTTPReply.delayreply Then
                        Dim offset As Integer
                        Const pkLength As Integer = 10 ' senza dilatare i tempi, la lunghezza potrebbe essere sufficientemente grande per ottenere un messaggio urgente, ad es. allarme su dispositivo molto più veloce

                        ' Fast part
                        offset = 0
                        While offset < bytes2.Length AndAlso offset + pkLength <= bytes2.Length
                            response.OutputStream.Write(bytes2, offset, pkLength)
                            ' Delay part will simulate a slower network
                            Thread.Sleep(1000)
                            offset += pkLength
                        End While

                        ' Remaining characters to send, the last part
                        offset = bytes2.Length Mod pkLength
                        ' The remainder is written from the end of the buffer: with 25 bytes, 25
                        ' Mod 10 = 5 bytes from offset 20. With 30 bytes the remainder is 0, and
                        ' the loop has already sent everything.
                        If offset <> 0 Then
                            response.OutputStream.Write(bytes2, bytes2.Length - offset, offset)
                        End If

                    Else
                        response.OutputStream.Write(bytes2, 0, bytes2.Length)
                    End If

                    ' Closing the output stream completes the body. The response itself is closed
                    ' only when closesocket is set.
                    response.OutputStream.Close()

                    ' Replace changes the StringBuilder in place. That is harmless here because
                    ' the bytes were already taken from it.
                    WriteToEventLog("Reply: " + reply.Replace(vbCrLf, " ").ToString(), 1, "MyLog")

                    If X1HTTPReply.closesocket Then response.Close()

                    ' Runs only after a reply has been sent, never on the 404 or ignored paths.
                    Verifica_Backup_ini()

                End If

            End If

        Catch ex As Exception
            ' The log entry names the terminal by its MAC address so failures can be matched to a
            ' device.
            WriteToEventLog("Error: " + ex.Message & " - " & ZGATE.Array_TERM(xz).Mac_Address, 0, "MyLog")
            ' The client is not left waiting for a reply that will not come.
            context.Response.Abort()
        End Try

    End Sub

    ''' <summary>
    ''' Random.Next excludes its upper bound, so the result is 33 to 58, turned into a string by
    ''' implicit conversion. A new generator per call is seeded from the clock, so rapid calls can
    ''' repeat values.
    ''' </summary>
    Private Function genera_Random() As String

        Dim generator As New Random()
        Dim maxValue As Integer
        Dim minValue As Integer
        minValue = 33
        maxValue = 59
        Return generator.Next(minValue, maxValue)
    End Function

    ''' <summary>
    ''' Rewrites an alarm schedule file line by line into comma-separated records and skips "#"
    ''' comments and blank lines. An empty Rele becomes relay "1" and an empty Festivi becomes "0".
    ''' The whole output file is replaced at the end.
    ''' </summary>
    Public Shared Sub Converti_File_Allarmi(Input As String, output As String, Rele As String, Festivi As String)

        Dim coppia() As String

        Dim s() As String = File.ReadAllLines(Input)
        Dim temp As String = ""
        Dim Righe As String = ""

        For i As Integer = 0 To (s.Count() - 1)

            If (Left(s(i), 1) <> "#") And (Trim(s(i)) <> "") Then
                temp = ""
                ' T-CONF lines are space-separated. The first field is dropped, the time loses its
                ' colons, and the day flags change N to 0 and S to 1 inside the fourth field.
                If TERM_MODEL = "T-CONF" Then

                    If s(i).Contains(" ") Then
                        coppia = s(i).Split(" ")
                        For j = 0 To (coppia.Count() - 1)

                            If j > 0 Then
                                coppia(j) = Trim(coppia(j))
                                If j = 1 Then
                                    temp = Replace(coppia(j), ":", "") & "," & IIf(Rele = "", "1", Rele) & ","
                                ElseIf j = 2 Then
                                    temp &= coppia(j) & ","
                                ElseIf j = 3 Then
                                    temp &= Replace(Replace(coppia(j), "N", "0"), "S", "1")

                                End If
                            End If

                        Next
                        temp &= ""
                    End If
                Else
                    ' For other models, with fields "A,08:30,1,SI,NO,SI,SI,SI,NO,NO" and no relay
                    ' or holiday given, the output is "0830,1,1,10111000". Every field after the
                    ' third becomes one digit: 0 for exactly "NO", 1 for anything else.
                    If s(i).Contains(",") Then
                        coppia = s(i).Split(",")
                        For j = 0 To (coppia.Count() - 1)
                            If j > 0 Then
                                coppia(j) = Trim(coppia(j))
                                If j = 1 Then
                                    temp = Replace(coppia(j), ":", "") & "," & IIf(Rele = "", "1", Rele) & ","
                                ElseIf j = 2 Then
                                    temp &= coppia(j) & ","
                                ElseIf j > 2 Then
                                    temp &= IIf(coppia(j) = "NO", "0", "1")
                                End If
                            End If
                        Next
                        ' on-code per aggiungere la colonna festivi
                        temp &= IIf(Festivi = "", "0", Festivi)

                    ElseIf Len(s(i)) = 16 Then
                        ' array per messaggi di controllo accessi

                        'FESTIVI (1 carattere) e DOMENICA LUNEDI MARTEDI MERCOLEDI GIOVEDI VENERDI SABATO
                        'ORARI 4 (HHMM) + 1 (1 o 2 dipendente se HHMM riferito alla fascia 1 o 2) + 2 (DD) + 9 Giorni settimana[e festivi] (00...00) 01d/lun/mar/erc/gio/ven/sab/dom/fes

                        coppia = {Left(s(i), 4), ",", Mid(s(i), 5, 1), ",", Mid(s(i), 6, 2)}
                        ' A 16-character line is laid out as HHMM, a band digit, two characters,
                        ' one unused character, then eight X/other day marks. "0800105 X X X X "
                        ' gives "0800,1,05" followed by "10101010".
                        temp = String.Concat(coppia)
                        For z = 9 To 16
                            If Mid(s(i), z, 1) = "X" Then
                                temp &= "1"
                            Else
                                temp &= "0"
                            End If
                        Next

                    End If
                End If
                ' A record is kept only if, with commas removed, its last eight characters are not
                ' all zero, so schedules with no active day are dropped.
                If temp <> "" And Right(Replace(temp, ",", ""), 8) <> "00000000" Then
                    Righe &= temp & vbCrLf
                End If
            End If

        Next
        File.WriteAllText(output, Righe)

    End Sub

    ''' <summary>
    ''' Keeps lines whose first character is a digit, takes the first two characters as the code and
    ''' the trimmed rest as the text, so "12 Ferie" becomes "12,Ferie". Lines with empty text are
    ''' skipped. The output file is overwritten.
    ''' </summary>
    Public Shared Sub Converti_File_Causali(Input As String, output As String)

        Dim s() As String = File.ReadAllLines(Input)
        Dim temp As String = ""

        For i As Integer = 0 To (s.Count() - 1)

            If IsNumeric(Left(s(i), 1)) Then
                If Trim(Mid(s(i), 3, Len(s(i)) - 2)) <> "" Then
                    temp &= Left(s(i), 2) & "," & Trim(Mid(s(i), 3, Len(s(i)) - 2)) & vbCrLf
                End If
            End If
        Next
        File.WriteAllText(output, temp)

    End Sub

    ''' <summary>
    ''' Copies known shared files from the shared folder into the folder of every terminal that uses
    ''' the same folder with SHARED_AUTO "Y", then deletes each file that all its writes accepted.
    ''' Only an explicit "N" stops the current terminal.
    ''' </summary>
    Private Sub Copy_File_To_Shared(Current_Mac As String, current_group As String)

        If RicercaParametriINI(Current_Mac, "SHARED_AUTO", current_group) = "N" Then Exit Sub

        Dim Cartella_Condivisa As String = RicercaParametriINI(Current_Mac, "SHARED_PATH", current_group)
        If Cartella_Condivisa = "" Then Exit Sub
        If Not Directory.Exists(Cartella_Condivisa) Then Exit Sub

        ' Set only after the early exits, so from here each failing call just sets Err, which the
        ' loop checks for each terminal.
        On Error Resume Next

        Dim Utenti_Condivisi As String = RicercaParametriINI(Current_Mac, "SHARED_USERS", current_group)
        Dim Utenti_E130 As String = RicercaParametriINI(Current_Mac, "INPUT_ANA", current_group)
        Dim Allarmi_Condivisi As String = RicercaParametriINI(Current_Mac, "SHARED_ALARMS", current_group)
        Dim Allarmi_E130 As String = RicercaParametriINI(Current_Mac, "INPUT_ALARM", current_group)
        Dim Causali_Condivisi As String = RicercaParametriINI(Current_Mac, "SHARED_CAUS", current_group)
        Dim Causali_E130 As String = RicercaParametriINI(Current_Mac, "INPUT_CAUS", current_group)

        Dim DirLocale As New DirectoryInfo(Cartella_Condivisa)
        For Each File_Locale As FileInfo In DirLocale.GetFiles
            Dim Scrittura_Fallita As Boolean = False
            ' utenti
            For y As Integer = 1 To Array_TERM.Count - 1
                If Cartella_Condivisa = RicercaParametriINI(Array_TERM(y).Mac_Address, "SHARED_PATH", Array_TERM(y).Group) And _
               RicercaParametriINI(Array_TERM(y).Mac_Address, "SHARED_AUTO", Array_TERM(y).Group) = "Y" Then
                    If Path.GetFileName(File_Locale.FullName) = Utenti_Condivisi Or _
                                  Path.GetFileName(File_Locale.FullName) = Utenti_E130 Then
                        ' The target file name comes from the current terminal's INPUT_ANA
                        ' setting, not from terminal y's own settings. The same holds for alarms
                        ' and causals below.
                        File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\" & Utenti_E130, File.ReadAllText(File_Locale.FullName))
                    End If
                    If Path.GetFileName(File_Locale.FullName) = Allarmi_Condivisi Or _
                                   Path.GetFileName(File_Locale.FullName) = Allarmi_E130 Then
                        File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\" & Allarmi_E130, File.ReadAllText(File_Locale.FullName))
                    End If
                    If Path.GetFileName(File_Locale.FullName) = Causali_Condivisi Or _
                                   Path.GetFileName(File_Locale.FullName) = Causali_E130 Then
                        File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\" & Causali_E130, File.ReadAllText(File_Locale.FullName))
                    End If
                End If
                ' A terminal whose folder does not exist yet is passed over; any other failed write
                ' keeps the shared file for the next keepalive.
                If Err.Number <> 0 And Not TypeOf Err.GetException() Is DirectoryNotFoundException Then Scrittura_Fallita = True
                Err.Clear()
            Next

            ' cancello il file
            If Not Scrittura_Fallita And (Path.GetFileName(File_Locale.FullName) = Utenti_Condivisi Or _
                     Path.GetFileName(File_Locale.FullName) = Utenti_E130 Or _
                      Path.GetFileName(File_Locale.FullName) = Allarmi_Condivisi Or _
                      Path.GetFileName(File_Locale.FullName) = Allarmi_E130 Or _
                       Path.GetFileName(File_Locale.FullName) = Causali_Condivisi Or _
                       Path.GetFileName(File_Locale.FullName) = Causali_E130) Then
                File_Locale.Delete()
            End If
        Next

    End Sub

    ''' <summary>
    ''' While TMB.LOK is absent from the shared folder, each "*.$$$" spool file is appended to its
    ''' base file and then deleted. An empty SHARED_PATH does nothing.
    ''' </summary>
    Private Sub Gestione_Files_Lock()

        Dim Cartella_Condivisa As String = RicercaParametriINI(Array_TERM(xz).Mac_Address, "SHARED_PATH", Array_TERM(xz).Group)
        If Cartella_Condivisa = "" Then
        Else
            If Not Directory.Exists(Cartella_Condivisa) Then Exit Sub
            If Not File.Exists(Cartella_Condivisa & "\TMB.LOK") Then
                Dim Files_Locali As FileInfo()
                Dim DirLocale As New DirectoryInfo(Cartella_Condivisa)
                Dim s As String
                Files_Locali = DirLocale.GetFiles("*.$$$")
                For Each n As FileInfo In Files_Locali
                    s = File.ReadAllText(n.FullName)
                    ' Removes ".$$$" anywhere in the full path, so "TMB.DAT.$$$" merges into
                    ' "TMB.DAT".
                    File.AppendAllText(Replace(n.FullName, ".$$$", ""), s)
                    n.Delete()
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the text before the fifth comma: for "a,b,c,d,e,f" the fifth comma is at zero-based
    ''' 9, and Mid(s, 1, 9) gives "a,b,c,d,e".
    ''' </summary>
    Private Function Tmb_Confronto_Online(ByVal s As String) As String
        Dim iPosComma As Integer = -1

        For i As Integer = 1 To 5
            iPosComma = Index(s, iPosComma + 1)
        Next

        Return Mid(s, 1, iPosComma)
    End Function

    ''' <summary>
    ''' Zero-based, and returns -1 when no comma follows start.
    ''' </summary>
    Private Function Index(ByVal s As String, ByVal start As Integer) As Integer
        Return s.IndexOf(",", start)
    End Function

    ''' <summary>
    ''' Decides a badge transaction and returns the terminal commands (screen, beep, relay). Manual
    ''' unlocks and the logged failure codes are settled locally; everything else asks the web
    ''' service up to ONLINE_RETRY times. "FALSE" is returned only for semi-online terminals or
    ''' fictitious transactions after every attempt fails.
    ''' </summary>
    Private Function Gestione_Timb_Online(ByVal transaction As String, ByVal bFittizia As Boolean, ByVal btag_Gate As Boolean) As String

        ' det gaw url del terminale
        Dim wsurl As String

        Dim Versus As String
        Dim TermType As String
        Dim Password_ValnotiaWS As String
        Dim Ambiente_ValnotiaWS As String
        Dim User_ValnotiaWS As String
        Dim ID_Receiver As String
        Dim ANMACTER As String
        Dim ONLINE_MSG_KO As String
        Dim ONLINE_MSG_OK As String

        Dim ONLINE_RELAY_IN_NR As String
        Dim ONLINE_RELAY_IN_TIME As String
        Dim ONLINE_RELAY_OUT As String
        Dim ONLINE_RELAY_OUT_NR As String
        Dim ONLINE_RELAY_OUT_TIME As String
        Dim TimeOut_ONLINE_RELAY As String
        Dim wsz_richiesta_ValnotiaWS As String
        Dim Key As String
        Dim TagType As String
        Dim TerminalID As String
        Dim Risposta_WS As String

        Dim wsz_ValnotiaWS As New Global.ZGATE.wr_gaw_transonline.gaws_ftransonlineWSService

        TermType = RicercaParametriINI(Array_TERM(xz).Mac_Address, "TERM_TYPE", Array_TERM(xz).Group)
        wsurl = RicercaParametriINI(Array_TERM(xz).Mac_Address, "Z-PORTAL_GAW_URL", Array_TERM(xz).Group)

        ONLINE_MSG_KO = RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_MSG_KO", Array_TERM(xz).Group)
        If ONLINE_MSG_KO = "" Then ONLINE_MSG_KO = "Accesso Negato"
        ' se è stato settato l'indirizzo ws faccio la richiesta online, altrimenti restituisco il testo del messaggio di respinta

        If wsurl <> "" Then
            If Right(wsurl, 1) <> "/" Then wsurl = wsurl & "/"
            wsurl = wsurl & "servlet/gaws_ftransonline"
            wsz_ValnotiaWS.Url = wsurl
            User_ValnotiaWS = RicercaParametriINI(Array_TERM(xz).Mac_Address, "Z-PORTAL_USER", Array_TERM(xz).Group)
            Password_ValnotiaWS = CStr(Tw_DeCode(RicercaParametriINI(Array_TERM(xz).Mac_Address, "Z-PORTAL_PWD_CRYPT", Array_TERM(xz).Group)))
            Ambiente_ValnotiaWS = RicercaParametriINI(Array_TERM(xz).Mac_Address, "Z-PORTAL_AMBIENTE", Array_TERM(xz).Group)
            ID_Receiver = RicercaParametriINI(Array_TERM(xz).Mac_Address, "Z-PORTAL_IMP", Array_TERM(xz).Group)
            ' The terminal is identified to the service as the GLOBAL UID and the group number
            ' joined by "|".
            ANMACTER = RicercaParametriINI(Array_TERM(xz).Mac_Address, "UID", "GLOBAL") & "|" & RicercaParametriINI(Array_TERM(xz).Mac_Address, "GROUP_NR", Array_TERM(xz).Group)

            ONLINE_MSG_OK = RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_MSG_OK", Array_TERM(xz).Group)

            ONLINE_RELAY_OUT = RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_RELAY_NR", Array_TERM(xz).Group)
            TimeOut_ONLINE_RELAY = RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_RELAY_TIME", Array_TERM(xz).Group)
            If ONLINE_RELAY_OUT = "" Then ONLINE_RELAY_OUT = "1"
            If TimeOut_ONLINE_RELAY = "" Then TimeOut_ONLINE_RELAY = "10"

            ONLINE_RELAY_IN_NR = RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_RELAY_IN_NR", Array_TERM(xz).Group)
            ONLINE_RELAY_IN_TIME = RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_RELAY_IN_TIME", Array_TERM(xz).Group)

            ONLINE_RELAY_OUT_NR = RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_RELAY_OUT_NR", Array_TERM(xz).Group)
            ONLINE_RELAY_OUT_TIME = RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_RELAY_OUT_TIME", Array_TERM(xz).Group)

            ' From here fields up to arr(7) are read by index, so a transaction with more than one
            ' field is expected to carry at least eight comma-separated fields.
            Dim arr() As String = transaction.Split(",")

            Dim retry As Integer

            ' A transaction without any comma is refused without calling the service.
            If arr.Count = 1 Then
                Return "screen=" & ONLINE_MSG_KO & vbCrLf & "beep=3" & vbCrLf & "relay=0"
            End If

            ' tento il collegamento al webservice per tot volte (indicato sul file di config); se tutte vanno male gestisco sincronizzato (o necessario sblocco con badge valido) o gestione e170 dabatch
            If IsNumeric(RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_RETRY", Array_TERM(xz).Group)) Then
                retry = CInt(RicercaParametriINI(Array_TERM(xz).Mac_Address, "ONLINE_RETRY", Array_TERM(xz).Group))
            Else
                retry = 3
            End If

            Dim pDate As String = arr(0)
            Dim pTime As String = arr(1)

            ' versus=0/1 /1=check allarmi, 0=sblocco riconoscimento

            If IsNumeric(arr(2)) Then
                ' A numeric direction is inverted: "0" becomes "1" and any other number becomes
                ' "0". Non-numeric values pass through unchanged.
                Versus = IIf(arr(2) = "0", "1", "0")
            Else
                Versus = arr(2)
            End If

            ' Versus "0" uses the IN relay settings and any other value the OUT ones. A blank
            ' override keeps ONLINE_RELAY_NR / ONLINE_RELAY_TIME, or "1" and "10" when those are
            ' empty too.
            If Versus = "0" Then

                If Trim(ONLINE_RELAY_IN_NR) <> "" Then ONLINE_RELAY_OUT = ONLINE_RELAY_IN_NR
                If Trim(ONLINE_RELAY_IN_TIME) <> "" Then TimeOut_ONLINE_RELAY = ONLINE_RELAY_IN_TIME
            Else
                If Trim(ONLINE_RELAY_OUT_NR) <> "" Then ONLINE_RELAY_OUT = ONLINE_RELAY_OUT_NR
                If Trim(ONLINE_RELAY_OUT_TIME) <> "" Then TimeOut_ONLINE_RELAY = ONLINE_RELAY_OUT_TIME

            End If


            ' Left-pads the causal to six characters, so "12" becomes "000012". Longer values keep
            ' their last six characters.
            TagType = Right("000000" & arr(3), 6)

            Key = arr(4)

            If ONLINE_MSG_OK = "" Then ONLINE_MSG_OK = Key

            ' The 51/1 and 44/1 pairs are logged as a failed biometric check and a wrong PIN. Both
            ' are written to the batch file and get only "relay=0", with no screen text.
            If arr(5) = "51" And arr(6) = "1" Then
                Scrivi_File_Accessi_Batch(transaction)
                WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " Verifica biometrica fallita: " & transaction, 1, "MyLog")
                Return "relay=0"
            ElseIf arr(5) = "44" And arr(6) = "1" Then
                Scrivi_File_Accessi_Batch(transaction)
                WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " Pincode errato: " & transaction, 1, "MyLog")
                Return "relay=0"
            ElseIf arr(7) = "8" Then
                Array_TERM(xz).LastBadge_OK = arr(4)
                Array_TERM(xz).GawOffline = False
                If Not (btag_Gate) Then Scrivi_File_Accessi_Batch(transaction)
                WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " Ricevuto sblocco manuale " & transaction, 1, "MyLog")
                Return "screen=" & ONLINE_MSG_OK & vbCrLf & "beep=1" & vbCrLf & "relay=" & ONLINE_RELAY_OUT & "," & TimeOut_ONLINE_RELAY
            End If

            ' gestione codice terminale da nr posizionale a id
            TerminalID = Right("0000" & RicercaParametriINI(Array_TERM(xz).Mac_Address, "TERM_NR", Array_TERM(xz).Group), 4)

            ' risposta da portal: OK|OK|... oppure OK|KO| | (SEMPRE OK|6 numeri)
            wsz_richiesta_ValnotiaWS = "<?xml version=""1.0"" encoding=""utf-8""?> "
            wsz_richiesta_ValnotiaWS += "<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">"
            ' Each value is escaped so characters such as "&" or "<" in credentials or keys cannot
            ' break the XML body.
            wsz_richiesta_ValnotiaWS += "<SOAP-ENV:Body><gaws_ftransonline_Run xmlns=""http://gaws_ftransonline.ws.localhost/"">" + "<m_UserName>" + SecurityElement.Escape(User_ValnotiaWS) + "</m_UserName><m_Password>" + SecurityElement.Escape(Password_ValnotiaWS) + "</m_Password><m_Company>" + SecurityElement.Escape(Ambiente_ValnotiaWS) + "</m_Company><pANMACTER>" + SecurityElement.Escape(ANMACTER) + "</pANMACTER><pIDSYSTEM>" + SecurityElement.Escape(ID_Receiver) + "</pIDSYSTEM><pIDTERM>" + SecurityElement.Escape(TerminalID) + "</pIDTERM><pDATE>" + SecurityElement.Escape(pDate) + "</pDATE><pTIME>" + SecurityElement.Escape(pTime) + "</pTIME><pVERSUS>" + SecurityElement.Escape(Versus) + "</pVERSUS><pTICKET>" + SecurityElement.Escape(Key) + "</pTICKET><pCAUSAL>" + SecurityElement.Escape(TagType) + "</pCAUSAL></gaws_ftransonline_Run>" + "</SOAP-ENV:Body></SOAP-ENV:Envelope>"

            WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " chiamata WS online: " & transaction, 1, "MyLog")

            ' MODALITA "1" posts this hand-built envelope. Any other value goes through the
            ' generated proxy with the same eleven arguments.
            If GetINIString("MODALITA", "1", "GLOBAL", "") = "1" Then
                Risposta_WS = Invio_WS_CDATA(wsz_richiesta_ValnotiaWS, wsurl)
            Else
                Risposta_WS = wsz_ValnotiaWS.gaws_ftransonline_Run(User_ValnotiaWS, Password_ValnotiaWS, Ambiente_ValnotiaWS, ANMACTER, ID_Receiver, TerminalID, pDate, pTime, Versus, Key, TagType)
            End If

            WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " risposta WS online: " & Risposta_WS, 1, "MyLog")


            ' Any answer starting "OK" means the service is reachable. The terminal folder tree is
            ' created on first use, and the transaction is appended to a log file named after its
            ' first field.
            If Left(Risposta_WS, 2) = "OK" Then
                Array_TERM(xz).GawOffline = False
                WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " Risposta Terminale", 1, "MyLog")
                If Not IO.Directory.Exists(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\") Then
                    IO.Directory.CreateDirectory(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\")
                    IO.Directory.CreateDirectory(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\SENT\")
                    IO.Directory.CreateDirectory(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\ERR\")
                    IO.Directory.CreateDirectory(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\LOG\")
                End If
                File.AppendAllText(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\LOG\tmb_online_" & Mid(transaction, 1, transaction.IndexOf(",")) & ".txt", transaction & vbCrLf)

                ' Only "OK|OK" grants access and records the badge. Any other "OK" answer is a
                ' refusal, though relay instructions in it are still applied.
                If Left(Risposta_WS, 5) = "OK|OK" Then
                    Array_TERM(xz).LastBadge_OK = arr(4)
                    If Risposta_WS.Contains("set relays") Then Gestione_Msg_Relays(Risposta_WS, ANMACTER, TerminalID)
                    WriteToEventLog("screen=" & ONLINE_MSG_OK & vbCrLf & "beep=1" & vbCrLf & "relay=" & ONLINE_RELAY_OUT & "," & TimeOut_ONLINE_RELAY, 1, "MyLog")
                    Return "screen=" & ONLINE_MSG_OK & vbCrLf & "beep=1" & vbCrLf & "relay=" & ONLINE_RELAY_OUT & "," & TimeOut_ONLINE_RELAY
                Else
                    If Risposta_WS.Contains("set relays") Then Gestione_Msg_Relays(Risposta_WS, ANMACTER, TerminalID)
                    Return ("screen=" & ONLINE_MSG_KO & vbCrLf & "beep=3" & vbCrLf & "relay=0")
                End If

            Else

                ' Runs retry - 1 more attempts, so retry = 3 gives the first call plus two, and
                ' retry of 1 or less gives no extra attempt.
                For R = 1 To retry - 1
                    WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & CStr(R + 1) & "° chiamata WS online", 1, "MyLog")

                    If GetINIString("MODALITA", "1", "GLOBAL", "") = "1" Then
                        Risposta_WS = Invio_WS_CDATA(wsz_richiesta_ValnotiaWS, wsurl)
                    Else
                        Risposta_WS = wsz_ValnotiaWS.gaws_ftransonline_Run(User_ValnotiaWS, Password_ValnotiaWS, Ambiente_ValnotiaWS, ANMACTER, ID_Receiver, TerminalID, pDate, pTime, Versus, Key, TagType)
                    End If

                    WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & CStr(R + 1) & "° risposta WS online: " & Risposta_WS, 1, "MyLog")

                    If Left(Risposta_WS, 2) = "OK" Then
                        Array_TERM(xz).GawOffline = False

                        WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " Risposta Terminale", 1, "MyLog")
                        If Not IO.Directory.Exists(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\") Then
                            IO.Directory.CreateDirectory(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\")
                            IO.Directory.CreateDirectory(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\SENT\")
                            IO.Directory.CreateDirectory(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\ERR\")
                            IO.Directory.CreateDirectory(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\LOG\")
                        End If
                        File.AppendAllText(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\LOG\tmb_online_" & Mid(transaction, 1, transaction.IndexOf(",")) & ".txt", transaction & vbCrLf)

                        If Left(Risposta_WS, 5) = "OK|OK" Then
                            Array_TERM(xz).LastBadge_OK = arr(4)
                            If Risposta_WS.Contains("set relays") Then Gestione_Msg_Relays(Risposta_WS, ANMACTER, TerminalID)
                            Return "screen=" & ONLINE_MSG_OK & vbCrLf & "beep=1" & vbCrLf & "relay=" & ONLINE_RELAY_OUT & "," & TimeOut_ONLINE_RELAY
                        Else
                            If Risposta_WS.Contains("set relays") Then Gestione_Msg_Relays(Risposta_WS, ANMACTER, TerminalID)
                            Return ("screen=" & ONLINE_MSG_KO & vbCrLf & "beep=3" & vbCrLf & "relay=0")

                        End If

                    End If

                Next

                ' After all attempts fail, a fully online terminal refuses the badge. Semi-online
                ' terminals and fictitious transactions are marked offline and get "FALSE" so the
                ' caller can decide.
                If TermType <> "SEMI-ON-LINE" And (Not bFittizia) Then
                    WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " Risposta Terminale", 0, "MyLog")
                    Return ("screen=" & ONLINE_MSG_KO & vbCrLf & "beep=3" & vbCrLf & "relay=0")
                Else
                    Array_TERM(xz).GawOffline = True
                    Return "FALSE"
                End If

            End If

        Else

            ' With no service URL configured, the terminal is marked offline and every badge is
            ' refused.
            Array_TERM(xz).GawOffline = True

            WriteToEventLog("Ore " & Format(Now(), "dd/MM/yyyy HH:mm:ss.fff") & " Risposta Terminale", 1, "MyLog")
            Return "screen=" & ONLINE_MSG_KO & vbCrLf & "beep=3" & vbCrLf & "relay=0"
        End If


    End Function

    ''' <summary>
    ''' Converts the transaction with ConvertiFile and appends it to the group's portal input file
    ''' (TMB.DAT unless Z-PORTAL_FILENAME is set). GROUP_PATH is joined without a separator, so it
    ''' must end with one.
    ''' </summary>
    Private Sub Scrivi_File_Accessi_Batch(ByVal transazione As String)

        ' crea il messaggio di allarme da scrivere

        Dim Messaggio As String
        Dim File_Out As String
        Dim Input_Portal As String
        Dim Group_Path As String


        Messaggio = ConvertiFile(transazione, "_ACC", Array_TERM(xz).Mac_Address, Array_TERM(xz).Group, xz, True, True, False)

        Input_Portal = RicercaParametriINI(Array_TERM(xz).Mac_Address, "Z-PORTAL_FILENAME", Array_TERM(xz).Group)
        Group_Path = RicercaParametriINI(Array_TERM(xz).Mac_Address, "GROUP_PATH", Array_TERM(xz).Group)

        ' While Lock.lck exists, messages go to the ".$$$" spool instead of the main file.
        If File.Exists(Group_Path & "Lock.lck") Then
            File_Out = Group_Path & IIf(Input_Portal = "", "TMB.DAT", Input_Portal) & ".$$$"
        Else
            File_Out = Group_Path & IIf(Input_Portal = "", "TMB.DAT", Input_Portal)

            ' se esiste il lock.$$$ aspetto ad aggiungere i messaggi
            If File.Exists(Group_Path & IIf(Input_Portal = "", "TMB.DAT", Input_Portal) & ".$$$") And Not File.Exists(Group_Path & "Lock.$$$") Then
                ' A spool left from a locked period is merged into the main file first, unless
                ' Lock.$$$ exists, so earlier messages stay ahead of this one.
                Dim s_old As String = ""
                s_old = File.ReadAllText(Group_Path & IIf(Input_Portal = "", "TMB.DAT", Input_Portal) & ".$$$")
                File.AppendAllText(File_Out, s_old)
                File.Delete(Group_Path & IIf(Input_Portal = "", "TMB.DAT", Input_Portal) & ".$$$")
            End If

        End If

        Scrivi_File(File_Out, "", Messaggio, True)

    End Sub

End Class
End Namespace
