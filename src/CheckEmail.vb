Imports System.Net.Mail
Imports System.Threading

''' <summary>
''' Runs one monitoring loop per terminal, identified by its slot in Array_TERM, and sends an alert
''' e-mail when the terminal goes offline and another when it comes back. Each pass of
''' Verifica_Terminale waits for the keep-alive interval. It then compares the terminal's LAST_MSG
''' timestamp with a cutoff of now minus the offline window. The Email flag on the terminal records
''' whether an offline alert is pending ("S") or not ("N" or empty), so each change of state
''' produces only one mail. SpedisciEmail builds the SMTP client from the terminal's settings, and
''' Elabora_Testo fills the template placeholders just before sending.
''' </summary>
Public Class CheckEmail
    ''' <summary>
    ''' Slot in Array_TERM that every lookup in this instance uses; fixed at construction.
    ''' </summary>
    Private index As Integer

    Public Sub New(ByVal id As Integer)
        index = id
    End Sub

    ''' <summary>
    ''' Loops while the terminal's Thread flag is True. Disabling e-mail clears that flag and ends
    ''' the loop at once, and so does a missing or non-numeric KEEP_ALIVE_INTERVAL, which is logged.
    ''' </summary>
    Sub Verifica_Terminale()
        Do While Array_TERM(index).Thread

            If RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_ENABLED", Array_TERM(index).Group) <> "Y" Then
                Array_TERM(index).Thread = False
                Array_TERM(index).Email = "N"
                Exit Do
            End If

            ' KEEP_ALIVE_INTERVAL is in seconds and is converted implicitly from the configuration
            ' string; for example, 30 becomes 30000 ms.
            Try
                Thread.Sleep(RicercaParametriINI(Array_TERM(index).Mac_Address, "KEEP_ALIVE_INTERVAL", Array_TERM(index).Group) * 1000)
            Catch ex As Exception
                WriteToEventLog("INVIO EMAIL - KEEP_ALIVE_INTERVAL - " & ex.Message, 0, "MyLog")
                Exit Do
            End Try

            Dim destinatari As String = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_TO", Array_TERM(index).Group)
            Dim mittente As String = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_FROM", Array_TERM(index).Group)

            Try
                Dim Ultima_Sinc_disp As String = Array_TERM(index).LAST_MSG

                ' An empty LAST_MSG means the terminal has not reported yet, so no mail is sent in
                ' either direction.
                If Ultima_Sinc_disp <> "" Then
                    ' Cutoff time as yyyyMMddHHmmss, so plain string comparison orders it
                    ' chronologically; with OFFLINE_CHECK_INTERVAL 10 it is ten minutes before
                    ' now.
                    Dim ora_confronto As String = Format(DateAdd(DateInterval.Minute, RicercaParametriINI(Array_TERM(index).Mac_Address, "OFFLINE_CHECK_INTERVAL", Array_TERM(index).Group) * -1, Now), "yyyyMMddHHmmss")
                    ' LAST_MSG is stored as ddMMyyyyHHmmss. The year, month and day are reordered
                    ' ahead of the last six characters, so DDMMYYYYhhmmss becomes YYYYMMDDhhmmss
                    ' and is comparable with the cutoff.
                    Dim ultima_sinc_confronto As String = Mid(Ultima_Sinc_disp, 5, 4) + Mid(Ultima_Sinc_disp, 3, 2) + Left(Ultima_Sinc_disp, 2) + Right(Ultima_Sinc_disp, 6)
                    ' A report at or after the cutoff counts as online.
                    If ora_confronto <= ultima_sinc_confronto Then
                        ' The online mail is sent only if an offline mail set the flag to "S"; the
                        ' flag then returns to "N".
                        If Array_TERM(index).Email = "S" Then
                            Dim oggetto As String = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_OK_SUBJECT", Array_TERM(index).Group)
                            Dim testo As String = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_OK_TEXT", Array_TERM(index).Group)
                            SpedisciEmail(mittente, destinatari, oggetto, testo)
                            Array_TERM(index).Email = "N"
                        End If
                    Else
                        ' The offline mail is sent once, and "S", set once it has gone, suppresses
                        ' repeats until the terminal reports again.
                        If Array_TERM(index).Email = "N" Or Array_TERM(index).Email = "" Then
                            Dim oggetto As String = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_KO_SUBJECT", Array_TERM(index).Group)
                            Dim testo As String = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_KO_TEXT", Array_TERM(index).Group)
                            If SpedisciEmail(mittente, destinatari, oggetto, testo) Then Array_TERM(index).Email = "S"
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure, such as a non-numeric offline window, is logged and the loop carries
                ' on with the next pass.
                WriteToEventLog("INVIO EMAIL - " & ex.Message, 0, "MyLog")
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Returns False after logging any exception; Verifica_Terminale then leaves the flag of an
    ''' offline mail as it is, so that mail is tried again at the next pass.
    ''' </summary>
    Function SpedisciEmail(ByVal mittente As String, ByVal destinatario As String, ByVal oggetto As String, ByVal testo As String) As Boolean
        Try

            Using smtp As New System.Net.Mail.SmtpClient

            Dim Cred As System.Net.NetworkCredential
            Dim PWD As String
            Dim PWD_C As String

            Dim Usr As String = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_USER", Array_TERM(index).Group)

            ' EMAIL_PWD_CRYPT takes precedence and is passed through Tw_DeCode; otherwise plain
            ' EMAIL_PWD is used, else an empty password.
            PWD_C = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_PWD_CRYPT", Array_TERM(index).Group)
            If PWD_C <> "" Then
                PWD = Tw_DeCode(PWD_C)
            Else
                PWD_C = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_PWD", Array_TERM(index).Group)
                If PWD_C <> "" Then
                    PWD = PWD_C
                Else
                    PWD = ""
                End If
            End If

            Cred = New System.Net.NetworkCredential(Usr, PWD)

            smtp.UseDefaultCredentials = False ' disabilito le credenziali windows
            smtp.Credentials = Cred ' fornisco le credenziali
            smtp.Host = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_SMTP", Array_TERM(index).Group)
            ' EMAIL_PORT is converted implicitly to Integer; a non-numeric value throws and is
            ' caught below.
            smtp.Port = RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_PORT", Array_TERM(index).Group)

            ' Any value other than "Y" leaves EnableSsl at its default.
            If RicercaParametriINI(Array_TERM(index).Mac_Address, "EMAIL_SSL", Array_TERM(index).Group) = "Y" Then
                smtp.EnableSsl = True
            End If


            testo = Elabora_Testo(testo)
            oggetto = Elabora_Testo(oggetto)

            smtp.Send(mittente, destinatario, oggetto, testo)
            WriteToEventLog("INVIO EMAIL - EMAIL INVIATA A: " & destinatario & " OGGETTO: " & oggetto, 1, "MyLog")

            Return True
            End Using
        Catch ex As Exception
            WriteToEventLog("INVIO EMAIL - " & ex.Message, 0, "MyLog")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Placeholders have the form $tag$. Date and time come from Now in the short formats of the
    ''' current culture.
    ''' </summary>
    Private Function Elabora_Testo(ByVal testo As String) As String
        If InStr(testo, "$" & X1HTTPReply.tag_date & "$") > 0 Then testo = Replace(testo, "$" & X1HTTPReply.tag_date & "$", FormatDateTime(Now, DateFormat.ShortDate))
        If InStr(testo, "$" & X1HTTPReply.tag_time & "$") > 0 Then testo = Replace(testo, "$" & X1HTTPReply.tag_time & "$", FormatDateTime(Now, DateFormat.ShortTime))
        If InStr(testo, "$" & X1HTTPReply.tag_mac & "$") > 0 Then testo = Replace(testo, "$" & X1HTTPReply.tag_mac & "$", Array_TERM(index).Mac_Address)
        If InStr(testo, "$" & X1HTTPReply.tag_ip & "$") > 0 Then testo = Replace(testo, "$" & X1HTTPReply.tag_ip & "$", RicercaParametriINI(Array_TERM(index).Mac_Address, "IP_ADD", Array_TERM(index).Group))
        If InStr(testo, "$" & X1HTTPReply.tag_id & "$") > 0 Then testo = Replace(testo, "$" & X1HTTPReply.tag_id & "$", RicercaParametriINI(Array_TERM(index).Mac_Address, "ID", Array_TERM(index).Group))

        If InStr(testo, "$lastmsg$") > 0 Then
            Dim ora As String = Array_TERM(index).LAST_MSG
            ' Parses LAST_MSG by the same ddMMyyyyHHmmss positions; a malformed value throws to
            ' the caller's Try.
            Dim dataoraconv As New Date(Mid(ora, 5, 4), Mid(ora, 3, 2), Left(ora, 2), Mid(ora, 9, 2), Mid(ora, 11, 2), Mid(ora, 13, 2))
            testo = Replace(testo, "$lastmsg$", FormatDateTime(dataoraconv, DateFormat.ShortDate) & " " & FormatDateTime(dataoraconv, DateFormat.ShortTime))
        End If

        If InStr(testo, "$name$") > 0 Then testo = Replace(testo, "$name$", RicercaParametriINI(Array_TERM(index).Mac_Address, "NAME", Array_TERM(index).Group))
        If InStr(testo, "$term_nr$") > 0 Then testo = Replace(testo, "$term_nr$", RicercaParametriINI(Array_TERM(index).Mac_Address, "TERM_NR", Array_TERM(index).Group))
        ' Pipes become line breaks, so a one-line template can produce several lines; this also
        ' affects pipes inside substituted values.
        testo = Replace(testo, "|", vbCrLf)
        Return testo
    End Function
End Class
