' Runs the cycle that exchanges data with a set of terminals through the external cmdg32.exe tool,
' building each call's switches from configuration, a per-terminal command.cmd file and staged
' input files. CheckPRM scans cmdgong.prm for [Terminal...] sections and hands any terminal with
' no matching Array_TERM entry to Creazione_Terminale_GNG; it also sets GNG_File_Mensa from the
' [MENSA] section. InviaRicevi wakes once a minute and, for each type-G entry, may send a
' keep-alive call, queues scheduled downloads, converts staged files, runs the tool once and waits
' for INTMEN.RET. Verifica_NTIMB and Verifica_Esito_Comandi judge that result file, Taglia_file
' moves the handled inputs into SENT or ERR, and Conversione_File passes downloaded records to
' SaveToFile. State kept between passes lives in the shared Array_TERM entries (Retry,
' GNG_LASTRUN, LAST_MSG) and in files under each terminal's folder.
Imports System.IO
Imports System.Threading
''' <summary>
''' Holds only the keep-alive interval. Everything else it reads or changes (Array_TERM,
''' PRM_Running, bInviaRicevi_GNG, GNG_File_Mensa, ORA_BACK, AZI_GNG_ANA) is shared state declared
''' outside the class, so CheckPRM and InviaRicevi act on the same terminal list.
''' </summary>
Public Class GONG

    ''' <summary>
    ''' Number of one-minute InviaRicevi passes between keep-alive calls. It is stored as text from
    ''' the Integer constructor argument and converted back when InviaRicevi compares its pass
    ''' counter against it.
    ''' </summary>
    Private Intervallo_Keep_Alive As String

    Sub New(ByVal Intervallo As Integer)

        Intervallo_Keep_Alive = Intervallo

    End Sub

    ''' <summary>
    ''' Reads cmdgong.prm once from top to bottom and then returns. The enclosing While repeats only
    ''' after an exception, retrying once a second for as long as PRM_Running stays True. If
    ''' PRM_Running is False on entry, nothing is read.
    ''' </summary>
    Public Sub CheckPRM()

        While PRM_Running

            Try

                Dim PRM_file__Path As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\cmdgong.prm"
                ' Opened with FileShare.ReadWrite so that other opens of the same file, for
                ' reading or writing, are not refused while this reader holds it. The section
                ' values themselves are fetched by key through GetINIString on the same path.
                Dim _resfile As New FileStream(PRM_file__Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                Dim CodParamCompleto As String = ""
                Dim found As Boolean = False
                Dim NEWINST As Boolean = False
                Dim Mac_Address As String = ""
                Dim idTerm As String = ""
                Dim com_type As String = ""


                Dim Str As String
                Using sr As New StreamReader(_resfile)

                    Str = sr.ReadLine()
                    While Not Str Is Nothing

                        ' Only section headers are acted on here. Key lines are skipped because
                        ' their values are looked up by section and key below.
                        If Left(Str, 1) = "[" Then
                            If Str.StartsWith("[Terminal") Then
                                ' The header text without its brackets (for example '[Terminal3]'
                                ' gives 'Terminal3') is the section key for every GetINIString
                                ' call below. Prefixed with 'GNG:', it also forms the Mac_Address
                                ' looked for in Array_TERM.
                                CodParamCompleto = Trim(Replace(Str, "[", "").Replace("]", ""))
                                ' A section whose PORT value is empty is ignored entirely: it is
                                ' neither matched nor created.
                                If GetINIString("PORT", "", CodParamCompleto, PRM_file__Path) <> "" Then
                                    ' When a value contains a ';', only the text before the first
                                    ' ';' is kept, with tabs removed and spaces trimmed. So a
                                    ' TERM_NR of '12<tab>; note' yields '12'. The same cut is
                                    ' applied to PORT and COM_TYPE.
                                    If InStr(GetINIString("TERM_NR", "", CodParamCompleto, PRM_file__Path), ";") > 0 Then
                                        idTerm = Trim(Replace(Left(GetINIString("TERM_NR", "", CodParamCompleto, PRM_file__Path), InStr(GetINIString("TERM_NR", "", CodParamCompleto, PRM_file__Path), ";") - 1), vbTab, ""))
                                    Else
                                        idTerm = GetINIString("TERM_NR", "", CodParamCompleto, PRM_file__Path)
                                    End If

                                    Dim port As String = ""
                                    If InStr(GetINIString("PORT", "", CodParamCompleto, PRM_file__Path), ";") > 0 Then
                                        port = Trim(Replace(Left(GetINIString("PORT", "", CodParamCompleto, PRM_file__Path), InStr(GetINIString("PORT", "", CodParamCompleto, PRM_file__Path), ";") - 1), vbTab, ""))
                                    Else
                                        port = GetINIString("PORT", "", CodParamCompleto, PRM_file__Path)
                                    End If

                                    If InStr(GetINIString("COM_TYPE", "", CodParamCompleto, PRM_file__Path), ";") > 0 Then
                                        com_type = Trim(Replace(Left(GetINIString("COM_TYPE", "", CodParamCompleto, PRM_file__Path), InStr(GetINIString("COM_TYPE", "", CodParamCompleto, PRM_file__Path), ";") - 1), vbTab, ""))
                                    Else
                                        com_type = GetINIString("COM_TYPE", "", CodParamCompleto, PRM_file__Path)
                                    End If

                                    ' Non-serial ports are normalised to a fixed-width dotted
                                    ' form. The 'tcp//' prefix and any ':port' suffix are removed.
                                    ' Then, if the rest is shorter than 15 characters, each
                                    ' dot-separated part is left-padded to three digits, so a part
                                    ' '5' becomes '005' and a part '10' becomes '010'.
                                    If Not port.StartsWith("COM") Then


                                        port = Replace(port, "tcp//", "")


                                        If InStr(port, ":") > 0 Then
                                            port = Left(port, InStr(port, ":") - 1)
                                        End If

                                        ' With four parts the loop produces 16 characters,
                                        ' including a trailing dot, and Left(port, 15) drops that
                                        ' dot. Any characters beyond 15 are dropped as well. A
                                        ' value already 15 characters long is left as it is.
                                        If Len(port) < 15 Then

                                            Dim indice As String()
                                            indice = port.Split(".")

                                            port = ""
                                            For i = 0 To indice.Count - 1

                                                port = port & Microsoft.VisualBasic.Right("000" & indice(i), 3)
                                                port = port & "."

                                            Next

                                            port = Left(port, 15)

                                        End If

                                    End If

                                    ' Reset for every section so that a match made for an earlier
                                    ' terminal does not carry over to this one.
                                    found = False
                                    NEWINST = False
                                    Mac_Address = ""
                                    ' A terminal counts as already present if any entry has
                                    ' Mac_Address 'GNG:<section>', or is a GNG entry whose ID
                                    ' equals 'GNG_' followed by the unpadded TERM_NR. Each
                                    ' matching entry also has its Tipo refreshed from its TYPE
                                    ' setting.
                                    For i = 0 To Array_TERM.Count - 1

                                        If Array_TERM(i).Mac_Address = "GNG:" & Trim(CodParamCompleto) Then

                                            found = True
                                            Array_TERM(i).Tipo = RicercaParametriINI(Array_TERM(i).Mac_Address, "TYPE", Array_TERM(i).Group)

                                        End If

                                        If Array_TERM(i).Mac_Address.StartsWith("GNG") Then
                                            If RicercaParametriINI(Array_TERM(i).Mac_Address, "ID", Array_TERM(i).Group) = "GNG_" & idTerm Then
                                                Array_TERM(i).Tipo = RicercaParametriINI(Array_TERM(i).Mac_Address, "TYPE", Array_TERM(i).Group)
                                                found = True
                                            End If
                                        End If

                                        ' This check runs on every entry, matched or not. An entry
                                        ' whose TERM_NR equals this number padded to four digits
                                        ' ('12' gives '0012') sets NEWINST and supplies its
                                        ' Mac_Address. When several entries qualify, the last one
                                        ' in the array wins.
                                        If RicercaParametriINI(Array_TERM(i).Mac_Address, "TERM_NR", Array_TERM(i).Group) = Microsoft.VisualBasic.Right("0000" & idTerm, 4) Then
                                            NEWINST = True
                                            Mac_Address = Array_TERM(i).Mac_Address
                                        End If

                                    Next

                                    'Inserimento Terminale su Gateway
                                    If found = False Then

                                        ' Reached only when no entry matched. NEWINST and
                                        ' Mac_Address pass along the TERM_NR match found above, if
                                        ' there was one.
                                        Creazione_Terminale_GNG(NEWINST, "GNG:" & Trim(CodParamCompleto), idTerm, port, "G", Mac_Address, com_type)

                                    End If

                                    ' InviaRicevi skips its keep-alive call for a terminal whose
                                    ' GNG_KEEP_ALIVE reads 'N', and then applies SEND_DATE_HOUR to
                                    ' its command-file call instead. This line sets that value for
                                    ' modem-connected terminals.
                                    If com_type.Contains("MODEM") Then
                                        WriteINIString("GNG:" & Trim(CodParamCompleto), "GNG_KEEP_ALIVE", "N", "")
                                    End If

                                End If


                            Else
                                ' The [MENSA] header is matched case-insensitively. Its FILE_NAME
                                ' value, cut at ';', becomes GNG_File_Mensa, which InviaRicevi
                                ' converts after each successful download. A name without a
                                ' backslash is taken as relative to the program folder.
                                If UCase(Str) = "[MENSA]" Then
                                    GNG_File_Mensa = GetINIString("FILE_NAME", "", "Mensa", PRM_file__Path)
                                    If InStr(GNG_File_Mensa, ";") > 0 Then
                                        GNG_File_Mensa = Trim(Replace(Left(GNG_File_Mensa, InStr(GNG_File_Mensa, ";") - 1), vbTab, ""))
                                    End If
                                    If Not GNG_File_Mensa.Contains("\") Then
                                        GNG_File_Mensa = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\" & GNG_File_Mensa
                                    End If
                                End If

                            End If

                        End If

                        Str = sr.ReadLine()

                    End While
                End Using

                ' Reached only after the whole file was scanned without an error. It ends both the
                ' method and the retry loop.
                Exit Sub

            Catch ex As Exception

                ' Errors are logged to Log_GONG.txt, for example a missing or locked cmdgong.prm
                ' or an exception from the registration calls. The next attempt starts again from
                ' the first line of the file.
                WriteToEventLog("LETTURA CMDGONG.PRM - " & ex.Message, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
                ' The file is read again after a pause, not at once.
                Thread.Sleep(1000)

            End Try

        End While

    End Sub

    ''' <summary>
    ''' Turns a GNG_DOWNLOAD_TIME setting into a list of 'HHmm' strings. A five-character 'HH:mm'
    ''' entry gives one time. An entry of at least 14 characters in the form 'HH:mm-HH:mm/N' expands
    ''' to every N minutes from start to end, inclusive. Invalid entries are logged and skipped.
    ''' Example: '07:30, 08:00-09:00/30' gives 0730, 0800, 0830 and 0900.
    ''' </summary>
    Private Function Verifica_Stringa_Orari(ByVal Lista_Orari As String) As String()

        Dim indice As String()
        Dim T_Lista_Orari() As String = Nothing
        Dim w_dataOra_Inizio As DateTime
        Dim w_dataOra_Fine As DateTime
        Dim x_Intervallo As Integer
        Dim w_dataOra_Appo As DateTime
        Dim str_intervallo As String

        If Lista_Orari.Trim() = "" Then

            WriteToEventLog("Elenco Orari non trovato", 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
            Return Nothing

        End If

        ' A whole list with no ':' or fewer than five characters cannot hold even one 'HH:mm'
        ' entry, so it is rejected before splitting.
        If Not Lista_Orari.Contains(":") Or Lista_Orari.Trim().Length < 5 Then

            WriteToEventLog("Elenco Orari non corretto", 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
            Return Nothing

        End If

        ' Spaces are removed before splitting on commas, so '08:00 , 09:00' yields '08:00' and
        ' '09:00'.
        indice = Lista_Orari.Replace(" ", "").Split(",")

        For i = 0 To indice.Count - 1

            If indice(i).Trim().Length >= 5 And indice(i).Contains(":") Then

                ' An entry of exactly five characters must pass IsDate and is stored with its
                ' colon removed, so '08:15' becomes '0815'. Entries of 6 to 13 characters fall
                ' through to the final Else and are logged as incorrect.
                If indice(i).Trim().Length = 5 Then

                    If Not IsDate(indice(i)) Then

                        WriteToEventLog("Elenco Orari non corretto: " & indice(i), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                    Else
                        ' The result array grows by one slot for each accepted time. While it is
                        ' still Nothing, it is first sized to a single element.
                        If T_Lista_Orari Is Nothing Then
                            ReDim Preserve T_Lista_Orari(0)
                        Else
                            ReDim Preserve T_Lista_Orari(T_Lista_Orari.Count)
                        End If
                        T_Lista_Orari(T_Lista_Orari.Count - 1) = Replace(indice(i), ":", "")
                    End If

                ElseIf indice(i).Trim().Length >= 14 Then

                    ' Range form: the start is the first five characters, and the end is the five
                    ' characters starting at position 7, with position 6 holding the '-'. The step
                    ' is everything after the first '/'. Both times must pass IsDate, and the text
                    ' must contain both '-' and '/'.
                    If InStr(indice(i), "-") > 0 And InStr(indice(i), "/") > 0 And IsDate(Left(indice(i), 5)) And IsDate(Mid(indice(i), 7, 5)) Then

                        w_dataOra_Inizio = CDate(Left(indice(i), 5))
                        w_dataOra_Fine = CDate(Mid(indice(i), 7, 5))

                        str_intervallo = Mid(indice(i), InStr(indice(i), "/") + 1)

                        ' A step that is not numeric or not above zero is rejected. Without this
                        ' check, the While below could never move past the end time.
                        If IsNumeric(str_intervallo) AndAlso Val(str_intervallo) > 0 Then

                            x_Intervallo = Val(str_intervallo)

                            w_dataOra_Appo = w_dataOra_Inizio

                            ' The end time is included: '08:00-08:50/25' yields 0800, 0825 and
                            ' 0850. A start later than the end adds nothing, so a range cannot
                            ' wrap past midnight.
                            While w_dataOra_Appo <= w_dataOra_Fine

                                If T_Lista_Orari Is Nothing Then
                                    ReDim Preserve T_Lista_Orari(0)
                                Else
                                    ReDim Preserve T_Lista_Orari(T_Lista_Orari.Count)
                                End If

                                T_Lista_Orari(T_Lista_Orari.Count - 1) = w_dataOra_Appo.ToString("HHmm")

                                w_dataOra_Appo = w_dataOra_Appo.AddMinutes(x_Intervallo)

                            End While


                        Else

                            WriteToEventLog("Elenco Orari non corretto: " & indice(i), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                        End If

                    Else

                        WriteToEventLog("Elenco Orari non corretto: " & indice(i), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                    End If

                Else

                    WriteToEventLog("Elenco Orari non corretto: " & indice(i), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                End If

            Else

                WriteToEventLog("Elenco Orari non corretto: " & indice(i), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

            End If

        Next

        ' Returns Nothing when no entry was valid, so callers must test for Nothing before reading
        ' Count.
        Return T_Lista_Orari



    End Function

    ''' <summary>
    ''' Main service loop, repeated about once a minute while bInviaRicevi_GNG is True. An error on
    ''' one terminal does not stop the others. An error outside the terminal loop only ends the
    ''' current pass, and the loop carries on after the usual pause.
    ''' </summary>
    Public Sub InviaRicevi()

        Dim Recover_Time As DateTime
        Dim w_startPath As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\"
        Dim GNG_ELINK As String
        Dim local_Path_INPUT_ANA As String
        Dim Local_PATH_MSG As String
        ' Counts passes since the last keep-alive pass. Together with Esito, it decides on which
        ' passes the keep-alive call runs.
        Dim CMD_GNG_CNT As Integer = 0
        ' True on passes where the keep-alive call is due. It starts as True, so the very first
        ' pass sends one.
        Dim Esito As Boolean
        Dim tmb_path As String
        Dim Local_PATH_INPUT_CAUS As String
        Dim Local_PATH_INPUT_ALARM As String
        Dim Chek_TMB_PATH As String
        Dim DownLoadTime_Stringa As String
        Dim scan_cont As Integer
        Dim Comando_file As String()
        Dim _Riga_da_Eseguire As String
        ' Starts one day back, so the log-rotation check at the end of the loop can fire on the
        ' first day the loop runs.
        Dim BackUp_Log_Time As DateTime = DateAdd(DateInterval.Day, -1, Now)
        Esito = True

        While bInviaRicevi_GNG

            Try

                ' When cmdg32.exe is not in the program folder, no terminal is served on that
                ' pass. The log-rotation check and the keep-alive counter below still run.
                If File.Exists(w_startPath & "cmdg32.exe") Then

                    GNG_ELINK = w_startPath & "cmdg32.exe"

                    For i = 0 To Array_TERM.Count - 1
                        ' An error on one terminal is logged and the others are still served.
                        Try

                        ' Type-E entries pass this filter, but only type-G entries get any work
                        ' below. Every entry, served or not, has GNG_LASTRUN updated at the end of
                        ' its iteration unless an exception interrupts it.
                        If (Array_TERM(i).Tipo = "G" Or Array_TERM(i).Tipo = "E") And Array_TERM(i).Mac_Address.Trim() <> "" Then

                            Dim idTerm As String = ""

                            ' The tool addresses a terminal by the last two characters of its
                            ' TERM_NR, so '0012' gives '12'.
                            idTerm = Microsoft.VisualBasic.Right(RicercaParametriINI(Array_TERM(i).Mac_Address, "TERM_NR", Array_TERM(i).Group), 2)

                            If Array_TERM(i).Tipo = "G" Then

                                Dim GNG_KEEP_ALIVE As String = RicercaParametriINI(Array_TERM(i).Mac_Address, "GNG_KEEP_ALIVE", Array_TERM(i).Group)
                                Dim _Comando_file As String = ""
                                Dim Comando_file_Complete As String = ""
                                Dim pathCMD As String = ""
                                Dim comando_Extra As String = ""
                                Dim CmdLine As String = ""

                                Dim Local_path_terminale As String = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\"

                                ' The four folders are created together, and only when the
                                ' terminal folder is missing. SENT and ERR receive the processed
                                ' inputs, and LOG holds LastMsg.txt and N_TMB.txt.
                                If Not Directory.Exists(Local_path_terminale) Then

                                    Directory.CreateDirectory(Local_path_terminale)
                                    Directory.CreateDirectory(Local_path_terminale & "SENT\")
                                    Directory.CreateDirectory(Local_path_terminale & "ERR\")
                                    Directory.CreateDirectory(Local_path_terminale & "LOG\")

                                End If


                                Copy_File_To_All(Array_TERM(i).Mac_Address, Array_TERM(i).Group)

                                If Esito Then

                                    ' Keep-alive call. It runs on passes where Esito is True,
                                    ' provided GNG_KEEP_ALIVE is 'Y' or empty. It sends '-n<id>',
                                    ' optionally '-d', and '-yr', then judges the result through
                                    ' Verifica_NTIMB. That function may append a 'RECEIVE TMB'
                                    ' line that the command-file step reads later in this same
                                    ' pass.
                                    If GNG_KEEP_ALIVE = "Y" Or GNG_KEEP_ALIVE = "" Then

                                        Dim DOWNLOAD_TYPE As String = RicercaParametriINI(Array_TERM(i).Mac_Address, "SEND_DATE_HOUR", Array_TERM(i).Group)

                                        ' With SEND_DATE_HOUR set to DIF, '-d' is added when Retry
                                        ' is 0 or 6, and Retry then restarts at 1. Trace: 0 sends
                                        ' and becomes 1; 1 to 5 send nothing; 6 sends and returns
                                        ' to 1. The matching block before the command-file call
                                        ' advances the same counter.
                                        If DOWNLOAD_TYPE = "DIF" Then

                                            If Array_TERM(i).Retry = 6 Or Array_TERM(i).Retry = 0 Then
                                                CmdLine = CmdLine & " -d"
                                                Array_TERM(i).Retry = 0
                                            End If
                                            Array_TERM(i).Retry = Array_TERM(i).Retry + 1
                                        End If

                                        ' ALWAYS adds '-d' to every call. Any value other than DIF
                                        ' or ALWAYS adds nothing.
                                        If DOWNLOAD_TYPE = "ALWAYS" Then
                                            CmdLine = CmdLine & " -d"
                                        End If

                                        CmdLine = CmdLine & " -yr"

                                        WriteToEventLog(GNG_ELINK & " -n" & idTerm & CmdLine & "Invio", 1, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                                        ServiceShell.Start(GNG_ELINK, GNG_ELINK & " -n" & idTerm & CmdLine, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\", -1)

                                        ' The loop below ends only once INTMEN.RET exists in the
                                        ' program folder. scan_cont counts the 20 ms polls, so the
                                        ' log shows roughly how long the tool took.
                                        Thread.Sleep(20)
                                        scan_cont = 0
                                        Do While Not File.Exists(w_startPath & "INTMEN.RET")
                                            Thread.Sleep(20)
                                            scan_cont = scan_cont + 1
                                        Loop

                                        WriteToEventLog(GNG_ELINK & " -n" & idTerm & CmdLine & "Invio N.TENTATIVI:" & scan_cont, 1, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                                        ' The two message arguments only shape the log text. The
                                        ' call may also append a download request to command.cmd.
                                        Verifica_NTIMB(w_startPath, i, "Invio Comando Numero Timbrature: ", " Timbrature presenti")

                                        ' Cleared so that the command-file call below starts from
                                        ' an empty list of switches.
                                        CmdLine = ""

                                    End If

                                End If

                                ' Scheduled download. Every minute from just after the last run up
                                ' to now is compared with the configured time list, and each match
                                ' appends 'RECEIVE TMB' to command.cmd. Minutes that passed while
                                ' a pass was busy are therefore still caught.
                                If RicercaParametriINI(Array_TERM(i).Mac_Address, "GNG_DOWNLOAD_TYPE", Array_TERM(i).Group) = "H" Then

                                    Dim lista_Ora_str As String = ""
                                    Dim Lista_ora_complete() As String = Nothing

                                    ' A DBNull GNG_LASTRUN is replaced by Now. In that case the
                                    ' window below starts after the current minute's :59 and is
                                    ' empty, so nothing is queued on this pass.
                                    If IsDBNull(Array_TERM(i).GNG_LASTRUN) Then

                                        Array_TERM(i).GNG_LASTRUN = Now

                                    End If

                                    ' The window starts one minute after GNG_LASTRUN and ends at
                                    ' the current minute with seconds forced to 59, so the current
                                    ' minute is included. Example: a last run at 10:58:30 and a
                                    ' current time of 11:00:10 give 10:59:30 to 11:00:59,
                                    ' producing 1059 and 1100.
                                    Dim _Last_Time As DateTime = DateAdd(DateInterval.Minute, 1, Array_TERM(i).GNG_LASTRUN)
                                    Dim _NOW_TIME As DateTime = New DateTime(Year(Now), Month(Now), Microsoft.VisualBasic.DateAndTime.Day(Now), Hour(Now), Minute(Now), 59)

                                    Do While _Last_Time <= _NOW_TIME

                                        If Lista_ora_complete Is Nothing Then
                                            ReDim Preserve Lista_ora_complete(0)
                                        Else
                                            ReDim Preserve Lista_ora_complete(Lista_ora_complete.Count)
                                        End If

                                        ' Uses the same HHmm format that Verifica_Stringa_Orari
                                        ' produces, so plain string equality matches the two
                                        ' lists.
                                        Lista_ora_complete(Lista_ora_complete.Count - 1) = _Last_Time.ToString("HHmm")
                                        _Last_Time = DateAdd(DateInterval.Minute, 1, _Last_Time)

                                    Loop

                                    lista_Ora_str = RicercaParametriINI(Array_TERM(i).Mac_Address, "GNG_DOWNLOAD_TIME", Array_TERM(i).Group)

                                    Dim lista_Ora_impostata As String() = Nothing
                                    lista_Ora_impostata = Verifica_Stringa_Orari(lista_Ora_str)

                                    ' verifica impostazionidi  configurazione
                                    If Not lista_Ora_impostata Is Nothing And Not Lista_ora_complete Is Nothing Then

                                        For j = 0 To Lista_ora_complete.Count - 1

                                            For k = 0 To lista_Ora_impostata.Count - 1

                                                If Lista_ora_complete(j) = lista_Ora_impostata(k) Then

                                                    ' The request is queued only when the terminal
                                                    ' folder exists. Comando_file_Complete keeps this
                                                    ' path for the command-file step below.
                                                    If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then
                                                        Comando_file_Complete = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\command.cmd"
                                                        File.AppendAllText(Comando_file_Complete, "RECEIVE TMB" & vbCrLf)

                                                    End If

                                                End If
                                            Next

                                        Next

                                    End If

                                End If

                                ' SENT receives the command and input files after a successful
                                ' call, and ERR receives them after a failed one.
                                Chek_TMB_PATH = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\SENT\"
                                Local_PATH_MSG = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\ERR\"
                                Dim btimbrature As Boolean = False

                                If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then

                                    ' Comando_file_Complete is still empty here unless a scheduled
                                    ' time matched above.
                                    If Comando_file_Complete = "" Then
                                        Comando_file_Complete = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\command.cmd"
                                    End If

                                    If File.Exists(Comando_file_Complete) Then

                                        Comando_file = File.ReadAllLines(Comando_file_Complete)

                                        ' Each line, trimmed and upper-cased, maps to tool
                                        ' switches. RECEIVE TMB gives '-R<folder>\tmb$.dat', DEL
                                        ' ALARMS.TXT gives '-ad', DEL USERS.TXT gives '-k' and DEL
                                        ' REASONS.TXT gives '-gd'. RECOVER <date> gives a '-z'
                                        ' download, and COMANDO:<text> gives raw switches. Any
                                        ' other line is ignored.
                                        For function_cnt = 0 To Comando_file.Count - 1

                                            _Riga_da_Eseguire = UCase(Trim(Comando_file(function_cnt)))

                                            If _Riga_da_Eseguire = "RECEIVE TMB" Then

                                                ' Once a RECOVER line has switched the download to
                                                ' '-z', later RECEIVE TMB lines add nothing.
                                                If Not CmdLine.Contains(" -z") Then
                                                    tmb_path = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\tmb$.dat"
                                                    CmdLine = CmdLine & " -R" & tmb_path
                                                End If

                                            ElseIf _Riga_da_Eseguire = "DEL ALARMS.TXT" Then

                                                CmdLine = CmdLine & " -ad"

                                            ElseIf _Riga_da_Eseguire = "DEL USERS.TXT" Then

                                                CmdLine = CmdLine & " -k"

                                            ElseIf _Riga_da_Eseguire = "DEL REASONS.TXT" Then

                                                CmdLine = CmdLine & " -gd"

                                            ElseIf Left(UCase(Trim(Comando_file(function_cnt))), 7) = "RECOVER" Then

                                                ' The date after RECOVER uses spaces as separators,
                                                ' so 'RECOVER dd mm yyyy' becomes 'dd/mm/yyyy',
                                                ' which IsDate parses under the current culture. A
                                                ' valid date turns on the date filter in
                                                ' Conversione_File. An invalid one still switches to
                                                ' '-z', but then every record is converted.
                                                DownLoadTime_Stringa = Trim(Replace(UCase(Trim(Comando_file(function_cnt))), "RECOVER", ""))
                                                DownLoadTime_Stringa = Replace(DownLoadTime_Stringa, " ", "/")

                                                If IsDate(DownLoadTime_Stringa) Then

                                                    Recover_Time = DownLoadTime_Stringa
                                                    btimbrature = True
                                                Else
                                                    btimbrature = False
                                                End If
                                                tmb_path = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\tmb$.dat"
                                                ' An earlier '-R<path>' is rewritten in place to
                                                ' '-z<path>' with the same tmb$.dat path, so the
                                                ' command carries a single download switch either
                                                ' way.
                                                If CmdLine.Contains(" -R") Then
                                                    CmdLine = CmdLine.Replace(" -R", " -z")
                                                Else
                                                    CmdLine = CmdLine & " -z" & tmb_path
                                                End If

                                            ElseIf Left(UCase(Trim(Comando_file(function_cnt))), 8) = "COMANDO:" Then

                                                ' The rest of the line after the upper-case
                                                ' 'COMANDO:' prefix is appended as raw arguments,
                                                ' keeping its original casing.
                                                CmdLine = CmdLine & " " & Replace(Comando_file(function_cnt), "COMANDO:", "")

                                            End If

                                        Next

                                    End If

                                End If

                                ' Runs before the input paths are checked below. Staged
                                ' USERS/CARDS, reasons and alarms files are therefore first
                                ' converted into the INPUT_ANA, INPUT_CAUS and INPUT_ALARM files
                                ' that those checks look for.
                                Conversione_Verifica_File_Da_Portale(i, w_startPath)

                                ' Input files are looked up in the terminal folder when it exists,
                                ' and otherwise in the program folder. The same rule applies to
                                ' the reasons and alarms files below.
                                If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then
                                    local_Path_INPUT_ANA = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_ANA", Array_TERM(i).Group)
                                Else
                                    local_Path_INPUT_ANA = w_startPath & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_ANA", Array_TERM(i).Group)
                                End If

                                If File.Exists(local_Path_INPUT_ANA) Then

                                    ' OVERWRITE_USERS=Y adds '-k' ahead of the users file, unless
                                    ' a DEL USERS.TXT line has already added it.
                                    If RicercaParametriINI(Array_TERM(i).Mac_Address, "OVERWRITE_USERS", Array_TERM(i).Group) = "Y" Then

                                        If Not CmdLine.Contains(" -k") Then

                                            CmdLine = CmdLine & " -k"

                                        End If


                                    End If
                                    CmdLine = CmdLine & " -t" & local_Path_INPUT_ANA

                                End If

                                If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then
                                    Local_PATH_INPUT_CAUS = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_CAUS", Array_TERM(i).Group)
                                Else
                                    Local_PATH_INPUT_CAUS = w_startPath & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_CAUS", Array_TERM(i).Group)
                                End If

                                If File.Exists(Local_PATH_INPUT_CAUS) Then

                                    CmdLine = CmdLine & " -gs" & Local_PATH_INPUT_CAUS

                                End If

                                If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then
                                    Local_PATH_INPUT_ALARM = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_ALARM", Array_TERM(i).Group)
                                Else
                                    Local_PATH_INPUT_ALARM = w_startPath & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_ALARM", Array_TERM(i).Group)
                                End If

                                If File.Exists(Local_PATH_INPUT_ALARM) Then

                                    CmdLine = CmdLine & " -as" & Local_PATH_INPUT_ALARM

                                End If

                                ' The tool runs only when at least one switch was produced.
                                ' Otherwise command.cmd, if present, stays in place for a later
                                ' pass.
                                If Trim(CmdLine) <> "" Then

                                    ' SEND_DATE_HOUR is applied here only when the keep-alive call
                                    ' did not run this pass (Esito is False) or is disabled with
                                    ' 'N'. When Esito is True and GNG_KEEP_ALIVE is 'Y' or empty,
                                    ' the keep-alive call has already carried it.
                                    If Esito = False Or GNG_KEEP_ALIVE = "N" Then

                                        Dim DOWNLOAD_TYPE As String = RicercaParametriINI(Array_TERM(i).Mac_Address, "SEND_DATE_HOUR", Array_TERM(i).Group)

                                        If DOWNLOAD_TYPE = "DIF" Then

                                            If Array_TERM(i).Retry = 6 Or Array_TERM(i).Retry = 0 Then
                                                CmdLine = CmdLine & " -d"
                                                Array_TERM(i).Retry = 0
                                            End If
                                            Array_TERM(i).Retry = Array_TERM(i).Retry + 1
                                        End If

                                        If DOWNLOAD_TYPE = "ALWAYS" Then
                                            CmdLine = CmdLine & " -d"
                                        End If

                                    End If

                                    ' The terminal switch is put first, giving for example ' -n12
                                    ' -R<folder>\tmb$.dat -t<users file>'.
                                    CmdLine = " -n" & idTerm & CmdLine

                                    ServiceShell.Start(GNG_ELINK, GNG_ELINK & CmdLine, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\", -1)

                                    scan_cont = 0
                                    Do While Not File.Exists(w_startPath & "INTMEN.RET")
                                        Thread.Sleep(20)
                                        scan_cont = scan_cont + 1
                                    Loop

                                    WriteToEventLog(GNG_ELINK & " -n" & idTerm & CmdLine & "Invio N.TENTATIVI:" & scan_cont, 1, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")


                                    ' On success the command file and inputs move to SENT, and on
                                    ' failure they move to ERR. Either way the same command is not
                                    ' replayed on the next pass.
                                    If Verifica_Esito_Comandi(w_startPath, i, GNG_ELINK & CmdLine) Then

                                        Taglia_file(Comando_file_Complete, Chek_TMB_PATH)
                                        Taglia_file(local_Path_INPUT_ANA, Chek_TMB_PATH)
                                        Taglia_file(Local_PATH_INPUT_CAUS, Chek_TMB_PATH)
                                        Taglia_file(Local_PATH_INPUT_ALARM, Chek_TMB_PATH)

                                        ' A '-R' download converts tmb$.dat and the GNG_File_Mensa
                                        ' file with no filter, then resets the N_TMB.txt count
                                        ' that Verifica_NTIMB wrote. A '-z' download applies the
                                        ' RECOVER date filter when a date was parsed. With neither
                                        ' switch, no record file is converted.
                                        If CmdLine.Contains(" -R") Then

                                            Conversione_File(i, tmb_path, False, Nothing)
                                            Conversione_File(i, GNG_File_Mensa, False, Nothing)

                                            File.WriteAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\" & "N_TMB.txt", 0)
                                        ElseIf CmdLine.Contains(" -z") Then
                                            Conversione_File(i, tmb_path, btimbrature, Recover_Time)
                                            Conversione_File(i, GNG_File_Mensa, btimbrature, Recover_Time)
                                        End If
                                    Else
                                        Taglia_file(Comando_file_Complete, Local_PATH_MSG)
                                        Taglia_file(local_Path_INPUT_ANA, Local_PATH_MSG)
                                        Taglia_file(Local_PATH_INPUT_CAUS, Local_PATH_MSG)
                                        Taglia_file(Local_PATH_INPUT_ALARM, Local_PATH_MSG)
                                    End If

                                End If

                            End If

                        End If

                        ' Recorded even when nothing was sent, so the next pass's
                        ' scheduled-download window starts after this moment.
                        Array_TERM(i).GNG_LASTRUN = Date.Now

                        Catch ex As Exception
                            WriteToEventLog("INVIA RICEVI GONG - " & Array_TERM(i).Mac_Address & " - " & ex.Message, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
                        End Try

                    Next

                End If

                ' cmdgong.log rotation is attempted during the hour given by ORA_BACK, compared as
                ' two-digit 'HH' text. Setting BackUp_Log_Time stops a second attempt on the same
                ' day of the month. Gestione_Log itself decides whether the log is old enough to
                ' move.
                If ORA_BACK = Now.ToString("HH") And BackUp_Log_Time.Day <> Now.Day Then

                    Gestione_Log(w_startPath & "\cmdgong.log", w_startPath & "\backup_cmdgong.log")
                    BackUp_Log_Time = Now
                End If

                ' Example with Intervallo_Keep_Alive = 5: the first pass sends a keep-alive
                ' because Esito starts True. The counter then reaches 1 to 4 with Esito False; on
                ' reaching 5 it resets and Esito becomes True for the next pass. This gives
                ' keep-alives on passes 1, 6, 11 and so on, and a value of 1 or less makes every
                ' pass a keep-alive pass.
                CMD_GNG_CNT = CMD_GNG_CNT + 1

                If CMD_GNG_CNT >= Intervallo_Keep_Alive Then
                    Esito = True
                    CMD_GNG_CNT = 0
                Else
                    Esito = False
                End If

            Catch ex As Exception

                WriteToEventLog("INVIA RICEVI GONG - " & ex.Message, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

            End Try

            ' The pause follows every pass, whether it succeeded or not, so passes start one
            ' minute plus their own run time apart.
            Thread.Sleep(60000)

        End While

    End Sub

    ''' <summary>
    ''' Judges the keep-alive result. A numeric, non-negative INTMEN.RET counts as success:
    ''' LastMsg.txt and LAST_MSG get a ddMMyyyyHHmmss stamp, and the count at the end of Gong.out
    ''' goes to N_TMB.txt. For a type-G terminal with GNG_DOWNLOAD_TYPE set to 'B', 'RECEIVE TMB' is
    ''' appended to command.cmd once that count reaches GNG_DOWNLOAD_BUFFER.
    ''' </summary>
    Private Function Verifica_NTIMB(ByVal Local_Path As String, ByVal i As Integer, ByVal Msg As String, ByVal msg2 As String) As Boolean

        Try

            Verifica_NTIMB = False

            Dim N_Timbrature As String = ""
            Dim msg_Val As String
            Dim Tot_timb As String
            Dim Read_out As String

            If File.Exists(Local_Path & "INTMEN.RET") Then

                Thread.Sleep(50)

                N_Timbrature = File.ReadAllText(Local_Path & "INTMEN.RET")

                If IsNumeric(N_Timbrature) Then

                    ' A numeric value below zero counts as a failure. Zero or more counts as
                    ' success.
                    If Val(N_Timbrature) >= 0 Then

                        Verifica_NTIMB = True

                        msg_Val = Now.ToString("ddMMyyyyHHmmss")

                        File.WriteAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\" & "LastMsg.txt", msg_Val)
                        Array_TERM(i).LAST_MSG = msg_Val
                        Thread.Sleep(100)

                        If File.Exists(Local_Path & "Gong.out") Then

                            Read_out = File.ReadAllText(Local_Path & "Gong.out")

                            If UCase(Read_out).Contains("NUM. TIMBRATURE") Then

                                ' The count is taken from the last space onward, so output ending
                                ' in '... 620' yields 620 once Val is applied.
                                Tot_timb = Mid(Read_out, InStrRev(Trim(Read_out), " "))

                                If IsNumeric(Tot_timb) Then
                                    File.WriteAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\" & "N_TMB.txt", Val(Tot_timb))

                                    N_Timbrature = Tot_timb

                                    If Array_TERM(i).Tipo = "G" Then

                                        If RicercaParametriINI(Array_TERM(i).Mac_Address, "GNG_DOWNLOAD_TYPE", Array_TERM(i).Group) = "B" Then
                                            If IsNumeric(RicercaParametriINI(Array_TERM(i).Mac_Address, "GNG_DOWNLOAD_BUFFER", Array_TERM(i).Group)) Then
                                                ' Example: with GNG_DOWNLOAD_BUFFER=500, a count of
                                                ' 620 queues a download and 499 does not. A
                                                ' non-numeric buffer setting skips this check.
                                                If Val(Tot_timb) >= Val(RicercaParametriINI(Array_TERM(i).Mac_Address, "GNG_DOWNLOAD_BUFFER", Array_TERM(i).Group)) Then

                                                    'creare comando per scarico
                                                    Dim Chek_TMB_PATH As String

                                                    If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then
                                                        Chek_TMB_PATH = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\command.cmd"
                                                        File.AppendAllText(Chek_TMB_PATH, "RECEIVE TMB" & vbCrLf)
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If


                ' On failure, the last two lines of cmdgong.log are logged. The log needs at least
                ' two lines; otherwise the index error is caught and logged by the Catch below.
                If Not Verifica_NTIMB = True Then

                    If File.Exists(Local_Path & "cmdgong.log") Then

                        Thread.Sleep(50)
                        Dim Esito As String()

                        Esito = File.ReadAllLines(Local_Path & "cmdgong.log")
                        WriteToEventLog(Array_TERM(i).Mac_Address & " - " & Esito(Esito.Count - 2), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
                        WriteToEventLog(Array_TERM(i).Mac_Address & " - " & Esito(Esito.Count - 1), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                    End If
                Else
                    WriteToEventLog(Array_TERM(i).Mac_Address & " - " & Msg & Val(N_Timbrature) & msg2, 1, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
                End If

                ' Exit Function keeps the result assigned above. The False below is reached only
                ' when INTMEN.RET was missing, and that case is logged to Log_ELINK.txt.
                Exit Function

            Else

                WriteToEventLog(Local_Path & "INTMEN.RET " & "Inesistente", 1, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")

            End If

            Verifica_NTIMB = False

        Catch ex As Exception

            ' An exception returns whatever value was assigned before it. That value can be True
            ' if the exception came after the success test.
            WriteToEventLog(ex.Message, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

        End Try

    End Function

    ''' <summary>
    ''' Judges a command-file call with the same numeric INTMEN.RET test as Verifica_NTIMB. On
    ''' success it updates the LastMsg stamp and logs the full command; on failure it logs the last
    ''' two lines of cmdgong.log. InviaRicevi uses the returned value to choose between SENT and
    ''' ERR.
    ''' </summary>
    Private Function Verifica_Esito_Comandi(ByVal Local_Path As String, ByVal i As Integer, ByVal Comando_Inviato As String) As Boolean

        Try

            Verifica_Esito_Comandi = False

            Dim N_Timbrature As String = ""
            Dim msg_Val As String

            ' This loop has no exit other than INTMEN.RET appearing, or an exception. InviaRicevi
            ' has already waited for the same file before calling, so the first check normally
            ' finds it.
            While 1 = 1

                If File.Exists(Local_Path & "INTMEN.RET") Then

                    Thread.Sleep(50)
                    N_Timbrature = File.ReadAllText(Local_Path & "INTMEN.RET")

                    If IsNumeric(N_Timbrature) Then

                        If Val(N_Timbrature) >= 0 Then

                            Verifica_Esito_Comandi = True

                            msg_Val = Now.ToString("ddMMyyyyHHmmss")

                            File.WriteAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\" & "LastMsg.txt", msg_Val)
                            Array_TERM(i).LAST_MSG = msg_Val

                        End If

                    End If

                    If Not Verifica_Esito_Comandi = True Then

                        If File.Exists(Local_Path & "cmdgong.log") Then

                            Thread.Sleep(50)
                            Dim Esito As String()

                            Esito = File.ReadAllLines(Local_Path & "cmdgong.log")
                            WriteToEventLog(Array_TERM(i).Mac_Address & " - " & Esito(Esito.Count - 2), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
                            WriteToEventLog(Array_TERM(i).Mac_Address & " - " & Esito(Esito.Count - 1), 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                        End If

                    Else

                        WriteToEventLog(Array_TERM(i).Mac_Address & " - " & Comando_Inviato & " Eseguito correttamente", 1, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

                    End If

                    Exit Function
                End If

            End While

        Catch ex As Exception

            WriteToEventLog(ex.Message, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")

        End Try

    End Function

    ''' <summary>
    ''' Prepares the staged input files before InviaRicevi looks for them. USERS.TXT plus CARDS.TXT
    ''' become the INPUT_ANA file, the OUTPUT_CAUS file becomes INPUT_CAUS, and the OUTPUT_ALARM
    ''' file becomes INPUT_ALARM. Paths are in the terminal folder when it exists, and otherwise
    ''' under Local_Path.
    ''' </summary>
    Private Sub Conversione_Verifica_File_Da_Portale(ByVal i As Integer, ByVal Local_Path As String)

        Dim w_nome_Mem_file_Users As String 'path
        Dim w_nome_Mem_file_cards As String 'path
        Dim w_nome_Disk_file_Users As String 'path

        If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then
            w_nome_Mem_file_Users = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\USERS.TXT"
            w_nome_Mem_file_cards = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\CARDS.TXT"
            w_nome_Disk_file_Users = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_ANA", Array_TERM(i).Group)
        Else
            w_nome_Mem_file_Users = Local_Path & "USERS.TXT"
            w_nome_Mem_file_cards = Local_Path & "CARDS.TXT"
            w_nome_Disk_file_Users = Local_Path & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_ANA", Array_TERM(i).Group)
        End If

        ' The users conversion needs both source files. If only one of them is present, it waits
        ' for a later pass.
        If File.Exists(w_nome_Mem_file_Users) And File.Exists(w_nome_Mem_file_cards) Then
            Call CreaFileAnag(w_nome_Mem_file_Users, w_nome_Mem_file_cards, w_nome_Disk_file_Users, i)
        End If

        Dim w_nome_Mem_file_Cau As String 'path
        Dim w_nome_Disk_file_Cau As String 'path

        If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then
            w_nome_Mem_file_Cau = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & RicercaParametriINI(Array_TERM(i).Mac_Address, "OUTPUT_CAUS", Array_TERM(i).Group)
            w_nome_Disk_file_Cau = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_CAUS", Array_TERM(i).Group)
        Else
            w_nome_Mem_file_Cau = Local_Path & RicercaParametriINI(Array_TERM(i).Mac_Address, "OUTPUT_CAUS", Array_TERM(i).Group)
            w_nome_Disk_file_Cau = Local_Path & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_CAUS", Array_TERM(i).Group)

        End If


        If File.Exists(w_nome_Mem_file_Cau) Then
            Call CreaFileCaus(w_nome_Mem_file_Cau, w_nome_Disk_file_Cau)
        End If

        Dim w_nome_Mem_file_Alarm As String 'path
        Dim w_nome_Disk_file_Alarm As String 'path

        If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\") Then
            w_nome_Mem_file_Alarm = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & RicercaParametriINI(Array_TERM(i).Mac_Address, "OUTPUT_ALARM", Array_TERM(i).Group)
            w_nome_Disk_file_Alarm = Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_ALARM", Array_TERM(i).Group)
        Else
            w_nome_Mem_file_Alarm = Local_Path & RicercaParametriINI(Array_TERM(i).Mac_Address, "OUTPUT_ALARM", Array_TERM(i).Group)
            w_nome_Disk_file_Alarm = Local_Path & RicercaParametriINI(Array_TERM(i).Mac_Address, "INPUT_ALARM", Array_TERM(i).Group)
        End If

        If File.Exists(w_nome_Mem_file_Alarm) Then
            Call CreaFileAlarm(w_nome_Mem_file_Alarm, w_nome_Disk_file_Alarm)
        End If

    End Sub

    ''' <summary>
    ''' Builds the users input file. Each USERS line is matched to the first CARDS line whose
    ''' characters 31–40 equal its first 10 characters, and that line's characters 13–18 become the
    ''' card number, or '000000' if none matches. The name is characters 17–36 of the users line,
    ''' padded or cut to 20. Output lines read
    ''' '00001,&lt;AZI_GNG_ANA&gt;,&lt;card&gt;,&lt;name&gt;,00,&lt;last two of TERM_NR&gt;;'.
    ''' </summary>
    Private Sub CreaFileAnag(ByVal Nome_file_In As String, ByVal Nome_file_In2 As String, Nome_file_Out As String, ByVal iterm As Integer)
        'LEGGE IL FILE USERS E LO SALVA IN FORMATO AZ

        On Error Resume Next

        Dim Area_File As String()
        Dim NOME_AZIENDA As String
        Dim file_elink() As String = File.ReadAllLines(Nome_file_In)
        Dim CARDNUM_TMB As String = ""
        Dim File_elink2 As String()
        Dim elements As String()

        For i = 0 To file_elink.Count - 1
            File_elink2 = File.ReadAllLines(Nome_file_In2)
            CARDNUM_TMB = "000000"
            For j = 0 To File_elink2.Count - 1
                If Mid(File_elink2(j), 31, 10) = Left(file_elink(i), 10) Then
                    CARDNUM_TMB = Mid(File_elink2(j), 13, 6)
                    Exit For
                End If
            Next

            file_elink(i) = "00001," & AZI_GNG_ANA & "," & CARDNUM_TMB & "," & Left(Mid(file_elink(i), 17, 20) & Space(20), 20) & ",00," & Microsoft.VisualBasic.Right(RicercaParametriINI(Array_TERM(iterm).Mac_Address, "TERM_NR", Array_TERM(iterm).Group), 2) & ";"
        Next

        File.WriteAllLines(Nome_file_Out, file_elink)
        ' The files read are deleted only when everything before went through.
        If Err.Number = 0 Then
            File.Delete(Nome_file_In)
            File.Delete(Nome_file_In2)
        End If

    End Sub

    ''' <summary>
    ''' Builds the reasons input file by removing every comma from each source line. The source is
    ''' deleted only when no error was recorded.
    ''' </summary>
    Private Sub CreaFileCaus(ByVal Nome_file_In As String, Nome_file_out As String)
        'LEGGE IL FILE CAUSALI E LO SALVA IN FORMATO AZ

        On Error Resume Next

        Dim file_elink() As String = File.ReadAllLines(Nome_file_In)

        For i = 0 To file_elink.Count - 1
            file_elink(i) = Replace(file_elink(i), ",", "")

        Next

        File.WriteAllLines(Nome_file_out, file_elink)

        If Err.Number = 0 Then File.Delete(Nome_file_In)

    End Sub

    Private Sub CreaFileAlarm(ByVal Nome_file_In As String, ByVal Nome_file_Out As String)

        On Error Resume Next

        Dim t_cont_intra As Integer

        Dim file_elink() As String = File.ReadAllLines(Nome_file_In)
        Dim Campi As String()

        For i = 0 To file_elink.Count - 1

            Campi = file_elink(i).Split(",")
            file_elink(i) = Microsoft.VisualBasic.Right(New String("0", 2) & i, 2) & ","

            For j = 0 To Campi.Count - 1
                If j = 0 Then
                    ' The time is rebuilt from the field's first two and last two characters, so
                    ' '0830' gives '08:30' and a three-character '830' gives '83:30'.
                    file_elink(i) = file_elink(i) & Left(Campi(j), 2) & ":" & Microsoft.VisualBasic.Right(Campi(j), 2) & ","
                End If
                If j = 2 Then
                    file_elink(i) = file_elink(i) & Campi(j) & ","
                End If
                If j = 3 Then
                    t_cont_intra = 1
                    ' Exactly seven SI/NO values are written from the first seven characters of
                    ' field 3. A '1' gives SI, and any other character gives NO, including a
                    ' missing one when the field is shorter.
                    Do While t_cont_intra <= 7
                        If t_cont_intra = 7 Then
                            file_elink(i) = file_elink(i) & IIf(Mid(Campi(j), t_cont_intra, 1) = "1", "SI", "NO")
                        Else
                            file_elink(i) = file_elink(i) & IIf(Mid(Campi(j), t_cont_intra, 1) = "1", "SI", "NO") & ","
                        End If
                        t_cont_intra = t_cont_intra + 1
                    Loop
                End If
            Next

        Next

        File.WriteAllLines(Nome_file_Out, file_elink)

        If Err.Number = 0 Then File.Delete(Nome_file_In)

    End Sub

    ''' <summary>
    ''' Converts a downloaded record file line by line through SaveToFile. When bVerificaData is
    ''' True, reformatted lines are kept only if dData is not later than the line's own date. Lines
    ''' whose date does not parse are kept. A missing file does nothing.
    ''' </summary>
    Private Sub Conversione_File(ByVal i As Integer, ByVal tmb_path As String, ByVal bVerificaData As Boolean, Optional ByVal dData As DateTime = Nothing)

        Try

            If File.Exists(tmb_path) Then

                Dim Text_file() As String = File.ReadAllLines(tmb_path)
                Dim tmb_cnt As Integer
                Dim ris As String


                For tmb_cnt = 0 To Text_file.Count - 1
                    ' Only lines exactly 36 characters long after trimming are reformatted; all
                    ' others pass through unchanged. The new line is '20' plus characters 17–18,
                    ' 14–15 and 11–12, then characters 20–21 and 23–24 with '00' seconds. Next
                    ' come 1 if the line contains an 'I' anywhere (else 0), characters 33–34,
                    ' characters 4–9, and the constant ',00,0,1'.
                    If Text_file(tmb_cnt).Trim().Length = 36 Then

                        'mm/gg/aa
                        ris = "20" & Mid(Text_file(tmb_cnt), 17, 2) & Mid(Text_file(tmb_cnt), 14, 2) & Mid(Text_file(tmb_cnt), 11, 2) & ","
                        ris = ris & Mid(Text_file(tmb_cnt), 20, 2) & Mid(Text_file(tmb_cnt), 23, 2) & "00,"
                        ris = ris & IIf(InStr(Text_file(tmb_cnt), "I") > 0, "1", "0") & ","
                        ris = ris & Mid(Text_file(tmb_cnt), 33, 2) & "," & Mid(Text_file(tmb_cnt), 4, 6) & ",00,0,1"

                        If bVerificaData Then

                            ' For the filter, the date is rebuilt as characters 11–12, '/',
                            ' characters 14–15, '/20', characters 17–18, and parsed under the
                            ' current culture. A record dated on the RECOVER day itself is kept.
                            If IsDate("" & Mid(Text_file(tmb_cnt), 11, 2) & "/" & Mid(Text_file(tmb_cnt), 14, 2) & "/20" & Mid(Text_file(tmb_cnt), 17, 2)) Then
                                If Not (dData > "" & Mid(Text_file(tmb_cnt), 11, 2) & "/" & Mid(Text_file(tmb_cnt), 14, 2) & "/20" & Mid(Text_file(tmb_cnt), 17, 2)) Then
                                    SaveToFile(ris, Array_TERM(i).Mac_Address, Array_TERM(i).Group, i)
                                End If
                            Else
                                SaveToFile(ris, Array_TERM(i).Mac_Address, Array_TERM(i).Group, i)
                            End If
                        Else
                            SaveToFile(ris, Array_TERM(i).Mac_Address, Array_TERM(i).Group, i)
                        End If

                    Else
                        SaveToFile(Text_file(tmb_cnt), Array_TERM(i).Mac_Address, Array_TERM(i).Group, i)
                    End If
                Next

                ' The file is deleted only after every line has been passed on. An exception
                ' during the loop skips the delete and is logged, so the file stays in place for
                ' the next conversion.
                File.Delete(tmb_path)

            End If
        Catch ex As Exception
            WriteToEventLog("Conversione File - " & tmb_path & " " & ex.Message, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
        End Try

    End Sub

    ''' <summary>
    ''' Moves a file into a folder by copying it under the same name into Copy_Path, overwriting any
    ''' file already there, and then deleting the original. Copy_Path must end with a separator. A
    ''' missing source, including an empty path, does nothing. If the copy fails, the error is
    ''' logged and the original stays in place.
    ''' </summary>
    Private Sub Taglia_file(ByVal Original_Path As String, ByVal Copy_Path As String)

        Try
            If File.Exists(Original_Path) Then
                If Trim(Original_Path) <> "" Then
                    File.Copy(Original_Path, Copy_Path & Path.GetFileName(Original_Path), True)
                End If
                File.Delete(Original_Path)
            End If
        Catch ex As Exception
            WriteToEventLog("Copia File - " & Original_Path & " IN " & Copy_Path & " " & ex.Message, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
        End Try

    End Sub

    ''' <summary>
    ''' Rotates cmdgong.log into its backup once the log is two or more calendar months old. The age
    ''' comes from the first line that parses as a date after '#' and '---' are removed. If no line
    ''' parses, the date stays Now and nothing happens.
    ''' </summary>
    Private Sub Gestione_Log(ByVal file_da_rin As String, ByVal file_da_elim As String)

        Try

            Dim DataFile As Date = Now()

            If File.Exists(file_da_rin) Then

                Dim Elenco_Righe As String()
                Dim ind As Integer
                Dim Data_str As String

                Elenco_Righe = File.ReadAllLines(file_da_rin)

                For ind = 0 To Elenco_Righe.Count - 1

                    Data_str = Elenco_Righe(ind).Replace("#", "").Replace("---", "")

                    If IsDate(Data_str) Then
                        DataFile = Data_str
                        Exit For
                    End If

                Next

                ' DateDiff counts month boundaries, so a first date anywhere in month M triggers
                ' rotation from the first day of month M+2. The old backup is deleted, the log is
                ' copied over it, and then the log itself is deleted.
                If DateDiff(DateInterval.Month, DataFile, Now()) >= 2 Then
                    If File.Exists(file_da_elim) Then File.Delete(file_da_elim)

                    File.Copy(file_da_rin, file_da_elim)
                    File.Delete(file_da_rin)

                End If


            End If

        Catch ex As Exception
            WriteToEventLog("Gestione cmdgong.log - " & ex.Message, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_GONG.txt")
        End Try

    End Sub

End Class
