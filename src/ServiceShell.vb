''' <summary>
''' Starts an outside program from the service, which has no console or desktop of its own.
''' </summary>
Public Class ServiceShell

    ''' <summary>
    ''' Runs Programma with the arguments of CommandLine, which repeats the program first as a
    ''' Windows command line does, in Cartella. It waits Timeout milliseconds for the end (-1: until
    ''' the program ends) and returns its exit code, or -1 when it is still running.
    ''' </summary>
    Public Shared Function Start(ByVal Programma As String, ByVal CommandLine As String, ByVal Cartella As String, ByVal Timeout As Integer) As Integer
        Dim Argomenti As String = CommandLine
        If Argomenti.StartsWith(Programma) Then Argomenti = Mid(Argomenti, Len(Programma) + 1).Trim()
        ' Mono splits Arguments by shell rules, where a lone backslash escapes the next character.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Argomenti = Argomenti.Replace("\", "\\")
        Dim Info As New ProcessStartInfo(Programma.Replace("\"c, IO.Path.DirectorySeparatorChar), Argomenti)
        Info.WorkingDirectory = Cartella.Replace("\"c, IO.Path.DirectorySeparatorChar)
        Info.UseShellExecute = False
        Info.CreateNoWindow = True
        Using Processo As Process = Process.Start(Info)
            If Not Processo.WaitForExit(Timeout) Then Return -1
            Return Processo.ExitCode
        End Using
    End Function

End Class
