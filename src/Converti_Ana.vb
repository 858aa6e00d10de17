Imports System.IO
Imports System.Text
''' <summary>
''' Turns one master-data file into terminal records. Each accepted line becomes a card record and a
''' user record, both keyed by the 10-character ID from Assegna_ID. Converti_File_Anagrafiche_CMD
''' writes both records as RM commands into one file. Converti_File_Anagrafiche_FILE writes them as
''' bare lines to File_Cards and File_Users, and sends only the setup commands to output. Both
''' methods read the whole input, append only after every line has been processed, and only then
''' delete the input, so a run that fails leaves it for the next one.
''' </summary>
Friend Class Converti_Ana
    Dim Input As String
    Dim output As String
    ''' <summary>
    ''' Holds the terminal number as text. Right("00" &amp; n_term, 2) turns 7 into "07" so it can
    ''' be compared with the first two characters of field 5 in comma lines.
    ''' </summary>
    Dim n_term As String
    ''' <summary>
    ''' Any non-empty value adds a card-range RM line after the records; an empty value adds a DEL
    ''' CARDRNGE.TXT line instead.
    ''' </summary>
    Dim CARDRNG As String = ""
    Dim File_Users As String
    Dim File_Cards As String
    Dim CopyPath As String
    ''' <summary>
    ''' A lookup of 100 entries indexed by a two-digit pair, 00 to 99. Assegna_ID uses it to pack
    ''' each pair into a single character.
    ''' </summary>
    Dim arr_conv() As String
    Public Sub New(ByVal INP As String, ByVal OUT As String, ByVal term As Integer, ByVal CAR As String, ByVal FILEUSR As String, ByVal FILECRDS As String, ByVal CopyFile As String)
        Input = INP
        output = OUT
        ' The Integer is stored as its text, so terminal 7 becomes "7" and is zero-padded only
        ' where it is compared.
        n_term = term
        CARDRNG = CAR
        File_Users = FILEUSR
        File_Cards = FILECRDS
        CopyPath = CopyFile
        ' On an array not yet allocated, ReDim Preserve just sizes it to indices 0 to 99, one for
        ' each possible pair value.
        ReDim Preserve arr_conv(99)
        For n As Integer = 0 To 9
            ' Entries 0 to 9 are the digits themselves, so the pair "07" packs to "7".
            arr_conv(n) = n
        Next
        For n As Integer = 10 To 35
            ' Entries 10 to 35 become uppercase letters: 10+55 gives code 65 ("A") and 35+55 gives
            ' 90 ("Z").
            arr_conv(n) = Convert.ToChar(n + 55)
        Next
        For n As Integer = 36 To 61
            ' Entries 36 to 61 become lowercase letters: 36+61 gives code 97 ("a") and 61+61 gives
            ' 122 ("z").
            arr_conv(n) = Convert.ToChar(n + 61)
        Next
        ' The remaining entries are punctuation and control characters. Every entry in the table
        ' differs from every other, so different pairs never pack to the same character.
        arr_conv(62) = "|"
        arr_conv(63) = "\"
        arr_conv(64) = "!"
        arr_conv(65) = ">"
        arr_conv(66) = Convert.ToChar(8)
        arr_conv(67) = Convert.ToChar(1)
        arr_conv(68) = "%"
        arr_conv(69) = "&"
        arr_conv(70) = "/"
        arr_conv(71) = "("
        arr_conv(72) = ")"
        arr_conv(73) = "="
        arr_conv(74) = "?"
        arr_conv(75) = "'"
        arr_conv(76) = "^"
        arr_conv(77) = "{"
        arr_conv(78) = "}"
        arr_conv(79) = Convert.ToChar(2)
        arr_conv(80) = "["
        arr_conv(81) = "*"
        arr_conv(82) = "+"
        arr_conv(83) = "]"
        arr_conv(84) = Convert.ToChar(3)
        arr_conv(85) = Convert.ToChar(4)
        arr_conv(86) = Convert.ToChar(5)
        arr_conv(87) = "@"
        arr_conv(88) = Convert.ToChar(6)
        arr_conv(89) = "~"
        arr_conv(90) = "#"
        arr_conv(91) = Convert.ToChar(7)
        arr_conv(92) = Convert.ToChar(9)
        arr_conv(93) = ";"
        arr_conv(94) = ","
        arr_conv(95) = "."
        arr_conv(96) = ":"
        arr_conv(97) = "-"
        arr_conv(98) = "_"
        arr_conv(99) = "<"
    End Sub
    ''' <summary>
    ''' For each accepted line, builds an RM CARDS command and an RM USERS command whose user record
    ''' is wrapped in double quotes. These are appended to output after a SETPAR line that enables
    ''' access control, and are followed by the card-range line. Nothing is appended if no line
    ''' yields a record or if any error occurs.
    ''' </summary>
    Public Sub Converti_File_Anagrafiche_CMD()
        Try
            Dim ID As String
            Dim n, cnt As Integer
            Dim dati() As String
            Dim dato, nome As String
            ' ReadAllLines raises an error if Input is missing; the Catch then logs it and nothing
            ' else happens.
            Dim Righe_In() As String = System.IO.File.ReadAllLines(Input)
            Dim Righe_Out, output1, output2 As String

            output1 = ""    'dato compatto
            output2 = ""
            Righe_Out = ""
            ID = ""


            ' Each line is reset and parsed by one layout, chosen by its content: comma-separated
            ' first, otherwise by TERM_MODEL.
            For n = 0 To Righe_In.Count - 1
                output1 = ""
                output2 = ""
                dato = ""
                nome = ""
                If Righe_In(n).Contains(",") Then   'SE TROVO LA VIRGOLA INTERPRETO IL FILE COME Z-ANAG VECCHIO TIPO 1
                    dati = Righe_In(n).Split(",")
                    For cnt = 0 To dati.Count - 1
                        ' Comma lines that have a field 5 go through the terminal filter on it;
                        ' shorter ones take the Else branch and are always accepted.
                        If dati.Count > 5 Then
                            ' A line is accepted when field 5 starts with "00" (meant for every
                            ' terminal) or with this terminal's two-digit number. For example,
                            ' terminal 7 accepts "07..." and "00..."; any other prefix gives no
                            ' output for the line.
                            If Left(dati(5), 2) = "00" Or Right("00" & n_term, 2) = Left(dati(5), 2) Then
                                If cnt = 2 Then
                                    ' Field 2 is the badge code. The index order 2, 3, 6 matters,
                                    ' because each step extends the output2 built by the one
                                    ' before.
                                    ID = Assegna_ID(dati(cnt))
                                    output2 = "RM " & ID & " USERS" & Chr(32) & Chr(34) & ID
                                    ' The badge code is left-padded with zeros and cut to its last
                                    ' 16 characters, so "12345" becomes "0000000000012345". The
                                    ' code appears twice, then the user ID follows.
                                    output1 = "RM " & "0_" & Right(New String("0", 16) & dati(cnt), 16) & " CARDS " & "0_" & Right(New String("0", 16) & dati(cnt), 16) & "_" & "0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                                ElseIf cnt = 3 Then
                                    dato = dati(cnt)
                                    dato = Replace(dato, "�", "e'")
                                    ' The name in field 3 is padded with spaces or cut to exactly
                                    ' 20 characters, for example "ROSSI" plus 15 spaces. The final
                                    ' double quote closes the USERS command.
                                    output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000" & Chr(34)
                                ElseIf cnt = 6 Then
                                    nome = dati(cnt)
                                    nome = Replace(nome, "�", "e'")
                                    ' Drops that closing quote, appends field 6 as a second
                                    ' 20-character field, then closes the quote again.
                                    output2 = Left(output2, Len(output2) - 1) & "_" & Left(nome & New String(Chr(32), 20), 20) & Chr(34)
                                End If

                            End If
                        Else
                            ' In shorter comma lines the code comes from field 2 and the name from
                            ' field 3, with no second name.
                            If cnt = 2 Then
                                ID = Assegna_ID(dati(cnt)) 'ID
                                output2 = "RM " & ID & " USERS" & Chr(32) & Chr(34) & ID
                                output1 = "RM " & "0_" & Right(New String("0", 16) & dati(cnt), 16) & " CARDS " & "0_" & Right(New String("0", 16) & dati(cnt), 16) & "_" & "0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"

                            ElseIf cnt = 3 Then
                                dato = dati(cnt)
                                dato = Replace(dato, "�", "e'")
                                output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000" & Chr(34)

                            End If
                        End If
                    Next
                Else
                    ' TERM_MODEL decides how lines without commas are read; a line matching none
                    ' of the checks below yields nothing.
                    If TERM_MODEL = "T-CONF" Then
                        nome = ""
                        dato = ""
                        If Righe_In(n).Contains(" ") Then   'SE TROVO LO SPAZIO INTERPRETO IL FILE COME Z-ANAG VECCHIO TIPO 2
                            ' Splits on single spaces. Field 1 is the code and field 2 the name;
                            ' field 3 is added to the name only when it is not numeric. Field 0
                            ' and any later fields are ignored.
                            dati = Righe_In(n).Split(" ")
                            For cnt = 0 To dati.Count - 1
                                If cnt = 1 Then
                                    nome = dati(cnt)
                                End If
                                If cnt = 2 Then
                                    dato = Trim(dati(cnt))
                                End If
                                If cnt = 3 And Not IsNumeric(Trim(dati(cnt))) Then   'Controllo se è presente un secondo nome, in caso di risposta negativa concateno il secoindo 0 terzo nome 
                                    dato = dato & " " & Trim(dati(cnt))
                                End If
                            Next
                            ' The character replacement runs after the name parts are joined, so
                            ' it covers both parts.
                            dato = Replace(dato, "�", "e'")
                            ID = Assegna_ID(nome) 'ID
                            output2 = "RM " & ID & " USERS" & Chr(32) & Chr(34) & ID
                            output1 = "RM " & "0_" & Right(New String("0", 16) & nome, 16) & " CARDS " & "0_" & Right(New String("0", 16) & nome, 16) & "_" & "0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"

                            output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000" & Chr(34)

                        End If

                    ElseIf TERM_MODEL = "SIRP" Then
                        ' In this layout the text before the first "{" is the code. In the next
                        ' piece, the text after the first "}" is trimmed and stripped of "|" to
                        ' give the name. If there is no "}", InStr gives 0 and the whole piece is
                        ' used.
                        If Righe_In(n).Contains("{") Then
                            nome = ""
                            dato = ""
                            dati = Righe_In(n).Split("{")
                            For cnt = 0 To dati.Count - 1
                                If cnt = 0 Then
                                    nome = dati(cnt)
                                End If
                                If cnt = 1 Then
                                    dato = Replace(Trim(Mid(dati(cnt), InStr(dati(cnt), "}") + 1)), "|", "")
                                End If
                            Next
                            ID = Assegna_ID(nome) 'ID
                            dato = Replace(dato, "�", "e'")
                            output2 = "RM " & ID & " USERS" & Chr(32) & Chr(34) & ID
                            output1 = "RM " & "0_" & Right(New String("0", 16) & nome, 16) & " CARDS " & "0_" & Right(New String("0", 16) & nome, 16) & "_" & "0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                            output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000" & Chr(34)
                        Else

                            nome = ""
                            dato = ""
                            ' In this fixed layout the first 14 characters are the code and the
                            ' rest are the name. A line shorter than 14 characters gives a
                            ' negative length, which raises an error and ends the whole run in the
                            ' Catch.
                            nome = Left(Righe_In(n), 14)
                            dato = Right(Righe_In(n), Len(Righe_In(n)) - 14)
                            dato = Replace(dato, "�", "e'")
                            ID = Assegna_ID(nome) 'ID
                            output2 = "RM " & ID & " USERS" & Chr(32) & Chr(34) & ID
                            output1 = "RM " & "0_" & Right(New String("0", 16) & nome, 16) & " CARDS " & "0_" & Right(New String("0", 16) & nome, 16) & "_" & "0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                            output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000" & Chr(34)

                        End If
                    Else
                        ' For any other model, the code runs up to the first space and the name
                        ' starts at that space. For example, "12345 ROSSI MARIO" gives code
                        ' "12345" and name " ROSSI MARIO", keeping the leading space. A line with
                        ' no space yields nothing.
                        If Righe_In(n).Contains(" ") Then   'SE TROVO LO SPAZIO INTERPRETO IL FILE COME Z-ANAG VECCHIO TIPO 2
                            nome = Left(Righe_In(n), InStr(Righe_In(n), " ") - 1)
                            dato = Right(Righe_In(n), Len(Righe_In(n)) - (InStr(Righe_In(n), " ")) + 1)
                            ID = Assegna_ID(nome) 'ID
                            dato = Replace(dato, "�", "e'")
                            output2 = "RM " & ID & " USERS" & Chr(32) & Chr(34) & ID
                            output1 = "RM " & "0_" & Right(New String("0", 16) & nome, 16) & " CARDS " & "0_" & Right(New String("0", 16) & nome, 16) & "_" & "0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                            output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000" & Chr(34)

                        End If
                    End If
                End If
                ' A line is written only if it produced both a card command and a user command.
                ' Lines skipped by the terminal filter or matching no layout leave both empty.
                If Not output1 = "" And Not output2 = "" Then
                    Righe_Out = Righe_Out & output1 & vbCrLf & output2 & vbCrLf
                End If
            Next
            If Not Righe_Out = "" Then
                ' The SETPAR header is added only when at least one record exists, so an input
                ' with no usable lines appends nothing at all.
                Righe_Out = "SETPAR [AccessControl]" & vbTab & vbTab & "Enabled=1" & vbCrLf & Righe_Out
                If Not CARDRNG = "" Then
                    Righe_Out = Righe_Out & "RM 0000000001 CARDRNGE 0000000001_0000000000000001_9999999999999999_0000000000_0001010000_9912312359_1" & vbCrLf
                Else
                    Righe_Out = Righe_Out & "DEL CARDRNGE.TXT" & vbCrLf
                End If
                ' AppendAllText creates output if it is missing and otherwise adds to its end,
                ' using the system's default ANSI code page.
                System.IO.File.AppendAllText(output, Righe_Out, Encoding.Default)
            End If

            ' Once the records are written, the input is copied to CopyPath (only when that folder
            ' exists) and then removed.
            If Directory.Exists(Path.GetDirectoryName(CopyPath)) Then File.Copy(Input, CopyPath, True)
            If File.Exists(Input) Then File.Delete(Input)

        Catch
            ' Any error, even one caused by a single bad line, abandons the whole run. Because
            ' writing happens only after the loop, nothing from this run is appended, and the
            ' input stays for the next run; only the description goes to Support.WriteToEventLog.
            Support.WriteToEventLog(Err.Description, 0, "MyLog")
        End Try
    End Sub
    ''' <summary>
    ''' Parses lines exactly as Converti_File_Anagrafiche_CMD does, but writes card and user records
    ''' as bare lines, without RM prefixes or quotes. Card lines go to File_Cards and user lines to
    ''' File_Users; output receives only the SETPAR line and the card-range line.
    ''' </summary>
    Public Sub Converti_File_Anagrafiche_FILE()
        Try
            Dim ID As String
            Dim n, cnt As Integer
            Dim dati() As String
            Dim dato, nome As String
            Dim Righe_In() As String = System.IO.File.ReadAllLines(Input)
            Dim Righe_Out, Righe_Utenti, output1, output2 As String

            output1 = ""    'dato compatto
            output2 = ""
            Righe_Out = ""
            ID = ""
            Righe_Utenti = ""


            For n = 0 To Righe_In.Count - 1
                output1 = ""
                output2 = ""
                dato = ""
                nome = ""
                If Righe_In(n).Contains(",") Then   'SE TROVO LA VIRGOLA INTERPRETO IL FILE COME Z-ANAG VECCHIO TIPO 1
                    dati = Righe_In(n).Split(",")
                    For cnt = 0 To dati.Count - 1
                        If dati.Count > 5 Then
                            If Left(dati(5), 2) = "00" Or Right("00" & n_term, 2) = Left(dati(5), 2) Then
                                If cnt = 2 Then
                                    ID = Assegna_ID(dati(cnt))
                                    ' Here the user record starts with the bare ID instead of an
                                    ' RM USERS command.
                                    output2 = ID
                                    output1 = "0_" & Right(New String("0", 16) & dati(cnt), 16) & "_0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                                ElseIf cnt = 3 Then
                                    dato = dati(cnt)
                                    dato = Replace(dato, "�", "e'")
                                    output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000"
                                ElseIf cnt = 6 Then
                                    nome = dati(cnt)
                                    nome = Replace(nome, "�", "e'")
                                    ' There is no closing quote to strip, so the second
                                    ' 20-character name is appended directly.
                                    output2 = output2 & "_" & Left(nome & New String(Chr(32), 20), 20)
                                End If
                            End If
                        Else
                            If cnt = 2 Then
                                ID = Assegna_ID(dati(cnt)) 'ID
                                output2 = ID
                                output1 = "0_" & Right(New String("0", 16) & dati(cnt), 16) & "_0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"

                            ElseIf cnt = 3 Then
                                dato = dati(cnt)
                                dato = Replace(dato, "�", "e'")
                                output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000"

                            End If
                        End If
                    Next
                Else
                    If TERM_MODEL = "T-CONF" Then
                        nome = ""
                        dato = ""
                        If Righe_In(n).Contains(" ") Then   'SE TROVO LO SPAZIO INTERPRETO IL FILE COME Z-ANAG VECCHIO TIPO 2
                            dati = Righe_In(n).Split(" ")
                            For cnt = 0 To dati.Count - 1
                                If cnt = 1 Then
                                    nome = dati(cnt)
                                End If
                                If cnt = 2 Then
                                    dato = Trim(dati(cnt))
                                End If
                                If cnt = 3 And Not IsNumeric(Trim(dati(cnt))) Then   'Controllo se è presente un secondo nome, in caso di risposta negativa concateno il secoindo 0 terzo nome 
                                    dato = dato & " " & Trim(dati(cnt))
                                End If
                            Next
                            dato = Replace(dato, "�", "e'")
                            ID = Assegna_ID(nome) 'ID
                            output2 = ID
                            ' The card line keeps the CMD layout without its "RM ... CARDS"
                            ' prefix: "0_", the 16-character code, then the ID.
                            output1 = "0_" & Right(New String("0", 16) & nome, 16) & "_0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                            output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000"

                        End If
                    ElseIf TERM_MODEL = "SIRP" Then
                        If Righe_In(n).Contains("{") Then
                            nome = ""
                            dato = ""
                            dati = Righe_In(n).Split("{")
                            For cnt = 0 To dati.Count - 1
                                If cnt = 0 Then
                                    nome = dati(cnt)
                                End If
                                If cnt = 1 Then
                                    dato = Replace(Trim(Mid(dati(cnt), InStr(dati(cnt), "}") + 1)), "|", "")
                                End If
                            Next
                            ID = Assegna_ID(nome) 'ID
                            output2 = ID
                            dato = Replace(dato, "�", "e'")
                            output1 = "0_" & Right(New String("0", 16) & nome, 16) & "_0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                            output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000"

                        Else

                            nome = ""
                            dato = ""
                            nome = Left(Righe_In(n), 14)
                            dato = Right(Righe_In(n), Len(Righe_In(n)) - 14)
                            ID = Assegna_ID(nome) 'ID
                            output2 = ID
                            dato = Replace(dato, "�", "e'")
                            output1 = "0_" & Right(New String("0", 16) & nome, 16) & "_0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                            output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000"

                        End If
                    Else
                        If Righe_In(n).Contains(" ") Then   'SE TROVO LO SPAZIO INTERPRETO IL FILE COME Z-ANAG VECCHIO TIPO 2
                            nome = Left(Righe_In(n), InStr(Righe_In(n), " ") - 1)
                            dato = Right(Righe_In(n), Len(Righe_In(n)) - (InStr(Righe_In(n), " ")) + 1)
                            ID = Assegna_ID(nome) 'ID
                            output2 = ID
                            dato = Replace(dato, "�", "e'")
                            output1 = "0_" & Right(New String("0", 16) & nome, 16) & "_0000000000_" & ID & "_" & "0000000000_" & "0000000000_" & "1_" & "00"
                            output2 = output2 & "_0000_" & Left(dato & New String(Chr(32), 20), 20) & "_0000000000_0000000000_1_0_0000000000"

                        End If
                    End If
                End If
                If Not output1 = "" And Not output2 = "" Then
                    Righe_Out = Righe_Out & output1 & vbCrLf
                    ' Card and user lines are collected in step, so the Nth card line and the Nth
                    ' user line always come from the same input line.
                    Righe_Utenti = Righe_Utenti & output2 & vbCrLf
                End If
            Next
            ' The three appends run in sequence. If a later one raises an error, the files already
            ' appended to keep what was written.
            If Not Righe_Out = "" And Not Righe_Utenti = "" Then
                System.IO.File.AppendAllText(File_Cards, Righe_Out, Encoding.Default)

                ' Righe_Out is reused for the command file once the card lines have been written.
                Righe_Out = "SETPAR [AccessControl]" & vbTab & vbTab & "Enabled=1" & vbCrLf
                System.IO.File.AppendAllText(File_Users, Righe_Utenti, Encoding.Default)

                If Not CARDRNG = "" Then
                    Righe_Out = Righe_Out & "RM 0000000001 CARDRNGE 0000000001_0000000000000001_9999999999999999_0000000000_0001010000_9912312359_1" & vbCrLf
                Else
                    Righe_Out = Righe_Out & "DEL CARDRNGE.TXT" & vbCrLf
                End If
                System.IO.File.AppendAllText(output, Righe_Out, Encoding.Default)
            End If

            If Directory.Exists(Path.GetDirectoryName(CopyPath)) Then File.Copy(Input, CopyPath, True)
            If File.Exists(Input) Then File.Delete(Input)

        Catch
            Support.WriteToEventLog(Err.Description, 0, "MyLog")
        End Try
    End Sub
    ''' <summary>
    ''' Codes of 10 characters or fewer (ignoring surrounding spaces) are kept and left-padded with
    ''' zeros to 10, so "12345" becomes "0000012345". Longer codes are padded to 16 characters and
    ''' split into 8 pairs, and each pair is replaced through arr_conv. For example, "100000000001"
    ''' becomes "0000100000000001", giving pairs 00,00,10,00,00,00,00,01, which pack to "00A00001"
    ''' and then pad to "0000A00001".
    ''' </summary>
    Private Function Assegna_ID(ByVal Codice As String) As String
        Dim n As Integer
        Assegna_ID = ""
        If Len(Trim(Codice)) > 10 Then
            ' Only the last 16 characters are kept, so the leading part of any longer code is
            ' dropped.
            Codice = Right(New String("0", 16) & Codice, 16)
            For n = Len(Codice) To 2 Step -2
                ' Pairs are read right to left and each packed character is prepended, so the
                ' result keeps the order of the input. Val reads a pair such as "10" as the number
                ' 10, which selects arr_conv entry 10.
                Assegna_ID = arr_conv(CInt(Val(Mid(Codice, n - 1, 2)))) & Assegna_ID
            Next
        Else
            Assegna_ID = Codice
        End If

        ' Left-pads short results with zeros; anything longer than 10 characters is cut to its
        ' last 10.
        Assegna_ID = Right(New String("0", 10) & Assegna_ID, 10)
    End Function
End Class
