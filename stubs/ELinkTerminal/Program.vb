' Stand-in for an E-Link badge terminal, a device that cannot be had here. It connects to the
' service's TCP port, sends its opening frame, answers the time-sync frames and the start (40/43),
' continue (41/44) and commit (42/45) commands, and serves the punches of a text file, one
' "badge,yyyyMMddHHmmss,I|U,causal" line each, removing them once committed. Its frames follow the
' layout written at the top of the service's Protocollo module.
'
' Usage: ELinkTerminal host port address model punches-file [G|Z]
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Module Program

    Private ReadOnly Epoca As New DateTime(2000, 1, 1)
    Private Const BATCH As Integer = 10
    Private Famiglia As String
    Private Dispositivo As String

    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 5 Then
            Console.WriteLine("Usage: ELinkTerminal host port address model punches-file [G|Z]")
            Return 2
        End If
        Famiglia = If(args.Length > 5, args(5).ToUpper(), "G")
        Dim Indirizzo As String = Right("0000" & args(2), 4)
        Dispositivo = (CInt(Val(Indirizzo)) Mod 256).ToString("X2")
        Dim Timbrature As New List(Of String)(File.ReadAllLines(args(4)).Where(Function(r) r.Trim() <> ""))
        Using Client As New TcpClient(args(0), CInt(args(1)))
            Dim Flusso As NetworkStream = Client.GetStream()
            Invia(Flusso, Frame(Indirizzo & Right(New String(" "c, 15) & args(3), 15)))
            Dim Ricevuto As String = Leggi(Flusso)
            While Ricevuto IsNot Nothing
                If Not Verifica(Ricevuto) Then
                    Console.WriteLine("Frame with a wrong check value: " & Ricevuto)
                    Invia(Flusso, Frame("01"))
                ElseIf Ricevuto.EndsWith(Chr(4)) Then
                    If Ricevuto.Contains("TI,SE") Then Console.WriteLine("Clock set to " & Epoca.AddSeconds(Convert.ToUInt32(Mid(Ricevuto, 16, 8), 16)).ToString("dd/MM/yyyy HH:mm:ss"))
                    Invia(Flusso, Frame("00"))
                Else
                    Dim Comando As String = Mid(Ricevuto, 5, 2)
                    Select Case Comando
                        Case "29"
                            Console.WriteLine("Clock set to " & Mid(Ricevuto, 7, 14))
                            Invia(Flusso, Frame("00"))
                        Case "40", "43"
                            Dim Risposta As String = Frame(Comando & "0000" & Timbrature.Count.ToString("X4"))
                            If Timbrature.Count > 0 Then Risposta &= Record(Comando, Timbrature, 0) & Frame("00")
                            Invia(Flusso, Risposta)
                        Case "41", "44"
                            Invia(Flusso, Record(Comando, Timbrature, Convert.ToInt32(Mid(Ricevuto, 7, 4), 16) + 1) & Frame("00"))
                        Case "42", "45"
                            Dim Primo As Integer = Convert.ToInt32(Mid(Ricevuto, 7, 4), 16)
                            ' Position 11 of the commit is taken as an end index and clipped to
                            ' the list size. Lines from Primo up to it are dropped and the file is
                            ' rewritten at once.
                            Dim Fine As Integer = Math.Min(Convert.ToInt32(Mid(Ricevuto, 11, 4), 16), Timbrature.Count)
                            If Fine > Primo Then Timbrature.RemoveRange(Primo, Fine - Primo)
                            File.WriteAllLines(args(4), Timbrature)
                            Console.WriteLine("Committed, " & Timbrature.Count & " punches left")
                            Invia(Flusso, Frame("00"))
                        Case Else
                            Invia(Flusso, Frame("01"))
                    End Select
                End If
                Ricevuto = Leggi(Flusso)
            End While
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Up to BATCH record lines from index Primo on.
    ''' </summary>
    Private Function Record(ByVal Comando As String, ByVal Timbrature As List(Of String), ByVal Primo As Integer) As String
        Dim Testo As New StringBuilder
        For i As Integer = Primo To Math.Min(Primo + BATCH, Timbrature.Count) - 1
            Dim Campi() As String = Timbrature(i).Split(","c)
            Dim Quando As DateTime = DateTime.ParseExact(Campi(1).Trim(), "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
            ' This stub fixes the reader at "01". Status is "04" for an "I" line and "00"
            ' otherwise, so it never sends the &H60 "M" status that the service's record layout
            ' reads at 31. Twelve zeros pad the record so that ETX falls at 47.
            Testo.Append(Frame(Comando & i.ToString("X4") & "0100" & CUInt(Campi(0)).ToString("X8") & CUInt((Quando - Epoca).TotalSeconds).ToString("X8") _
                & If(Campi(2).Trim().ToUpper() = "I", "04", "00") & CInt(Campi(3)).ToString("X2") & New String("0"c, 12)))
        Next
        Return Testo.ToString()
    End Function

    ''' <summary>
    ''' SOH, device, STX, body, ETX, check character, CR.
    ''' </summary>
    Private Function Frame(ByVal Corpo As String) As String
        Dim Testo As String = Chr(1) & Dispositivo & Chr(2) & Corpo & Chr(3)
        Return Testo & Check(Testo, Famiglia) & vbCr
    End Function

    Private Function Check(ByVal Testo As String, ByVal Tipo As String) As String
        Dim Valore As Integer = 0
        For i As Integer = 1 To Testo.Length - 1
            Select Case Tipo
                Case "Z" : Valore = Valore Xor Asc(Testo(i))
                Case Else : Valore += Asc(Testo(i))
            End Select
        Next
        If Tipo = "O" Then Return (Valore And &HFFFF).ToString("X4")
        Return Chr(If(Tipo = "Z", 97, 65) + Valore Mod 26)
    End Function

    Private Function Verifica(ByVal Ricevuto As String) As Boolean
        If Ricevuto.EndsWith(Chr(4)) Then Return Ricevuto.Length > 5 AndAlso Check(Left(Ricevuto, Ricevuto.Length - 5), "O") = Mid(Ricevuto, Ricevuto.Length - 4, 4)
        Return Ricevuto.Length > 2 AndAlso Check(Left(Ricevuto, Ricevuto.Length - 2), Famiglia) = Mid(Ricevuto, Ricevuto.Length - 1, 1)
    End Function

    Private Sub Invia(ByVal Flusso As NetworkStream, ByVal Testo As String)
        Dim Dati() As Byte = Encoding.ASCII.GetBytes(Testo)
        Flusso.Write(Dati, 0, Dati.Length)
    End Sub

    ''' <summary>
    ''' One frame, up to its CR or EOT; Nothing once the service closes the connection.
    ''' </summary>
    Private Function Leggi(ByVal Flusso As NetworkStream) As String
        Dim Testo As New StringBuilder
        Try
            Do
                Dim Carattere As Integer = Flusso.ReadByte()
                If Carattere < 0 Then Return Nothing
                Testo.Append(Chr(Carattere))
                If Carattere = 13 OrElse Carattere = 4 Then Return Testo.ToString()
            Loop
        Catch ex As IOException
            Return Nothing
        End Try
    End Function

End Module
