''' <summary>
''' Checks the GONG polling side. The cmdg32 program is copied into the program folder with its
''' GONG_NN memories cleared, a terminal's memory is seeded with PUNCHES.TXT lines, and then the
''' service, or a GONG(1) worker on a background thread, runs until TMB.DAT shows the converted
''' punch. Workers are driven by the shared flags bInviaRicevi_GNG and PRM_Running. Each test sets
''' its flag before the thread starts and clears it in Finally. The tests also check where command
''' and data files end up: SENT, ERR, or the terminal's memory.
''' </summary>
Public Class GongTests

    ''' <summary>
    ''' Puts the polling program's stand-in in the program's folder, with an empty memory.
    ''' </summary>
    Private Shared Sub Prepara_cmdg32()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cmdg32.exe"), Path.Combine(Cartella.Programma, "cmdg32.exe"), True)
        ' Memories left by an earlier test are removed, so their punches are not downloaded again.
        For Each Memoria As String In Directory.GetDirectories(Cartella.Programma, "GONG_*")
            Directory.Delete(Memoria, True)
        Next
    End Sub

    <Fact>
    Public Sub Poll_cycle_downloads_punches_and_hands_files_to_the_terminal()
        Dim Servizio As New Cartella("INPUT_ANA=users.txt")
        Prepara_cmdg32()
        ' The cmdgong.prm section Terminal01 is what the service registers in Z-GATE.ini as
        ' GNG:Terminal01, checked below with TYPE=G.
        Servizio.Scrivi("cmdgong.prm", "[Terminal01]" & vbCrLf & "PORT=tcp//127.0.0.1:3001" & vbCrLf & "TERM_NR=01" & vbCrLf & "COM_TYPE=TCP" & vbCrLf)
        Directory.CreateDirectory(Path.Combine(Cartella.Programma, "GONG_01"))
        ' This is one 36-character punch line, which must come out as
        ' "0001;0000012345;17/12/2026;08:15:00;I;01".
        File.WriteAllText(Path.Combine(Cartella.Programma, "GONG_01/PUNCHES.TXT"), "00 012345 17/12/26 08:15 I 0001 01 P" & vbCrLf)
        Dim Terminale As String = Cartella.Uscita & "GNG_TERMINAL_01/"
        For Each Sotto As String In {"LOG", "SENT", "ERR"}
            Directory.CreateDirectory(Terminale & Sotto)
        Next
        File.WriteAllText(Terminale & "command.cmd", "RECEIVE TMB" & vbCrLf)
        File.WriteAllText(Terminale & "users.txt", "1,AZ,777,VERDI,X,00,LUCA" & vbCrLf)

        Servizio.Avvia()
        Try
            Assert.True(Cartella.Attendi(Function() Cartella.Tmb().Length > 0, 20))
            Assert.True(File.Exists(Terminale & "SENT/command.cmd"))
            Assert.Equal({"0001;0000012345;17/12/2026;08:15:00;I;01"}, Cartella.Tmb())
            Assert.Equal("G", GetINIString("TYPE", "", "GNG:Terminal01"))
            ' The logged count, 1, matches the single line in PUNCHES.TXT.
            Assert.Contains("GNG:Terminal01 - Invio Comando Numero Timbrature: 1 Timbrature presenti", File.ReadAllText(Path.Combine(Cartella.Programma, "Log_GONG.txt")))
            Assert.StartsWith(Now.ToString("ddMMyyyy"), File.ReadAllText(Terminale & "LOG/LastMsg.txt"))
            Assert.True(File.Exists(Path.Combine(Cartella.Programma, "GONG_01/USERS.TXT")))
            Assert.True(File.Exists(Terminale & "SENT/users.txt"))
        Finally
            Servizio.Ferma()
        End Try

        ' cmdg32 fails on an unknown option such as -x, writing -1 to INTMEN.RET, so the command
        ' file must go to ERR and leave the terminal folder.
        File.WriteAllText(Terminale & "command.cmd", "COMANDO:-x" & vbCrLf)
        Global.ZGATE.ZGATE.bInviaRicevi_GNG = True
        Cartella.InSottofondo(AddressOf New Global.ZGATE.GONG(1).InviaRicevi)
        Try
            Assert.True(Cartella.Attendi(Function() File.Exists(Terminale & "ERR/command.cmd"), 20))
            Assert.False(File.Exists(Terminale & "command.cmd"))
        Finally
            Global.ZGATE.ZGATE.bInviaRicevi_GNG = False
        End Try
    End Sub

    <Fact>
    Public Sub Scheduled_download_reaches_a_terminal_past_one_that_fails()
        Dim Bloccata As String = Path.Combine(Cartella.Programma, "bloccata.txt")
        File.WriteAllText(Bloccata, "")
        ' bloccata.txt is a file, so Terminal01's OUTPUT_PATH beneath it cannot be made into
        ' folders. Terminal01 fails, and Terminal02 must still be served.
        Dim Servizio As New Cartella("[GNG:Terminal01]", "TYPE=G", "TERM_NR=0001", "FOLDER=GNG_TERMINAL_01", "OUTPUT_PATH=" & Bloccata & "/x/",
                                     "[GNG:Terminal02]", "TYPE=G", "TERM_NR=0002", "FOLDER=GNG_TERMINAL_02", "GNG_DOWNLOAD_TYPE=H",
                                     "GNG_DOWNLOAD_TIME=08:00-08:30/00, " & Now.AddMinutes(-1).ToString("HH:mm"), "INPUT_CAUS=reasons.txt", "OUTPUT_CAUS=REASONS.OUT")
        Prepara_cmdg32()
        Directory.CreateDirectory(Path.Combine(Cartella.Programma, "GONG_02"))
        File.WriteAllText(Path.Combine(Cartella.Programma, "GONG_02/PUNCHES.TXT"), "00 012345 17/12/26 08:15 I 0001 01 P" & vbCrLf)
        Dim Terminale As String = Cartella.Uscita & "GNG_TERMINAL_02/"
        ' reasons.txt is made a folder, so INPUT_CAUS cannot be read as a file. The existing
        ' REASONS.OUT must still be there afterwards.
        For Each Sotto As String In {"LOG", "SENT", "ERR", "reasons.txt"}
            Directory.CreateDirectory(Terminale & Sotto)
        Next
        File.WriteAllText(Terminale & "REASONS.OUT", "01,FERIE" & vbCrLf)

        Servizio.Avvia()
        ' This is set after Avvia, which loads Array_TERM. With the last run five minutes back,
        ' the download time of one minute ago falls between the last run and now, so the download
        ' is due.
        Global.ZGATE.ZGATE.Array_TERM(2).GNG_LASTRUN = Now.AddMinutes(-5)
        Global.ZGATE.ZGATE.bInviaRicevi_GNG = True
        Cartella.InSottofondo(AddressOf New Global.ZGATE.GONG(1).InviaRicevi)
        Try
            Assert.True(Cartella.Attendi(Function() Cartella.Tmb().Length > 0, 20))
            Assert.Equal({"0002;0000012345;17/12/2026;08:15:00;I;01"}, Cartella.Tmb())
            Assert.True(File.Exists(Terminale & "REASONS.OUT"))
        Finally
            Global.ZGATE.ZGATE.bInviaRicevi_GNG = False
            Servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub Missing_parameter_file_is_read_again_after_a_pause()
        Dim Prova As New Cartella()
        ' No cmdgong.prm exists, since Cartella deleted it.
        Global.ZGATE.ZGATE.PRM_Running = True
        Cartella.InSottofondo(AddressOf New Global.ZGATE.GONG(1).CheckPRM)
        Threading.Thread.Sleep(2500)
        Global.ZGATE.ZGATE.PRM_Running = False
        Dim Letture As Integer = File.ReadAllLines(Path.Combine(Cartella.Programma, "Log_GONG.txt")).Count(Function(Riga) Riga.Contains("LETTURA CMDGONG.PRM"))
        ' Over 2.5 seconds, between one and five reads are expected: CheckPRM pauses between
        ' attempts instead of retrying without a break.
        Assert.InRange(Letture, 1, 5)
    End Sub

    <Fact>
    Public Sub ServiceShell_hands_backslash_paths_over_intact()
        Dim Prova As New Cartella()
        Prepara_cmdg32()
        Directory.CreateDirectory(Path.Combine(Cartella.Programma, "sub"))
        File.WriteAllText(Path.Combine(Cartella.Programma, "sub/users.txt"), "1,AZ,777,VERDI")
        Dim Programma As String = Cartella.Programma & "\cmdg32.exe"

        ' The program, its command line and the working folder are all given with backslashes; the
        ' working folder decides where GONG_99 is created.
        Assert.Equal(0, Global.ZGATE.ServiceShell.Start(Programma, Programma & " -n99 -t" & Cartella.Programma & "\sub\users.txt", Cartella.Programma & "\", -1))
        ' The users file arrives with its content unchanged, which shows the backslash path
        ' reached cmdg32's -t option intact.
        Assert.Equal("1,AZ,777,VERDI", File.ReadAllText(Path.Combine(Cartella.Programma, "GONG_99/USERS.TXT")))
    End Sub

End Class
