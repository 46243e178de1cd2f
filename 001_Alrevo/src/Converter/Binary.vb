' Converts numbers between integers, bit strings made of '0'/'1' characters and hex text, and
' packs colours into one byte laid out as three red bits, three green bits and two blue bits. Bit
' strings come from DezToBin, BinToHex turns them into hex digits, and BinToDez reads them back by
' handing that hex to Val with an "&H" prefix. ByteToArgbColor splits DezToBin output into fields
' and rescales each one to 0-255. ArgbColorTo8Bit masks the top bits of each channel and moves
' them into place through RightShift. No state is kept, and every member is Shared.
Namespace Alrevo.Converter
Public Class Binary

    Public Shared Function Bool2Bin(Value As Boolean) As String
        If Value = True Then
            Return "1"
        End If
        Return "0"
    End Function

    ''' <summary>
    ''' Builds the string from the lowest bit upward, prepending one character per bit until
    ''' 2^Counter exceeds the value. It then pads with zeros on the left. For example, 5 gives "101"
    ''' after three passes and then "00000101". Zero still runs one pass and gives "00000000".
    ''' </summary>
    Public Shared Function DezToBin(Dez As Integer) As String
        Dim Bin As String = ""
        Dim Counter As Integer

        If Dez >= 4294967296.0 Then
            MsgBox("Zahl ist größer als 32 Bit")
            Return Bin
        End If

        Do
            If (Dez And 2 ^ Counter) <> 0 Then
                Bin = "1" & Bin
            Else
                Bin = "0" & Bin
            End If
            Counter = Counter + 1
        Loop Until 2 ^ Counter > Dez

        'auf ganze byteanfüllen:
        Bin = "00000000" & Bin
        ' Keeping the rightmost eight characters fixes the width at one byte, which BitsSwappen
        ' and ByteToArgbColor index into directly; any bits above bit 7 are dropped.
        Bin = Right(Bin, 8)

        Return Bin
    End Function

    ''' <summary>
    ''' Pads the bit string on the left to a multiple of four and maps each four-character group to
    ''' one hex digit. The padding always adds at least one extra group, so "1010" (length 4)
    ''' becomes "00001010" and the result is "0A".
    ''' </summary>
    Public Shared Function BinToHex(getNumber As String) As String
        Dim GetHex As String = ""
        Dim ZahlLen As Integer = Len(getNumber)

        Dim Zahl4En As String
        Dim i As Integer

        ' Achtung, hier wird auf das nächste Vielfache von 4 erweitert!!!
        ZahlLen = Int(ZahlLen / 4 + 1) * 4

        getNumber = Right(StrDup(ZahlLen, "0") & getNumber, ZahlLen)

        For i = 1 To ZahlLen Step 4
            Dim Nibble As String = Mid(getNumber, i, 4)

            Select Case Nibble
                Case "0000"
                    Zahl4En = "0"
                Case "0001"
                    Zahl4En = "1"
                Case "0010"
                    Zahl4En = "2"
                Case "0011"
                    Zahl4En = "3"
                Case "0100"
                    Zahl4En = "4"
                Case "0101"
                    Zahl4En = "5"
                Case "0110"
                    Zahl4En = "6"
                Case "0111"
                    Zahl4En = "7"
                Case "1000"
                    Zahl4En = "8"
                Case "1001"
                    Zahl4En = "9"
                Case "1010"
                    Zahl4En = "A"
                Case "1011"
                    Zahl4En = "B"
                Case "1100"
                    Zahl4En = "C"
                Case "1101"
                    Zahl4En = "D"
                Case "1110"
                    Zahl4En = "E"
                Case "1111"
                    Zahl4En = "F"
                ' A group holding any character other than 0 or 1 adds nothing, so bad input makes
                ' the result shorter instead of raising an error.
                Case Else
                    Zahl4En = ""
            End Select
            GetHex = GetHex & Zahl4En
        Next

        Return GetHex
    End Function

    ''' <summary>
    ''' Without the flag, a leading '1' is read as a negative sign in two's complement.
    ''' </summary>
    Public Shared Function BinToDez(BinaryNumber As String) As Long
        Return BinToDez(BinaryNumber, True)
    End Function

    Public Shared Function BinToDez(BinaryNumber As String, UseSign As Boolean) As Long
        Dim w As Integer
        Dim xwdh As String = ""
        Dim wzkh As String

        'Bei einem positiven Wert kann es direkt umgerechnet werden:
        If Left(BinaryNumber, 1) = "0" Or Not UseSign Then
            ' Unsigned reading goes through BinToHex and Val, so "0101" becomes "05" and then 5.
            Return Val("&H" & BinToHex(BinaryNumber))
        End If

        'Bei negativem Vorzeichen:

        'Komplement bilden. Dabei Nullen und Einsen vertauschen:

        For w = 1 To Len(BinaryNumber)
            ' Any character that is not '1' counts as 0 here and becomes '1'.
            If Mid(BinaryNumber, w, 1) = "1" Then
                xwdh = xwdh & "0"
            Else
                xwdh = xwdh & "1"
            End If
        Next w

        ' 1 addieren:
        wzkh = xwdh
        ' Two's complement: the inverted bits plus one give the magnitude, so "11111110" becomes
        ' "00000001", 1 + 1 = 2, result -2. The sum is negated directly, so the magnitude
        ' comes from all bits of the input.

        'Das Ergebnis umkehren.
        Return -(BinToDez(wzkh) + 1)
    End Function

    ''' <summary>
    ''' Accepts a bare hex string, one starting with 0x in either case, or one already starting with
    ''' &amp;H, and brings each to the &amp;H form that Val parses. Because of On Error Resume Next,
    ''' a runtime error leaves the default return value of 0.
    ''' </summary>
    Public Shared Function HexToDez(HexValue As String) As Long
        On Error Resume Next
        If UCase(Left(HexValue, 2)) = "0X" Then
            HexToDez = Val("&H" & Mid(HexValue, 3))
        ElseIf UCase(Left(HexValue, 2)) <> "&H" Then
            HexToDez = Val("&H" & HexValue)
        Else
            HexToDez = Val(HexValue)
        End If

    End Function

    Public Shared Function GetHex(ByteWert As Byte) As String
        Dim ByteHexValue As String = Hex(ByteWert)
        ' Hex writes no leading zero, so 10 gives "A" and is padded to "0A" to keep two characters
        ' per byte.
        If Len(ByteHexValue) = 1 Then ByteHexValue = "0" & ByteHexValue
        Return ByteHexValue
    End Function

    ''' <summary>
    ''' Reverses the bit order inside the byte. The DezToBin string is read backwards into bit0. The
    ''' value is then rebuilt by weighting the character at position Bit with 2^(8-Bit). For
    ''' example, 1 gives "00000001", then "10000000", then 128.
    ''' </summary>
    Public Shared Function BitsSwappen(Dezimal As Byte) As Byte
        Dim bit0, Bin As String
        Dim Bit As Integer

        Bin = DezToBin(Dezimal)
        bit0 = ""

        'XX erzeugen:
        For Bit = 8 To 1 Step -1
            bit0 = bit0 & Mid(Bin, Bit, 1)
        Next

        'Jetzt den Wert wieder erzeugen
        Bit = 0

        BitsSwappen = 0
        For Bit = 8 To 1 Step -1
            BitsSwappen = CByte(BitsSwappen + CDbl(Mid(bit0, Bit, 1)) * 2 ^ ((8 - Bit)))
        Next

    End Function

    Public Shared Function ByteToBitArray(ByVal Value As Byte) As Collections.BitArray
        ' BitArray fills from the least significant bit, so index 0 holds bit 0 of the byte.
        Return New Collections.BitArray(New Byte() {Value})
    End Function

    ''' <summary>
    ''' Reads the byte as a signed 8-bit value, mapping 128-255 to -128 to -1; for example, 200
    ''' gives -(255-200+1) = -56.
    ''' </summary>
    Public Shared Function ByteToSByte(ByVal bData As Byte) As Int16
        If bData >= 128 Then
            Return Convert.ToInt16(-(255 - Convert.ToInt16(bData) + 1))
        Else
            Return Convert.ToInt16(bData)
        End If
    End Function

    Public Shared Function InvertBytes(ByVal ArrBytes As Byte()) As Integer
        ' Array.Reverse works in place, so the caller's array is left reversed. BitConverter then
        ' reads it in the machine's byte order.
        Array.Reverse(ArrBytes)

        ' Any length other than 1, 2 or 4 falls through and the function returns 0.
        Select Case ArrBytes.Length
            Case 1
                Return ArrBytes(0)
            Case 2
                Return BitConverter.ToInt16(ArrBytes, 0)
            Case 4
                Return BitConverter.ToInt32(ArrBytes, 0)
        End Select
    End Function

    Public Shared Function LeftShift(Value As Long, Shift As Integer) As Long
        Dim mask As Long() = MakeOnBits()
        ' Shifts a 32-bit value held in a Long by multiplying. The MakeOnBits mask keeps only the
        ' bits that still fit below bit 31 after the shift. If the bit at 31-Shift is set, it is
        ' masked off and put back as &H80000000.
        If ((Value And (2 ^ (31 - Shift))) <> 0) Then ' ist negativ
            Return ((Value And mask(31 - (Shift + 1))) * 2 ^ Shift) Or &H80000000
        Else
            Return (Value And mask(31 - Shift)) * 2 ^ Shift
        End If
    End Function

    Public Shared Function RightShift(Value As Long, Shift As Integer) As Long
        Dim mask As Long() = MakeOnBits()
        Dim posorneg As Long = 0
        ' A set top bit is stored as 2^30 and, after the division, added back divided by
        ' 2^(Shift-1), which puts it at bit 31-Shift. This is written for Shift of at least 1.
        If (Value And &H80000000) Then
            posorneg = 2 ^ 30
        End If
        RightShift = (Value And (2147483646.0)) \ 2 ^ Shift
        RightShift = RightShift Or (posorneg \ 2 ^ (Shift - 1))
    End Function

    ''' <summary>
    ''' Entry i holds the mask of the lowest i+1 bits, for example bits(3) = 15. The last entry adds
    ''' &amp;H80000000 to the 31-bit mask.
    ''' </summary>
    Private Shared Function MakeOnBits() As Long()
        Dim bits(31) As Long
        Dim pow As Long
        For i As Integer = 0 To 30
            pow = pow + 2 ^ i
            bits(i) = pow
        Next
        bits(31) = pow + &H80000000
        Return bits
    End Function

    Public Shared Function ArgbColorTo8Bit(ArgbColor As System.Drawing.Color) As Byte
        Return ArgbColorTo8Bit(ArgbColor.ToArgb())
    End Function

    ''' <summary>
    ''' Blue is the low byte, and green and red are reached by shifting right eight bits at a time;
    ''' the alpha byte is not used. Red keeps bits 7-5 in place, green's bits 7-5 move to bits 4-2,
    ''' and blue's bits 7-6 move to bits 1-0.
    ''' </summary>
    Public Shared Function ArgbColorTo8Bit(ArgbColor As Integer) As Byte
        Dim b As Integer = (ArgbColor And &HFF)
        ArgbColor = RightShift(ArgbColor, 8)
        Dim g As Integer = (ArgbColor And &HFF)
        ArgbColor = RightShift(ArgbColor, 8)
        Dim r As Integer = (ArgbColor And &HFF)
        r = r And &HE0 '(&B11100000)
        g = RightShift(g And &HE0, 3)  '(&B11100000 & &HFF)  
        b = RightShift(b And &HC0, 6) '(&B11000000 & &HFF)  
        ArgbColor = r Or g Or b
        Return CByte(ArgbColor)
    End Function

    ''' <summary>
    ''' Channels above 255 fill their whole field, and zero or negative channels give 0. For
    ''' example, r 255, g 128, b 64 gives &amp;HE0 Or &amp;H10 Or &amp;H01 = 241.
    ''' </summary>
    Public Shared Function ArgbColorTo8Bit(r As Integer, g As Integer, b As Integer) As Byte
        If r > 255 Then
            r = &HE0 ' &B11100000
        ElseIf r > 0 Then
            r = r And &HE0 ' &B11100000
        Else
            r = 0
        End If
        If g > 255 Then
            g = &H1C ' &B00011100
        ElseIf g > 0 Then
            g = RightShift(g And &HE0, 3)  '(&B11100000 & &HFF)  
        Else
            g = 0
        End If
        If b > 255 Then
            b = &H3 ' &B00000011
        ElseIf b > 0 Then
            b = RightShift(b And &HC0, 6) '(&B11000000 & &HFF)  
        Else
            b = 0
        End If
        r = r Or g Or b
        Return CByte(r)
    End Function

    Public Shared Function ByteToArgbColor(ByteColor As Integer) As System.Drawing.Color
        Dim r, g, b As Integer

        ' Splits the eight characters 3/3/2, reads each field unsigned, and scales it to 0-255 by
        ' dividing by the field's maximum. For example, 241 is "11110001", which gives 7, 4 and 1,
        ' then 255, 146 (145.7 rounded on assignment) and 85.
        Dim Bits As String = DezToBin(ByteColor)
        r = BinToDez(Bits.Substring(0, 3), False)
        g = BinToDez(Bits.Substring(3, 3), False)
        b = BinToDez(Bits.Substring(6, 2), False)

        ' Keine Belegte Ziefer als 255 definieren
        ' Bei Rot, Grün FF (byte) -> 255 / (2^3 -1)
        ' Bei Blau FF (byte) -> 255 / (2^2 -1)
        r = r * 255 / (7) '(2 ^ 3 - 1)
        g = g * 255 / (7) '(2 ^ 3 - 1)
        b = b * 255 / (3) '(2 ^ 2 - 1)
        Return System.Drawing.Color.FromArgb(r, g, b)
    End Function

    Public Shared Function ByteToArgbColor(Bits As String, rc As Integer, gc As Integer, bc As Integer) As System.Drawing.Color
        Dim r, g, b As Integer

        ' Takes fields of widths rc, gc and bc from the start of Bits, and each one is scaled by
        ' its own 2^width - 1. The widths together must fit within the string for Substring to
        ' succeed.
        r = BinToDez(Bits.Substring(0, rc), False)
        g = BinToDez(Bits.Substring(rc, gc), False)
        b = BinToDez(Bits.Substring(rc + gc, bc), False)

        ' Keine Belegte Ziefer als 255 definieren
        ' Bei Rot, Grün FF (byte) -> 255 / (2^3 -1)
        ' Bei Blau FF (byte) -> 255 / (2^2 -1)
        r = r * 255 / (2 ^ rc - 1)
        g = g * 255 / (2 ^ gc - 1)
        b = b * 255 / (2 ^ bc - 1)
        Return System.Drawing.Color.FromArgb(r, g, b)
    End Function

#Region "Color Handler"

    Public Shared Function ColorToHex(c As System.Drawing.Color) As String
        Return "#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
    End Function

    Public Shared Function ColorToRGB(c As System.Drawing.Color) As String
        Return "RGB(" & c.R.ToString & "," & c.G.ToString & "," & c.B.ToString & ")"
    End Function

    Public Shared Function ColorFromHex(HexColor As String) As System.Drawing.Color
        ' ColorTranslator.FromHtml also accepts HTML colour names as well as #RRGGBB.
        Return System.Drawing.ColorTranslator.FromHtml(HexColor)
    End Function

#End Region

    ''' <summary>
    ''' Clamps the value to 0-65535 and writes it as four hex digits. Adding &amp;H8000 flips bit
    ''' 15, because any carry beyond four digits is cut off. ByteNumber 1 returns the low byte, 2
    ''' the high byte, and any other value returns 0. For example, 1000 gives "03E8", so byte 1 is
    ''' 232 and byte 2 is 3.
    ''' </summary>
    Public Shared Function GetHexBytes(DezValue As Long, Optional ByteNumber As Integer = 1, Optional SwitchMSB As Boolean = False) As Byte

        If DezValue > 65535 Then
            DezValue = 65535
        End If

        If DezValue < 0 Then
            DezValue = 0
        End If

        If SwitchMSB Then
            DezValue = DezValue + CLng(&H8000)
        End If

        Dim HexValue As String = Hex(DezValue)

        HexValue = "0000" & HexValue
        HexValue = Right(HexValue, 4)

        If ByteNumber = 1 Then
            Return CByte(HexToDez(Right(HexValue, 2)))
        ElseIf ByteNumber = 2 Then
            Return CByte(HexToDez(Left(HexValue, 2)))
        Else
            Return Nothing
        End If

    End Function

    Public Shared Function HexStringToByteArray(ByVal aHex As String) As Byte()
        If String.IsNullOrEmpty(aHex) Then Return (New Byte() {})
        Dim l = aHex.Length
        If l Mod 2 <> 0 Then Throw New Exception("Hex string cannot have an odd number of digits.")
        Dim hexCharArray = aHex.ToCharArray
        Dim aBytes((l >> 1) - 1) As Byte
        For i = 0 To aBytes.Length - 1
            Dim j = i << 1
            Dim lsb As Integer = AscW(hexCharArray(j))
            Dim msb As Integer = AscW(hexCharArray(j + 1))
            ' Character codes below 58 are digits (minus 48), below 97 upper-case letters (minus
            ' 55), otherwise lower-case (minus 87). So "1f" gives 1*16 + 15 = 31.
            lsb -= IIf(lsb < 58, 48, IIf(lsb < 97, 55, 87))
            msb -= IIf(msb < 58, 48, IIf(msb < 97, 55, 87))
            lsb = lsb << 4
            aBytes(i) = lsb + msb
        Next i
        Return aBytes
    End Function

    Public Shared Function HexStringToByteArray2(aHex As String) As Byte()
        ' Takes every even index and parses the two characters there with base 16, giving the same
        ' bytes as HexStringToByteArray for valid input.
        Return Enumerable.Range(0, aHex.Length).Where(Function(x) x Mod 2 = 0).Select(Function(x) Convert.ToByte(aHex.Substring(x, 2), 16)).ToArray()
    End Function

    Public Shared Function ToBase64String(Value As Byte()) As String
        Return Convert.ToBase64String(Value)
    End Function

    Public Shared Function FromBase64String(Value As String) As Byte()
        Return Convert.FromBase64String(Value)
    End Function

End Class
End Namespace
