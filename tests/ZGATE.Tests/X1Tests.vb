' Integration tests that start the gateway service on a free local port, act as an X1 terminal by
' calling its batch, online and keepalive URLs with WebClient, and check both the text replies and
' the files left in the output folder. Each test builds a configuration through Avvia, runs its
' requests, and stops the service in a Finally block so a failed assertion does not leave it
' running. The online test also starts the portal program in the background, and the service is
' pointed at it through the terminal section.
Imports System.Net

Public Class X1Tests

    Private Const MAC As String = "00:11:22:33:44:55"

    ''' <summary>
    ''' Starts the service with the X1 listener and one terminal, whose section ends with Righe.
    ''' </summary>
    Private Shared Function Avvia(ByRef Url As String, ByVal ParamArray Righe() As String) As Cartella
        ' The port is written to port.txt before Avvia so the service listens on it, and the same
        ' number builds the Url handed back through the ByRef argument.
        Dim Porta As Integer = Cartella.PortaLibera()
        ' The bracketed MAC opens the terminal section, so any extra Righe, including further
        ' sections, follow this terminal's folder X1_01.
        Dim Servizio As New Cartella({"[" & MAC & "]", "TERM_NR=0001", "FOLDER=X1_01"}.Concat(Righe).ToArray())
        Servizio.Scrivi("port.txt", Porta.ToString())
        Servizio.Avvia()
        Url = "http://127.0.0.1:" & Porta & "/"
        Return Servizio
    End Function

    <Fact>
    Public Sub Batch_is_saved_and_acknowledged_keepalive_syncs_and_unknown_mac_is_refused()
        Dim Url As String = ""
        Dim Servizio As Cartella = Avvia(Url, "SEND_DATE_HOUR=ALWAYS", "OFFSET_HOUR=60")
        Try
            Using Http As New WebClient
                ' The trsn fields give date 20261218 and time 083000, and 12345 is the badge. The
                ' reply echoes localtrsn=17, and the stored record pads the badge to ten digits
                ' (0000012345) and rewrites the date as 18/12/2026.
                Assert.Equal("Z-GATE" & vbCrLf & "localtrsn=17" & vbCrLf, Http.DownloadString(Url & "batch?mac=" & MAC & "&trsn=20261218,083000,1,01,12345,00,0,1&localtrsn=17"))
                Assert.Equal({"0001;0000012345;18/12/2026;08:30:00;I;01"}, Cartella.Tmb())

                Dim Risposta As String = Http.DownloadString(Url & "keepalive?mac=" & MAC)
                ' OFFSET_HOUR=60 shifts the time sent to the terminal by 60 minutes, so the
                ' expected date and hour come from Now plus 60 minutes. Only the hour is compared.
                Assert.Contains(vbCrLf & "date=" & Now.AddMinutes(60).ToString("yyyyMMdd") & vbCrLf & "time=" & Now.AddMinutes(60).ToString("HH"), Risposta)
                Assert.StartsWith(Now.ToString("ddMMyyyy"), File.ReadAllText(Cartella.Uscita & "X1_01/LOG/LastMsg.txt"))

                ' A MAC with no configured section must get HTTP 404, which WebClient raises as a
                ' WebException carrying the response.
                Dim Rifiuto = Assert.Throws(Of WebException)(Function() Http.DownloadString(Url & "keepalive?mac=99:99"))
                Assert.Equal(HttpStatusCode.NotFound, CType(Rifiuto.Response, HttpWebResponse).StatusCode)
            End Using
        Finally
            Servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub Online_punch_is_checked_by_the_portal_by_envelope_and_by_proxy()
        Dim Portale As Integer = Cartella.PortaLibera()
        Dim Badge As String = Path.Combine(Cartella.Programma, "badges.txt")
        File.WriteAllLines(Badge, {"12345", "555|0001_2_5_1", "A&B"})
        ' The portal runs on its own free port and reads the badge list written just above. 12345,
        ' 555 and A&B are listed there, while 999 is not.
        Cartella.InSottofondo(Sub() Portal.Program.Main({Portale.ToString(), Badge}))
        Dim Url As String = ""
        Dim Servizio As Cartella = Avvia(Url, "Z-PORTAL_GAW_URL=http://127.0.0.1:" & Portale, "ONLINE_RETRY=1")
        Try
            Using Http As New WebClient
                Dim Timbratura As String = Url & "online?mac=" & MAC & "&trsn=20261218,083000,1,01,"
                ' MODALITA is switched between 1 and 0 during the test, and the same refused badge
                ' 999 is checked under both values.
                WriteINIString("GLOBAL", "MODALITA", "1")
                Assert.Equal("Z-GATE" & vbCrLf & "screen=12345" & vbCrLf & "beep=1" & vbCrLf & "relay=1,10" & vbCrLf, Http.DownloadString(Timbratura & "12345,00,0,1"))
                Assert.Equal("Z-GATE" & vbCrLf & "screen=Accesso Negato" & vbCrLf & "beep=3" & vbCrLf & "relay=0" & vbCrLf, Http.DownloadString(Timbratura & "999,00,0,1"))
                ' The badge is sent URL-encoded as A%26B, and the screen line must show it decoded
                ' as A&B.
                Assert.Equal("Z-GATE" & vbCrLf & "screen=A&B" & vbCrLf & "beep=1" & vbCrLf & "relay=1,10" & vbCrLf, Http.DownloadString(Timbratura & "A%26B,00,0,1"))
                WriteINIString("GLOBAL", "MODALITA", "0")
                Assert.Equal("Z-GATE" & vbCrLf & "screen=555" & vbCrLf & "beep=1" & vbCrLf & "relay=1,10" & vbCrLf, Http.DownloadString(Timbratura & "555,00,0,1"))
                Assert.Equal("Z-GATE" & vbCrLf & "screen=Accesso Negato" & vbCrLf & "beep=3" & vbCrLf & "relay=0" & vbCrLf, Http.DownloadString(Timbratura & "999,00,0,1"))
            End Using
            ' After the punches, the terminal folder is expected to hold a relay.cmd whose content
            ' is relay=2,50.
            Assert.Equal("relay=2,50" & vbCrLf, File.ReadAllText(Cartella.Uscita & "X1_01/relay.cmd"))
        Finally
            Servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub Files_for_the_terminal_are_sent_again_until_their_hash_confirms_them()
        Dim Url As String = ""
        Dim Servizio As Cartella = Avvia(Url, "INPUT_ANA=users.txt")
        Try
            Using Http As New WebClient
                Dim Keepalive As String = Url & "keepalive?mac=" & MAC
                ' With no users file present, keepalive replies with the bare Z-GATE header.
                Assert.Equal("Z-GATE" & vbCrLf, Http.DownloadString(Keepalive))
                File.WriteAllText(Cartella.Uscita & "X1_01/users.txt", "1,AZ,12345,ROSSI,X,00,MARIO" & vbCrLf & "2,AZ,678,BIANCHI,X" & vbCrLf)
                ' A directory named command.cmd makes writing the command file fail, and the next
                ' assertion expects users.txt to stay unconsumed.
                Directory.CreateDirectory(Cartella.Uscita & "X1_01/command.cmd")
                Assert.Equal("Z-GATE" & vbCrLf, Http.DownloadString(Keepalive))
                Assert.True(File.Exists(Cartella.Uscita & "X1_01/users.txt"))
                Directory.Delete(Cartella.Uscita & "X1_01/command.cmd")

                Dim Primo As String = Http.DownloadString(Keepalive)
                ' The hash in the reply must match MD5CalcFile of the command.cmd content written
                ' to disk.
                Dim Hash As String = MD5CalcFile(File.ReadAllText(Cartella.Uscita & "X1_01/command.cmd"))
                Assert.StartsWith("Z-GATE" & vbCrLf & "file=command.cmd" & vbCrLf & "hash=" & Hash & vbCrLf, Primo)
                Assert.Contains("RM 0000012345 USERS ""0000012345_0000_ROSSI", Primo)
                Assert.Contains("RM 0000000678 USERS ""0000000678_0000_BIANCHI", Primo)
                Assert.True(File.Exists(Cartella.Uscita & "X1_01/SENT/users.txt"))

                ' A wrong hash from the terminal gets the same file sent again. Only the matching
                ' hash clears it, and command.cmd then moves to SENT.
                Assert.Equal(Primo, Http.DownloadString(Keepalive & "&file=command.cmd&hash=0123"))
                Assert.Equal("Z-GATE" & vbCrLf, Http.DownloadString(Keepalive & "&file=command.cmd&hash=" & Hash))
                Assert.False(File.Exists(Cartella.Uscita & "X1_01/command.cmd"))
                Assert.True(File.Exists(Cartella.Uscita & "X1_01/SENT/command.cmd"))
            End Using
        Finally
            Servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub Distributed_files_are_deleted_once_delivered_and_kept_when_a_write_fails()
        Dim Condivisa As String = Cartella.Uscita & "shared/"
        Dim Url As String = ""
        ' A second section [66:77] with folder X1_02 uses the same shared path, so the shared
        ' files are meant for more than one terminal.
        Dim Servizio As Cartella = Avvia(Url, "GROUP=GLOBAL", "SHARED_AUTO=Y", "SHARED_PATH=" & Condivisa, "INPUT_CAUS=caus.txt", "OUTPUT_CAUS=caus.out",
                                         "INPUT_ALARM=alarms.txt", "[66:77]", "FOLDER=X1_02", "GROUP=GLOBAL", "SHARED_AUTO=Y", "SHARED_PATH=" & Condivisa)
        Try
            ' names.dat and alarms.txt are created as directories inside X1_01 so that copying
            ' those files there fails.
            For Each Nome As String In {Condivisa, Cartella.Uscita & "ALL", Cartella.Uscita & "X1_01/LOG", Cartella.Uscita & "X1_01/SENT", Cartella.Uscita & "X1_01/names.dat", Cartella.Uscita & "X1_01/alarms.txt"}
                Directory.CreateDirectory(Nome)
            Next
            File.WriteAllText(Cartella.Uscita & "ALL/relay.cmd", "relay=1,5" & vbCrLf)
            File.WriteAllText(Cartella.Uscita & "ALL/names.dat", "ROSSI" & vbCrLf)
            File.WriteAllText(Condivisa & "caus.txt", "01FERIE" & vbCrLf)
            File.WriteAllText(Condivisa & "alarms.txt", "0800,1,LU" & vbCrLf)

            Using Http As New WebClient
                Assert.Contains("file=relay.cmd", Http.DownloadString(Url & "keepalive?mac=" & MAC))
            End Using
            ' relay.cmd was delivered and is removed from ALL, while names.dat, whose copy failed,
            ' stays.
            Assert.False(File.Exists(Cartella.Uscita & "ALL/relay.cmd"))
            Assert.True(File.Exists(Cartella.Uscita & "ALL/names.dat"))
            Assert.False(File.Exists(Condivisa & "caus.txt"))
            ' caus.txt is delivered as caus.out with a comma after the two-character code, so
            ' 01FERIE becomes 01,FERIE, and the shared source is then deleted.
            Assert.Equal("01,FERIE" & vbCrLf, File.ReadAllText(Cartella.Uscita & "X1_01/caus.out"))
            Assert.True(File.Exists(Condivisa & "alarms.txt"))
        Finally
            Servizio.Ferma()
        End Try
    End Sub

End Class
