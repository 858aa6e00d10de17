Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.Mail
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Reflection


''' <summary>
''' Delegate type whose handlers receive one X1MessageType value.
''' </summary>
Public Delegate Sub UpdateInterfaceDelegate(ByVal type As X1MessageType)

''' <summary>
''' Values are fixed from 0 to 3, with Unknown last, so code that stores or compares them as
''' integers depends on this order.
''' </summary>
Public Enum X1MessageType
    Online = 0
    Batch = 1
    KeepAlive = 2
    Unknown = 3
End Enum

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ZGATE
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' InitializeComponent sets ServiceName to Z-GATE, so the name is in place before
    ''' ServiceBase.Run registers the instance.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'UserService esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base Dispose run even if disposing the component container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub


    ''' <summary>
    ''' Check_Refresh_Ini turns this shared timer off at its start and back on at its end, so a slow
    ''' reload cannot overlap the next tick.
    ''' </summary>
    Public Shared Check_Ini As Timers.Timer
    'Richiesta da Progettazione componenti
    Private components As System.ComponentModel.IContainer

    ' NOTA: la procedura che segue è richiesta da Progettazione componenti
    ' Può essere modificata mediante Progettazione componenti.  
    ' Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'ZGATE
        '
        Me.ServiceName = "Z-GATE"

    End Sub

    ''' <summary>
    ''' Reload guard read by Check_Refresh_Ini, which skips the INI reload while this is True.
    ''' LastWriteTime is Shared, but LastWriteTimeFormat is per instance.
    ''' </summary>
    Public Shared bCaricaIni_Running As Boolean = False
    ''' <summary>
    ''' Holds a ddMMyyyyHHmmss stamp, which has one-second resolution. A write at 14:05:09.2 and a
    ''' second one at 14:05:09.8 format to the same text, so the second write is not detected.
    ''' </summary>
    Public Shared LastWriteTime As String = ""
    Public LastWriteTimeFormat As String = ""
    ''' <summary>
    ''' Per-terminal state. OnStop writes array_Ana to command.cmd, writes LastBadge_OK and
    ''' Gate_Status to the INI, deletes LOG\N_TMB.txt when N_Timb is above zero, and clears Thread.
    ''' OutputPath is joined to Folder with no separator, so one of them must supply the backslash.
    ''' </summary>
    Public Structure TERMINALI
        Dim Mac_Address As String
        Dim FileSent As String
        Dim PathFile As String
        Dim Nome_File As String
        Dim Waiting As Boolean
        Dim HRSTOP As String
        Dim LastIndex As Integer
        Dim array_Ana() As String
        Dim Retry As Integer
        Dim Group As String
        Dim Thread As Boolean
        Dim Email As String
        Dim LastBadge_OK As String
        Dim Tipo As String
        Dim Gate_Status As String
        Dim OutputPath As String
        Dim Folder As String
        Dim LAST_MSG As String
        Dim GawOffline As Boolean
        Dim Lista_Parametri() As INI_Request
        Dim GNG_LASTRUN As DateTime
        Dim N_Timb As Integer
    End Structure
    ''' <summary>
    ''' One INI key (Chiave) with its value and found marker. Carica_ini_Parametri fills Chiave and
    ''' sets the other two to empty strings.
    ''' </summary>
    Public Structure INI_Request
        Dim Chiave As String
        Dim Valore As String
        Dim Found As String
    End Structure
    Public Structure COMANDI
        Dim mac_address As String
        Dim comando As String
    End Structure
    Public Structure Gruppi
        Dim Nome_Gruppo As String
        Dim ID As String
    End Structure
    ''' <summary>
    ''' OnStop reads Array_TERM.Count, so the array must be assigned before the service stops.
    ''' Otherwise the loop throws, and the listeners are never stopped.
    ''' </summary>
    Public Shared Array_TERM() As TERMINALI
    Public Shared Array_GRP() As Gruppi
    Public Shared PRM_Running As Boolean
    Public Shared GNG_File_Mensa As String
    ''' <summary>
    ''' OnStop sets Stop_Elink to True. When ManageMSG.Pending is True, it then waits until some
    ''' other code sets Stop_Elink back to False.
    ''' </summary>
    Public Shared Stop_Elink As Boolean
    Public Shared bInviaRicevi_GNG As Boolean
    Public Shared Level_Log As Integer
    Public Shared TCP_PORT As Object
    Public Shared TERM_MODEL As String
    Public Shared ORA_BACK As String
    Public Shared SSL_DISABLED As String
    Public Shared AZI_GNG_ANA As String
    Public Shared Num_Retry_Back As Integer
    Public Shared DATA_BACK As String
    Public Shared INDEX_ELINK As Integer = 6
    ''' <summary>
    ''' Lines of format.dat. The whole array is replaced whenever the file's write stamp changes,
    ''' and it is left as is when the file is missing.
    ''' </summary>
    Public Shared xFile() As String

    ''' <summary>
    ''' OnStop calls listener.IsListening without a Nothing check, so listener must be assigned
    ''' before stop. listener_TCP is checked first.
    ''' </summary>
    Private listener As HttpListener = Nothing
    Private listener_TCP As TcpListener = Nothing
    Private counterKeepAlive As Integer = 0
    Private counterOnline As Integer = 0
    Private counterBatch As Integer = 0
    ''' <summary>
    ''' Assigning Nothing to a Structure gives it its default value: Strings Nothing and Booleans
    ''' False.
    ''' </summary>
    Private httpreply As X1HTTPReply = Nothing


    ''' <summary>
    ''' With no arguments the process runs as a service. -i or -u installs or uninstalls it. Any
    ''' other argument throws.
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main(ByVal args() As String)
        Try
            Dim executing As String = Assembly.GetExecutingAssembly().Location

            Dim arguments() As String = Nothing
            Dim commandLine As String = ""

            'if the app was launched with any arguements, parse them
            If (args.Length > 0) Then

                'parse -install (-i) and -uninstall (-u)
                Select Case (args(0).ToUpper)

                    ' The argument is upper-cased before the match, so -i and -I both install.
                    ' Install passes only the assembly path, and uninstall puts /u in front of it.
                    Case "-I" 'install
                        Dim tmp() As String = {executing}
                        arguments = tmp
                    Case "-U" 'uninstall
                        Dim tmp() As String = {"/u", executing}
                        arguments = tmp
                    Case Else
                        Throw New ArgumentException("Invalid command line argument.")
                End Select

                'Do the install
                ManagedInstallerClass.InstallHelper(arguments)

            Else

                ' ServiceBase.Run hands this instance to the service control manager and returns
                ' only after the service has stopped.
                Dim ServicesToRun() As System.ServiceProcess.ServiceBase
                ServicesToRun = New System.ServiceProcess.ServiceBase() {New ZGATE()}


                ServiceBase.Run(ServicesToRun)


            End If

        Catch exp As Exception
            ' Both an invalid argument and an install failure end up here as a critical message
            ' box.
            MsgBox(exp.Message, MsgBoxStyle.Critical, "peServiceTest Service Install")

        End Try


    End Sub

    ''' <summary>
    ''' These names must be assigned before Carica_ini_Parametri builds keys from them. With
    ''' ANA_NAME = INPUT_ANA, index 39 repeats index 31.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        APP_NAME = "Z-GATE"
        ANA_NAME = "INPUT_ANA"
        FMT_NAME = "FMT_OUTPUT_TMB"
        TMB_NAME = "TMB"
        ALLTMB_NAME = "ALLTMB"

        StartConnection()

    End Sub
    ''' <summary>
    ''' The order is: clear the flags, save each terminal's state, then stop HTTP, then stop TCP.
    ''' Any exception skips the remaining steps and is logged to Log_ELINK.txt.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            PRM_Running = False
            Dim i As Integer
            Stop_Elink = True
            bInviaRicevi_GNG = False
            For i = 0 To Array_TERM.Count - 1
                ' Only a non-empty pending command list is written. WriteAllLines replaces any
                ' existing command.cmd.
                If Array_TERM(i).array_Ana Is Nothing = False Then
                    If Array_TERM(i).array_Ana.Count > 0 Then
                        System.IO.File.WriteAllLines(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\command.cmd", Array_TERM(i).array_Ana)
                    End If
                End If
                ' LASTBADGE and GATE_STATUS are written only when GetINIString returns a non-empty
                ' TERM_NR for this terminal's MAC address.
                If GetINIString("TERM_NR", "", Array_TERM(i).Mac_Address, "") <> "" Then
                    WriteINIString(Array_TERM(i).Mac_Address, "LASTBADGE", Array_TERM(i).LastBadge_OK, "")
                    WriteINIString(Array_TERM(i).Mac_Address, "GATE_STATUS", Array_TERM(i).Gate_Status, "")
                End If
                ' The counter file is deleted only for terminals whose N_Timb is above zero.
                If Array_TERM(i).N_Timb > 0 Then
                    If System.IO.File.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\N_TMB.txt") = True Then
                        System.IO.File.Delete(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\N_TMB.txt")
                    End If
                End If


                Array_TERM(i).Thread = False
            Next
            ' A 100 ms pause comes before the HTTP listener is stopped.
            If listener.IsListening Then
                Thread.Sleep(100)
                WriteToEventLog("Stop Listening.", 0, "MyLog")
                listener.Stop()
            End If
            If listener_TCP Is Nothing = False Then
                ' While messages are pending, this loops in 100 ms steps, with no time limit,
                ' until Stop_Elink becomes False.
                If ManageMSG.Pending = True Then
                    While Stop_Elink = True
                        Thread.Sleep(100)
                    End While
                End If
                ' The underlying socket is closed first, then a 500 ms pause, then Stop is called
                ' on the listener.
                listener_TCP.Server.Close()
                System.Threading.Thread.Sleep(500)
                listener_TCP.Stop()
                WriteToEventLog("Stop Tcp Listening", 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
            End If
        Catch ex As Exception
            WriteToEventLog("OnStop " & ex.ToString, 0, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log_ELINK.txt")
        End Try


    End Sub


    Private Sub ZGATE_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub

    ''' <summary>
    ''' The two Try blocks are independent, so a failure while checking the INI does not prevent the
    ''' format.dat check. The timer is switched back on in every case, because both blocks catch
    ''' their errors.
    ''' </summary>
    Private Sub Check_Refresh_Ini()
        Check_Ini.Enabled = False
        Try


            Dim LastWriteDateHour As String
            ' GetDirectoryName drops the trailing separator of BaseDirectory, giving the folder
            ' that holds the executable. APP_NAME then supplies the INI file name, for example
            ' Z-GATE.ini.
            LastWriteDateHour = System.IO.File.GetLastWriteTime(System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\" & APP_NAME & ".ini").ToString("ddMMyyyyHHmmss")
            ' LastWriteTime is not updated in this method. It only compares the stamp and calls
            ' Carica_File_Ini when no reload is already running.
            If LastWriteDateHour <> LastWriteTime And bCaricaIni_Running = False Then
                Carica_File_Ini()
            End If

        Catch ex As Exception
            WriteToEventLog("Check_ini " & ex.ToString, 0, "MyLog")
            LastWriteTime = ""
        End Try
        Try
            If System.IO.File.Exists(System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat") = True Then

                Dim LastWriteDateHourFormat As String
                LastWriteDateHourFormat = System.IO.File.GetLastWriteTime(System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat").ToString("ddMMyyyyHHmmss")
                ' The stamp is stored before the read. If ReadAllLines throws, the Catch below
                ' resets it.
                If LastWriteDateHourFormat <> LastWriteTimeFormat Then
                    LastWriteTimeFormat = LastWriteDateHourFormat
                    xFile = System.IO.File.ReadAllLines(System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat")
                End If
            End If


        Catch ex As Exception
            WriteToEventLog("Check_format.dat " & ex.ToString, 0, "MyLog")
            LastWriteTimeFormat = ""
        End Try
        Check_Ini.Enabled = True

    End Sub
    ''' <summary>
    ''' Builds the list only when the array is Nothing, so an existing list keeps its current
    ''' values. ReDim(112) makes 113 elements: keys are set on indexes 0 to 111, and index 112 keeps
    ''' a Nothing key. TERM_NR appears twice, at indexes 0 and 7.
    ''' </summary>
    Public Shared Sub Carica_ini_Parametri(ByRef Lista_Parametri() As INI_Request)
        If Lista_Parametri Is Nothing = False Then
            Exit Sub
        End If
        ReDim Lista_Parametri(112)
        Lista_Parametri(0).Chiave = "TERM_NR"
        Lista_Parametri(1).Chiave = "OUTPUT_PATH"
        Lista_Parametri(2).Chiave = "FOLDER"
        Lista_Parametri(3).Chiave = "TERM_TYPE"
        Lista_Parametri(4).Chiave = "IP_ADD"
        Lista_Parametri(5).Chiave = "ID"
        Lista_Parametri(6).Chiave = "NAME"
        Lista_Parametri(7).Chiave = "TERM_NR"
        Lista_Parametri(8).Chiave = "SEND_DATE_HOUR"
        Lista_Parametri(9).Chiave = "OFFSET_HOUR"
        Lista_Parametri(10).Chiave = "EMAIL_ENABLED"
        Lista_Parametri(11).Chiave = "KEEP_ALIVE_INTERVAL"
        Lista_Parametri(12).Chiave = "OFFLINE_CHECK_INTERVAL"
        Lista_Parametri(13).Chiave = "EMAIL_TO"
        Lista_Parametri(14).Chiave = "EMAIL_FROM"
        Lista_Parametri(15).Chiave = "EMAIL_OK_SUBJECT"
        Lista_Parametri(16).Chiave = "EMAIL_OK_TEXT"
        Lista_Parametri(17).Chiave = "EMAIL_KO_SUBJECT"
        Lista_Parametri(18).Chiave = "EMAIL_KO_TEXT"
        Lista_Parametri(19).Chiave = "EMAIL_USER"
        Lista_Parametri(20).Chiave = "EMAIL_PWD_CRYPT"
        Lista_Parametri(21).Chiave = "EMAIL_PWD"
        Lista_Parametri(22).Chiave = "EMAIL_SMTP"
        Lista_Parametri(23).Chiave = "EMAIL_PORT"
        Lista_Parametri(24).Chiave = "TERM_MODEL"
        Lista_Parametri(25).Chiave = "TYPE"
        Lista_Parametri(26).Chiave = "GROUP_NR"
        Lista_Parametri(27).Chiave = "GROUP"
        Lista_Parametri(28).Chiave = "GNG_DOWNLOAD_TYPE"
        Lista_Parametri(29).Chiave = "GNG_DOWNLOAD_TIME"
        Lista_Parametri(30).Chiave = "GNG_DOWNLOAD_BUFFER"
        Lista_Parametri(31).Chiave = "INPUT_ANA"
        Lista_Parametri(32).Chiave = "INPUT_CAUS"
        Lista_Parametri(33).Chiave = "INPUT_ALARM"
        Lista_Parametri(34).Chiave = "OUTPUT_CAUS"
        Lista_Parametri(35).Chiave = "OUTPUT_ALARM"
        Lista_Parametri(36).Chiave = "OVERWRITE_USERS"
        Lista_Parametri(37).Chiave = "ALL_RELE"
        Lista_Parametri(38).Chiave = "ALL_FEST"
        Lista_Parametri(39).Chiave = ANA_NAME
        Lista_Parametri(40).Chiave = "WHITE_LIST"
        Lista_Parametri(41).Chiave = TMB_NAME
        Lista_Parametri(42).Chiave = ALLTMB_NAME
        Lista_Parametri(43).Chiave = FMT_NAME
        Lista_Parametri(44).Chiave = "GROUP_PATH"
        Lista_Parametri(45).Chiave = "Z-PORTAL_ENABLED"
        Lista_Parametri(46).Chiave = "Z-PORTAL_FILENAME"
        Lista_Parametri(47).Chiave = "OFFLINE_CHANGE_INTERVAL"
        Lista_Parametri(48).Chiave = "ALWAYS_IP"
        Lista_Parametri(49).Chiave = "IP_FROM_MSG"
        Lista_Parametri(50).Chiave = "KEEP_ALIVE_CMD"
        Lista_Parametri(51).Chiave = "SECOND_LOCK"
        Lista_Parametri(52).Chiave = "SHARED_AUTO"
        Lista_Parametri(53).Chiave = "SHARED_PATH"
        Lista_Parametri(54).Chiave = "SHARED_USERS"
        Lista_Parametri(55).Chiave = "SHARED_ALARMS"
        Lista_Parametri(56).Chiave = "SHARED_CAUS"
        ' Numbered keys are built by concatenation. With TMB_NAME = TMB, index 57 becomes TMB1,
        ' and index 71 becomes FMT_OUTPUT_TMB5.
        Lista_Parametri(57).Chiave = TMB_NAME & 1
        Lista_Parametri(58).Chiave = ALLTMB_NAME & 1
        Lista_Parametri(59).Chiave = FMT_NAME & 1
        Lista_Parametri(60).Chiave = TMB_NAME & 2
        Lista_Parametri(61).Chiave = ALLTMB_NAME & 2
        Lista_Parametri(62).Chiave = FMT_NAME & 2
        Lista_Parametri(63).Chiave = TMB_NAME & 3
        Lista_Parametri(64).Chiave = ALLTMB_NAME & 3
        Lista_Parametri(65).Chiave = FMT_NAME & 3
        Lista_Parametri(66).Chiave = TMB_NAME & 4
        Lista_Parametri(67).Chiave = ALLTMB_NAME & 4
        Lista_Parametri(68).Chiave = FMT_NAME & 4
        Lista_Parametri(69).Chiave = TMB_NAME & 5
        Lista_Parametri(70).Chiave = ALLTMB_NAME & 5
        Lista_Parametri(71).Chiave = FMT_NAME & 5
        Lista_Parametri(72).Chiave = "GNG_KEEP_ALIVE"
        Lista_Parametri(73).Chiave = "FMT_OUTPUT_TMB_ACC"
        Lista_Parametri(74).Chiave = "FMT_OUTPUT_TMB_PORTAL"
        Lista_Parametri(75).Chiave = "Z-PORTAL_GAW_URL"
        Lista_Parametri(76).Chiave = "ONLINE_MSG_KO"
        Lista_Parametri(77).Chiave = "Z-PORTAL_USER"
        Lista_Parametri(78).Chiave = "Z-PORTAL_PWD_CRYPT"
        Lista_Parametri(79).Chiave = "Z-PORTAL_AMBIENTE"
        Lista_Parametri(80).Chiave = "Z-PORTAL_IMP"
        Lista_Parametri(81).Chiave = "UID"
        Lista_Parametri(82).Chiave = "ONLINE_MSG_OK"
        Lista_Parametri(83).Chiave = "ONLINE_RELAY_NR"
        Lista_Parametri(84).Chiave = "ONLINE_RELAY_TIME"
        Lista_Parametri(85).Chiave = "ONLINE_RETRY"
        Lista_Parametri(86).Chiave = "ONLINE_RELAY_IN_NR"
        Lista_Parametri(87).Chiave = "ONLINE_RELAY_OUT_NR"
        Lista_Parametri(88).Chiave = "ONLINE_RELAY_IN_TIME"
        Lista_Parametri(89).Chiave = "ONLINE_RELAY_OUT_TIME"
        Lista_Parametri(90).Chiave = "HOUR_SYNC"
        Lista_Parametri(91).Chiave = "EMAIL_SSL"
        ' Only this key has no underscore before its number. Index 92 becomes
        ' ENABLE_EXCLUDE_FORMAT1, while index 93 becomes EXCLUDE_FIELD_1.
        Lista_Parametri(92).Chiave = "ENABLE_EXCLUDE_FORMAT" & 1
        Lista_Parametri(93).Chiave = "EXCLUDE_FIELD_" & 1
        Lista_Parametri(94).Chiave = "EXCLUDE_OP_" & 1
        Lista_Parametri(95).Chiave = "EXCLUDE_COND_" & 1
        Lista_Parametri(96).Chiave = "ENABLE_EXCLUDE_FORMAT" & 2
        Lista_Parametri(97).Chiave = "EXCLUDE_FIELD_" & 2
        Lista_Parametri(98).Chiave = "EXCLUDE_OP_" & 2
        Lista_Parametri(99).Chiave = "EXCLUDE_COND_" & 2
        Lista_Parametri(100).Chiave = "ENABLE_EXCLUDE_FORMAT" & 3
        Lista_Parametri(101).Chiave = "EXCLUDE_FIELD_" & 3
        Lista_Parametri(102).Chiave = "EXCLUDE_OP_" & 3
        Lista_Parametri(103).Chiave = "EXCLUDE_COND_" & 3
        Lista_Parametri(104).Chiave = "ENABLE_EXCLUDE_FORMAT" & 4
        Lista_Parametri(105).Chiave = "EXCLUDE_FIELD_" & 4
        Lista_Parametri(106).Chiave = "EXCLUDE_OP_" & 4
        Lista_Parametri(107).Chiave = "EXCLUDE_COND_" & 4
        Lista_Parametri(108).Chiave = "ENABLE_EXCLUDE_FORMAT" & 5
        Lista_Parametri(109).Chiave = "EXCLUDE_FIELD_" & 5
        Lista_Parametri(110).Chiave = "EXCLUDE_OP_" & 5
        Lista_Parametri(111).Chiave = "EXCLUDE_COND_" & 5
        Dim i As Integer
        ' Count is 113, so this loop also clears index 112, which has no key.
        For i = 0 To Lista_Parametri.Count - 1
            Lista_Parametri(i).Valore = ""
            Lista_Parametri(i).Found = ""
        Next

    End Sub
End Class

Namespace wr_gaw_transonline
''' <summary>
''' Generated delegate type. Its handlers receive the sender and a
''' gaws_ftransonline_RunCompletedEventArgs.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7057")> _
Public Delegate Sub gaws_ftransonline_RunCompletedEventHandler(ByVal sender As Object, ByVal e As gaws_ftransonline_RunCompletedEventArgs)

End Namespace
