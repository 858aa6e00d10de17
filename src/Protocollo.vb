''' <summary>
''' E-Link frame helpers called by ManageMSG. Every frame starts with SOH, the device address as two
''' hex digits and STX. Frames of the "G" and "Z" families end in ETX, one check character and CR;
''' the "O" frames (OPEN, TI,SE, XX) end in four check characters and EOT.
''' Positions below are 1-based characters (Mid), without the final CR:
''' - opening frame, 26 bytes with its CR: address (4 characters) at 5, model name (15) at 9, ETX at
'''   24, check at 25.
''' - answer frame, 9 bytes with its CR: status as two hex digits at 5 ("00": done), ETX at 7.
''' - start reply (40/43), 17 bytes with its CR: command at 5, first record index (high, low) at 7
'''   and 9, record count (high, low) at 11 and 13, ETX at 15.
''' - record, 48 characters: command at 5, record index (high, low) at 7 and 9, reader at 11,
'''   badge (eight hex digits) at 15, time in seconds from 01/01/2000 (eight hex digits) at 23,
'''   status at 31 (&amp;H4: entry, &amp;H60: both bits for "M"), causal at 33, ETX at 47, check at 48.
''' - record, 42 characters: direction at 6 ("0": entry), record index at 7 and 9, reader at 13,
'''   badge at 15, date as yyMMdd at 23, time as HHmm at 29, causal at 37, ETX at 41, check at 42.
''' Check character: "G" frames carry "A" plus the sum of the bytes between SOH and the check,
''' modulo 26; "Z" and Axess frames carry "a" plus their exclusive or, modulo 26; "O" frames carry
''' the 16-bit sum of those bytes as four hex digits.
''' </summary>
Public Module Protocollo

    Private ReadOnly Epoca As New DateTime(2000, 1, 1)

    ''' <summary>
    ''' Checks the opening frame. It puts "Z" in devType when the frame carries the "Z" check and
    ''' "G" when it carries the "G" one, and returns False for any other frame.
    ''' </summary>
    Public Function FindCRC(ByRef devType As String, ByVal isAxess As Boolean, ByVal buffer() As Byte, ByVal length As Integer, ByVal mode As Integer) As Boolean
        If length < 6 OrElse buffer(0) <> 1 OrElse buffer(3) <> 2 OrElse buffer(length - 1) <> 13 Then Return False
        For Each tipo As String In New String() {"Z", "G"}
            If CalcCRC(tipo, False, buffer, length, 0) Then
                devType = tipo
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Mode 1 writes the check value into the placeholder of an outgoing frame; mode 0 tells
    ''' whether an incoming frame carries the right one.
    ''' </summary>
    Public Function CalcCRC(ByVal devType As String, ByVal isAxess As Boolean, ByVal buffer() As Byte, ByVal length As Integer, ByVal mode As Integer) As Boolean
        If length < 6 OrElse length > buffer.Length Then Return False
        Dim check() As Byte
        Dim primo As Integer
        If buffer(length - 1) = 4 Then
            primo = length - 5
            Dim somma As Integer = 0
            For i As Integer = 1 To primo - 1
                somma += buffer(i)
            Next
            check = System.Text.Encoding.ASCII.GetBytes((somma And &HFFFF).ToString("X4"))
        Else
            primo = length - 2
            Dim valore As Integer = 0
            For i As Integer = 1 To primo - 1
                If devType = "Z" OrElse isAxess Then
                    valore = valore Xor buffer(i)
                Else
                    valore += buffer(i)
                End If
            Next
            check = New Byte() {CByte(If(devType = "Z" OrElse isAxess, 97, 65) + valore Mod 26)}
        End If
        For i As Integer = 0 To check.Length - 1
            If mode = 1 Then
                buffer(primo + i) = check(i)
            ElseIf buffer(primo + i) <> check(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The value of the two hex digits at the start of text, for example "2C" gives 44.
    ''' </summary>
    Public Function DcharToByte(ByVal text As String) As Integer
        Return Convert.ToInt32(Left(text, 2), 16)
    End Function

    ''' <summary>
    ''' Writes value as eight uppercase hex digits into text.
    ''' </summary>
    Public Sub DWordToOchar(ByRef text As String, ByVal value As UInteger)
        text = value.ToString("X8")
    End Sub

    ''' <summary>
    ''' The value of the eight hex digits at the start of text.
    ''' </summary>
    Public Function OcharToDWord(ByVal text As String) As UInteger
        Return Convert.ToUInt32(Left(text, 8), 16)
    End Function

    Public Function OcharToLong(ByVal text As String) As Long
        Return OcharToDWord(text)
    End Function

    ''' <summary>
    ''' Now, moved by the terminal's OFFSET_HOUR minutes, in seconds from 01/01/2000.
    ''' </summary>
    Public Function StToSeconds(ByVal iTerm As Integer) As UInteger
        Dim T_Offset As String = RicercaParametriINI(Array_TERM(iTerm).Mac_Address, "OFFSET_HOUR", Array_TERM(iTerm).Group)
        Dim dt_Now As DateTime = DateTime.Now
        If T_Offset <> "" Then dt_Now = DateAdd(DateInterval.Minute, CDbl(T_Offset), dt_Now)
        Return CUInt(Math.Floor((dt_Now - Epoca).TotalSeconds))
    End Function

    ''' <summary>
    ''' The date and time that lies seconds after 01/01/2000.
    ''' </summary>
    Public Sub SecondsToSt(ByRef lDateTime As DateTime, ByVal seconds As UInteger)
        lDateTime = Epoca.AddSeconds(seconds)
    End Sub

    ''' <summary>
    ''' The status of a terminal's answer frame (0: done), or -1 for any other line.
    ''' </summary>
    Public Function CheckAnswer(ByVal devType As String, ByVal isAxess As Boolean, ByVal frame As String, ByVal length As Integer) As Integer
        Dim buffer() As Byte = System.Text.Encoding.ASCII.GetBytes(frame)
        If length <> 9 OrElse buffer.Length < 9 OrElse Not CheckMsg(devType, isAxess, "1", frame) Then Return -1
        If buffer(6) <> 3 OrElse buffer(8) <> 13 OrElse Not CalcCRC(devType, isAxess, buffer, 9, 0) Then Return -1
        Return DcharToByte(Mid(frame, 5))
    End Function

    Public Function CheckStartMsg(ByVal devType As String, ByVal isAxess As Boolean, ByVal buffer() As Byte) As Boolean
        Return buffer.Length > 0 AndAlso buffer(0) = 1
    End Function

    Public Function CheckEndMsg(ByVal devType As String, ByVal isAxess As Boolean, ByVal buffer() As Byte, ByVal length As Integer) As Boolean
        Return length > 0 AndAlso length <= buffer.Length AndAlso buffer(length - 1) = If(devType = "O", 4, 13)
    End Function

    ''' <summary>
    ''' True when the frame starts with SOH, two hex digits and STX.
    ''' </summary>
    Public Function CheckMsg(ByVal devType As String, ByVal isAxess As Boolean, ByVal tipo As String, ByVal frame As String) As Boolean
        Return frame.Length >= 4 AndAlso frame(0) = Chr(1) AndAlso Uri.IsHexDigit(frame(1)) AndAlso Uri.IsHexDigit(frame(2)) AndAlso frame(3) = Chr(2)
    End Function

End Module
