Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Security.Cryptography
Imports C1.C1Zip
Imports System.Net.Mail
Imports System.Security.Authentication

''' <summary>
''' Holds only Shared members. Terminal settings are loaded from the INI into the shared Array_TERM
''' by Carica_File_Ini, and RicercaParametriINI then reads them back for SaveToFile, ConvertiFile,
''' the backup, the copy routine and the relay routine. Every loop over Array_TERM here starts at
''' index 1, so slot 0 is never read.
''' </summary>
Public Class Support
    ''' <summary>
    ''' Base name of the INI file, which is APP_NAME &amp; ".ini" in the service's base directory.
    ''' It is also the prefix of every log line and chooses between the two backup archive names.
    ''' </summary>
    Public Shared APP_NAME As String
    ''' <summary>
    ''' Key prefix of the record-format names. ConvertiFile looks up FMT_NAME &amp; id, for example
    ''' FMT_NAME &amp; "1" for the second output or FMT_NAME &amp; "_ACC" for access records.
    ''' </summary>
    Public Shared FMT_NAME As String
    Public Shared ANA_NAME As String
    ''' <summary>
    ''' Key prefix of up to six output files per terminal, TMB_NAME through TMB_NAME &amp; "5". A
    ''' value without a directory part is taken relative to the terminal's OutputPath.
    ''' </summary>
    Public Shared TMB_NAME As String
    ''' <summary>
    ''' Key prefix of the companion file written next to each TMB_NAME file. It uses the same
    ''' suffixes and the same relative-path rule, but has no lock-file redirection.
    ''' </summary>
    Public Shared ALLTMB_NAME As String
#Region " INI Management"
    ' declaration of Win32 Apis to manage inifiles


    ' The parameters are only read, so they go as plain ANSI strings, where Nothing passes as a null pointer.
    Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Declared with the ANSI "A" entry point. The call fills the String passed as lpReturnedString
    ''' in place and returns the number of characters copied, which GetINIString uses to cut the
    ''' buffer.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Writes one key into a section, by default in APP_NAME.ini beside the service. It returns the
    ''' API result as a string, where "0" means the write failed.
    ''' </summary>
    Public Shared Function WriteINIString(ByVal Sezione As String, ByVal Key As String, ByVal Valore As String, Optional ByVal NomeFileINI As String = "") As String
        Dim iRiturn As String = "0"
        Dim Tentativi As Integer = 0
        ' An empty file name selects the service's own INI. GetDirectoryName drops the trailing
        ' separator of BaseDirectory, which is why "\" is added back explicitly.
        If NomeFileINI = "" Then
            Dim strPath As String
            strPath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            NomeFileINI = strPath & "\" & APP_NAME & ".ini"
        End If

        ' The write is repeated, 100 ms apart, until the API returns non-zero; after ten failed tries
        ' the method gives up and returns "0".
        While iRiturn = "0" And Tentativi < 10
            If Tentativi > 0 Then System.Threading.Thread.Sleep(100)
            iRiturn = WritePrivateProfileString(Sezione, Key, Valore, NomeFileINI)
            Tentativi += 1
        End While

        GC.Collect()
        Return iRiturn
    End Function

    ''' <summary>
    ''' Reads key vsItem from section vsSection; note the argument order is key, default, section.
    ''' It returns vsDefault when the API copies nothing, and values longer than the 250-character
    ''' buffer come back shortened.
    ''' </summary>
    Public Shared Function GetINIString(ByVal vsItem As String, ByVal vsDefault As String, ByVal vsSection As String, Optional ByVal NomeFileINI As String = "") As String
        Dim iBufLen As Short
        Dim sBuffer As New String(" ", 250)
        If NomeFileINI = "" Then
            Dim strPath As String
            strPath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            NomeFileINI = strPath & "\" & APP_NAME & ".ini"
        End If

        ' The returned count excludes the terminating null, so Left keeps exactly the value. A key
        ' that exists with an empty value also returns 0 and so falls back to vsDefault.
        iBufLen = GetPrivateProfileString(vsSection, vsItem, vsDefault, sBuffer, 250, NomeFileINI)
        If iBufLen > 0 Then
            Return Left(sBuffer, iBufLen)
        Else : Return vsDefault
        End If


    End Function

    ''' <summary>
    ''' Returns the value of key Chiave for the first terminal whose Mac_Address equals Mac_Add, or
    ''' "" when there is no such terminal or key. The fallback to the group and GLOBAL sections was
    ''' already applied when the INI was loaded, so the match is on MAC and key alone.
    ''' </summary>
    Public Shared Function RicercaParametriINI(ByVal Mac_Add As String, ByVal Chiave As String, ByVal GROUP As String) As String
        Dim i As Integer
        Dim j As Integer
        For i = 1 To Array_TERM.Count - 1
            If Array_TERM(i).Mac_Address = Mac_Add Then
                If Not Array_TERM(i).Lista_Parametri Is Nothing Then
                    For j = 0 To Array_TERM(i).Lista_Parametri.Count - 1
                        If Array_TERM(i).Lista_Parametri(j).Chiave = Chiave Then
                            Return Array_TERM(i).Lista_Parametri(j).Valore
                        End If
                    Next
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Rereads the whole INI and rebuilds every terminal's parameter values in Array_TERM, plus the
    ''' global LOG_LEVEL, ORA_BACK, DATA_BACK and TERM_MODEL. bCaricaIni_Running stays True while it
    ''' runs, so Creazione_Terminale_GNG can wait for it.
    ''' </summary>
    Public Shared Sub Carica_File_Ini()
        Dim i As Integer
        Dim j As Integer
        Dim x As Integer
        Dim ALL_MAC As String = ""
        Dim ALL_CONTENT As String = ""
        bCaricaIni_Running = True

        Dim strPath As String
        strPath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
        Dim FileToRead As String = strPath & "\" & APP_NAME & ".ini"

        Try
            ' The file is opened with FileShare.ReadWrite so the read succeeds while the INI is
            ' open for writing elsewhere. If the read fails it is logged and every value is left
            ' as it was.
            Using fs As New FileStream(FileToRead, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sr As StreamReader = New StreamReader(fs)
                    ALL_CONTENT = sr.ReadToEnd()
                    sr.Close()
                    sr.Dispose()
                End Using
            End Using
        Catch ex As Exception
            WriteToEventLog("Carica_File_Ini: " & ex.ToString, 0)
            bCaricaIni_Running = False
            Exit Sub
        End Try

        Dim StrApp As String()
        Dim bStart As Boolean

        bStart = False

        ' Splits on carriage return only. The String.Trim applied to every line below removes the
        ' line feed left at the start of each piece.
        StrApp = ALL_CONTENT.Split(Chr(13))
        ' First pass. A terminal whose "[MAC]" section is gone from the file has its MAC, group,
        ' folder and all values blanked, so later lookups by that MAC find nothing. A terminal
        ' whose section is present gets its Found flags reset for the resolution below.
        For i = 1 To Array_TERM.Count - 1
            For j = 0 To StrApp.Count - 1
                ' Only headers containing ":" are compared. A Mac_Address without a colon
                ' therefore never matches, and that terminal is treated as missing.
                If StrApp(j).Trim.StartsWith("[") And StrApp(j).Trim.Contains(":") Then
                    If StrApp(j).Trim = "[" & Array_TERM(i).Mac_Address & "]" Then
                        bStart = True
                        Exit For
                    End If
                End If
            Next
            If Not bStart Then
                Array_TERM(i).Mac_Address = ""
                Array_TERM(i).Group = ""
                Array_TERM(i).Folder = ""
                Array_TERM(i).Lista_Parametri(0).Valore = ""

                For x = 0 To Array_TERM(i).Lista_Parametri.Count - 1
                    Array_TERM(i).Lista_Parametri(x).Valore = ""
                Next
            Else
                ' bStart carries over from one terminal to the next, so it must be reset after
                ' each hit.
                bStart = False
                If Not Array_TERM(i).Lista_Parametri Is Nothing Then
                    For x = 0 To Array_TERM(i).Lista_Parametri.Count - 1
                        Array_TERM(i).Lista_Parametri(x).Found = ""
                    Next
                End If
            End If
        Next

        ' Second pass. bStart follows the section headers and is true only inside the terminal's
        ' own section, where the first GROUP= line sets Group. If the section has no GROUP= line,
        ' Group keeps its previous value.
        For i = 1 To Array_TERM.Count - 1
            bStart = False
            For j = 0 To StrApp.Count - 1
                If StrApp(j).Trim.StartsWith("[") Then
                    If StrApp(j).Trim = "[" & Array_TERM(i).Mac_Address & "]" Then
                        bStart = True
                    Else
                        bStart = False
                    End If
                End If
                If bStart And StrApp(j).Trim.StartsWith("GROUP=") Then
                    Array_TERM(i).Group = Mid(StrApp(j).Trim, InStr(StrApp(j).Trim, "=") + 1)
                    Exit For
                End If
            Next
        Next

        ' K is the last search level. With K = 2 the search goes MAC section, then group section,
        ' then [GLOBAL]. A terminal whose group is GLOBAL uses K = 1, because its group section
        ' already is [GLOBAL].
        Dim K As Integer = 2

        For i = 1 To Array_TERM.Count - 1
            For x = 0 To Array_TERM(i).Lista_Parametri.Count - 1
                If UCase(Array_TERM(i).Group) = "GLOBAL" Then
                    K = 1
                Else
                    K = 2
                End If
                ' Example: a terminal in group SHOP whose TERM_NR appears only in [SHOP] misses at
                ' j = 0 and matches at j = 1, so [GLOBAL] is never read. The first level that has
                ' the key wins.
                For j = 0 To K
                    If j = 0 Then
                        ALL_MAC = Array_TERM(i).Mac_Address
                    ElseIf j = 1 Then
                        ALL_MAC = Array_TERM(i).Group
                    Else
                        ALL_MAC = "GLOBAL"
                    End If
                    bStart = False
                    ' The key test matches the prefix "Chiave=", so key TMB does not match a TMB1=
                    ' line. If a key repeats within one level, its first occurrence is used.
                    For Z As Integer = 0 To StrApp.Count - 1
                        If StrApp(Z).Trim.StartsWith("[") Then
                            If StrApp(Z).Trim = "[" & ALL_MAC & "]" Then
                                bStart = True
                            Else
                                bStart = False
                            End If
                        End If
                        If bStart And StrApp(Z).Trim.StartsWith(Array_TERM(i).Lista_Parametri(x).Chiave & "=") Then
                            ' GROUP_PATH is taken only from the terminal or group section. If, for
                            ' a non-GLOBAL group, it appears only in [GLOBAL], that line still
                            ' counts as the hit and ends the search, but Found stays unset, so the
                            ' cleanup below blanks the value.
                            If Array_TERM(i).Lista_Parametri(x).Chiave = "GROUP_PATH" Then
                                If j <= 1 Then
                                    Array_TERM(i).Lista_Parametri(x).Valore = Mid(StrApp(Z).Trim, InStr(StrApp(Z).Trim, "=") + 1)
                                    Array_TERM(i).Lista_Parametri(x).Found = "S"
                                End If
                            Else
                                Array_TERM(i).Lista_Parametri(x).Valore = Mid(StrApp(Z).Trim, InStr(StrApp(Z).Trim, "=") + 1)
                                Array_TERM(i).Lista_Parametri(x).Found = "S"
                            End If

                            ' These three keys are also copied into their own fields of the
                            ' terminal, which the path-building code reads directly.
                            If Array_TERM(i).Lista_Parametri(x).Chiave = "OUTPUT_PATH" Then
                                Array_TERM(i).OutputPath = Array_TERM(i).Lista_Parametri(x).Valore
                            End If
                            If Array_TERM(i).Lista_Parametri(x).Chiave = "FOLDER" Then
                                Array_TERM(i).Folder = Array_TERM(i).Lista_Parametri(x).Valore
                            End If
                            If Array_TERM(i).Lista_Parametri(x).Chiave = "LAST_MSG" Then
                                Array_TERM(i).LAST_MSG = Array_TERM(i).Lista_Parametri(x).Valore
                            End If
                            ' Setting j to K makes the enclosing For end at its Next. Together
                            ' with Exit For, this stops the search at the first level that has the
                            ' key.
                            j = K
                            Exit For
                        End If
                    Next
                Next
            Next
        Next

        ' Any key not found at any level is blanked, so a key deleted from the INI stops applying
        ' at the next reload instead of keeping its old value.
        For i = 1 To Array_TERM.Count - 1
            If Not Array_TERM(i).Lista_Parametri Is Nothing Then
                For x = 0 To Array_TERM(i).Lista_Parametri.Count - 1
                    If Not Array_TERM(i).Lista_Parametri(x).Found = "S" Then
                        Array_TERM(i).Lista_Parametri(x).Valore = ""
                    End If
                Next
            End If
        Next
        ' The fifth element is Nothing, and the Select below has no case for index 4, so it sets
        ' nothing.
        Dim Param_Global() As String = New String(4) {"LOG_LEVEL", "ORA_BACK", "DATA_BACK", "TERM_MODEL", Nothing}

        ALL_MAC = "GLOBAL"
        bStart = False
        ' Global values are read only from [GLOBAL]. A value missing from the file keeps what the
        ' previous load set.
        For j = 0 To Param_Global.Count - 1
            For Z As Integer = 0 To StrApp.Count - 1
                If StrApp(Z).Trim.StartsWith("[") Then
                    If StrApp(Z).Trim = "[" & ALL_MAC & "]" Then
                        bStart = True
                    Else
                        bStart = False
                    End If
                End If
                If bStart And StrApp(Z).Trim.StartsWith(Param_Global(j) & "=") Then
                    Select Case j
                        Case 0
                            Level_Log = Mid(StrApp(Z).Trim, InStr(StrApp(Z).Trim, "=") + 1)
                        Case 1
                            ORA_BACK = Mid(StrApp(Z).Trim, InStr(StrApp(Z).Trim, "=") + 1)
                        Case 2
                            DATA_BACK = Mid(StrApp(Z).Trim, InStr(StrApp(Z).Trim, "=") + 1)
                        Case 3
                            TERM_MODEL = Mid(StrApp(Z).Trim, InStr(StrApp(Z).Trim, "=") + 1)
                    End Select
                    Exit For
                End If
            Next
        Next

        Dim dtm As Date
        ' Stores the INI's last write time, formatted ddMMyyyyHHmmss, in the shared LastWriteTime.
        dtm = File.GetLastWriteTime(System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\" & APP_NAME & ".ini")
        LastWriteTime = dtm.ToString("ddMMyyyyHHmmss")

        bCaricaIni_Running = False
    End Sub


#End Region

    ''' <summary>
    ''' Appends a timestamped line, prefixed with APP_NAME, to Log.txt beside the service unless
    ''' another file is named. Level 0 is always written; other levels are written only when they
    ''' are not above Level_Log. Any write failure is swallowed.
    ''' </summary>
    Public Shared Sub WriteToEventLog(ByVal Entry As String, ByVal LogLevel As Integer, Optional ByVal LogName As String = "MyLog")
        Try
            If LogName = "MyLog" Then
                LogName = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\Log.txt"
            End If
            If LogLevel <= Level_Log Or LogLevel = 0 Then
                File.AppendAllText(LogName, APP_NAME & " " & Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & Entry & vbCrLf)
            End If
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Hashes the given text, not a file. The string is encoded with ASCIIEncoding, so characters
    ''' outside ASCII become "?", and the MD5 digest is returned as 32 lowercase hex digits.
    ''' </summary>
    Public Shared Function MD5CalcFile(ByVal TEXTTOCALC As String) As String
        Dim ascii As New System.Text.ASCIIEncoding()
        Using MD5HASH As New System.Security.Cryptography.MD5CryptoServiceProvider

            Dim inputBytes As Byte() = ascii.GetBytes(TEXTTOCALC)
            Dim hash As Byte() = MD5HASH.ComputeHash(inputBytes)

            Return ByteArrayToString(hash)
        End Using
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits, and the whole string is lowered at the end. For
    ''' example, bytes 0x0F and 0xA1 give "0fa1".
    ''' </summary>
    Private Shared Function ByteArrayToString(ByVal arrInput() As Byte) As String
        Dim sb As New System.Text.StringBuilder(arrInput.Length * 2)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next

        Return sb.ToString().ToLower
    End Function

    ''' <summary>
    ''' Backs up the INI once a day, at the configured hour, into a zip beside the service;
    ''' DATA_BACK in [GLOBAL] marks the day as done. It is meant to be called repeatedly and does
    ''' nothing outside hour ORA_BACK or once today's date is recorded.
    ''' </summary>
    Public Shared Sub Verifica_Backup_ini()
        Dim NomeBackUp As String = "bckZGATE.zip"
        If APP_NAME = "XPort" Then
            NomeBackUp = "bckXPort.zip"
        End If
        Try
            ' ORA_BACK is compared with the two-digit hour, so it must be written like "07" to
            ' match.
            If ORA_BACK = Now.ToString("HH") Then
                If DATA_BACK <> Now.ToString("yyyyMMdd") Then
                    ' Num_Retry_Back counts failed attempts. Values 0 to 3 allow another try; from
                    ' 4 on, the else branch marks the day done without a backup.
                    If Num_Retry_Back <= 3 Then
                        ' The copy gets a yyyyMMddHHmmss suffix, so each day's entry in the zip
                        ' has its own name.
                        Dim NomeFileDest As String = APP_NAME & ".ini" & Now.ToString("yyyyMMddHHmmss")
                        Dim strPath As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\"

                        ' Archive rotation. When the year of the last backup differs from the
                        ' current year, the running zip is copied to a name that ends in "_" plus
                        ' that earlier year, then removed, so the current year starts a new
                        ' archive.
                        If DATA_BACK.Trim <> "" Then
                            If Left(DATA_BACK, 4) <> Left(Now.ToString("yyyyMMdd"), 4) Then
                                If File.Exists(strPath & NomeBackUp) Then
                                    File.Copy(strPath & NomeBackUp, strPath & Replace(NomeBackUp, ".zip", "") & "_" & Left(DATA_BACK, 4) & ".zip")
                                    File.Delete(strPath & NomeBackUp)
                                End If
                            End If
                        End If

                        File.Copy(System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\" & APP_NAME & ".ini", strPath & NomeFileDest, True)

                        ' The timestamped copy is added to the archive and then deleted, so only
                        ' the zip keeps it.
                        compress(strPath & NomeBackUp, strPath & NomeFileDest)
                        File.Delete(strPath & NomeFileDest)

                        ' The day is recorded both in the INI and in memory. Later calls in the
                        ' same hour skip the backup, and the marker survives a service restart.
                        WriteINIString("GLOBAL", "DATA_BACK", Now.ToString("yyyyMMdd"))
                        DATA_BACK = Now.ToString("yyyyMMdd")
                        ' Temporary-file cleanup runs once a day with this step, whether or not
                        ' the backup itself was taken.
                        Elimina_File_Temporanei()
                        Num_Retry_Back = 0
                    Else
                        WriteINIString("GLOBAL", "DATA_BACK", Now.ToString("yyyyMMdd"))
                        DATA_BACK = Now.ToString("yyyyMMdd")
                        Num_Retry_Back = 0
                        Elimina_File_Temporanei()
                    End If
                End If
            End If
        Catch
            ' The failure counter grows, and the next call within the same hour tries again.
            WriteToEventLog("Error backup file .ini - " & Err.Description, 0)
            Num_Retry_Back += 1
        End Try
    End Sub

    ''' <summary>
    ''' Daily cleanup for every terminal. It deletes last month's tmb_online_ logs, resets the swipe
    ''' counter and its N_TMB.txt, and moves the .DAT files from the group's SENT folder into
    ''' ZPORTAL_SENT.zip.
    ''' </summary>
    Private Shared Sub Elimina_File_Temporanei()
        Try
            Dim i As Integer
            Dim NomeBackUp As String
            Dim strPath As String
            Dim filesToDelete As FileInfo(), fiCurrentFile As FileInfo
            Dim dirInfo As System.IO.DirectoryInfo
            For i = 1 To Array_TERM.Count - 1
                If Directory.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\") Then
                    dirInfo = New DirectoryInfo(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\")

                    ' The pattern uses last month's yyyyMM, so only that month's files are
                    ' removed. On the first day of a month, yesterday's file also falls in that
                    ' month and is kept by the name test below.
                    filesToDelete = dirInfo.GetFiles("tmb_online_" & Date.Now.AddMonths(-1).ToString("yyyyMM") & "*.txt")
                    For Each fiCurrentFile In filesToDelete
                        If fiCurrentFile.Name <> "tmb_online_" & Date.Now.AddDays(-1).ToString("yyyyMMdd") & ".txt" Then
                            fiCurrentFile.Delete()
                        End If
                    Next

                    ' N_Timb counts records handled since the last cleanup. SaveToFile increments
                    ' it and rewrites N_TMB.txt after every record.
                    If Array_TERM(i).N_Timb > 0 Then
                        Array_TERM(i).N_Timb = 0
                        If File.Exists(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\N_TMB.txt") Then
                            File.Delete(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\LOG\N_TMB.txt")
                        End If
                    End If
                End If

                NomeBackUp = "ZPORTAL_SENT.zip"
                ' The SENT folder lives under the terminal's GROUP_PATH. Terminals sharing a group
                ' path process the same folder, so the later ones find it already emptied.
                strPath = RicercaParametriINI(Array_TERM(i).Mac_Address, "GROUP_PATH", Array_TERM(i).Group)
                If Directory.Exists(strPath & "\SENT\") Then
                    dirInfo = New DirectoryInfo(strPath & "\SENT\")
                    filesToDelete = dirInfo.GetFiles("*.DAT")
                    For Each fiCurrentFile In filesToDelete
                        compress(strPath & "\SENT\" & NomeBackUp, fiCurrentFile.FullName)
                        File.Delete(fiCurrentFile.FullName)
                    Next
                End If
            Next
        Catch
            ' One Try covers the whole loop, so an error on one terminal stops the cleanup of
            ' every terminal after it.
            WriteToEventLog("Error deleting temporary files - " & Err.Description, 0)
        End Try
    End Sub

    ''' <summary>
    ''' A single C1ZipFile instance is shared by every call of compress. Each call first points it
    ''' at the archive named by Dest, then adds to it.
    ''' </summary>
    Private Shared _zipfile As New C1ZipFile
    ''' <summary>
    ''' Creates Dest when it does not exist, otherwise opens it, then adds the single file Source
    ''' through AddFileList.
    ''' </summary>
    Private Shared Sub compress(ByVal Dest As String, ByVal Source As String)
        If Not System.IO.File.Exists(Dest) Then
            _zipfile.Create(Dest)
        Else
            _zipfile.Open(Dest)
        End If

        AddFileList(Source, 0)
    End Sub

    ''' <summary>
    ''' Errors while adding are logged under the ini-backup message and thrown on to the caller,
    ''' which then keeps the file it meant to archive.
    ''' </summary>
    Private Shared Sub AddFileList(ByVal files As String, ByVal pathLevels As Integer)
        Dim mesg As String = ""
        Try
            _zipfile.Entries.Add(files, pathLevels)
        Catch ex As Exception
            mesg &= vbCrLf & ex.Message
        End Try
        If mesg.Length > 0 Then
            WriteToEventLog("Error backup file .ini - AddFileList - " & mesg, 0)
            Throw New IOException(mesg.Trim())
        End If
    End Sub

    ''' <summary>
    ''' Removes one key, or the whole section when sKey is blank or only spaces. It does this by
    ''' passing a null value, and for a section also a null key, to WritePrivateProfileString, as
    ''' the Win32 API defines.
    ''' </summary>
    Public Shared Sub DeleteKey(ByVal sSection As String, ByVal sKey As String, Optional ByVal File_Ini As String = "")
        Dim iRetCode As Integer
        Dim strPath As String
        If File_Ini = "" Then
            strPath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            File_Ini = strPath & "\" & APP_NAME & ".ini"
        End If

        ' Delete a single key
        If Len(Trim(sKey)) <> 0 Then
            iRetCode = WritePrivateProfileString(sSection, sKey, _
              vbNullString, File_Ini)
            ' Delete a section    
        Else
            iRetCode = WritePrivateProfileString(sSection, vbNullString, _
              vbNullString, File_Ini)
        End If

    End Sub

    ''' <summary>
    ''' Encodes a string as three digits per character, last character first. Each character code is
    ''' doubled, 255 is subtracted when the result exceeds 255, and the 1-based position is added.
    ''' Example "AB": 'B' (66) gives 132 + 1 = 133, and 'A' (65) gives 130 + 2 = 132, so the result
    ''' is "133132". An empty input gives "".
    ''' </summary>
    Public Shared Function Tw_EnCode(ByVal cStringa) As Object
        '--- Funzione per Codificare il MAC e GROUP da inviare a IRIS
        '*** Input: MAC Client C(11) o Group in formato stringa
        '*** Output: Codifica  in  Stringa
        Dim i As Integer = 0
        Dim NumeroCaratteri As Integer
        Dim MAC, APP As String
        Dim SumAsc As Integer = 0

        APP = ""
        MAC = ""
        NumeroCaratteri = 1

        If cStringa <> "" Then
            NumeroCaratteri = Len(cStringa)
            For i = 1 To NumeroCaratteri
                MAC = Mid(cStringa, NumeroCaratteri + 1 - i, 1)
                SumAsc = Asc(MAC) * 2
                ' strzero pads to three digits but never shortens a longer number.
                APP = APP + strzero(IIf(SumAsc > 255, SumAsc - 255 + i, SumAsc + i), 3)
            Next i
        End If

        Return APP
    End Function
    ''' <summary>
    ''' Left-pads the decimal form of number with zeros up to nSpace characters, e.g. (7, 3) gives
    ''' "007". A longer number comes back unchanged, e.g. (1234, 3) gives "1234".
    ''' </summary>
    Public Shared Function strzero(ByVal number As Integer, ByVal nSpace As Integer) As String
        Dim cnum As String
        Dim nlungo As Integer
        Dim i As Integer
        cnum = CStr(number)
        nlungo = Len(cnum)
        If nlungo < nSpace Then
            For i = 1 To nSpace - nlungo
                cnum = "0" + cnum
            Next
        Else
            Return cnum
        End If
        Return cnum
    End Function
    ''' <summary>
    ''' Reverses Tw_EnCode. It reads the three-digit groups from the end, subtracts each group's
    ''' encoded position and halves the result. An odd result first has 255 added, because an odd
    ''' value can only come from a doubled code that was reduced by 255. The trimmed input length
    ''' must be a multiple of three.
    ''' </summary>
    Public Shared Function Tw_DeCode(ByVal cStringa As String) As Object
        Dim APP, MAC As String
        Dim i, NumeroCaratteri As Short
        Dim nlungo As Object
        Dim asc As Short
        APP = ""
        MAC = ""
        cStringa = Trim(cStringa)
        If cStringa <> "" Then
            NumeroCaratteri = Len(cStringa)
            nlungo = NumeroCaratteri / 3
            i = 1
            Do While nlungo > 0
                ' Group i, counted from the end, starts at NumeroCaratteri - 3i + 1. For "133132"
                ' (6 characters), i = 1 reads "132" and i = 2 reads "133".
                MAC = Mid(cStringa, NumeroCaratteri + i * -3 + 1, 3)
                ' The last group was encoded at position n = NumeroCaratteri / 3, so this
                ' subtracts n - i + 1. For "132" with n = 2 and i = 1 that gives 130, which is
                ' 'A'; "133" with i = 2 gives 132, which is 'B', restoring "AB".
                asc = Val(MAC) - NumeroCaratteri / 3 - 1 + i
                If asc Mod 2 = 1 Then
                    APP = APP + Chr(Int((asc + 255) / 2))
                Else
                    APP = APP + Chr(Int(asc / 2))
                End If
                i += 1
                nlungo = nlungo - 1
            Loop
        End If

        Return APP
    End Function

#Region "Campi per la Scrittura dei dati nelle Cartelle TMB"

    ''' <summary>
    ''' Turns one raw record into every configured output for the terminal in Array_TERM slot xz.
    ''' The outputs are up to six formatted files with their companion files, an optional copy in
    ''' SHARED_PATH, the portal file under GROUP_PATH, and the Accessi file. Current_MAC and
    ''' Current_GROUP select the INI values.
    ''' </summary>
    Public Shared Sub SaveToFile(ByVal transaction As String, ByVal Current_MAC As String, ByVal Current_GROUP As String, ByVal xz As Integer)
        Dim PathDest As String = ""
        Dim WritePathDest As Boolean = False
        Dim ii As Integer
        Dim FileDest As String
        Dim FileDestAcc As String
        Dim tmb_conv As String
        ' An empty or Nothing record produces no output and leaves N_Timb unchanged.
        If Not String.IsNullOrEmpty(transaction) Then
            ' SHARED_PATH adds one more destination for the first format. It applies only when its
            ' folder exists and no TMB_NAME file already points into that folder, which keeps a
            ' record from reaching the same folder by both routes.
            Dim NameFileComp As String = RicercaParametriINI(Current_MAC, "SHARED_PATH", Current_GROUP)

            If NameFileComp <> "" Then
                PathDest = NameFileComp
                If Directory.Exists(System.IO.Path.GetDirectoryName(PathDest)) Then
                    WritePathDest = True
                    For ii = 0 To 5
                        Dim TMB_File As String = RicercaParametriINI(Current_MAC, TMB_NAME & IIf(ii = 0, "", CStr(ii)), Current_GROUP)
                        If TMB_File <> "" Then
                            If System.IO.Path.GetDirectoryName(TMB_File) <> "" Then
                                If System.IO.Path.GetDirectoryName(PathDest) = System.IO.Path.GetDirectoryName(TMB_File) Then
                                    WritePathDest = False
                                    Exit For
                                End If
                            Else
                                ' A TMB_NAME value with no directory part is written under
                                ' OutputPath, so OutputPath is the folder compared here.
                                If PathDest = Array_TERM(xz).OutputPath Then
                                    WritePathDest = False
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Else
                    WritePathDest = False
                End If
            End If

            Dim percorso_OutPath As String = Array_TERM(xz).OutputPath
            Dim Folder As String = Array_TERM(xz).Folder

            Dim WriteFiletemp As Boolean = False

            ' Counts records handled since the last daily cleanup and saves the count after every
            ' record to Log\N_TMB.txt in the terminal folder.
            Array_TERM(xz).N_Timb += 1
            File.WriteAllText(Array_TERM(xz).OutputPath & Array_TERM(xz).Folder & "\LOG\N_TMB.txt", Array_TERM(xz).N_Timb)
            ' ii from 0 to 5 picks the key suffix: "" for the base keys, then "1" to "5". The same
            ' suffix applies to TMB_NAME, ALLTMB_NAME and FMT_NAME.
            For ii = 0 To 5
                Dim Current_TMB_File As String = RicercaParametriINI(Current_MAC, TMB_NAME & IIf(ii = 0, "", CStr(ii)), Current_GROUP)
                Dim Current_ALLTMB_File As String = RicercaParametriINI(Current_MAC, ALLTMB_NAME & IIf(ii = 0, "", CStr(ii)), Current_GROUP)
                ' A format is processed when either its TMB_NAME key or its ALLTMB_NAME key has a
                ' value.
                If Current_TMB_File <> "" Or Current_ALLTMB_File <> "" Then
                    Dim FileDest_ini As Boolean = False
                    ' FileDest_ini comes back True when the format line is flagged "DB -" in
                    ' format.dat. That also sends the record to the portal file and suppresses the
                    ' Accessi and portal steps at ii = 5.
                    tmb_conv = ConvertiFile(transaction, IIf(ii = 0, "", CStr(ii)), Current_MAC, Current_GROUP, xz, , , FileDest_ini)
                    FileDest = ""
                    ' A format with only the companion key has no main file.
                    If Current_TMB_File = "" Then
                    ElseIf System.IO.Path.GetDirectoryName(Current_TMB_File) <> "" Then
                        ' Any lock marker diverts the record to a ".$$$" file beside the target.
                        ' The markers are Lock.lck in the terminal folder or next to the target,
                        ' and TMB.LOK in the terminal folder.
                        If File.Exists(percorso_OutPath & Folder & "\Lock.lck") Or File.Exists(System.IO.Path.GetDirectoryName(Current_TMB_File) & "\Lock.lck") Or File.Exists(percorso_OutPath & Folder & "\TMB.LOK") Then
                            FileDest = Current_TMB_File & ".$$$"
                        Else
                            FileDest = Current_TMB_File
                        End If
                    Else
                        If File.Exists(percorso_OutPath & Folder & "\Lock.lck") Or File.Exists(percorso_OutPath & Folder & "\TMB.LOK") Then
                            FileDest = percorso_OutPath & Current_TMB_File & ".$$$"
                        Else
                            FileDest = percorso_OutPath & Current_TMB_File
                        End If
                    End If

                    ' A destination whose folder does not exist is dropped rather than created,
                    ' and Scrivi_File writes nothing to an empty name.
                    If FileDest <> "" Then
                        If Not Directory.Exists(System.IO.Path.GetDirectoryName(FileDest)) Then
                            FileDest = ""
                        End If
                    End If
                    FileDestAcc = ""

                    ' The companion file gets no lock redirection; it is written whenever its
                    ' folder exists.
                    If Current_ALLTMB_File <> "" Then
                        If System.IO.Path.GetDirectoryName(Current_ALLTMB_File) <> "" Then
                            FileDestAcc = Current_ALLTMB_File
                        Else
                            FileDestAcc = percorso_OutPath & Current_ALLTMB_File
                        End If
                    End If

                    If FileDestAcc <> "" Then
                        If Not Directory.Exists(System.IO.Path.GetDirectoryName(FileDestAcc)) Then
                            FileDestAcc = ""
                        End If
                    End If

                    Scrivi_File(FileDest, FileDestAcc, tmb_conv, False)
                    ' DB formats also go to the portal file under GROUP_PATH. Its name is
                    ' Z-PORTAL_FILENAME, or TMB.DAT when that key is empty, and it is written
                    ' hidden.
                    If FileDest_ini Then
                        WriteFiletemp = True
                        If tmb_conv <> "" Then
                            Dim Where_ZGATE As String = RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(xz).Group)
                            Dim Where_ZPORTAL_FILENAME As String = RicercaParametriINI(Current_MAC, "Z-PORTAL_FILENAME", Array_TERM(xz).Group)
                            ' GROUP_PATH is joined to file names without a separator, so it must
                            ' end in "\". While Lock.lck exists, records collect in the ".$$$"
                            ' file. Once the lock is gone and no Lock.$$$ exists, the pending
                            ' ".$$$" content is appended to the main file before the new record,
                            ' which keeps the records in order.
                            If File.Exists(Where_ZGATE & "Lock.lck") Then
                                FileDest = Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$"
                            Else
                                FileDest = Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME)
                                If File.Exists(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$") And Not File.Exists(Where_ZGATE & "Lock.$$$") Then
                                    Dim ftmp As String = ""
                                    ftmp = File.ReadAllText(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$")
                                    File.AppendAllText(FileDest, ftmp)
                                    File.Delete(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$")
                                End If
                            End If

                            ' The record is prefixed with the format name from FMT_NAME plus "!".
                            ' tmb_conv keeps that prefix for the SHARED_PATH write below in the
                            ' same iteration.
                            tmb_conv = RicercaParametriINI(Current_MAC, FMT_NAME & IIf(ii = 0, "", CStr(ii)), Array_TERM(xz).Group) & "!" & tmb_conv

                            Scrivi_File(FileDest, "", tmb_conv, True)
                        End If
                    End If

                    ' Scrittura nel FMT
                    If WritePathDest And ii = 0 Then
                        ' SHARED_PATH is joined directly to file names, so it needs a trailing
                        ' "\". TMB.LOK there diverts both files to ".$$$" names. Only the
                        ' file-name parts of the TMB_NAME and ALLTMB_NAME values are used.
                        If File.Exists(PathDest & "\TMB.LOK") Then
                            FileDest = PathDest & Path.GetFileName(Current_TMB_File) & ".$$$"
                            FileDestAcc = PathDest & Path.GetFileName(Current_ALLTMB_File) & ".$$$"
                        Else
                            FileDest = PathDest & Path.GetFileName(Current_TMB_File)
                            FileDestAcc = PathDest & Path.GetFileName(Current_ALLTMB_File)
                        End If
                        Scrivi_File(FileDest, FileDestAcc, tmb_conv, False)
                    End If
                End If
                ' Runs once, after the last format, and only when none of the formats was a DB
                ' format.
                If ii = 5 And Not WriteFiletemp Then
                    ' Scrittura Accessi (Cartella Accessi)
                    If Directory.Exists(percorso_OutPath & Folder & "\Accessi\") Then
                        ' Only when the terminal folder has an Accessi subfolder: the "_ACC"
                        ' format goes to accessi.dat there. It uses the same lock diversion to
                        ' accessi.$$$, and pending records are merged in first once the folder is
                        ' unlocked.
                        tmb_conv = ConvertiFile(transaction, "_ACC", Current_MAC, Current_GROUP, xz)
                        If File.Exists(percorso_OutPath & Folder & "\Accessi\Lock.lck") Or File.Exists(percorso_OutPath & Folder & "\Accessi\TMB.LOK") Then
                            FileDest = percorso_OutPath & Folder & "\Accessi\accessi.$$$"
                        Else
                            FileDest = percorso_OutPath & Folder & "\Accessi\accessi.dat"
                            ' Unlike the portal file, this merge does not check for Lock.$$$.
                            If File.Exists(percorso_OutPath & Folder & "\Accessi\accessi.$$$") Then
                                Dim ftmp As String = ""
                                ftmp = File.ReadAllText(percorso_OutPath & Folder & "\Accessi\accessi.$$$")
                                File.AppendAllText(FileDest, ftmp)
                                File.Delete(percorso_OutPath & Folder & "\Accessi\accessi.$$$")
                            End If
                        End If
                        Scrivi_File(FileDest, "", tmb_conv, False)
                    End If

                    'Scrittura nel TMB Accesso paramatrico (Cartella TMB)
                    Dim Parametro_Portal As String = RicercaParametriINI(Current_MAC, "Z-PORTAL_ENABLED", Array_TERM(xz).Group)
                    ' Z-PORTAL_ENABLED set to Y, W or T writes the "_PORTAL" format to the portal
                    ' file. A writes the "_ACC" format prefixed with TERM_NR and "|". Any other
                    ' value writes nothing to the portal file.
                    If Parametro_Portal = "Y" Or Parametro_Portal = "W" Or Parametro_Portal = "T" Then
                        tmb_conv = ConvertiFile(transaction, "_PORTAL", Current_MAC, Current_GROUP, xz)
                        Dim Where_ZGATE As String = RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(xz).Group)
                        Dim Where_ZPORTAL_FILENAME As String = RicercaParametriINI(Current_MAC, "Z-PORTAL_FILENAME", Array_TERM(xz).Group)
                        If File.Exists(Where_ZGATE & "Lock.lck") Then
                            FileDest = Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$"
                        Else
                            FileDest = Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME)
                            If File.Exists(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$") And Not File.Exists(Where_ZGATE & "Lock.$$$") Then
                                Dim ftmp As String = ""
                                ftmp = File.ReadAllText(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$")
                                File.AppendAllText(FileDest, ftmp)
                                File.Delete(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$")
                            End If
                        End If
                        Scrivi_File(FileDest, "", tmb_conv, True)
                    ElseIf Parametro_Portal = "A" Then
                        tmb_conv = ConvertiFile(transaction, "_ACC", Current_MAC, Current_GROUP, xz, True)
                        Dim Where_ZPORTAL_FILENAME As String = RicercaParametriINI(Current_MAC, "Z-PORTAL_FILENAME", Array_TERM(xz).Group)
                        Dim Where_ZGATE As String = RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(xz).Group)
                        If File.Exists(Where_ZGATE & "Lock.lck") Then
                            FileDest = Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$"
                        Else
                            FileDest = Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME)
                            If File.Exists(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$") And Not File.Exists(Where_ZGATE & "Lock.$$$") Then
                                Dim ftmp As String = ""
                                ftmp = File.ReadAllText(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$")
                                File.AppendAllText(FileDest, ftmp)
                                File.Delete(Where_ZGATE & IIf(Where_ZPORTAL_FILENAME = "", "TMB.DAT", Where_ZPORTAL_FILENAME) & ".$$$")
                            End If
                        End If
                        Scrivi_File(FileDest, "", tmb_conv, True)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends TMB_CONV as one ASCII line to each non-empty target; an empty record, or two empty
    ''' targets, writes nothing. Three attempts are made in all, after which the record is dropped
    ''' without an error; a target already written is not written again.
    ''' </summary>
    Public Shared Sub Scrivi_File(ByVal sFileToWrite As String, ByVal sFileAccToWrite As String, ByVal TMB_CONV As String, ByVal hide As Boolean)
        Dim iErr As Integer = 1
        Dim FileOk As Boolean = False
        Dim Principale_Scritto As Boolean = False
        If TMB_CONV.Trim = "" Then
        Else
            If sFileToWrite.Trim = "" And sFileAccToWrite.Trim = "" Then
                Exit Sub
            End If
            ' FileOk is set by whichever write completes. The loop also ends after the third
            ' failure, when iErr reaches 4.
            Do While FileOk = False
                Try
                    If sFileToWrite <> "" And Not Principale_Scritto Then
                        Using sw As New StreamWriter(sFileToWrite, True, System.Text.Encoding.ASCII)
                            sw.WriteLine(TMB_CONV)
                            sw.Close()
                            FileOk = True
                            Principale_Scritto = True
                        End Using
                    End If
                    If sFileAccToWrite <> "" Then
                        Using sw As New StreamWriter(sFileAccToWrite, True, System.Text.Encoding.ASCII)
                            sw.WriteLine(TMB_CONV)
                            sw.Close()
                            FileOk = True
                        End Using
                    End If
                Catch
                    iErr += 1
                    If iErr <= 3 Then
                        FileOk = False
                    Else
                        FileOk = True
                    End If
                    Err.Clear()
                End Try
            Loop

            ' Hidden becomes the only attribute of the main target, replacing any others. In this
            ' class hide is True only for portal-file writes.
            If hide Then
                File.SetAttributes(sFileToWrite, FileAttributes.Hidden)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one output line from a comma-separated record, using the format named by FMT_NAME
    ''' &amp; id. If format.dat exists, the template comes from the entries of xFile and is expanded
    ''' through % placeholders; otherwise tformat.dat supplies a fixed-width letter mask. Records
    ''' the format filters out give "", and the record comes back unchanged when no template
    ''' applies. bDB reports a "DB -" format.
    ''' </summary>
    Public Shared Function ConvertiFile(ByVal TMB As String, ByVal id As String, ByVal Current_MAC As String, ByVal Current_GROUP As String, ByVal xz As Integer, Optional ByVal Accessi_GAW As Boolean = False, Optional ByVal bFittizia As Boolean = False, Optional ByRef bDB As Boolean = False) As String
        Dim lunghezza As Double
        Dim descr As String = ""
        Dim uscita As String = ""
        Dim entrata As String = ""
        Dim i As Integer
        Dim CampiTMB As String

        Dim FMT As String = RicercaParametriINI(Current_MAC, FMT_NAME & id, Current_GROUP)

        If File.Exists(System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat") Then

            ' Fixed columns of a format line: the name at the start, "DB -" at column 12, the
            ' template in columns 43–107, the entry text in 108–110 and the exit text in 112–114.
            ' The first line starting with FMT wins, and an empty FMT matches the very first line.
            For i = 0 To xFile.Count - 1
                If Left(xFile(i), Len(FMT)) = FMT Then
                    descr = Trim(Mid(xFile(i), 43, 65))
                    entrata = Trim(Mid(xFile(i), 108, 3))
                    uscita = Trim(Mid(xFile(i), 112, 3))
                    If Mid(xFile(i), 12, 4) = "DB -" Then
                        bDB = True
                    End If
                    Exit For
                End If
            Next

            i = 0
            If descr <> "" Then
                Dim Verso As String = ""
                Dim strApp As String()
                CampiTMB = ""
                ' Record fields used below: 0 is the date as yyyyMMdd, 1 the time as HHmmss, 2 the
                ' direction ("0" is exit), 3 the value for %c and X, 4 the badge, 5 and 6 numeric
                ' codes, and 7 the reader value used by %L and by the LETTORE exclusion.
                strApp = TMB.Split(",")   ' Sostiuiamo il carattere semicolon con uno spazio 
                ' A record without commas is passed through unchanged, except the literal "err",
                ' which becomes "".
                If strApp.Count = 1 Then
                    If TMB = "err" Then
                        Return ""
                    Else
                        Return TMB
                    End If
                End If
                If id <> "_ACC" Then
                    ' Outside "_ACC", any non-zero code in field 5 or 6 drops the record. Both
                    ' fields must parse as integers, or Integer.Parse throws.
                    If (Integer.Parse(strApp(5)) <> 0 Or Integer.Parse(strApp(6)) <> 0) Then
                        Return ""
                    End If
                    Dim NumFormato As String = ""
                    ' NumFormato is the 1-based number of this format: id "" gives "1" and id "2"
                    ' gives "3". Any other id, such as "_PORTAL", leaves it empty, so the
                    ' exclusion keys are read without a number.
                    If id = "" Then
                        NumFormato = "1"
                    ElseIf IsNumeric(id) Then
                        NumFormato = CStr(Val(id) + 1)
                    End If
                    ' Only an EXCLUDE_FIELD_ of LETTORE is acted on. The record is dropped when
                    ' field 7 satisfies EXCLUDE_OP_ against EXCLUDE_COND_.
                    If RicercaParametriINI(Current_MAC, "ENABLE_EXCLUDE_FORMAT" & NumFormato, Current_GROUP) = "YES" Then
                        Dim Campo_Esclusione As String = RicercaParametriINI(Current_MAC, "EXCLUDE_FIELD_" & NumFormato, Current_GROUP)
                        Dim Operatore_Esclusione As String = RicercaParametriINI(Current_MAC, "EXCLUDE_OP_" & NumFormato, Current_GROUP)
                        Dim Condizione_Esclusione As String = RicercaParametriINI(Current_MAC, "EXCLUDE_COND_" & NumFormato, Current_GROUP)
                        If UCase(Trim(Campo_Esclusione)) = "LETTORE" Then
                            If Verifica_Condizione_Esclusione(strApp(7), Operatore_Esclusione, Condizione_Esclusione) Then
                                Return ""
                            End If
                        End If
                    End If
                Else
                    ' Access records are dropped when field 5 is 3 or 7, when it is 11 or 12 with
                    ' field 2 equal to 6, when it is 33 with field 2 equal to 5, and when it is 60
                    ' with field 6 equal to 1.
                    If Integer.Parse(strApp(5)) = 3 Or Integer.Parse(strApp(5)) = 7 Then
                        Return ""
                    End If
                    If IsNumeric(strApp(2)) Then
                        If (Integer.Parse(strApp(5)) = 11 Or Integer.Parse(strApp(5)) = 12) And Integer.Parse(strApp(2)) = 6 Then
                            Return ""
                        End If
                        If Integer.Parse(strApp(5)) = 33 And Integer.Parse(strApp(2)) = 5 Then
                            Return ""
                        End If
                    End If
                    If Integer.Parse(strApp(5)) = 60 And Integer.Parse(strApp(6)) = 1 Then
                        Return ""
                    End If
                End If
                ' Codes above 70 produce no template output, so the result is "", or only the
                ' TERM_NR prefix when Accessi_GAW is set.
                If Integer.Parse(strApp(5)) <= 70 Then
                    Dim CharArrayDescr As Char()
                    Dim bEntry_Percent As Boolean = False
                    Dim ValueRead As String
                    CharArrayDescr = descr.ToCharArray()
                    ValueRead = ""
                    Dim bMeno As Boolean = False
                    ' Template scan: "%" opens a placeholder, digits and "-" build its width, and
                    ' the next other character names the field; characters outside placeholders
                    ' are copied as they are. A positive width keeps the rightmost characters of a
                    ' zero-padded value; a negative width keeps the leftmost of a right-padded
                    ' one. With badge 1234: "%6N" gives "001234", "%-6N" gives "123400" and "%3N"
                    ' gives "234".
                    For i = 0 To CharArrayDescr.Count - 1
                        If CharArrayDescr(i) = "%" Then
                            bEntry_Percent = True
                        Else
                            If bEntry_Percent Then
                                If IsNumeric(CharArrayDescr(i)) Or CharArrayDescr(i) = "-" Then
                                    ValueRead &= CharArrayDescr(i)
                                Else
                                    Dim tmpChar As String = CharArrayDescr(i).ToString
                                    ' An unknown letter emits nothing, and in every case the width
                                    ' and sign state are cleared afterwards. For letters without a
                                    ' negative branch (g, m, a, D, H, M, s, b), a zero or negative
                                    ' width leaves lunghezza at the previous placeholder's value.
                                    Select Case tmpChar
                                        ' %t is TERM_NR, padded or cut to 4 digits by default.
                                        Case "t"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                Else
                                                    bMeno = True
                                                    lunghezza = Val(ValueRead) * -1
                                                End If
                                            Else
                                                lunghezza = 4
                                            End If
                                            If bMeno Then
                                                CampiTMB &= Left(RicercaParametriINI(Current_MAC, "TERM_NR", Current_GROUP) & New String("0", lunghezza), lunghezza)
                                            Else
                                                CampiTMB &= Right(New String("0", lunghezza) & RicercaParametriINI(Current_MAC, "TERM_NR", Current_GROUP), lunghezza)
                                            End If
                                        ' %i uses only the last two characters of TERM_NR,
                                        ' zero-padded to 3 by default, so TERM_NR 0012 gives
                                        ' "012".
                                        Case "i"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                Else
                                                    bMeno = True
                                                    lunghezza = Val(ValueRead) * -1
                                                End If
                                            Else
                                                lunghezza = 3
                                            End If
                                            If bMeno Then
                                                CampiTMB &= Left(Right(RicercaParametriINI(Current_MAC, "TERM_NR", Current_GROUP), 2) & New String("0", lunghezza), lunghezza)
                                            Else
                                                CampiTMB &= Right(New String("0", lunghezza) & Right(RicercaParametriINI(Current_MAC, "TERM_NR", Current_GROUP), 2), lunghezza)
                                            End If
                                        Case "N"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                Else
                                                    bMeno = True
                                                    lunghezza = Val(ValueRead) * -1
                                                End If
                                            Else
                                                ' Without a width, %N copies the badge at its own
                                                ' length, while %n below pads it to 10.
                                                lunghezza = Len(strApp(4))
                                            End If
                                            ' In access records, code 12 with field 2 equal to 5
                                            ' writes the last badge remembered from a 0/0 record
                                            ' of this terminal, instead of the badge it carries.
                                            If id = "_ACC" And strApp(5) = "12" And strApp(2) = "5" Then
                                                CampiTMB &= Array_TERM(xz).LastBadge_OK
                                            Else
                                                If bMeno Then
                                                    CampiTMB &= Left(strApp(4) & New String("0", lunghezza), lunghezza)
                                                    ' LastBadge_OK is stored already padded, exactly as
                                                    ' it was written into the line.
                                                    If id = "_ACC" And Integer.Parse(strApp(5)) = 0 And Integer.Parse(strApp(6)) = 0 Then
                                                        Array_TERM(xz).LastBadge_OK = Left(strApp(4) & New String("0", lunghezza), lunghezza)
                                                    End If
                                                Else
                                                    CampiTMB &= Right(New String("0", lunghezza) & strApp(4), lunghezza)
                                                    If id = "_ACC" And Integer.Parse(strApp(5)) = 0 And Integer.Parse(strApp(6)) = 0 Then
                                                        Array_TERM(xz).LastBadge_OK = Right(New String("0", lunghezza) & strApp(4), lunghezza)
                                                    End If
                                                End If
                                            End If
                                        Case "n"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                Else
                                                    bMeno = True
                                                    lunghezza = Val(ValueRead) * -1
                                                End If
                                            Else
                                                lunghezza = 10
                                            End If
                                            If id = "_ACC" And strApp(5) = "12" And strApp(2) = "5" Then
                                                CampiTMB &= Array_TERM(xz).LastBadge_OK
                                            Else
                                                If bMeno Then
                                                    CampiTMB &= Left(strApp(4) & New String("0", lunghezza), lunghezza)
                                                    If id = "_ACC" And Integer.Parse(strApp(5)) = 0 And Integer.Parse(strApp(6)) = 0 Then
                                                        Array_TERM(xz).LastBadge_OK = Left(strApp(4) & New String("0", lunghezza), lunghezza)
                                                    End If
                                                Else
                                                    CampiTMB &= Right(New String("0", lunghezza) & strApp(4), lunghezza)
                                                    If id = "_ACC" And Integer.Parse(strApp(5)) = 0 And Integer.Parse(strApp(6)) = 0 Then
                                                        Array_TERM(xz).LastBadge_OK = Right(New String("0", lunghezza) & strApp(4), lunghezza)
                                                    End If
                                                End If
                                            End If
                                        Case "v"
                                            If id = "_ACC" Then


                                                ' The access direction letter comes from
                                                ' Ritorna_Verso_ACC. Unless bFittizia is set, the
                                                ' terminal's shared Gate_Status is checked and
                                                ' updated here, and the record is dropped in the two
                                                ' cases tested below.
                                                Verso = Ritorna_Verso_ACC(strApp(2), strApp(5), uscita, entrata, strApp(6))
                                                If Not bFittizia Then
                                                    If Array_TERM(xz).Gate_Status = "L" And Verso = "G" Then
                                                        Return ""
                                                    End If
                                                    If Verso = "G" Then
                                                        Array_TERM(xz).Gate_Status = "L"
                                                    ElseIf Verso <> "H" Then
                                                        Array_TERM(xz).Gate_Status = ""
                                                    End If

                                                    If Array_TERM(xz).Gate_Status = "K" And Verso = "H" Then
                                                        Return ""
                                                    End If
                                                    If Verso = "H" Then
                                                        Array_TERM(xz).Gate_Status = "K"
                                                    ElseIf Verso <> "G" Then
                                                        Array_TERM(xz).Gate_Status = ""
                                                    End If
                                                End If
                                                CampiTMB &= Verso
                                            Else
                                                ' For other formats, field 2 equal to "0" writes the
                                                ' exit text from the format line; anything else
                                                ' writes the entry text.
                                                If strApp(2) = "0" Then
                                                    CampiTMB &= uscita
                                                Else
                                                    CampiTMB &= entrata
                                                End If
                                            End If
                                        Case "g"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                End If
                                            Else
                                                lunghezza = 2
                                            End If
                                            ' Day and month are cut from fixed positions 7 and 5
                                            ' of field 0. A width above 2 also takes the
                                            ' characters that follow.
                                            CampiTMB &= Mid(strApp(0), 7, lunghezza)
                                        Case "m"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                End If
                                            Else
                                                lunghezza = 2
                                            End If
                                            CampiTMB &= Mid(strApp(0), 5, lunghezza)
                                        Case "a"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                End If
                                            Else
                                                lunghezza = 2
                                            End If
                                            If lunghezza > 4 Then
                                                lunghezza = 4
                                            End If
                                            ' A year width of 4 takes all four digits, 3 the last
                                            ' three, 2 the last two and 1 the last one. Larger
                                            ' widths are capped at 4.
                                            If lunghezza = 2 Then
                                                CampiTMB &= Mid(strApp(0), 3, lunghezza)
                                            ElseIf lunghezza = 4 Then
                                                CampiTMB &= Mid(strApp(0), 1, lunghezza)
                                            ElseIf lunghezza = 3 Then
                                                CampiTMB &= Mid(strApp(0), 2, lunghezza)
                                            ElseIf lunghezza = 1 Then
                                                CampiTMB &= Mid(strApp(0), 4, lunghezza)
                                            End If
                                        Case "D"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                End If
                                            Else
                                                lunghezza = 2
                                            End If
                                            If lunghezza > 4 Then
                                                lunghezza = 4
                                            End If
                                            ' %D writes the year minus 1980 through Str, which
                                            ' puts a leading space before non-negative numbers. A
                                            ' width wider than the digits keeps that space, so a
                                            ' difference of 20 gives " 20" for width 3 or 4 and
                                            ' "20" for width 2. The slicing branches apply only
                                            ' when the first four characters are not numeric.
                                            If IsNumeric(Left(strApp(0), 4)) Then
                                                Dim Anno As Integer = CInt(Val(Left(strApp(0), 4)) - 1980)
                                                CampiTMB &= Right(Str(Anno), lunghezza)
                                            ElseIf lunghezza = 2 Then
                                                CampiTMB &= Mid(strApp(0), 3, lunghezza)
                                            ElseIf lunghezza = 4 Then
                                                CampiTMB &= Mid(strApp(0), 1, lunghezza)
                                            ElseIf lunghezza = 3 Then
                                                CampiTMB &= Mid(strApp(0), 2, lunghezza)
                                            ElseIf lunghezza = 1 Then
                                                CampiTMB &= Mid(strApp(0), 4, lunghezza)
                                            End If
                                        Case "H"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                End If
                                            Else
                                                lunghezza = 2
                                            End If
                                            ' Hour, minute and second start at positions 1, 3 and
                                            ' 5 of field 1.
                                            CampiTMB &= Mid(strApp(1), 1, lunghezza)
                                        Case "M"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                End If
                                            Else
                                                lunghezza = 2
                                            End If
                                            CampiTMB &= Mid(strApp(1), 3, lunghezza)
                                        Case "s"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                End If
                                            Else
                                                lunghezza = 2
                                            End If
                                            CampiTMB &= Mid(strApp(1), 5, lunghezza)
                                        ' %c is field 3, padded or cut to 6 characters by default.
                                        Case "c"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                Else
                                                    bMeno = True
                                                    lunghezza = Val(ValueRead) * -1
                                                End If
                                            Else
                                                lunghezza = 6
                                            End If
                                            If bMeno Then
                                                CampiTMB &= Left(strApp(3) & New String("0", lunghezza), lunghezza)
                                            Else
                                                CampiTMB &= Right(New String("0", lunghezza) & strApp(3), lunghezza)
                                            End If
                                        Case "b"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                End If
                                            Else
                                                lunghezza = 1
                                            End If
                                            ' %b emits only spaces, one by default.
                                            CampiTMB &= New String(" ", lunghezza)
                                        ' %L is field 7, one character by default.
                                        Case "L"
                                            If ValueRead <> "" Then
                                                If Val(ValueRead) > 0 Then
                                                    lunghezza = Val(ValueRead)
                                                Else
                                                    bMeno = True
                                                    lunghezza = Val(ValueRead) * -1
                                                End If
                                            Else
                                                lunghezza = 1
                                            End If
                                            If bMeno Then
                                                CampiTMB &= Left(strApp(7) & New String("0", lunghezza), lunghezza)
                                            Else
                                                CampiTMB &= Right(New String("0", lunghezza) & strApp(7), lunghezza)
                                            End If

                                    End Select
                                    ValueRead = ""
                                    bMeno = False
                                    bEntry_Percent = False
                                End If
                            Else
                                CampiTMB &= CharArrayDescr(i)
                                bEntry_Percent = False
                                bMeno = False
                                ValueRead = ""
                            End If
                        End If
                    Next
                End If
            Else
                CampiTMB = TMB
            End If
        Else
            ' Used when format.dat is missing. tformat.dat is read as an INI file with one section
            ' per format name: key FORMAT holds the mask, and IN and OUT hold the entry and exit
            ' texts (defaults "1" and "0").
            If File.Exists(System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat") Then
                If GetINIString("FORMAT", "", FMT, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat") <> "" Then
                    i = 0
                    CampiTMB = ""
                    descr = GetINIString("FORMAT", "", FMT, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat")
                    entrata = GetINIString("IN", "1", FMT, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat")
                    uscita = GetINIString("OUT", "0", FMT, System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat")
                    Dim strApp As String() = TMB.Split(",")   ' Sostiuiamo il carattere semicolon con uno spazio 
                    If strApp.Count = 1 Then
                        Return TMB
                    Else
                        CampiTMB = descr
                        If CampiTMB.IndexOf("T") >= 0 Then
                            ' Each field is a run of one letter in the mask, from its first to its
                            ' last occurrence, overwritten in place by a value cut to the run's
                            ' length. "T" gets TERM_NR right-aligned with zeros, so mask "TTTT"
                            ' with TERM_NR 12 gives "0012".
                            Mid(CampiTMB, CampiTMB.IndexOf("T") + 1, CampiTMB.LastIndexOf("T") - CampiTMB.IndexOf("T") + 1) = Right(New String("0", CampiTMB.LastIndexOf("T") - CampiTMB.IndexOf("T") + 1) & RicercaParametriINI(Current_MAC, "TERM_NR", Current_GROUP), CampiTMB.LastIndexOf("T") - CampiTMB.IndexOf("T") + 1)
                        End If
                        ' Letters are filled in the order T, Y, M, D, h, m, s, V, X, C on the
                        ' partly filled mask. A literal in the mask, or an IN/OUT text, that
                        ' contains a letter handled later is therefore taken as that field.
                        For i = 0 To 4
                            Select Case i
                                Case 0
                                    ' A Y run of length 2 takes the last two digits of the year,
                                    ' and a run of length 4 takes all four. Other lengths,
                                    ' including no Y at all, leave the mask unchanged.
                                    If CampiTMB.LastIndexOf("Y") - CampiTMB.IndexOf("Y") + 1 = 2 Then
                                        Mid(CampiTMB, CampiTMB.IndexOf("Y") + 1, 2) = Mid(strApp(0), 3, 2)
                                    ElseIf CampiTMB.LastIndexOf("Y") - CampiTMB.IndexOf("Y") + 1 = 4 Then
                                        Mid(CampiTMB, CampiTMB.IndexOf("Y") + 1, 4) = Left(strApp(0), 4)
                                    End If
                                    If CampiTMB.IndexOf("M") >= 0 Then
                                        Mid(CampiTMB, CampiTMB.IndexOf("M") + 1, CampiTMB.LastIndexOf("M") - CampiTMB.IndexOf("M") + 1) = Mid(strApp(0), 5, 2)
                                    End If
                                    If CampiTMB.IndexOf("D") >= 0 Then
                                        Mid(CampiTMB, CampiTMB.IndexOf("D") + 1, CampiTMB.LastIndexOf("D") - CampiTMB.IndexOf("D") + 1) = Mid(strApp(0), 7, 2)
                                    End If
                                Case 1
                                    If CampiTMB.IndexOf("h") >= 0 Then
                                        Mid(CampiTMB, CampiTMB.IndexOf("h") + 1, CampiTMB.LastIndexOf("h") - CampiTMB.IndexOf("h") + 1) = Mid(strApp(1), 1, 2)
                                    End If
                                    If CampiTMB.IndexOf("m") >= 0 Then
                                        Mid(CampiTMB, CampiTMB.IndexOf("m") + 1, CampiTMB.LastIndexOf("m") - CampiTMB.IndexOf("m") + 1) = Mid(strApp(1), 3, 2)
                                    End If
                                    If CampiTMB.IndexOf("s") >= 0 Then
                                        Mid(CampiTMB, CampiTMB.IndexOf("s") + 1, CampiTMB.LastIndexOf("s") - CampiTMB.IndexOf("s") + 1) = Mid(strApp(1), 5, 2)
                                    End If
                                Case 2
                                    If CampiTMB.IndexOf("V") >= 0 Then
                                        ' V compares the first two characters of field 2 with "1",
                                        ' so only exactly "1" selects IN.
                                        Mid(CampiTMB, CampiTMB.IndexOf("V") + 1, CampiTMB.LastIndexOf("V") - CampiTMB.IndexOf("V") + 1) = IIf(Mid(strApp(2), 1, 2) = "1", entrata, uscita)
                                    End If
                                Case 3
                                    If CampiTMB.IndexOf("X") >= 0 Then
                                        ' An empty field 3 fills the X run with zeros.
                                        Mid(CampiTMB, CampiTMB.IndexOf("X") + 1, CampiTMB.LastIndexOf("X") - CampiTMB.IndexOf("X") + 1) = CStr(IIf(strApp(3) = "", New String("0", CampiTMB.LastIndexOf("X") - CampiTMB.IndexOf("X") + 1), Right(New String("0", CampiTMB.LastIndexOf("X") - CampiTMB.IndexOf("X") + 1) & strApp(3), CampiTMB.LastIndexOf("X") - CampiTMB.IndexOf("X") + 1)))
                                    End If
                                Case 4
                                    If CampiTMB.IndexOf("C") >= 0 Then
                                        Mid(CampiTMB, CampiTMB.IndexOf("C") + 1, CampiTMB.LastIndexOf("C") - CampiTMB.IndexOf("C") + 1) = Right(New String("0", CampiTMB.LastIndexOf("C") - CampiTMB.IndexOf("C") + 1) & strApp(4), CampiTMB.LastIndexOf("C") - CampiTMB.IndexOf("C") + 1)
                                    End If
                            End Select
                        Next

                    End If

                Else
                    CampiTMB = TMB
                End If
            Else
                CampiTMB = TMB
            End If
        End If
        ' Accessi_GAW puts TERM_NR and "|" in front, even when the line itself is empty.
        If Accessi_GAW Then
            Return RicercaParametriINI(Current_MAC, "TERM_NR", Current_GROUP) & "|" & CampiTMB
        Else
            Return CampiTMB
        End If
    End Function

    ''' <summary>
    ''' Maps the numeric code in field 5 of an access record to a one-character direction letter
    ''' through a fixed table. A code outside the table gives "D" when field 6 is "1"; otherwise it
    ''' gives the exit text for direction "0" and the entry text for any other direction.
    ''' </summary>
    Private Shared Function Ritorna_Verso_ACC(ByVal Verso_Vero As String, ByVal Campi_Controllo As String, ByVal default_Uscita As String, ByVal Default_Entrata As String, ByVal Esito As String) As String
        ' Campi_Controllo is a string compared with Integer case values, so it is converted to a
        ' number first; "33" and "033" both select the first case.
        Select Case Campi_Controllo
            Case 33
                Return "a"
            Case 34
                Return "b"
            Case 35
                Return "Y"
            Case 36
                Return "9"
            Case 37
                Return "Y"
            Case 38
                Return "C"
            Case 39
                Return "7"
            Case 41
                Return "c"
            Case 42
                Return "d"
            Case 44
                Return "8"
            Case 45
                Return "e"
            Case 51
                Return "f"
            Case 52
                Return "A"
            Case 53
                Return "h"
            Case 54
                Return "i"
            Case 55
                Return "j"
            Case 56
                Return "l"
            Case 59
                Return "m"
            Case 11
                Return "H"
            Case 12
                Return "G"
            Case Else
                If Esito = "1" Then
                    Return "D"
                Else
                    If Verso_Vero = "0" Then
                        Return default_Uscita
                    Else
                        Return Default_Entrata
                    End If

                End If

        End Select
    End Function

    ''' <summary>
    ''' Compares Valore with Condizione as strings, using one of the operators =, &gt;, &gt;=, &lt;,
    ''' &lt;= or &lt;&gt;; an unknown operator gives False. Because the comparison is textual, "10"
    ''' &gt; "9" is False, so numeric conditions need values of equal length such as "010" and
    ''' "009".
    ''' </summary>
    Public Shared Function Verifica_Condizione_Esclusione(ByVal Valore As String, ByVal Operatore As String, ByVal Condizione As String) As Boolean
        Select Case Operatore
            Case "="
                If Valore = Condizione Then
                    Return True
                End If
            Case ">"
                If Valore > Condizione Then
                    Return True
                End If
            Case ">="
                If Valore >= Condizione Then
                    Return True
                End If
            Case "<"
                If Valore < Condizione Then
                    Return True
                End If
            Case "<="
                If Valore <= Condizione Then
                    Return True
                End If
            Case "<>"
                If Valore <> Condizione Then
                    Return True
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Registers a new terminal. It writes the terminal's section into the INI, appends a slot to
    ''' Array_TERM, reloads the INI so the slot gets its values, creates the terminal's folders and
    ''' returns the new index. When b_Esiste_Term_NR is True, one terminal is first given the next
    ''' free number.
    ''' </summary>
    Public Shared Function Creazione_Terminale_GNG(ByVal b_Esiste_Term_NR As Boolean, ByVal Mac_Address_New As String, ByVal Term_NR As String, ByVal IpAdd As String, ByVal Type As String, ByVal Mac_Term_Replaced As String, ByVal Tipo_Modem As String) As Integer
        ' Creazione del Mac del Terminale GNG - Stati, ...ecc..
        Dim NumTerm As Integer
        Dim strFolder As String
        Dim newDate As String
        Dim z As Integer
        Dim TermMaxReplaced As Integer
        If b_Esiste_Term_NR Then
            NumTerm = Array_TERM.Count
            TermMaxReplaced = 0
            ' Finds the highest numeric TERM_NR among loaded terminals. Non-numeric values are
            ' skipped, and with none the result stays 0.
            For z = 1 To NumTerm - 1
                If IsNumeric(RicercaParametriINI(Array_TERM(z).Mac_Address, "TERM_NR", Array_TERM(z).Group)) Then
                    If TermMaxReplaced < Val(RicercaParametriINI(Array_TERM(z).Mac_Address, "TERM_NR", Array_TERM(z).Group)) Then
                        TermMaxReplaced = Val(RicercaParametriINI(Array_TERM(z).Mac_Address, "TERM_NR", Array_TERM(z).Group))
                    End If
                End If
            Next
            ' If the replaced terminal has Z-PORTAL_ENABLED "A", the new terminal takes the
            ' highest number plus one (0007 becomes "0008"), and Term_NR is updated for the rest
            ' of this method. Otherwise the replaced terminal is renumbered and the new one keeps
            ' Term_NR.
            If RicercaParametriINI(Mac_Term_Replaced, "Z-PORTAL_ENABLED", RicercaParametriINI(Mac_Term_Replaced, "GROUP", "GLOBAL")) = "A" Then
                WriteINIString(Mac_Address_New, "TERM_NR", Right("0000" & CStr(TermMaxReplaced + 1), 4))
                WriteToEventLog("TERM_NR - REPLACED - " & Mac_Address_New & " FROM TERM_NR: " & Right("0000" & Term_NR, 4) & " TO TERM_NR: " & Right("0000" & CStr(TermMaxReplaced + 1), 4), 0)
                Term_NR = Right("0000" & CStr(TermMaxReplaced + 1), 4)
            Else
                WriteINIString(Mac_Term_Replaced, "TERM_NR", Right("0000" & CStr(TermMaxReplaced + 1), 4))
                WriteToEventLog("TERM_NR - REPLACED - " & Mac_Term_Replaced & " FROM TERM_NR: " & Right("0000" & Term_NR, 4) & " TO TERM_NR: " & Right("0000" & CStr(TermMaxReplaced + 1), 4), 0)
            End If
        End If

        NumTerm = Array_TERM.Count
        ' ReDim Preserve grows the array by one, so the new slot's index equals the old Count.
        ReDim Preserve Array_TERM(NumTerm)

        Array_TERM(NumTerm).Mac_Address = Mac_Address_New
        Array_TERM(NumTerm).Group = "GLOBAL"
        Array_TERM(NumTerm).LastBadge_OK = ""
        Array_TERM(NumTerm).Gate_Status = ""
        Array_TERM(NumTerm).HRSTOP = ""
        Array_TERM(NumTerm).Tipo = Type
        Array_TERM(NumTerm).GNG_LASTRUN = System.DateTime.Now

        ' Check_Ini stays disabled while the section is written and the INI reloaded, and is
        ' enabled again afterwards.
        Check_Ini.Enabled = False
        If Type = "G" Then
            ' Type "G" names the terminal after its MAC from the fifth character on; other types
            ' use the IP address.
            WriteINIString(Mac_Address_New, "NAME", Mid(Mac_Address_New, 5))
        Else
            WriteINIString(Mac_Address_New, "NAME", IpAdd)
        End If

        ' The folder name carries the slot index in two digits, so slot 3 gives "GNG_TERMINAL_03".
        ' From slot 100 on, only the last two digits remain.
        WriteINIString(Mac_Address_New, "FOLDER", "GNG_TERMINAL_" & Right(New String("0", 2) & CStr(NumTerm), 2))
        WriteINIString(Mac_Address_New, "TERM_NR", Right(New String("0", 4) & Term_NR, 4))
        newDate = Date.Now.ToString("ddMMyyyyHHmmss")
        Array_TERM(NumTerm).LAST_MSG = newDate
        ' ID uses Term_NR as passed or reassigned, without the four-digit padding applied to
        ' TERM_NR.
        WriteINIString(Mac_Address_New, "ID", "GNG_" & Term_NR)
        WriteINIString(Mac_Address_New, "IP_ADD", IpAdd)
        WriteINIString(Mac_Address_New, "GROUP", "GLOBAL")
        WriteINIString(Mac_Address_New, "TYPE", Type)
        ' A Tipo_Modem containing "MODEM" sets GNG_KEEP_ALIVE to N; anything else sets Y.
        If Tipo_Modem.Contains("MODEM") Then
            WriteINIString(Mac_Address_New, "GNG_KEEP_ALIVE", "N")
        Else
            WriteINIString(Mac_Address_New, "GNG_KEEP_ALIVE", "Y")
        End If
        WriteINIString(Mac_Address_New, "===", "======")

        ' The key list must exist before the reload, because Carica_File_Ini fills only keys
        ' already present in a terminal's Lista_Parametri.
        Call Carica_ini_Parametri(Array_TERM(NumTerm).Lista_Parametri)

        ' Busy-waits until any reload running elsewhere has finished, then reloads. The second
        ' wait covers a reload another caller started in the meantime.
        While bCaricaIni_Running

        End While

        Call Carica_File_Ini()

        While bCaricaIni_Running

        End While

        Check_Ini.Enabled = True
        ' OutputPath is read from the reloaded values, while Folder is rebuilt from the slot index
        ' rather than read from the INI.
        Array_TERM(NumTerm).OutputPath = RicercaParametriINI(Array_TERM(NumTerm).Mac_Address, "OUTPUT_PATH", Array_TERM(NumTerm).Group)
        Array_TERM(NumTerm).Folder = "GNG_TERMINAL_" & Right(New String("0", 2) & CStr(NumTerm), 2)

        strFolder = Array_TERM(NumTerm).OutputPath & Array_TERM(NumTerm).Folder & "\"
        ' SENT, ERR and LOG are created only together with a new terminal folder; an existing
        ' folder is left as it is.
        If Not Directory.Exists(strFolder) Then
            System.IO.Directory.CreateDirectory(strFolder)
            System.IO.Directory.CreateDirectory(strFolder & "SENT\")
            System.IO.Directory.CreateDirectory(strFolder & "ERR\")
            System.IO.Directory.CreateDirectory(strFolder & "LOG\")
        End If
        ' LastMsg.txt starts with the same ddMMyyyyHHmmss timestamp as LAST_MSG in memory.
        File.WriteAllText(Array_TERM(NumTerm).OutputPath & Array_TERM(NumTerm).Folder & "\LOG\LastMsg.txt", newDate)
        Return NumTerm
    End Function

    ''' <summary>
    ''' Distributes command and data files. Files in OUTPUT_PATH\ALL\ go to every terminal folder,
    ''' files in OUTPUT_PATH\&lt;group&gt;\ go only to terminals of that group, and each distributed
    ''' source file is then deleted. Nothing happens when the terminal has no OUTPUT_PATH.
    ''' </summary>
    Public Shared Sub Copy_File_To_All(ByVal Current_Mac As String, ByVal current_group As String)
        Dim i As Integer
        Dim TermAllPath As String
        Dim DirectoryToRead As System.IO.DirectoryInfo

        Dim filesToCopy As FileInfo()
        Dim fiCurrentFile As FileInfo
        TermAllPath = RicercaParametriINI(Current_Mac, "OUTPUT_PATH", current_group)
        If TermAllPath = "" Then
            Return
        End If
        ' On Error Resume Next skips every failing statement and carries on with the next one, so
        ' a missing folder or an unwritable target does not stop the rest. A source file is
        ' deleted only when no write into an existing terminal folder failed.
        On Error Resume Next
        Dim Scrittura_Fallita As Boolean
        DirectoryToRead = New DirectoryInfo(TermAllPath & "ALL\")
        filesToCopy = DirectoryToRead.GetFiles("*.*")
        For Each fiCurrentFile In filesToCopy
            Scrittura_Fallita = False

            For i = 1 To Array_TERM.Count - 1
                ' COMMAND.CMD and RELAY.CMD, matched without regard to case, are appended to the
                ' terminal's copy so its earlier content is kept. Every other file replaces the
                ' terminal's copy.
                If UCase(Path.GetFileName(fiCurrentFile.FullName)) = "COMMAND.CMD" Or UCase(Path.GetFileName(fiCurrentFile.FullName)) = "RELAY.CMD" Then
                    File.AppendAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & Path.GetFileName(fiCurrentFile.FullName), File.ReadAllText(fiCurrentFile.FullName))
                Else
                    File.WriteAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & Path.GetFileName(fiCurrentFile.FullName), File.ReadAllText(fiCurrentFile.FullName))
                End If
                If Err.Number <> 0 And Not TypeOf Err.GetException() Is DirectoryNotFoundException Then Scrittura_Fallita = True
                Err.Clear()
            Next
            If Not Scrittura_Fallita Then fiCurrentFile.Delete()
        Next

        DirectoryToRead = New DirectoryInfo(TermAllPath & current_group & "\")
        filesToCopy = DirectoryToRead.GetFiles("*.*")
        For Each fiCurrentFile In filesToCopy
            ' Portal, lock and keep-alive files stay in the group folder. These names are compared
            ' with exact case.
            If Path.GetFileName(fiCurrentFile.FullName) <> RicercaParametriINI(Current_Mac, "Z-PORTAL_FILENAME", current_group) And _
                Path.GetFileName(fiCurrentFile.FullName) <> RicercaParametriINI(Current_Mac, "Z-PORTAL_FILENAME", current_group) & ".$$$" And _
                Path.GetFileName(fiCurrentFile.FullName) <> "Lock.lck" And _
                Path.GetFileName(fiCurrentFile.FullName) <> "Lock.$$$" And _
                Path.GetFileName(fiCurrentFile.FullName) <> "keep_alive.cmd" And _
                Path.GetFileName(fiCurrentFile.FullName) <> "keep_alive.lck" Then
                Scrittura_Fallita = False
                For i = 1 To Array_TERM.Count - 1
                    If Array_TERM(i).Group = current_group Then
                        If UCase(Path.GetFileName(fiCurrentFile.FullName)) = "COMMAND.CMD" Or UCase(Path.GetFileName(fiCurrentFile.FullName)) = "RELAY.CMD" Then
                            File.AppendAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & Path.GetFileName(fiCurrentFile.FullName), File.ReadAllText(fiCurrentFile.FullName))
                        Else
                            File.WriteAllText(Array_TERM(i).OutputPath & Array_TERM(i).Folder & "\" & Path.GetFileName(fiCurrentFile.FullName), File.ReadAllText(fiCurrentFile.FullName))
                        End If
                        If Err.Number <> 0 And Not TypeOf Err.GetException() Is DirectoryNotFoundException Then Scrittura_Fallita = True
                        Err.Clear()
                    End If
                Next
                If Not Scrittura_Fallita Then fiCurrentFile.Delete()
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Posts xml as a SOAP request to url. It returns the text between the first &lt;return&gt; and
    ''' &lt;/return&gt; of the reply, or the whole reply when those tags are missing. Any error is
    ''' logged and returns "KO".
    ''' </summary>
    Public Shared Function Invio_WS_CDATA(ByVal xml As String, ByVal url As String) As String

        Try

            ' Characters outside ASCII are sent as "?".
            Dim ascii As New System.Text.ASCIIEncoding() 'number to bytes
            Dim PostData As Byte() = ascii.GetBytes(xml)
            Dim HTTPRequest As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest) 'create a httpwebconnection
            Dim replyFromServer As String
            ' default value = True
            HTTPRequest.AllowWriteStreamBuffering = False

            'make the request a post
            HTTPRequest.Method = "POST"

            ' declare the ContentType
            HTTPRequest.ContentType = "text/xml; charset=UTF-8"

            'set the Content Length according to the length of the postdata
            HTTPRequest.ContentLength = PostData.Length

            ' The SOAPAction header carries the URL itself, in quotes.
            HTTPRequest.Headers.Add("SOAPAction", """" & url & """")
            HTTPRequest.PreAuthenticate = True

            'Send Data to WebService. Post the Data


            'Kill the proxy, you do not need it, else you get the query sometimes posted to the proxy

            HTTPRequest.Proxy = Nothing
            ' With SSL_DISABLED "Y", the certificate callback is set on ServicePointManager, which
            ' applies to every request in the process. It is removed again after the reply has
            ' been read.
            If SSL_DISABLED = "Y" Then
                ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            End If
            ''Perform web request
            WriteToEventLog("Ore " & Date.Now.ToString("dd/MM/yyyy HH:mm:ss.fff") & " chiamata WS online", 1)

            Dim WebReqStream As Stream = HTTPRequest.GetRequestStream()
            WebReqStream.Write(PostData, 0, PostData.Length)
            WebReqStream.Close()

            Dim webResponse As HttpWebResponse = CType(HTTPRequest.GetResponse(), HttpWebResponse)


            Dim myResponseStream As Stream = webResponse.GetResponseStream()

            'readout data from web response
            Dim myStreamReader As New StreamReader(myResponseStream)
            replyFromServer = myStreamReader.ReadToEnd()
            webResponse.Close()
            If SSL_DISABLED = "Y" Then
                ServicePointManager.ServerCertificateValidationCallback = Nothing
            End If
            ' 8 is the length of "<return>", so a reply "...<return>OK</return>..." yields "OK".
            If InStr(replyFromServer, "<return>") > 0 And InStr(replyFromServer, "</return>") > 0 Then
                replyFromServer = Mid(replyFromServer, InStr(replyFromServer, "<return>") + 8, InStr(replyFromServer, "</return>") - InStr(replyFromServer, "<return>") - 8)
            End If

            Return replyFromServer
        Catch ex As Exception
            WriteToEventLog("Error Invio_WS - " & Err.Description, 0)
            Return "KO"
        End Try
    End Function

    ''' <summary>
    ''' Accepts a server certificate only when the policy check reported no errors.
    ''' </summary>
    Private Shared Function ValidateServerCertificate(ByVal se As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslerror As SslPolicyErrors) As Boolean
        Return sslerror = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Handles a reply containing "set relays". Each "-"-separated entry of the form
    ''' target_relay_value_flag appends one "relay=relay,setting" line to relay.cmd in the folder of
    ''' every matching terminal.
    ''' </summary>
    Public Shared Sub Gestione_Msg_Relays(ByVal Risp_Gaw As String, ByVal UID As String, ByVal ID_Term As String)
        Dim i As Integer
        Dim Flag As String = ""
        Dim Valore As String = ""
        If Risp_Gaw.Contains("set relays") Then
            Dim Relay, Destinatario As String
            Dim tree_Param As String()
            Dim tree_tmp As String()
            Dim x As Integer
            ' IndexOf is 0-based and Mid is 1-based, so the cut starts one character before "set
            ' relays". That character is the "|" which Replace then removes together with the
            ' marker.
            Relay = Mid(Risp_Gaw, Risp_Gaw.IndexOf("set relays"))
            Relay = Relay.Replace("|set relays|", "")
            tree_tmp = Relay.Split("-")
            For x = 0 To tree_tmp.Count - 1
                Destinatario = ""
                Relay = ""
                Valore = ""
                Flag = ""
                'Get Relays Params

                'Check if single Term or MULTI UID
                tree_Param = tree_tmp(x).Split("_")

                ' An entry acts only when its fourth part is present; entries with fewer parts set
                ' the variables and do nothing.
                For i = 0 To tree_Param.Count - 1
                    Select Case i
                        Case 0
                            Destinatario = tree_Param(i)
                        Case 1
                            Relay = tree_Param(i)
                        Case 2
                            Valore = tree_Param(i)
                        Case 3
                            Flag = tree_Param(i)
                            ' A target containing "|" is matched against UID|GROUP_NR|four-digit
                            ' TERM_NR of each terminal. Any other target is matched against the
                            ' four-digit TERM_NR alone, such as "0003".
                            If Destinatario.Contains("|") Then
                                Dim y As Integer
                                For y = 1 To Array_TERM.Count - 1
                                    If Destinatario = RicercaParametriINI(Array_TERM(y).Mac_Address, "UID", "GLOBAL") & "|" & RicercaParametriINI(Array_TERM(y).Mac_Address, "GROUP_NR", Array_TERM(y).Group) & "|" & Right("0000" & RicercaParametriINI(Array_TERM(y).Mac_Address, "TERM_NR", Array_TERM(y).Group), 4) Then
                                        ' Terminals whose folder does not exist are skipped.
                                        If Directory.Exists(Array_TERM(y).OutputPath & Array_TERM(y).Folder) Then
                                            ' Flag "0" writes setting 1; flag "1" with value "0"
                                            ' writes 255; otherwise the setting is the value times
                                            ' ten. For example, "0003_2_5_1" appends "relay=2,50"
                                            ' for terminal 0003.
                                            If Flag = "0" Then
                                                File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\relay.cmd", "relay=" & Relay & "," & "1" & vbCrLf)
                                            ElseIf Flag = "1" And Valore = "0" Then
                                                File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\relay.cmd", "relay=" & Relay & "," & "255" & vbCrLf)
                                            Else
                                                File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\relay.cmd", "relay=" & Relay & "," & CStr(Val(Valore) * 10) & vbCrLf)
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                Dim y As Integer
                                For y = 1 To Array_TERM.Count - 1
                                    If Destinatario = Right("0000" & RicercaParametriINI(Array_TERM(y).Mac_Address, "TERM_NR", Array_TERM(y).Group), 4) Then
                                        If Directory.Exists(Array_TERM(y).OutputPath & Array_TERM(y).Folder) Then
                                            If Flag = "0" Then
                                                File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\relay.cmd", "relay=" & Relay & "," & "1" & vbCrLf)
                                            ElseIf Flag = "1" And Valore = "0" Then
                                                File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\relay.cmd", "relay=" & Relay & "," & "255" & vbCrLf)
                                            Else
                                                File.AppendAllText(Array_TERM(y).OutputPath & Array_TERM(y).Folder & "\relay.cmd", "relay=" & Relay & "," & CStr(Val(Valore) * 10) & vbCrLf)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                    End Select
                Next
            Next
        End If
    End Sub

End Class
