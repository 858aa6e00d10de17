' Checks the E-Link side of the service. Each test starts it on a free loopback port, named in
' porta.txt, and then either runs the ELinkTerminal program against it or speaks the framed
' protocol by hand over a TcpClient. Frame builds each frame and fills in its check character
' through Protocollo.CalcCRC. Leggi reads the service's replies one CR-ended frame at a time.
' Every test stops the service in its Finally, so the port and the shared ZGATE state, such as
' Array_TERM and ManageMSG.Pending, are released for the next test.
Imports System.Net.Sockets

Public Class ELinkTests

    <Fact>
    Public Sub Unknown_terminal_is_registered_and_its_punches_downloaded()
        ' The port is only known to be free at this moment; it goes into porta.txt before Avvia so
        ' the service listens on it.
        Dim Porta As Integer = Cartella.PortaLibera()
        Dim Servizio As New Cartella("SEND_DATE_HOUR=ALWAYS")
        Servizio.Scrivi("porta.txt", Porta.ToString())
        Dim Timbrature As String = Path.Combine(Cartella.Programma, "punches.txt")
        ' Each line holds the badge, the time as yyyyMMddHHmmss, the direction and a code. The
        ' first line becomes "0007;0000012345;17/12/2026;08:15:00;I;01": terminal, badge padded to
        ' ten digits, date, time, direction, and the code padded to two digits.
        File.WriteAllLines(Timbrature, {"12345,20261217081500,I,1", "678,20261217173000,U,12"})
        ' The arguments for ELinkTerminal's Main are host, port, terminal number, model and
        ' punches file.
        Dim Terminale() As String = {"127.0.0.1", Porta.ToString(), "0007", "QuickPlus", Timbrature}
        Dim Schermo As New StringWriter
        Dim Console_Prima As TextWriter = Console.Out
        Servizio.Avvia()
        Try
            Console.SetOut(Schermo)
            ' Console output is captured only around this call, and the Finally restores it too in
            ' case the assert throws.
            Assert.Equal(0, ELinkTerminal.Program.Main(Terminale))
            Console.SetOut(Console_Prima)

            Assert.Equal({"0007;0000012345;17/12/2026;08:15:00;I;01", "0007;0000000678;17/12/2026;17:30:00;U;12"}, Cartella.Tmb())
            ' Punches that were downloaded are taken out of the terminal's file.
            Assert.Empty(File.ReadAllLines(Timbrature))
            Assert.Contains("Clock set to " & Now.ToString("dd/MM/yyyy"), Schermo.ToString())
            ' Terminal 0007 was not in Z-GATE.ini, so it is registered as GNG:0007 with TYPE=E and
            ' the first terminal folder, GNG_TERMINAL_01.
            Assert.Equal({"E", "GNG_TERMINAL_01"}, {GetINIString("TYPE", "", "GNG:0007"), GetINIString("FOLDER", "", "GNG:0007")})
            For Each Sotto As String In {"LOG", "SENT", "ERR"}
                Assert.True(Directory.Exists(Cartella.Uscita & "GNG_TERMINAL_01/" & Sotto))
            Next

            ' A second session finds the punches file empty, so TMB must still hold only the two
            ' lines from the first session.
            Assert.Equal(0, ELinkTerminal.Program.Main(Terminale))
            Assert.Equal(2, Cartella.Tmb().Length)
            Assert.True(File.Exists(Cartella.Uscita & "GNG_TERMINAL_01/LOG/LastMsg.txt"))
        Finally
            Console.SetOut(Console_Prima)
            Servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub Session_ends_unsaved_on_a_wrong_check_or_a_failure()
        Dim Porta As Integer = Cartella.PortaLibera()
        Dim Servizio As New Cartella("[GNG:0008]", "TYPE=E", "FOLDER=EL_08")
        Servizio.Scrivi("porta.txt", Porta.ToString())
        Directory.CreateDirectory(Cartella.Uscita & "EL_08")
        Dim Timbrature As String = Path.Combine(Cartella.Programma, "punches.txt")
        File.WriteAllLines(Timbrature, {"12345,20261217081500,I,1"})
        Servizio.Avvia()
        Try
            Using Client As New TcpClient("127.0.0.1", Porta)
                Client.ReceiveTimeout = 5000
                ' The opening frame carries "#" in place of its check character. The service must
                ' hang up without answering, and terminal 0007 must not be registered.
                Dim Frame() As Byte = Text.Encoding.ASCII.GetBytes(Chr(1) & "07" & Chr(2) & "0007" & "      QuickPlus" & Chr(3) & "#" & vbCr)
                Client.GetStream().Write(Frame, 0, Frame.Length)
                ' A Read that returns 0 means the service closed the socket; the 5-second
                ' ReceiveTimeout turns a service that hangs into an exception instead of a blocked
                ' test.
                Assert.Equal(0, Client.GetStream().Read(New Byte(99) {}, 0, 100))
            End Using
            Assert.DoesNotContain("GNG:0007", Cartella.Ini())

            ' The terminal's folder has no LOG folder for LastMsg.txt.
            Dim Sessione = Threading.Tasks.Task.Run(Function() ELinkTerminal.Program.Main({"127.0.0.1", Porta.ToString(), "0008", "QuickPlus", Timbrature}))
            ' The session runs on a task with a 20-second wait, so a session that never returns
            ' fails the test instead of stalling it.
            Assert.True(Sessione.Wait(20000))
            ' The session failed, so its punch stays in the file for a later session and nothing
            ' reaches TMB.
            Assert.Single(File.ReadAllLines(Timbrature))
            Assert.Empty(Cartella.Tmb())
        Finally
            Servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub Download_stops_when_no_more_records_come_and_a_reply_in_pieces_is_read_whole()
        Dim Porta As Integer = Cartella.PortaLibera()
        Dim Servizio As New Cartella()
        Servizio.Scrivi("porta.txt", Porta.ToString())
        Servizio.Avvia()
        Try
            Using Client As New TcpClient("127.0.0.1", Porta)
                Client.ReceiveTimeout = 10000
                Dim Flusso As NetworkStream = Client.GetStream()
                Invia(Flusso, Frame("0007      QuickPlus"))
                ' Mid(...,5,2) takes the first two characters after SOH, "07" and STX, which are
                ' the reply's code.
                Assert.Equal("43", Mid(Leggi(Flusso), 5, 2))
                ' Five records declared, one sent.
                Dim Secondi As UInteger = CUInt((New Date(2026, 12, 17, 8, 15, 0) - New Date(2000, 1, 1)).TotalSeconds)
                ' Three frames go out in a single write: a header that declares five records, one
                ' record and "00". The record carries badge 12345 as eight hex digits (00003039)
                ' and the punch time as eight hex digits of seconds since 1 January 2000.
                Invia(Flusso, Frame("4300000005") & Frame("4300000100" & 12345.ToString("X8") & Secondi.ToString("X8") & "0401" & New String("0"c, 12)) & Frame("00"))
                Assert.Equal("44", Mid(Leggi(Flusso), 5, 2))
                Invia(Flusso, Frame("00"))
                Assert.Equal("45", Mid(Leggi(Flusso), 5, 2))
                ' The last frame arrives in two pieces half a second apart: SOH alone, then the
                ' rest, since Mid(...,2) drops its SOH. The service must join the pieces before it
                ' closes the connection.
                Invia(Flusso, Chr(1))
                Threading.Thread.Sleep(500)
                Invia(Flusso, Mid(Frame("00"), 2))
                Assert.Equal(0, Flusso.Read(New Byte(99) {}, 0, 100))
            End Using
            ' Only the one record that was sent reaches TMB, even though five were declared.
            Assert.Equal({"0007;0000012345;17/12/2026;08:15:00;I;01"}, Cartella.Tmb())

            ' The terminal hangs up while the service waits for more records.
            Using Client As New TcpClient("127.0.0.1", Porta)
                Client.ReceiveTimeout = 10000
                Dim Flusso As NetworkStream = Client.GetStream()
                Invia(Flusso, Frame("0007      QuickPlus"))
                Assert.Equal("43", Mid(Leggi(Flusso), 5, 2))
                ' The header declares five records but none follow, and the client hangs up after
                ' the "44".
                Invia(Flusso, Frame("4300000005") & Frame("00"))
                Assert.Equal("44", Mid(Leggi(Flusso), 5, 2))
            End Using
            ' Once the peer is gone, Pending must fall back to False within 30 seconds instead of
            ' the service waiting forever for records.
            Assert.True(Cartella.Attendi(Function() Not Global.ZGATE.ManageMSG.Pending, 30))
        Finally
            Servizio.Ferma()
        End Try
    End Sub

    ''' <summary>
    ''' A "G" frame of device 07 around Corpo, with its check character.
    ''' </summary>
    Private Shared Function Frame(ByVal Corpo As String) As String
        ' The space before the CR holds the check character's place; CalcCRC in mode 1 writes it
        ' into Dati for the "G" family.
        Dim Dati() As Byte = Text.Encoding.ASCII.GetBytes(Chr(1) & "07" & Chr(2) & Corpo & Chr(3) & " " & vbCr)
        Global.ZGATE.Protocollo.CalcCRC("G", False, Dati, Dati.Length, 1)
        Return Text.Encoding.ASCII.GetString(Dati)
    End Function

    Private Shared Sub Invia(ByVal Flusso As NetworkStream, ByVal Testo As String)
        Dim Dati() As Byte = Text.Encoding.ASCII.GetBytes(Testo)
        Flusso.Write(Dati, 0, Dati.Length)
    End Sub

    ''' <summary>
    ''' One frame of the service, up to its CR.
    ''' </summary>
    Private Shared Function Leggi(ByVal Flusso As NetworkStream) As String
        Dim Testo As New Text.StringBuilder
        Do
            Dim Carattere As Integer = Flusso.ReadByte()
            ' ReadByte gives -1 at end of stream, and the partial frame read so far is returned.
            If Carattere < 0 Then Return Testo.ToString()
            Testo.Append(Chr(Carattere))
            If Carattere = 13 Then Return Testo.ToString()
        Loop
    End Function

    <Fact>
    Public Sub Check_values_are_written_verified_and_tell_the_family()
        ' The G and Z frames keep a space for the check character; the O frame has no ETX and ends
        ' in EOT.
        For Each Prova As String() In {New String() {"G", Chr(1) & "07" & Chr(2) & "40" & Chr(3) & " " & vbCr},
                                       New String() {"Z", Chr(1) & "07" & Chr(2) & "420000000B" & Chr(3) & " " & vbCr},
                                       New String() {"O", Chr(1) & "07000101XX    " & Chr(4)}}
            Dim Frame() As Byte = Text.Encoding.ASCII.GetBytes(Prova(1))
            ' Mode 1 writes the check value and mode 0 verifies it. After byte 5, the first body
            ' character, is changed, verification must fail.
            Assert.True(Global.ZGATE.Protocollo.CalcCRC(Prova(0), False, Frame, Frame.Length, 1))
            Assert.True(Global.ZGATE.Protocollo.CalcCRC(Prova(0), False, Frame, Frame.Length, 0))
            Frame(5) = CByte(Frame(5) + 1)
            Assert.False(Global.ZGATE.Protocollo.CalcCRC(Prova(0), False, Frame, Frame.Length, 0))
        Next

        For Each Famiglia As String In {"G", "Z"}
            ' FindCRC is given an opening frame whose check value was written for G or Z. It must
            ' report that family through Trovata, which starts empty.
            Dim Apertura() As Byte = Text.Encoding.ASCII.GetBytes(Chr(1) & "07" & Chr(2) & "0007" & "      QuickPlus" & Chr(3) & " " & vbCr)
            Global.ZGATE.Protocollo.CalcCRC(Famiglia, False, Apertura, Apertura.Length, 1)
            Dim Trovata As String = ""
            Assert.True(Global.ZGATE.Protocollo.FindCRC(Trovata, False, Apertura, Apertura.Length, 0))
            Assert.Equal(Famiglia, Trovata)
        Next
    End Sub

End Class
