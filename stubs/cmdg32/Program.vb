' Stand-in for cmdg32.exe, the GONG terminals' own polling program, a host program that cannot be
' had here. Each terminal's memory (by its -nNN number) is the folder GONG_NN of the working
' folder: PUNCHES.TXT holds the stored punches, one 36-character line each as GONG.Conversione_File
' reads them, DOWNLOADED.TXT the punches already read, USERS.TXT, CAUSALS.TXT and ALARMS.TXT the
' files taken into the memory and CLOCK.TXT the time the clock was last set.
' Each run writes INTMEN.RET (the stored punches, or a negative value on failure) and Gong.out, and
' appends its outcome to cmdgong.log, in the working folder.
'
' Usage: cmdg32 -nNN [-yr] [-R<path>] [-z<path>] [-t<path>] [-gs<path>] [-as<path>] [-k] [-gd] [-ad] [-d]
Imports System.IO

Public Module Program

    Public Function Main(ByVal args() As String) As Integer
        Dim Esito As Integer
        Dim Memoria As String = ""
        Dim Messaggio As String = "OK"
        Try
            Dim Terminale As String = args.FirstOrDefault(Function(a) a.StartsWith("-n"))
            If Terminale Is Nothing Then Throw New ArgumentException("no terminal number (-nNN)")
            Memoria = Path.Combine(Directory.GetCurrentDirectory(), "GONG_" & Terminale.Substring(2))
            Directory.CreateDirectory(Memoria)
            Dim Timbrature As String = Path.Combine(Memoria, "PUNCHES.TXT")
            Dim Lette As String = Path.Combine(Memoria, "DOWNLOADED.TXT")
            If Not File.Exists(Timbrature) Then File.WriteAllText(Timbrature, "")
            Esito = File.ReadAllLines(Timbrature).Count(Function(r) r.Trim() <> "")
            For Each Opzione As String In args
                If Opzione.StartsWith("-n") OrElse Opzione = "-yr" Then
                ElseIf Opzione.StartsWith("-R") Then
                    File.WriteAllText(Opzione.Substring(2), File.ReadAllText(Timbrature))
                    File.AppendAllText(Lette, File.ReadAllText(Timbrature))
                    File.WriteAllText(Timbrature, "")
                ElseIf Opzione.StartsWith("-z") Then
                    If File.Exists(Lette) Then File.WriteAllText(Opzione.Substring(2), File.ReadAllText(Lette))
                ElseIf Opzione.StartsWith("-t") Then
                    File.Copy(Opzione.Substring(2), Path.Combine(Memoria, "USERS.TXT"), True)
                ElseIf Opzione.StartsWith("-gs") Then
                    File.Copy(Opzione.Substring(3), Path.Combine(Memoria, "CAUSALS.TXT"), True)
                ElseIf Opzione.StartsWith("-as") Then
                    File.Copy(Opzione.Substring(3), Path.Combine(Memoria, "ALARMS.TXT"), True)
                ElseIf Opzione = "-k" OrElse Opzione = "-gd" OrElse Opzione = "-ad" Then
                    File.Delete(Path.Combine(Memoria, If(Opzione = "-k", "USERS.TXT", If(Opzione = "-gd", "CAUSALS.TXT", "ALARMS.TXT"))))
                ElseIf Opzione = "-d" Then
                    File.WriteAllText(Path.Combine(Memoria, "CLOCK.TXT"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                Else
                    Throw New ArgumentException("unknown option " & Opzione)
                End If
            Next
        Catch ex As Exception
            Esito = -1
            Messaggio = "ERROR " & ex.Message
        End Try
        File.WriteAllText("INTMEN.RET", Esito.ToString())
        File.WriteAllText("Gong.out", "NUM. TIMBRATURE " & Math.Max(Esito, 0))
        File.AppendAllText("cmdgong.log", "--- " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " ---" & vbCrLf & "cmdg32 " & String.Join(" ", args) & ": " & Messaggio & vbCrLf)
        Return If(Esito < 0, 1, 0)
    End Function

End Module
