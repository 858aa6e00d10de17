Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The program's folder (the tests' own, since BaseDirectory ends in a separator here) made ready
''' for one test, with the service started through its Protected OnStart and OnStop.
''' </summary>
Friend Class Cartella
    Inherits Global.ZGATE.ZGATE

    Public Shared ReadOnly Programma As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)
    Public Shared ReadOnly Uscita As String = Path.Combine(Programma, "out") & "/"

    ''' <summary>
    ''' Clears what an earlier test left and writes Z-GATE.ini: a GLOBAL section with the output
    ''' folder, the TMB file and its format, then the given lines.
    ''' </summary>
    Public Sub New(ByVal ParamArray Righe() As String)
        APP_NAME = "Z-GATE"
        ANA_NAME = "INPUT_ANA"
        FMT_NAME = "FMT_OUTPUT_TMB"
        TMB_NAME = "TMB"
        ALLTMB_NAME = "ALLTMB"
        For Each Nome As String In {"porta.txt", "port.txt", "cmdgong.prm", "INTMEN.RET", "cmdgong.log", "Log.txt", "Log_GONG.txt", "Log_ELINK.txt", "bckZGATE.zip"}
            File.Delete(Path.Combine(Programma, Nome))
        Next
        If Directory.Exists(Uscita) Then Directory.Delete(Uscita, True)
        Directory.CreateDirectory(Uscita)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "format.dat"), Path.Combine(Programma, "format.dat"), True)
        File.WriteAllText(Path.Combine(Programma, "Z-GATE.ini"), String.Join(vbCrLf, {"[GLOBAL]", "OUTPUT_PATH=" & Uscita, "TMB=TMB.DAT", "FMT_OUTPUT_TMB=STD", "LOG_LEVEL=1"}.Concat(Righe)) & vbCrLf)
    End Sub

    Public Sub Scrivi(ByVal Nome As String, ByVal Testo As String)
        File.WriteAllText(Path.Combine(Programma, Nome), Testo)
    End Sub

    Public Sub Avvia()
        OnStart(New String() {})
    End Sub

    Public Sub Ferma()
        ' OnStop waits for a pending E-Link session; one that never ended has failed its test already.
        Global.ZGATE.ManageMSG.Pending = False
        OnStop()
        Check_Ini.Stop()
    End Sub

    Public Shared Function Ini() As String
        Return File.ReadAllText(Path.Combine(Programma, "Z-GATE.ini"))
    End Function

    Public Shared Function PortaLibera() As Integer
        Dim Prova As New TcpListener(IPAddress.Loopback, 0)
        Prova.Start()
        Dim Porta As Integer = CType(Prova.LocalEndpoint, IPEndPoint).Port
        Prova.Stop()
        Return Porta
    End Function

    ''' <summary>
    ''' Waits up to Secondi seconds for the condition.
    ''' </summary>
    Public Shared Function Attendi(ByVal Condizione As Func(Of Boolean), ByVal Secondi As Integer) As Boolean
        Dim Limite As DateTime = DateTime.Now.AddSeconds(Secondi)
        While DateTime.Now < Limite
            If Condizione() Then Return True
            Thread.Sleep(100)
        End While
        Return Condizione()
    End Function

    ''' <summary>
    ''' Lines of the TMB output file, none when it is missing.
    ''' </summary>
    Public Shared Function Tmb() As String()
        If Not File.Exists(Uscita & "TMB.DAT") Then Return New String() {}
        Return File.ReadAllLines(Uscita & "TMB.DAT")
    End Function

    ''' <summary>
    ''' Starts a background thread, as the service does.
    ''' </summary>
    Public Shared Sub InSottofondo(ByVal Lavoro As ThreadStart)
        Dim Filo As New Thread(Lavoro)
        Filo.IsBackground = True
        Filo.Start()
    End Sub
End Class
