' Checks support routines directly, without starting the service. The tests cover ini lookup and
' writing, how one record is fanned out to the output files, the daily ini backup, and the service
' name the installer picks. Most of them size Array_TERM by hand, load one terminal's parameters
' with Carica_ini_Parametri and then call Carica_File_Ini, so the lookups see the ini that
' Cartella wrote.
Imports System.IO.Compression
Imports System.ServiceProcess

Public Class SupportTests

    <Fact>
    Public Sub Ini_is_read_by_terminal_then_group_then_global_and_written_back()
        ' The terminal's line "name = terminale " has a lowercase key and extra spaces. AA:BB
        ' points to the SHOP group, and GLOBAL holds ID and NAME.
        Dim Prova As New Cartella("NAME=globale", "ID=GLOBALE", "[SHOP]", "ID=negozio", "NAME=gruppo", "[AA:BB]", "GROUP=SHOP", "name = terminale ")
        Global.ZGATE.ZGATE.Array_TERM = New Global.ZGATE.ZGATE.TERMINALI(1) {}
        Global.ZGATE.ZGATE.Array_TERM(1).Mac_Address = "AA:BB"
        Global.ZGATE.ZGATE.Carica_ini_Parametri(Global.ZGATE.ZGATE.Array_TERM(1).Lista_Parametri)
        Carica_File_Ini()

        ' The section name and key match without regard to case, and the value comes back trimmed.
        Assert.Equal("terminale", GetINIString("NAME", "x", "aa:bb"))
        ' GetINIString looks only in the named section, so ID, which AA:BB lacks, gives the
        ' default "x".
        Assert.Equal("x", GetINIString("ID", "x", "AA:BB"))
        Assert.Equal("SHOP", RicercaParametriINI("AA:BB", "GROUP", ""))
        ' RicercaParametriINI falls back from terminal to group: ID is found in SHOP as "negozio",
        ' and TMB, absent from both, comes from GLOBAL.
        Assert.Equal("negozio", RicercaParametriINI("AA:BB", "ID", "SHOP"))
        Assert.Equal("TMB.DAT", RicercaParametriINI("AA:BB", "TMB", "SHOP"))
        Assert.Equal(Cartella.Uscita, Global.ZGATE.ZGATE.Array_TERM(1).OutputPath)

        WriteINIString("AA:BB", "NAME", "nuovo")
        WriteINIString("AA:BB", "LASTBADGE", "123")
        ' Writing to a section that does not exist creates it.
        WriteINIString("NEW:01", "TYPE", "E")
        DeleteKey("SHOP", "ID")
        ' An empty key removes the whole GLOBAL section, so TMB is no longer found there.
        DeleteKey("GLOBAL", "")
        Assert.Equal("nuovo", GetINIString("NAME", "", "AA:BB"))
        Assert.Equal("123", GetINIString("LASTBADGE", "", "AA:BB"))
        Assert.Equal("E", GetINIString("TYPE", "", "NEW:01"))
        Assert.Equal("gruppo", GetINIString("NAME", "", "SHOP"))
        Assert.Equal("", GetINIString("ID", "", "SHOP"))
        Assert.Equal("", GetINIString("TMB", "", "GLOBAL"))
        Assert.DoesNotContain(vbCr & vbCr, Cartella.Ini())
        ' Writes keep CRLF line ends: there is no doubled CR, and the file has as many LF as CR.
        Assert.Equal(Cartella.Ini().Split(Chr(10)).Length, Cartella.Ini().Split(Chr(13)).Length)

        ' Writing into a missing folder must return "0" within ten seconds, instead of hanging or
        ' throwing.
        Dim Scrittura = Threading.Tasks.Task.Run(Function() WriteINIString("GLOBAL", "NAME", "x", Path.Combine(Cartella.Programma, "missing/Z-GATE.ini")))
        Assert.True(Scrittura.Wait(10000))
        Assert.Equal("0", Scrittura.Result)
    End Sub

    <Fact>
    Public Sub Record_reaches_each_output_once_and_repeated_gate_events_are_dropped()
        ' ALLTMB's ALL.DAT is made a folder below, so that output cannot be written. ALLTMB1 with
        ' FMT_OUTPUT_TMB1 gives a second copy, and FMT_OUTPUT_TMB_ACC formats the access file.
        Dim Prova As New Cartella("SHARED_PATH=" & Cartella.Uscita, "[AA:BB]", "FOLDER=T1", "TMB=" & Cartella.Uscita & "TMB.DAT", "ALLTMB=ALL.DAT",
                                  "ALLTMB1=ALL1.DAT", "FMT_OUTPUT_TMB1=STD", "FMT_OUTPUT_TMB_ACC=STD")
        Global.ZGATE.ZGATE.Array_TERM = New Global.ZGATE.ZGATE.TERMINALI(1) {}
        Global.ZGATE.ZGATE.Array_TERM(1).Mac_Address = "AA:BB"
        Global.ZGATE.ZGATE.Carica_ini_Parametri(Global.ZGATE.ZGATE.Array_TERM(1).Lista_Parametri)
        Carica_File_Ini()
        ' SaveToFile formats its records from xFile, so format.dat must be loaded first.
        Global.ZGATE.ZGATE.xFile = File.ReadAllLines(Path.Combine(Cartella.Programma, "format.dat"))
        For Each Cartella_Uscita As String In {"T1/LOG", "T1/Accessi", "ALL.DAT"}
            Directory.CreateDirectory(Cartella.Uscita & Cartella_Uscita)
        Next

        For Each Codice As String In {"00", "12", "12", "11", "11"}
            ' The same record is saved five times with event codes 00, 12, 12, 11, 11.
            SaveToFile("20261218,083000,1,01,12345," & Codice & ",0,1", "AA:BB", "", 1)
        Next

        ' Only code 00 yields a TMB line, and it is written once.
        Assert.Equal({"0000;0000012345;18/12/2026;08:30:00;I;01"}, Cartella.Tmb())
        Assert.Equal(Cartella.Tmb(), File.ReadAllLines(Cartella.Uscita & "ALL1.DAT"))
        ' The access file gets one line for each change of event: 00 gives I, 12 gives G, 11 gives
        ' H, and each repeat is dropped.
        Assert.Equal({"I", "G", "H"}, File.ReadAllLines(Cartella.Uscita & "T1/Accessi/accessi.dat").Select(Function(Riga) Riga.Split(";"c)(4)))
    End Sub

    <Fact>
    Public Sub Daily_backup_zips_the_ini_and_marks_the_day()
        Dim Prova As New Cartella()
        Global.ZGATE.ZGATE.Array_TERM = New Global.ZGATE.ZGATE.TERMINALI(0) {}
        ' The backup hour is set to the current hour, with no backup day and no retries, so the
        ' backup is due now.
        Global.ZGATE.ZGATE.ORA_BACK = Now.ToString("HH")
        Global.ZGATE.ZGATE.DATA_BACK = ""
        Global.ZGATE.ZGATE.Num_Retry_Back = 0

        ' An existing bckZGATE.zip that is not a zip makes the backup fail. DATA_BACK stays empty
        ' and the retry count rises to 1.
        Prova.Scrivi("bckZGATE.zip", "not a zip")
        Verifica_Backup_ini()
        Assert.Equal("", GetINIString("DATA_BACK", "", "GLOBAL"))
        Assert.Equal(1, Global.ZGATE.ZGATE.Num_Retry_Back)

        File.Delete(Path.Combine(Cartella.Programma, "bckZGATE.zip"))
        ' Dated copies left by the failed attempt are removed.
        For Each Copia As String In Directory.GetFiles(Cartella.Programma, "Z-GATE.ini2*")
            File.Delete(Copia)
        Next
        Verifica_Backup_ini()

        Using Archivio As ZipArchive = ZipFile.OpenRead(Path.Combine(Cartella.Programma, "bckZGATE.zip"))
            Dim Voce As ZipArchiveEntry = Assert.Single(Archivio.Entries)
            ' The single entry is the ini copy named Z-GATE.ini followed by today's yyyyMMdd.
            Assert.StartsWith("Z-GATE.ini" & Now.ToString("yyyyMMdd"), Voce.Name)
            Assert.Contains("FMT_OUTPUT_TMB=STD", New StreamReader(Voce.Open()).ReadToEnd())
        End Using
        Assert.Equal(Now.ToString("yyyyMMdd"), GetINIString("DATA_BACK", "", "GLOBAL"))
        ' Once zipped, the dated copy is deleted from the program folder.
        Assert.Empty(Directory.GetFiles(Cartella.Programma, "Z-GATE.ini2*"))
    End Sub

    <Fact>
    Public Sub Installer_names_the_service_from_install_porta_or_port()
        ' porta.txt, port.txt and Install.txt are looked for beside the ZGATE assembly.
        Dim Accanto As String = Path.GetDirectoryName(GetType(Global.ZGATE.MyProjectInstaller).Assembly.Location)
        Try
            File.WriteAllText(Path.Combine(Accanto, "porta.txt"), "9100")
            Assert.Equal("Z-GATE ON PORT 9100", NomeServizio())
            File.WriteAllText(Path.Combine(Accanto, "port.txt"), "8080")
            ' port.txt takes precedence over porta.txt.
            Assert.Equal("xPort ON PORT 8080", NomeServizio())
            File.WriteAllText(Path.Combine(Accanto, "Install.txt"), "Z-GATE CLIENTE")
            ' Install.txt's content is used as the name, ahead of both port files.
            Assert.Equal("Z-GATE CLIENTE", NomeServizio())
        Finally
            ' The files are removed even on failure, so later installers and service starts do not
            ' pick them up.
            For Each Nome As String In {"porta.txt", "port.txt", "Install.txt"}
                File.Delete(Path.Combine(Accanto, Nome))
            Next
        End Try
    End Sub

    Private Shared Function NomeServizio() As String
        Dim Installatore As New Global.ZGATE.MyProjectInstaller()
        ' Single requires exactly one ServiceInstaller among the installers.
        Return Installatore.Installers.OfType(Of ServiceInstaller)().Single().ServiceName
    End Function

End Class
