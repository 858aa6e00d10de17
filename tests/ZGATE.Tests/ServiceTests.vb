' Checks the service's lifetime and its mail on a silent terminal. The first test starts the
' service from an ini that holds an X terminal keyed by MAC and an E terminal, checks how
' Array_TERM is filled and that both listeners accept connections, edits the ini while the service
' runs, and checks that OnStop writes terminal state back and closes the ports. The second test
' has a TcpListener play the mail server through RiceviMail, which gives back the message body so
' its subject and text can be checked.
Imports System.Net
Imports System.Net.Sockets

Public Class ServiceTests

    <Fact>
    Public Sub Start_loads_saved_state_reloads_edits_and_stop_saves_it()
        Dim Porta As Integer = Cartella.PortaLibera()
        ' porta.txt names the E-Link listener and port.txt the HTTP listener; both must open on
        ' Avvia and close on Ferma.
        Dim PortaHttp As Integer = Cartella.PortaLibera()
        Dim Servizio As New Cartella("SSL_DISABLED=Y", "AZI_GNG_ANA=07", "[00:11:22:33:44:55]", "TERM_NR=0001", "FOLDER=X1_01", "TYPE=X", "LASTBADGE=777", "GATE_STATUS=L", "[GNG:0009]", "TERM_NR=0009", "FOLDER=EL_09", "TYPE=E")
        Servizio.Scrivi("porta.txt", Porta.ToString())
        Servizio.Scrivi("port.txt", PortaHttp.ToString())
        Directory.CreateDirectory(Cartella.Uscita & "X1_01/LOG")
        ' LastMsg.txt holds ddMMyyyyHHmmss and is loaded into the terminal's LAST_MSG.
        File.WriteAllText(Cartella.Uscita & "X1_01/LOG/LastMsg.txt", "01012020120000")

        Servizio.Avvia()
        Dim Terminali = Global.ZGATE.ZGATE.Array_TERM
        ' Index 0 stays empty (its Mac_Address is ""), and the two terminal sections follow in
        ' file order.
        Assert.Equal(3, Terminali.Length)
        Assert.Equal("", Terminali(0).Mac_Address)
        Assert.Equal({"00:11:22:33:44:55", "X", "777", "L", "01012020120000"}, {Terminali(1).Mac_Address, Terminali(1).Tipo, Terminali(1).LastBadge_OK, Terminali(1).Gate_Status, Terminali(1).LAST_MSG})
        ' The E terminal has no LASTBADGE, and its OutputPath comes from GLOBAL's OUTPUT_PATH.
        Assert.Equal({"GNG:0009", "E", "", Cartella.Uscita, "EL_09"}, {Terminali(2).Mac_Address, Terminali(2).Tipo, Terminali(2).LastBadge_OK, Terminali(2).OutputPath, Terminali(2).Folder})
        Assert.Equal({"Y", "07"}, {Global.ZGATE.ZGATE.SSL_DISABLED, Global.ZGATE.ZGATE.AZI_GNG_ANA})
        Using Client As New TcpClient("127.0.0.1", Porta)
        End Using
        Using Client As New TcpClient("127.0.0.1", PortaHttp)
        End Using

        ' Waiting over a second before the edit lets the rewritten file be seen as newer than the
        ' one loaded at start.
        Threading.Thread.Sleep(1100)
        File.WriteAllText(Path.Combine(Cartella.Programma, "Z-GATE.ini"), Cartella.Ini().Replace("TERM_NR=0009", "TERM_NR=0010"))
        Assert.True(Cartella.Attendi(Function() RicercaParametriINI("GNG:0009", "TERM_NR", "") = "0010", 10))

        Global.ZGATE.ZGATE.Array_TERM(1).LastBadge_OK = "888"
        Servizio.Ferma()
        ' On stop, each terminal's LASTBADGE and GATE_STATUS go back into the ini: the changed 888
        ' is saved and L is kept.
        Assert.Equal({"888", "L"}, {GetINIString("LASTBADGE", "", "00:11:22:33:44:55"), GetINIString("GATE_STATUS", "", "00:11:22:33:44:55")})
        ' The E terminal gets empty LASTBADGE and GATE_STATUS keys after its own keys, with CRLF
        ' line ends.
        Assert.Contains("[GNG:0009]" & vbCrLf & "TERM_NR=0010" & vbCrLf & "FOLDER=EL_09" & vbCrLf & "TYPE=E" & vbCrLf & "LASTBADGE=" & vbCrLf & "GATE_STATUS=" & vbCrLf, Cartella.Ini())
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", Porta))
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", PortaHttp))
    End Sub

    <Fact>
    Public Sub Silent_terminal_gets_its_offline_mail_and_a_missing_interval_is_logged()
        Dim Smtp As New TcpListener(IPAddress.Loopback, 0)
        Smtp.Start()
        ' These lines follow GLOBAL, so the intervals belong to the first terminal only. [66:77]
        ' has mail enabled but no KEEP_ALIVE_INTERVAL, which the log must report.
        Dim Servizio As New Cartella("[00:11:22:33:44:55]", "FOLDER=X1_01", "NAME=Ingresso", "EMAIL_ENABLED=Y", "EMAIL_SMTP=127.0.0.1",
                                     "EMAIL_PORT=" & CType(Smtp.LocalEndpoint, IPEndPoint).Port, "EMAIL_FROM=zgate@localhost", "EMAIL_TO=ops@localhost",
                                     "KEEP_ALIVE_INTERVAL=1", "OFFLINE_CHECK_INTERVAL=1", "EMAIL_KO_SUBJECT=$name$ offline", "EMAIL_KO_TEXT=Last message $lastmsg$",
                                     "[66:77]", "FOLDER=X1_02", "EMAIL_ENABLED=Y")
        Directory.CreateDirectory(Cartella.Uscita & "X1_01/LOG")
        ' The last message dates from 1 January 2020, long past, so the terminal counts as
        ' offline.
        File.WriteAllText(Cartella.Uscita & "X1_01/LOG/LastMsg.txt", "01012020120000")
        Servizio.Avvia()
        Try
            Assert.True(Cartella.Attendi(Function() Smtp.Pending(), 15))
            Dim Posta As String = RiceviMail(Smtp.AcceptTcpClient())
            Dim Ultimo As New Date(2020, 1, 1, 12, 0, 0)
            Assert.Contains("Subject: Ingresso offline", Posta)
            ' $lastmsg$ becomes the short date and short time of the current culture, so the
            ' expected text is built the same way.
            Assert.Contains("Last message " & FormatDateTime(Ultimo, DateFormat.ShortDate) & " " & FormatDateTime(Ultimo, DateFormat.ShortTime), Posta)
            ' The Email field turns "S" once the offline mail has been sent.
            Assert.True(Cartella.Attendi(Function() Global.ZGATE.ZGATE.Array_TERM(1).Email = "S", 5))
            Assert.Contains("INVIO EMAIL - KEEP_ALIVE_INTERVAL", File.ReadAllText(Path.Combine(Cartella.Programma, "Log.txt")))
        Finally
            Servizio.Ferma()
            Smtp.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Plays the server side of one SMTP session and returns the message.
    ''' </summary>
    Private Shared Function RiceviMail(ByVal Client As TcpClient) As String
        Dim Messaggio As New Text.StringBuilder
        Using Client
            Dim Lettore As New StreamReader(Client.GetStream())
            Dim Scrittore As New StreamWriter(Client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            ' Each command line gets 250, except DATA and QUIT. DATA gets 354 and its lines are
            ' collected until a lone "."; QUIT gets 221 and ends the loop.
            Scrittore.WriteLine("220 localhost")
            Dim Dati As Boolean = False
            Dim Riga As String = Lettore.ReadLine()
            While Riga IsNot Nothing
                If Dati Then
                    If Riga = "." Then
                        Dati = False
                        Scrittore.WriteLine("250 OK")
                    Else
                        Messaggio.AppendLine(Riga)
                    End If
                ElseIf Riga.ToUpper().StartsWith("DATA") Then
                    Dati = True
                    Scrittore.WriteLine("354 Go on")
                ElseIf Riga.ToUpper().StartsWith("QUIT") Then
                    Scrittore.WriteLine("221 Bye")
                    Exit While
                Else
                    Scrittore.WriteLine("250 OK")
                End If
                Riga = Lettore.ReadLine()
            End While
        End Using
        ' Headers are sent inside DATA, so the returned text contains the Subject line as well as
        ' the body.
        Return Messaggio.ToString()
    End Function

End Class
