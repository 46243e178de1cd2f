' Converts numbers between binary, hexadecimal and decimal text forms, and converts measurements
' between metric and imperial units. BinToDez relies on BinToHex, which pads the bit string into
' four-bit groups and maps each group to a hex digit, then parses the result with Val. The other
' conversions stand alone and keep no state. Each takes its input as parameters and returns a new
' value.
Namespace Alrevo
Public Class Calculations

#Region "Public Types"
    ''' <summary>
    ''' Each value names a direction, and the members come in pairs that undo each other. impConv
    ''' returns its input unchanged for any value outside 0 to 9.
    ''' </summary>
    Public Enum impConvert
        MeterToFeet = 0
        FeetToMeter = 1
        BarToPsi = 2
        PsiToBar = 3
        KgToLbs = 4
        LbsToKg = 5
        CelsiusToFahrenh = 6
        FahrenhToCelsius = 7
        LiterToCuft = 8
        CuftToLiter = 9
    End Enum
#End Region

#Region "Public Shared Functions"

    Public Shared Function DezToBin(ByVal Dez As Integer) As String
        Dim tmp As String
        Dim i As Integer
        tmp = ""
        ' When this check fires, the function exits without assigning a result, so it returns
        ' Nothing.
        If Dez >= 2 ^ 32 Then
            MsgBox("Number is greater than 32 Bit")
            Exit Function
        End If
        ' The loop tests bit i against the highest power of two that is not larger than Dez. For
        ' Dez = 0 it still runs once, giving "0". For Dez = 5 it builds "101".
        Do
            If (Dez And 2 ^ i) Then
                tmp = "1" & tmp
            Else
                tmp = "0" & tmp
            End If
            i = i + 1
        Loop Until 2 ^ i > Dez
        ' Zero-padding then Right(…, 8) gives exactly eight characters. "101" becomes "00000101",
        ' and values above 255 keep only their low eight bits.
        tmp = "00000000" & tmp
        DezToBin = Right(tmp, 8)
    End Function

    Public Shared Function BinToHex(ByVal getNumber As String) As String
        Dim tmp As String
        Dim tmpInt As String
        Dim i As Integer
        Dim stellen As Integer

        tmp = ""

        stellen = Len(getNumber)
        ' The width is rounded up to the next multiple of four that is strictly greater, so a
        ' length of 8 becomes 12. The output then always starts with at least one leading "0"
        ' digit.
        stellen = Int(stellen / 4 + 1) * 4

        getNumber = Right(StrDup(stellen, "0") & getNumber, stellen)

        For i = 1 To stellen Step 4
            tmpInt = Mid(getNumber, i, 4)
            If tmpInt = "0000" Then
                tmpInt = "0"
            ElseIf tmpInt = "0001" Then
                tmpInt = "1"
            ElseIf tmpInt = "0010" Then
                tmpInt = "2"
            ElseIf tmpInt = "0011" Then
                tmpInt = "3"
            ElseIf tmpInt = "0100" Then
                tmpInt = "4"
            ElseIf tmpInt = "0101" Then
                tmpInt = "5"
            ElseIf tmpInt = "0110" Then
                tmpInt = "6"
            ElseIf tmpInt = "0111" Then
                tmpInt = "7"
            ElseIf tmpInt = "1000" Then
                tmpInt = "8"
            ElseIf tmpInt = "1001" Then
                tmpInt = "9"
            ElseIf tmpInt = "1010" Then
                tmpInt = "A"
            ElseIf tmpInt = "1011" Then
                tmpInt = "B"
            ElseIf tmpInt = "1100" Then
                tmpInt = "C"
            ElseIf tmpInt = "1101" Then
                tmpInt = "D"
            ElseIf tmpInt = "1110" Then
                tmpInt = "E"
            ElseIf tmpInt = "1111" Then
                tmpInt = "F"
            Else

                ' A group containing anything other than 0 and 1 contributes no digit.
                tmpInt = ""

            End If
            tmp = tmp & tmpInt
        Next i

        BinToHex = tmp
    End Function

    Public Shared Function BinToDez(ByVal getNumber As String, Optional ByVal Vorz As Boolean = True) As Long
        Dim tmp As Single, Dez As String
        Dim i As Integer
        Dez = ""

        ' A leading "0", or Vorz = False, reads the string as unsigned. Otherwise it is treated as
        ' two's complement: the bits are inverted, the inverted value is read, and the sign is
        ' applied.
        If Left(getNumber, 1) = "0" Or Vorz = False Then
            BinToDez = CDbl(Val("&H" & BinToHex(getNumber)))
        Else
            For i = 1 To Len(getNumber)
                If Mid(getNumber, i, 1) = "1" Then
                    Dez = Dez + "0"
                Else
                    Dez = Dez + "1"
                End If
            Next i
            ' The inverted string starts with "0", so this recursive call always takes the
            ' unsigned branch. For example, "11111011" inverts to "00000100", which is 4, and the
            ' result is -(4 + 1) = -5.
            tmp = BinToDez(Dez)
            ' The sign step works on the full width of the string.
            BinToDez = -(tmp + 1)
        End If

    End Function

    '--------------------------------------------------
    ' converts hex to dec
    '
    ' Parameters:
    '   HexValue - hexadecimal value
    '
    ' Return:
    '   decimal value
    '--------------------------------------------------
    Public Shared Function HexToDez(ByVal HexValue As String) As Long

        ' If parsing raises an error, execution resumes and the function returns its default of 0.
        On Error Resume Next
        ' Accepts "0x"-prefixed, "&H"-prefixed or bare hex digits, and normalises each form to the
        ' "&H" syntax that Val understands.
        If UCase(Left(HexValue, 2)) = "0X" Then
            HexToDez = Val("&H" & Mid(HexValue, 3))
        ElseIf UCase(Left(HexValue, 2)) = "&H" Then
            HexToDez = Val(HexValue)
        Else
            HexToDez = Val("&H" & HexValue)
        End If

    End Function

    '--------------------------------------------------
    ' converts byte to hex value
    '
    ' Parameters:
    '   ByteWert - byte value
    '
    ' Return:
    '   hex value
    '--------------------------------------------------
    Public Shared Function GetHex(ByVal ByteWert As Byte) As String

        GetHex = Hex(ByteWert)

        ' Single-digit results get a leading zero, so 10 gives "0A" and every byte gives two
        ' characters.
        If Len(GetHex) = 1 Then GetHex = "0" & GetHex

    End Function

    '--------------------------------------------------
    ' converts metric/imperial units
    '
    ' Parameters:
    '   impWert  - value to convert
    '   impType  - conversion type
    '   impStellen - decimal places
    '
    ' Return:
    '   converted value
    '--------------------------------------------------
    Public Shared Function impConv(ByVal impWert As Double, ByVal impType As impConvert, ByVal impStellen As Integer) As Double

        Try
            ' Each branch rounds to impStellen decimal places. For example, CelsiusToFahrenh of
            ' 100 gives 100 * 1.8 + 32 = 212, and FahrenhToCelsius of 212 gives 180 * 5/9 = 100.
            Select Case impType
                Case impConvert.MeterToFeet
                    impConv = Math.Round((impWert * 3.2808399), impStellen)
                Case impConvert.FeetToMeter
                    impConv = Math.Round((impWert * 0.3048), impStellen)
                Case impConvert.BarToPsi
                    impConv = Math.Round((impWert * 14.503774), impStellen)
                Case impConvert.PsiToBar
                    impConv = Math.Round((impWert * 0.068947573), impStellen)
                Case impConvert.KgToLbs
                    impConv = Math.Round((impWert * 2.2046226), impStellen)
                Case impConvert.LbsToKg
                    impConv = Math.Round((impWert * 0.45359237), impStellen)
                Case impConvert.CelsiusToFahrenh
                    impConv = Math.Round((impWert * 1.8 + 32), impStellen)
                Case impConvert.FahrenhToCelsius
                    impConv = Math.Round(((impWert - 32) * (5 / 9)), impStellen)
                Case impConvert.LiterToCuft
                    impConv = Math.Round((impWert * 7), impStellen)
                Case impConvert.CuftToLiter
                    impConv = Math.Round((impWert / 7), impStellen)
                Case Else
                    impConv = impWert
            End Select
        Catch
            impConv = impWert
        End Try

    End Function

#End Region

#Region "Public Class Variables"

    ''' <summary>
    ''' These per-instance flags are separate from the shared functions, which take the direction as
    ''' an impConvert argument and do not read them.
    ''' </summary>
    Public UnitFeet As Boolean
    Public UnitPsi As Boolean
    Public UnitLbs As Boolean
    Public UnitFahrenh As Boolean
    Public UnitCuft As Boolean

#End Region

End Class

End Namespace
