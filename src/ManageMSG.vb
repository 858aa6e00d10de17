Imports System.Net.Sockets
Imports System.Text
Imports System.IO

''' <summary>
''' Serves one terminal connection from the listener: Gestione_Sessione reads the terminal's
''' opening message and identifies or registers the terminal, syncs its clock when configured to,
''' downloads the records in batches, commits them, writes them out, and then closes the socket.
''' </summary>
Public Class ManageMSG

    ''' <summary>
    ''' Shared by every instance, so it describes the listener as a whole and not a single
    ''' connection: Gestione_Sessione sets it True when a session starts and disconnetti sets it
    ''' False.
    ''' </summary>
    Public Shared Pending As Boolean
    ''' <summary>
    ''' The listening port as text; Ricezione_Timbrature stops reading when a reply line contains
    ''' "/" followed by this value.
    ''' </summary>
    Dim Porta As String
    Dim cSocket As TcpClient
    '-------------------------------------------------------------
    ' Funzione che gestisce tutte le richieste gestite dal listener
    '-------------------------------------------------------------
    Public Sub New(ByVal cSocket_MNG As TcpClient, ByVal TCP_PORT As String)
        ' Keeps the accepted client and its port for the single call to Gestione_Sessione that
        ' follows; no I/O happens here.
        cSocket = cSocket_MNG
        Porta = TCP_PORT
    End Sub
    ''' <summary>
    ''' Runs the whole session in order: identify, optional time sync, start-transfer command,
    ''' continuation commands until the declared count arrives, commit command with up to three
    ''' tries, save to file, disconnect.
    ''' </summary>
    Public Sub Gestione_Sessione()
        Dim bAxess As Boolean
        Dim Messaggio_Ricevuto As String
        Dim ASCIIEncoding As New System.Text.ASCIIEncoding
        ' This initial 10025-byte buffer only goes to the first read, which does not send it; the
        ' array returned by that read replaces it.
        Dim Messaggio_Da_Leggere As Byte() = New [Byte](10024) {}
        Dim Tipo_Rilevato As String = ""
        Dim Tipo_Dispositivo As String = ""
        Dim iTrnIni As Integer
        Dim iTrnFin As Integer
        Dim ArrTimb() As String
        bAxess = False
        ' Stays True for the whole session and is cleared only by disconnetti.
        Pending = True                                                         '  Flag che indica che c'è una richiesta pending
        ' Every path, an exception included, ends in Exit While after disconnetti, so the loop
        ' body runs once.
        While True
            Try
                Dim Comando_Inizio_Trasferimento As String
                Dim Comando_Fine_Trasferimento As String
                Dim Comando_Off_Line As String
                Dim iTerm As Integer
                Dim iDev As Integer
                Dim szAddress As String
                Dim networkStream As NetworkStream
                ' A new stream is wrapped around the same client socket on each pass; the client
                ' itself is never replaced.
                networkStream = New NetworkStream(cSocket.Client)
                ' With False nothing is sent: the terminal must speak first, and this call gathers
                ' whatever bytes arrive in one burst.
                Messaggio_Da_Leggere = Invio_RicezioneMessaggi(Messaggio_Da_Leggere, networkStream, False)
                Messaggio_Ricevuto = System.Text.Encoding.ASCII.GetString(Messaggio_Da_Leggere)
                WriteToEventLog("Listener TCP - Received Message " & Messaggio_Ricevuto, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                ' Axess mode is chosen only when the opening message is exactly 26 bytes long and
                ' its 15 characters from offset 8 hold one of the two names tested here; once set
                ' it stays True for the session.
                If Messaggio_Da_Leggere.Length = 26 AndAlso (ASCIIEncoding.GetString(Messaggio_Da_Leggere).Substring(8, 15) = "    XPocketPlus" OrElse ASCIIEncoding.GetString(Messaggio_Da_Leggere).Substring(8, 15) = "       XPkt COM") Then
                    bAxess = True
                End If
                ' A failed check ends the session at once. On success the device-type letter in
                ' Tipo_Dispositivo is kept in Tipo_Rilevato; later code passes Tipo_Dispositivo
                ' ("G", "O", "Z") to CalcCRC and the command helpers.
                If FindCRC(Tipo_Dispositivo, bAxess, Messaggio_Da_Leggere, Messaggio_Da_Leggere.Length, 0) = True Then
                    Tipo_Rilevato = Tipo_Dispositivo
                Else
                    disconnetti(networkStream, cSocket)
                    Exit While
                End If
                Dim Stringa_Messaggio As String
                Stringa_Messaggio = ASCIIEncoding.GetString(Messaggio_Da_Leggere)
                ' Mid is 1-based, so decoding starts at the second character; iDev goes back into
                ' every outgoing frame as two hex digits.
                iDev = DcharToByte(Mid(Stringa_Messaggio, 2))
                ' Zero-based offsets 4 to 7 hold the 4-character terminal address that keys the
                ' terminal list, as "GNG:" plus the trimmed address.
                szAddress = Stringa_Messaggio.Substring(4, 4)
                ' The 15 characters from offset 8 name the device model; padding is kept because
                ' the names are compared below with their leading spaces.
                Dim device As String = Stringa_Messaggio.Substring(8, 15)
                Dim Find_Terminal As Boolean = False
                Dim Find_TerminByTermnr As Boolean = False
                Dim szDevice As String = ""
                Dim iTerm1 As Integer = 0
                ' A terminal matches on its MAC entry, or else on its TERM_NR setting. If several
                ' entries match, the last one wins for both iTerm1 and szDevice.
                For iTerm = 0 To Array_TERM.Count - 1
                    If Array_TERM(iTerm).Mac_Address = "GNG:" & Trim(szAddress) Then
                        Find_Terminal = True
                        Array_TERM(iTerm).Tipo = Support.RicercaParametriINI(Array_TERM(iTerm).Mac_Address, "TYPE", Array_TERM(iTerm).Group)
                        iTerm1 = iTerm
                    ElseIf Support.RicercaParametriINI(Array_TERM(iTerm).Mac_Address, "TERM_NR", Array_TERM(iTerm).Group) = Right("0000" & szAddress, 4) Then
                        Find_TerminByTermnr = True
                        szDevice = Array_TERM(iTerm).Mac_Address
                    End If
                Next
                If Not Find_Terminal Then
                    ' An unknown address is registered as type "E" and its new index is used for
                    ' the rest of the session; no LastMsg timestamp is written on this path.
                    iTerm1 = Support.Creazione_Terminale_GNG(Find_TerminByTermnr, "GNG:" & Trim(szAddress), szAddress, Trim(device), "E", szDevice, "")
                Else
                    ' A known terminal whose configured TYPE is not "E" is dropped without any
                    ' download.
                    If Array_TERM(iTerm1).Tipo <> "E" Then
                        disconnetti(networkStream, cSocket)
                        Exit While
                    End If
                    Dim oldDateTime As DateTime = DateTime.Now
                    Dim MessaggioWrite As String = oldDateTime.ToString("ddMMyyyyHHmmss")
                    ' Writes the 14-digit day-month-year-hour-minute-second stamp, replacing the
                    ' previous file content; if the Log folder is missing the exception goes to
                    ' the outer Catch.
                    IO.File.WriteAllText(Array_TERM(iTerm1).OutputPath & Array_TERM(iTerm1).Folder & "\LOG\LastMsg.txt", MessaggioWrite)
                    Array_TERM(iTerm1).LAST_MSG = MessaggioWrite
                End If
                ' The six model names listed here use the command codes 43/44/45; every other
                ' model uses 40/41/42. The roles stay the same: start transfer, continue from an
                ' index, commit a range.
                If String.Compare(device, "      QuickPlus") = 0 OrElse String.Compare(device, "   Gong-MdcPlus") = 0 OrElse String.Compare(device, "    XPocketPlus") = 0 OrElse String.Compare(device, "         Q.GPRS") = 0 OrElse String.Compare(device, "          MDCOM") = 0 OrElse String.Compare(device, "       XPkt COM") = 0 Then
                    Comando_Inizio_Trasferimento = "43"
                    Comando_Fine_Trasferimento = "44"
                    Comando_Off_Line = "45"
                Else
                    Comando_Inizio_Trasferimento = "40"
                    Comando_Fine_Trasferimento = "41"
                    Comando_Off_Line = "42"
                End If
                If Tipo_Dispositivo = "G" Then
                    Tipo_Dispositivo = "O"
                End If

                'Prelevo le timbrature dopo la prima timbratura
                Dim SEND_DATE_HOUR As String = Support.RicercaParametriINI(Array_TERM(iTerm1).Mac_Address, "SEND_DATE_HOUR", Array_TERM(iTerm1).Group)
                ' The sync block runs only when SEND_DATE_HOUR is exactly "ALWAYS". Type "Z" or
                ' Axess terminals get a single 29 command; all others get OPEN, TI,SE and XX in
                ' that order.
                If SEND_DATE_HOUR = "ALWAYS" Then
                    If (SEND_DATE_HOUR = "ALWAYS") Then
                        If (Tipo_Dispositivo = "Z" OrElse bAxess) Then


                            Dim T_Offset As String
                            Dim dt_Now As DateTime

                            ' OFFSET_HOUR is added in minutes, not hours: "60" moves the clock one
                            ' hour ahead and "-30" moves it half an hour back. Text that is not
                            ' numeric makes CDbl throw into the outer Catch.
                            T_Offset = RicercaParametriINI(Array_TERM(iTerm1).Mac_Address, "OFFSET_HOUR", Array_TERM(iTerm1).Group)

                            If T_Offset <> "" Then
                                dt_Now = DateAdd(DateInterval.Minute, CDbl(T_Offset), DateTime.Now)
                            Else
                                dt_Now = DateTime.Now
                            End If
                            ' Richiesta data ed ora da Trasmettere
                            ' Creazione Comando_Data_Ora
                            Dim szMessagio As String
                            Dim szDateTime As String
                            ' Builds 14 digits as year-month-day-hour-minute-second; for example
                            ' 9:05:03 gives "090503" at the end.
                            szDateTime = String.Format("{0:D4}{1:D2}{2:D2}{3:D2}{4:D2}{5:D2}",
                                                       dt_Now.Year, dt_Now.Month, dt_Now.Day, dt_Now.Hour, dt_Now.Minute, dt_Now.Second)
                            ' Frame layout: control character 1, iDev as two hex digits (10 gives
                            ' "0A"), control character 2, "29", the date-time, control character
                            ' 3, a space, then CR.
                            szMessagio = String.Format("{0}{1:X2}{2}29{3}{4} " & vbCr, Convert.ToChar(1), iDev, Convert.ToChar(2), szDateTime, Convert.ToChar(3))
                            Messaggio_Da_Leggere = ASCIIEncoding.GetBytes(szMessagio)
                            ' Passing 1 as the last argument makes CalcCRC work on the whole
                            ' outgoing buffer before it is sent; the reply read by the next call
                            ' is not checked.
                            CalcCRC(Tipo_Dispositivo, bAxess, Messaggio_Da_Leggere, Messaggio_Da_Leggere.Length, 1)
                            Invio_RicezioneMessaggi(Messaggio_Da_Leggere, networkStream, True)
                        Else
                            ' Send OPEN
                            Dim szMessagio As String
                            ' The OPEN, time and XX frames end with control character 4 instead of
                            ' 3, and each one is sent and its reply awaited before the next is
                            ' built.
                            szMessagio = String.Format("{0}{1:X2}000101OPEN{2}32363331323200    {3}", Convert.ToChar(1), iDev, Convert.ToChar(2), Convert.ToChar(4))
                            Messaggio_Da_Leggere = ASCIIEncoding.GetBytes(szMessagio)
                            CalcCRC(Tipo_Dispositivo, bAxess, Messaggio_Da_Leggere, Messaggio_Da_Leggere.Length, 1)
                            Invio_RicezioneMessaggi(Messaggio_Da_Leggere, networkStream, True)

                            ' Send Time Sincro
                            Dim szTime As String = ""
                            ' szTime is filled by DWordToOchar from the seconds value that
                            ' StToSeconds returns for this terminal.
                            Call DWordToOchar(szTime, StToSeconds(iTerm1))
                            szMessagio = String.Format("{0}{1:X2}000101TI,SE{2}{3}    {4}", Convert.ToChar(1), iDev, Convert.ToChar(2), szTime, Convert.ToChar(4))
                            Messaggio_Da_Leggere = ASCIIEncoding.GetBytes(szMessagio)
                            CalcCRC(Tipo_Dispositivo, bAxess, Messaggio_Da_Leggere, Messaggio_Da_Leggere.Length, 1)
                            Invio_RicezioneMessaggi(Messaggio_Da_Leggere, networkStream, True)

                            ' Close OPEN
                            szMessagio = String.Format("{0}{1:X2}000101XX    {2}", Convert.ToChar(1), iDev, Convert.ToChar(4))
                            Messaggio_Da_Leggere = ASCIIEncoding.GetBytes(szMessagio)
                            CalcCRC(Tipo_Dispositivo, bAxess, Messaggio_Da_Leggere, Messaggio_Da_Leggere.Length, 1)
                            Invio_RicezioneMessaggi(Messaggio_Da_Leggere, networkStream, True)
                        End If
                        ' Retry is reset and then incremented, so after a sync it is always 1.
                        ' When SEND_DATE_HOUR is not "ALWAYS" it is left untouched.
                        Array_TERM(iTerm1).Retry = 0
                    End If
                    Array_TERM(iTerm1).Retry = Array_TERM(iTerm1).Retry + 1

                End If

                ' Restores the letter that FindCRC produced, undoing the "G" to "O" swap, for
                ' every command of the download.
                Tipo_Dispositivo = Tipo_Rilevato

                ' Send Comando_Inizio_Trasferimento
                Dim n_timb_Inviate As Integer = 0
                ' iTrnFin is still 0 here because the start-transfer frame carries no index; the
                ' reply holds the first record index and the declared count.
                Dim Info_timbrature As String = Ricevi_Timbrature(Tipo_Dispositivo, bAxess, szAddress, iDev, iTrnFin, iTrnIni, networkStream, Comando_Inizio_Trasferimento)
                ' The index is two decoded bytes, high then low, from characters 7 and 9: a high
                ' of 1 and a low of 44 give 1*256+44 = 300.
                iTrnIni = DcharToByte(Mid(Info_timbrature, 7)) * 256 + DcharToByte(Mid(Info_timbrature, 9))
                Dim n_Timb_Dich As Integer = Calcola_N_Timb(Info_timbrature)

                If n_Timb_Dich > 0 Then
                    ' Starts a one-slot list that Salva_Timbrature enlarges to the highest record
                    ' index it sees, so that records sit at their own index.
                    ReDim Preserve ArrTimb(0)
                    Dim n_Timb As Integer = 0
                    ' Returns the index of the last new record stored, or the old iTrnFin when
                    ' nothing new was parsed; it becomes the starting point of the next request.
                    iTrnFin = Salva_Timbrature(Info_timbrature, szAddress, iTerm1, iTrnFin, ArrTimb, n_Timb)
                    n_timb_Inviate = n_Timb
                    WriteToEventLog("Timbrature Dichiarate: " & n_Timb_Dich & " Timbrature Ricevute: " & n_timb_Inviate, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                    WriteToEventLog("COMANDO 40 A PARTIRE DA: " & iTrnIni & " FINO A " & iTrnFin, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                    Dim n_timb_Tot_Ric As Integer
                    n_timb_Tot_Ric = n_timb_Inviate
                    While True

                        System.Threading.Thread.Sleep(20)
                        ' Keeps asking while fewer records have arrived than were declared. For
                        ' example, 500 declared and 200 received in the first reply means more
                        ' continuation commands.
                        If (n_Timb_Dich > n_timb_Tot_Ric) Then
                            WriteToEventLog("COMANDO 41 A PARTIRE DA: " & iTrnFin, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")

                            ' Sends the continuation command with the last stored index as four
                            ' hex digits, so the terminal resumes after it.
                            Info_timbrature = Ricevi_Timbrature(Tipo_Dispositivo, bAxess, szAddress, iDev, iTrnFin, iTrnIni, networkStream, Comando_Fine_Trasferimento)
                            Dim iTrnFin_Prec As Integer = iTrnFin
                            ' A reply under 9 characters, including the empty string returned on
                            ' error, or one that holds no new record, ends the download even when
                            ' the count is short.
                            If Len(Info_timbrature) >= 9 Then
                                n_Timb = 0
                                iTrnFin = Salva_Timbrature(Info_timbrature, szAddress, iTerm1, iTrnFin, ArrTimb, n_Timb)
                                n_timb_Inviate = n_Timb
                                n_timb_Tot_Ric = n_timb_Tot_Ric + n_timb_Inviate

                                WriteToEventLog("Nel Loop - Timbrature Dichiarate: " & n_Timb_Dich & " Timbrature Ricevute: " & n_timb_Inviate & " di cui totali " & n_timb_Tot_Ric, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                                ' A reply with no new record would only be asked for again.
                                If n_timb_Inviate = 0 Then Exit While
                            Else
                                WriteToEventLog("Esco dal Loop2 " & Info_timbrature, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                                Exit While
                            End If
                        Else
                            WriteToEventLog("Esco dal Loop", 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                            Exit While
                        End If
                    End While
                    ' The commit is tried at most three times (counts 0, 1, 2), 500 ms apart; if
                    ' none returns "OK", nothing is written.
                    Dim cont_close_trn As Integer = 0
                    Do Until cont_close_trn > 2

                        ' The end index sent is the last index plus 1, except that a value over
                        ' 12000 is sent as 1: 11999 sends 12000, while 12000 sends 1.
                        If iTrnFin + 1 > 12000 Then
                            Dim n_open As Integer
                            n_open = 1
                            WriteToEventLog("Commit - Inizio: " & iTrnIni & " Fine +1 : " & n_open, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                            Info_timbrature = Ricevi_Timbrature(Tipo_Dispositivo, bAxess, szAddress, iDev, n_open, iTrnIni, networkStream, Comando_Off_Line)
                        Else
                            WriteToEventLog("Commit - Inizio: " & iTrnIni & " Fine +1 : " & iTrnFin + 1, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                            Info_timbrature = Ricevi_Timbrature(Tipo_Dispositivo, bAxess, szAddress, iDev, iTrnFin + 1, iTrnIni, networkStream, Comando_Off_Line)
                        End If

                        ' Records reach the output files only after the commit reply reads "OK",
                        ' so any that were not committed stay in memory only and are lost when the
                        ' session ends.
                        If Info_timbrature = "OK" Then

                            ' When the start index is greater than the last one the range has
                            ' wrapped: slots from iTrnIni to the end are written first, then slots
                            ' from 0 up to iTrnIni-1, so older records come out first. Empty slots
                            ' are skipped.
                            If (iTrnIni > iTrnFin) Then
                                For riga_array = iTrnIni To ArrTimb.Count - 1
                                    If ArrTimb(riga_array) <> "" Then
                                        SaveToFile(ArrTimb(riga_array), Array_TERM(iTerm1).Mac_Address, Array_TERM(iTerm1).Group, iTerm1)
                                    End If
                                Next
                                For riga_array = 0 To Math.Min(iTrnIni, ArrTimb.Count) - 1
                                    If ArrTimb(riga_array) <> "" Then
                                        SaveToFile(ArrTimb(riga_array), Array_TERM(iTerm1).Mac_Address, Array_TERM(iTerm1).Group, iTerm1)
                                    End If
                                Next
                            Else
                                ' Without a wrap the slots are written in index order from 0;
                                ' empty ones, which were never filled, are skipped.
                                For riga_array = 0 To ArrTimb.Count - 1
                                    If ArrTimb(riga_array) <> "" Then
                                        SaveToFile(ArrTimb(riga_array), Array_TERM(iTerm1).Mac_Address, Array_TERM(iTerm1).Group, iTerm1)
                                    End If
                                Next
                            End If
                            Exit Do
                        End If
                        System.Threading.Thread.Sleep(500)
                        cont_close_trn = cont_close_trn + 1
                    Loop
                End If
                ' Reached after the commit attempts, or at once when no records were declared; it
                ' always ends the session.
                disconnetti(networkStream, cSocket)
                Exit While
            Catch ex As Exception
                ' Logs the exception and ends the session, so the terminal is not left waiting on
                ' an open socket.
                WriteToEventLog("Listener TCP - Manage Message " & ex.ToString(), 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                disconnetti(Nothing, cSocket)
                Exit While
            End Try
        End While
    End Sub
    '-------------------------------------------------------------
    ' Funzione che calcola il numero di timbrature dichiarate
    '-------------------------------------------------------------
    Private Function Calcola_N_Timb(ByVal sMessaggio As String) As Integer
        ' The declared count uses the same high/low byte pairing as the start index, from
        ' characters 11 and 13: a high of 0 and a low of 25 give 25.
        Dim Valore As Integer
        Valore = DcharToByte(Mid(sMessaggio, 11)) * 256 + DcharToByte(Mid(sMessaggio, 13))
        Calcola_N_Timb = Valore
    End Function
    '-------------------------------------------------------------
    ' Funzione che costruisce il comando con il quale si richiedono 
    ' le timbrature e ne legge il risultato
    '-------------------------------------------------------------
    Private Function Ricevi_Timbrature(ByVal devType As String, ByVal isAxess As Boolean, ByVal szDev As String, _
                                       ByVal iDev As Integer, ByVal iTrnFin As Integer, ByVal iTrnini As Integer, _
                                       ByVal networkStream As NetworkStream, ByVal Tipo_Comando As String) As String

        ' Any exception is logged and turns into an empty string, which callers treat as a short
        ' or failed reply.
        Try
            Dim sMessaggio As String
            Dim Messaggio_Ricevuto As String
            Dim Messaggio_Ricevuto_Da_Terminale As Byte()
            sMessaggio = ""
            Dim ASCIIEncoding As New System.Text.ASCIIEncoding, iLen As Integer
            ' iLen is the exact frame length passed to CalcCRC: 9 for start (1+2+1+2+1+space+CR),
            ' 13 with one 4-hex-digit index, 17 with two. Any other code leaves the message empty
            ' and iLen 0.
            If Tipo_Comando = "43" Or Tipo_Comando = "40" Then
                sMessaggio = String.Format("{0}{1:X2}{2}{3}{4} " & vbCr, Convert.ToChar(1), iDev, Convert.ToChar(2), Tipo_Comando, Convert.ToChar(3))
                iLen = 9
            End If
            If Tipo_Comando = "44" Or Tipo_Comando = "41" Then
                ' The continuation frame carries iTrnFin as four uppercase hex digits; 300 becomes
                ' "012C".
                sMessaggio = String.Format("{0}{1:X2}{2}{3}{4:X4}{5} " & vbCr, Convert.ToChar(1), iDev, Convert.ToChar(2), Tipo_Comando, iTrnFin, Convert.ToChar(3))
                iLen = 13
            End If
            If Tipo_Comando = "45" Or Tipo_Comando = "42" Then
                ' The commit frame carries the start index first, then the end index, each as four
                ' hex digits.
                sMessaggio = String.Format("{0}{1:X2}{2}{3}{4:X4}{5:X4}{6} " & vbCr, Convert.ToChar(1), iDev, Convert.ToChar(2), Tipo_Comando, iTrnini, iTrnFin, Convert.ToChar(3))
                iLen = 17
            End If

            Dim buffTx() As Byte = ASCIIEncoding.GetBytes(sMessaggio)
            CalcCRC(devType, isAxess, buffTx, iLen, 1)
            ' Sends the frame and collects the reply text until one of Ricezione_Timbrature's stop
            ' rules fires; for codes 42 and 45 the reply is reduced to "OK" or "KO".
            Messaggio_Ricevuto_Da_Terminale = Ricezione_Timbrature(buffTx, networkStream, devType, szDev, isAxess, Tipo_Comando)

            Messaggio_Ricevuto = ASCIIEncoding.GetString(Messaggio_Ricevuto_Da_Terminale)

            Ricevi_Timbrature = Messaggio_Ricevuto
        Catch ex As Exception
            WriteToEventLog("Listener TCP - Ricevi_Timbrature " & ex.ToString(), 0, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
            Ricevi_Timbrature = ""
        End Try
    End Function
    '-------------------------------------------------------------
    ' Funzione serve a salvare i dati delle timbrature secondo il tracciato 
    ' utilizzato da ZGate
    '-------------------------------------------------------------
    Private Function Salva_Timbrature(ByVal Timbrature As String, ByVal szDev As String, ByVal iTerm As Integer, ByVal iTrnFin As Integer, ByRef Lista_Timb() As String, ByRef N_Timb As Integer) As Integer

        ' Parses a reply split into CR-terminated lines, turns each 48- or 42-character record
        ' into a comma-separated line stored at its own record index in Lista_Timb, and counts
        ' newly filled slots in N_Timb.
        Try

            Dim RigheTimbrature() As String
            Dim Secondi As UInt32

            Dim DatiTimb As String
            Dim lDateTime As DateTime
            Dim s As String

            Dim o As Integer
            ' Splitting on CR leaves the last piece empty or partial; pieces of other lengths are
            ' only logged.
            RigheTimbrature = Timbrature.Split(vbCr)
            Dim RIS As String = ""
            ' The old last index is returned when no new record is stored, so the caller keeps its
            ' position.
            Salva_Timbrature = iTrnFin

            For o = 0 To RigheTimbrature.Count - 1
                If RigheTimbrature(o).Length = 48 Then
                    ' Mid assignments below overwrite characters in place and never change the
                    ' 40-character length; longer values are cut at the end of the buffer.
                    DatiTimb = New String(" ", 40)                                ' alloca spazio per elaborazione buffer
                    ' Positions 1-3 take two digits and a space; 4-12 take the nine-digit number
                    ' read at character 15, padded with leading zeros.
                    Mid(DatiTimb, 1) = String.Format("{0:D2} ", DcharToByte(Mid(RigheTimbrature(o), 11)))
                    s = String.Format("{0:D9}", OcharToDWord(Mid(RigheTimbrature(o), 15)))
                    Mid(DatiTimb, 4) = s

                    Mid(DatiTimb, 13) = " "

                    ' Seconds decoded from character 23 become a date through SecondsToSt; it is
                    ' written as day/month/two-digit year hour:minute at positions 14-27.
                    Secondi = OcharToDWord(Mid(RigheTimbrature(o), 23))
                    SecondsToSt(lDateTime, Secondi)                           ' conversione  secondi lDateTime
                    Mid(DatiTimb, 14) = String.Format("{0:D2}/{1:D2}/{2:D2} {3:D2}:{4:D2}",
                          lDateTime.Day, lDateTime.Month, lDateTime.Year Mod 100, lDateTime.Hour, lDateTime.Minute)
                    Mid(DatiTimb, 28) = " "

                    ' Bit 4 of the status byte at character 31 chooses the direction letter at
                    ' position 29: 0 gives "U" and 1 gives "I".
                    Mid(DatiTimb, 29) = If((DcharToByte(Mid(RigheTimbrature(o), 31)) And &H4) = 0, "U", "I")

                    Mid(DatiTimb, 30) = " "
                    ' Needs szDev to have at least 4 characters; a shorter one throws into the
                    ' Catch and stops parsing the remaining lines.
                    Mid(DatiTimb, 31) = szDev.Substring(0, 4)                              ' Numero di terminale o gruppo
                    Mid(DatiTimb, 35) = " "
                    Mid(DatiTimb, 36) = String.Format("{0:D2} ", DcharToByte(Mid(RigheTimbrature(o), 33)))

                    ' "M" only when both bits of mask &H60 are set; a single bit, such as &H20
                    ' alone, gives "P".
                    If (DcharToByte(Mid(RigheTimbrature(o), 31)) And &H60) = &H60 Then
                        Mid(DatiTimb, 39) = "M "
                    Else
                        Mid(DatiTimb, 39) = "P "
                    End If

                    Dim K_Int As Integer

                    ' The record index comes from characters 7 and 9 as high and low bytes, the
                    ' same pairing as the start index.
                    K_Int = DcharToByte(Mid(RigheTimbrature(o), 7)) * 256 + DcharToByte(Mid(RigheTimbrature(o), 9))

                    ' A slot beyond the list grows it, filling the gap with Nothing; that counts
                    ' as empty, so a gap can be filled later by a record at that index.
                    If Lista_Timb.Count - 1 < K_Int Then
                        ReDim Preserve Lista_Timb(K_Int)
                        ' Output line: "20" plus year, month, day; then hour, minute and seconds
                        ' (9 seconds gives "09"); then 1 for "I" or 0; then the two-digit field;
                        ' then the nine-digit number; then a fixed tail.
                        RIS = "20" & Mid(DatiTimb, 20, 2) & Mid(DatiTimb, 17, 2) & Mid(DatiTimb, 14, 2) & ","
                        RIS = RIS & Mid(DatiTimb, 23, 2) & Mid(DatiTimb, 26, 2) & Microsoft.VisualBasic.Right("00" & lDateTime.Second, 2) & ","
                        RIS = RIS & IIf(InStr(DatiTimb, "I") > 0, "1", "0") & ","
                        RIS = RIS & Mid(DatiTimb, 36, 2) & "," & Mid(DatiTimb, 4, 9) & ",00,0,1"
                        Lista_Timb(K_Int) = RIS

                        N_Timb = N_Timb + 1
                        Salva_Timbrature = K_Int

                    ElseIf Lista_Timb(K_Int) = "" Then
                        N_Timb = N_Timb + 1
                        RIS = "20" & Mid(DatiTimb, 20, 2) & Mid(DatiTimb, 17, 2) & Mid(DatiTimb, 14, 2) & ","
                        RIS = RIS & Mid(DatiTimb, 23, 2) & Mid(DatiTimb, 26, 2) & Microsoft.VisualBasic.Right("00" & lDateTime.Second, 2) & ","
                        RIS = RIS & IIf(InStr(DatiTimb, "I") > 0, "1", "0") & ","
                        RIS = RIS & Mid(DatiTimb, 36, 2) & "," & Mid(DatiTimb, 4, 9) & ",00,0,1"
                        Lista_Timb(K_Int) = RIS
                        Salva_Timbrature = K_Int
                    End If

                ElseIf RigheTimbrature(o).Length = 42 Then

                    ' The 42-character layout carries its date and time as plain digits; a
                    ' 43-character buffer holds them as dd/MM/20yy HH:mm before they are
                    ' reordered.
                    DatiTimb = New String(" ", 43)                                ' alloca spazio per elaborazione buffer

                    Mid(DatiTimb, 1) = String.Format("{0} {1} ", szDev, DcharToByte(Mid(RigheTimbrature(o), 9)))
                    ' The raw digits are rearranged from year, month, day at characters 23-28 into
                    ' day/month/20year; hour and minute come from characters 29-32.
                    Mid(DatiTimb, 8) = String.Format("{0:D2} {1:D9} {2}{3}/{4}{5}/20{6}{7} {8}{9}:{10}{11} ",
                                DcharToByte(Mid(RigheTimbrature(o), 13)),
                                OcharToLong(Mid(RigheTimbrature(o), 15)),
                                Mid(RigheTimbrature(o), 27, 1),
                                Mid(RigheTimbrature(o), 28, 1),
                                Mid(RigheTimbrature(o), 25, 1),
                                Mid(RigheTimbrature(o), 26, 1),
                                Mid(RigheTimbrature(o), 23, 1),
                                Mid(RigheTimbrature(o), 24, 1),
                                Mid(RigheTimbrature(o), 29, 1),
                                Mid(RigheTimbrature(o), 30, 1),
                                Mid(RigheTimbrature(o), 31, 1),
                                Mid(RigheTimbrature(o), 32, 1)
                                )
                    ' Needs at least six characters from character 33 onward, otherwise Substring
                    ' throws into the Catch.
                    Mid(DatiTimb, 38) = Mid(RigheTimbrature(o), 33).Substring(0, 6)

                    ' Puts out year (4 digits), month and day, then hour and minute with seconds
                    ' always "00", since this layout has no seconds.
                    RIS = Mid(DatiTimb, 27, 4) & Mid(DatiTimb, 24, 2) & Mid(DatiTimb, 21, 2) & ","
                    RIS = RIS & Mid(DatiTimb, 32, 2) & Mid(DatiTimb, 35, 2) & "00" & ","
                    ' The direction flag is 1 when the character at INDEX_ELINK is "0", and 0
                    ' otherwise.
                    RIS = RIS & IIf(Mid(RigheTimbrature(o), ZGATE.INDEX_ELINK, 1) = "0", "1", "0") & ","
                    RIS = RIS & Mid(DatiTimb, 42, 2) & "," & Mid(DatiTimb, 11, 9) & ",00,0,1"

                    Dim K_Int As Integer
                    K_Int = DcharToByte(Mid(RigheTimbrature(o), 7)) * 256 + DcharToByte(Mid(RigheTimbrature(o), 9))

                    If Lista_Timb.Count - 1 < K_Int Then
                        ReDim Preserve Lista_Timb(K_Int)
                        RIS = Mid(DatiTimb, 27, 4) & Mid(DatiTimb, 24, 2) & Mid(DatiTimb, 21, 2) & ","
                        RIS = RIS & Mid(DatiTimb, 32, 2) & Mid(DatiTimb, 35, 2) & "00" & ","
                        RIS = RIS & IIf(Mid(RigheTimbrature(o), ZGATE.INDEX_ELINK, 1) = "0", "1", "0") & ","
                        RIS = RIS & Mid(DatiTimb, 42, 2) & "," & Mid(DatiTimb, 11, 9) & ",00,0,1"

                        Lista_Timb(K_Int) = RIS
                        N_Timb = N_Timb + 1
                        Salva_Timbrature = K_Int
                    ElseIf Lista_Timb(K_Int) = "" Then
                        N_Timb = N_Timb + 1
                        RIS = Mid(DatiTimb, 27, 4) & Mid(DatiTimb, 24, 2) & Mid(DatiTimb, 21, 2) & ","
                        RIS = RIS & Mid(DatiTimb, 32, 2) & Mid(DatiTimb, 35, 2) & "00" & ","
                        RIS = RIS & IIf(Mid(RigheTimbrature(o), ZGATE.INDEX_ELINK, 1) = "0", "1", "0") & ","
                        RIS = RIS & Mid(DatiTimb, 42, 2) & "," & Mid(DatiTimb, 11, 9) & ",00,0,1"

                        Lista_Timb(K_Int) = RIS
                        Salva_Timbrature = K_Int
                    End If
                Else
                    ' Logs the length of any line that matches neither layout, including the empty
                    ' piece after the last CR.
                    WriteToEventLog("Lunghezza: " & RigheTimbrature(o).Length, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                End If
            Next
        Catch ex As Exception
            ' Logs and returns the index reached so far; records already stored stay in the list.
            WriteToEventLog("Listener TCP - Salva_Timbrature " & ex.ToString(), 0, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
        End Try
    End Function
    '-------------------------------------------------------------
    ' Codice originale utilizzato dal demone ZGate
    '-------------------------------------------------------------
    Private Function ReadCommBlock(ByVal szDevType As String, ByVal szAddress As String, ByVal isAxess As Boolean, ByVal iBuffLen As Integer, ByVal buffRx() As Byte) As Integer
        ' Parameters:
        '  szAddress: gruppo/terminale
        '  iBuffLen: n.ro max di bytes accettati dal buffer
        '     ( se iBuffLen < 0, ripristino di dati già acquisiti nel buffer )
        '  buffRx: buffer da leggere
        ' Return: n.ro effettivo di bytes letti nel buffer (se negativo, buffer non valido)
        Dim ASCIIEncoding As New System.Text.ASCIIEncoding, i As Integer, iPos As Integer = 0
        Dim StoredBufferLen As Long = 0 ' dati rimasti nel buffer dopo il +6 trovato nel msg.
        Dim iStartMsgChar As SByte = If(String.Compare(szDevType, "O") = 0, 4, 13)
        Try

            ReadCommBlock = 0                                          ' Inizializza esito lettura messaggio

            If iBuffLen > 0 Then
                i = 0
                ReadCommBlock = iBuffLen
                iBuffLen = 0
            End If
            If iBuffLen < 0 Then
                ReadCommBlock = -iBuffLen
                iBuffLen = 0
            End If
            For i = 0 To ReadCommBlock - 1
                If buffRx(i) = iStartMsgChar Then Exit For
            Next
            If (ReadCommBlock > 0 AndAlso i > 0 AndAlso i < ReadCommBlock) Then
                iBuffLen = ReadCommBlock - (i + 1) ' riduzione di dimensione buffer
                iPos = i + 1                       ' posizione i mancante
                ReadCommBlock = i + 1
            End If
            If CheckStartMsg(szDevType, isAxess, buffRx) = False Then Return -ReadCommBlock ' start msg non valido
            If CheckEndMsg(szDevType, isAxess, buffRx, ReadCommBlock) = False Then Return -ReadCommBlock ' end msg non valido
            If CheckMsg(szDevType, isAxess, "1", ASCIIEncoding.GetString(buffRx)) = False Then Return -ReadCommBlock ' msg non valido
            If CalcCRC(szDevType, isAxess, buffRx, ReadCommBlock, 0) = False Then Return -ReadCommBlock ' msg non valido
        Catch ex As Exception
            WriteToEventLog("Listener TCP - ReadCommBlock " & ex.ToString(), 0, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
        End Try
    End Function
    '-------------------------------------------------------------
    ' Funzione che manda un comando al terminale e restituise il messaggio che ha generato
    '-------------------------------------------------------------
    Private Function Invio_RicezioneMessaggi(ByVal Messaggio_Da_Inviare As Byte(), ByVal NetworkStream As NetworkStream, ByVal b_Invia_Ricevi As Boolean) As Byte()
        ' With True, sends the frame, then spins until data is available; with False it only
        ' reads. Either way it returns every byte gathered in one burst.
        Dim b_Buffer(10024) As Byte
        Dim Msg_Total(0) As Byte
        Dim Letture As Integer = 0

        Try
            If (b_Invia_Ricevi = True) Then

                WriteToEventLog("Messaggio Inviato: " & System.Text.ASCIIEncoding.ASCII.GetString(Messaggio_Da_Inviare), 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                NetworkStream.Write(Messaggio_Da_Inviare, 0, Messaggio_Da_Inviare.Length)
                Do
                Loop Until NetworkStream.DataAvailable
            End If
            Dim bytesread As Integer
            Dim msg_ricevuto As String
            Dim pos_start As Integer
            ' Reading stops when no data is waiting after a 100 ms pause, so a reply that arrives
            ' in slow pieces can be cut short.
            Do
                System.Threading.Thread.Sleep(100)

                bytesread = NetworkStream.Read(b_Buffer, 0, b_Buffer.Length)
                Letture += 1
                ' The one-byte starting array counts as empty, so the first chunk replaces it
                ' instead of being appended after its zero byte.
                If Letture = 1 Then
                    pos_start = 0
                Else
                    pos_start = Msg_Total.Length
                End If
                ' Grows the total by the bytes actually read and copies the chunk to its end.
                Array.Resize(Msg_Total, pos_start + bytesread)
                Array.Copy(b_Buffer, 0, Msg_Total, pos_start, bytesread)
                System.Threading.Thread.Sleep(100)
                WriteToEventLog("Messaggio Ricevutotest: " & System.Text.ASCIIEncoding.ASCII.GetString(Msg_Total), 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
            Loop While NetworkStream.DataAvailable

            msg_ricevuto = System.Text.ASCIIEncoding.ASCII.GetString(Msg_Total)
            WriteToEventLog("Messaggio Ricevuto: " & msg_ricevuto, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")

        Catch ex As Exception
            WriteToEventLog("Listener TCP - Invio_RicezioneMessaggi " & ex.ToString(), 0, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
        End Try

        ' On an exception the bytes gathered so far are returned, and this may be only the single
        ' zero byte it started with.
        Return Msg_Total
    End Function
    '-------------------------------------------------------------
    ' Funzione che restituise le timbrature chiamadola 
    '-------------------------------------------------------------
    Function Ricezione_Timbrature(ByVal Messaggio_Da_Inviare As Byte(), ByVal NetworkStream As NetworkStream, ByVal szDevType As String, ByVal szAddress As String, ByVal isAxess As Boolean, ByVal tipo_comando As String) As Byte()
        ' Sends a command and keeps reading until the last non-empty line of the collected text
        ' meets a stop rule, then returns all the bytes, or "OK"/"KO" for codes 42 and 45.
        Dim N_Char As Integer
        Dim b_Buffer(10024) As Byte
        Dim Msg_Total(0) As Byte
        N_Char = 0
        Try
            NetworkStream.Write(Messaggio_Da_Inviare, 0, Messaggio_Da_Inviare.Length)
            WriteToEventLog("Messaggio Inviato: " & System.Text.ASCIIEncoding.ASCII.GetString(Messaggio_Da_Inviare), 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
            System.Threading.Thread.Sleep(100)
            ' Waits up to about four seconds (41 polls of 100 ms) for the first reply bytes, then
            ' reads anyway; Read blocks if nothing has come.
            While Not NetworkStream.DataAvailable
                System.Threading.Thread.Sleep(100)
                N_Char = N_Char + 1
                If N_Char > 40 Then
                    Exit While
                End If
            End While
            N_Char = 1
            Do
                Dim bytesread As Integer
                System.Threading.Thread.Sleep(100)

                bytesread = NetworkStream.Read(b_Buffer, 0, b_Buffer.Length)
                ' The terminal closed the connection: nothing more will come.
                If bytesread = 0 Then Exit Do
                N_Char = N_Char + 1
                Dim pos_start As Integer
                ' Only the first chunk replaces the one-byte starting array.
                If N_Char = 2 Then
                    pos_start = 0
                Else
                    pos_start = Msg_Total.Length
                End If
                Array.Resize(Msg_Total, pos_start + bytesread)
                Array.Copy(b_Buffer, 0, Msg_Total, pos_start, bytesread)
                Dim msg_ricevuto As String
                msg_ricevuto = System.Text.ASCIIEncoding.ASCII.GetString(Msg_Total)
                WriteToEventLog("Messaggio_Ricevuto: " & msg_ricevuto, 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                Dim ArrTimb() As String
                ' Only the last non-empty line is judged on each pass; Exit For at the end sends
                ' control back to read more.
                ArrTimb = msg_ricevuto.Split(vbCr)
                If ArrTimb.Count > 1 Then
                    For riga = ArrTimb.Count - 1 To 0 Step -1
                        If ArrTimb(riga).Length > 0 Then
                            ' For the commit codes 42 and 45 the result is binary: CheckAnswer
                            ' returning 0 gives "OK", and anything else gives "KO".
                            If tipo_comando = "42" Or tipo_comando = "45" Then
                                WriteToEventLog("42 - Messaggio Ricevuto: " & ArrTimb(riga) & " RISP " & CheckAnswer(szDevType, isAxess, ArrTimb(riga) & vbCr, ArrTimb(riga).Length + 1), 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                                If CheckAnswer(szDevType, isAxess, ArrTimb(riga) & vbCr, ArrTimb(riga).Length + 1) = 0 Then
                                    Return System.Text.ASCIIEncoding.ASCII.GetBytes("OK")
                                Else
                                    Return System.Text.ASCIIEncoding.ASCII.GetBytes("KO")
                                End If
                            ElseIf CheckAnswer(szDevType, isAxess, ArrTimb(riga) & vbCr, ArrTimb(riga).Length + 1) >= 0 Then
                                WriteToEventLog("Uscito per Protocollo.CheckAnswer", 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                                Exit Do

                            ElseIf tipo_comando = "43" Or tipo_comando = "40" Or tipo_comando = "44" Or tipo_comando = "41" Then

                                If ArrTimb(riga).Length + 1 = 9 Then

                                    ' A 9-byte frame ends reading only if control characters 1, 2
                                    ' and 3 and CR sit at offsets 0, 3, 6 and 8, the same shape as
                                    ' the start command.
                                    If Not (System.Text.ASCIIEncoding.ASCII.GetBytes(ArrTimb(riga) & vbCr)(0) <> 1 OrElse System.Text.ASCIIEncoding.ASCII.GetBytes(ArrTimb(riga) & vbCr)(3) <> 2 OrElse System.Text.ASCIIEncoding.ASCII.GetBytes(ArrTimb(riga) & vbCr)(6) <> 3 OrElse System.Text.ASCIIEncoding.ASCII.GetBytes(ArrTimb(riga) & vbCr)(8) <> 13) Then
                                        WriteToEventLog("Uscito per ArrTimb(xz).Length  = 9" & ArrTimb(riga), 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                                        Exit Do
                                    End If

                                ElseIf tipo_comando = "43" Or tipo_comando = "40" Then
                                    ' A 17-character start reply that is the only line and
                                    ' declares zero records ends reading, since no batch will
                                    ' follow.
                                    If ArrTimb(riga).Length + 1 = 17 And riga = 0 Then
                                        If Calcola_N_Timb(ArrTimb(riga) & vbCr) = 0 Then
                                            WriteToEventLog("Uscito perCalcola_N_Timb(ArrTimb(xz) & vbCr) = 0 ", 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                                            Exit Do
                                        End If
                                    End If
                                End If
                                ' A line that contains "/" plus the listening port also ends
                                ' reading.
                                If ArrTimb(riga).Contains("/" & Porta) Then
                                    WriteToEventLog("Uscito per /PORTA", 1, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
                                    Exit Do
                                End If
                            End If
                            Exit For
                        End If
                    Next
                End If

            Loop

        Catch ex As Exception
            WriteToEventLog("Listener TCP - Ricezione_Timbrature " & ex.ToString(), 0, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
        End Try

        Return Msg_Total
    End Function

    Private Sub disconnetti(ByVal NetworkStream As NetworkStream, ByVal clientSocket As TcpClient)
        Try
            ' Closes the underlying socket and then the client. The flags are cleared only if both
            ' close without throwing.
            clientSocket.Client.Close()
            clientSocket.Close()
            clientSocket = Nothing
            ' Clears the shared Pending and Stop_Elink flags, so the listener sees no request in
            ' progress.
            Pending = False
            Stop_Elink = False

        Catch ex As Exception
            WriteToEventLog("Disconnetti " & ex.ToString(), 0, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
        End Try
    End Sub

End Class
