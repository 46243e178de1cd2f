' Computes configurable 16-bit CRCs over byte arrays and ASCII strings. Setting CRCMode loads a
' preset (initial value, polynomial, final XOR, reflection flags) and rebuilds the 256-entry
' lookup table. Setting Polynom also rebuilds the table, while the other properties only take
' effect on the next CRC call. CRC runs a table-driven, MSB-first update entirely in Short, using
' masks and manual carry bits to emulate unsigned shifts without overflow, and Reflect mirrors
' bits for the reflected variants.
Namespace Alrevo.Tools
Public Class CRC16
    Private CRCTbl As Short() = New Short(255) {}
    Private Poly, Init, Final As Short
    Private bIndirect, bReverseData, bReverseCRC As Boolean
    Private Mode As CRC16MODES

    ' CRC Algo. Enum
    Enum CRC16MODES
        CRC_CCITT = 1
        CRC_16 = 2
        ''' <summary>
        ''' CRC_ARC has the same value as CRC_16, so both names select the same preset branch below.
        ''' </summary>
        CRC_ARC = 2
        CRC_XMODEM = 3
    End Enum

    Public Property CRCMode As CRC16MODES
        Get
            Return Mode
        End Get
        Set
            ' Setting a mode rebuilds the table for its polynomial; the constructor and the Polynom
            ' setter also build it.
            Mode = value
            Select Case value
                Case CRC16MODES.CRC_CCITT 'CRC_CCITT
                    Init = &HFFFFS
                    Poly = &H1021S
                    Final = 0
                    bReverseData = False
                    bReverseCRC = False
                    ' With bIndirect set, CRC first pushes the initial value through 16
                    ' shift-and-XOR steps before any data is processed.
                    bIndirect = True
                    Exit Select
                Case CRC16MODES.CRC_XMODEM 'CRC_16-XModem
                    Init = 0
                    Poly = &H1021S
                    Final = 0
                    bReverseData = False
                    bReverseCRC = False
                    bIndirect = True
                    Exit Select
                Case CRC16MODES.CRC_16 'CRC_16 / CRC_16-ARC
                    Init = 0
                    Poly = &H8005S
                    Final = 0
                    bReverseData = True
                    bReverseCRC = True
                    bIndirect = True
                    Exit Select
            End Select
            ClacCRCTable(Poly)
        End Set
    End Property

    Public Property Polynom As Short
        Get
            Return Poly
        End Get
        Set
            Poly = value
            ClacCRCTable(Poly)
        End Set
    End Property

    Public Property IndirectInit As Boolean
        Get
            Return bIndirect
        End Get
        Set
            bIndirect = value
        End Set
    End Property

    Public Property InitValue As Short
        Get
            Return Init
        End Get
        Set
            Init = value
        End Set
    End Property

    Public Property FinalValue As Short
        Get
            Return Final
        End Get
        Set
            Final = value
        End Set
    End Property

    Public Property ReverseData As Boolean
        Get
            Return bReverseData
        End Get
        Set
            bReverseData = value
        End Set
    End Property

    Public Property ReverseCRC As Boolean
        Get
            Return bReverseCRC
        End Get
        Set
            bReverseCRC = value
        End Set
    End Property

    Sub New()
        CRCMode = CRC16MODES.CRC_CCITT
        ClacCRCTable(Poly)
    End Sub

    ''' <summary>
    ''' Both bounds are inclusive. An EndByte of 0 means "to the last element", and because the
    ''' parameter is ByRef the caller's variable receives UBound. An empty array gives UBound -1, so
    ''' no byte is processed and only the Init handling and Final apply.
    ''' </summary>
    Public Function CRC(ByRef bData As Byte(), Optional ByRef StartByte As Integer = 0, Optional ByRef EndByte As Integer = 0) As Short
        Dim tmp As Short
        Dim n As Integer
        If EndByte = 0 Then
            EndByte = UBound(bData)
        End If
        Dim shortTemp As Short = Init
        If bIndirect Then
            ' Shifts the register left 16 times, XORing the polynomial whenever the bit shifted
            ' out was set; for example, an Init of 0 stays 0 because no bit is ever set.
            For n = 0 To 15
                ' Masking to 14 bits before doubling, then copying bit 14 into bit 15, performs a
                ' 16-bit left shift without overflowing Short.
                tmp = shortTemp And &H3FFF%
                tmp = CShort(tmp * 2)
                If (shortTemp And &H4000%) <> 0 Then
                    tmp = tmp Or &H8000S
                End If
                If (shortTemp And &H8000%) <> 0 Then
                    shortTemp = tmp Xor Poly
                Else
                    shortTemp = tmp
                End If
            Next
        End If
        Dim chrAcc As Short = shortTemp
        For n = StartByte To EndByte
            ' chrTemp is the register shifted left 8 (low byte moved up). chrTemp2 is the register
            ' shifted right 8 (high byte moved down, with bit 15 restored as bit 7).
            Dim chrTemp As Short = chrAcc And &H7F%
            chrTemp = CShort(chrTemp * 256)
            If (chrAcc And &H80%) <> 0 Then
                chrTemp = chrTemp Or &H8000S
            End If
            Dim chrTemp2 As Short = (chrAcc And &H7FFE%) \ 256
            If (chrAcc And &H8000%) <> 0 Then
                chrTemp2 = chrTemp2 Or 128
            End If
            Dim tmpShortData As Short
            If bReverseData Then
                ' Reflected variants mirror each input byte first, for example &H01 becomes &H80,
                ' so the MSB-first table can serve an LSB-first algorithm.
                tmpShortData = Reflect(bData(n), 8)
            Else
                tmpShortData = bData(n)
            End If
            ' This is the MSB-first step: the new register is (register << 8) XOR table[(register
            ' >> 8) XOR byte].
            chrAcc = CShort((chrTemp And (Not &HFF%)) Xor CRCTbl(chrTemp2 Xor tmpShortData))
        Next
        If bReverseCRC Then
            chrAcc = Reflect(chrAcc, 16)
        End If
        ' The final XOR is applied after any reflection of the result.
        chrAcc = chrAcc Xor Final
        Return chrAcc
    End Function

    Public Function CRC_Str(StrData As [String]) As Short
        Dim CtrlCRC As Short
        Dim objChr2Byte As New System.Text.ASCIIEncoding()
        Dim bByteArr As Byte() = objChr2Byte.GetBytes(StrData)
        CtrlCRC = CRC(bByteArr, 0, 0)
        Return CtrlCRC
    End Function

    ''' <summary>
    ''' Entry i is i placed in the high byte and then shifted left eight times, XORing the
    ''' polynomial whenever the top bit was set. Each entry is therefore the register change caused
    ''' by that top byte. The polynomial is read through Polynom.
    ''' </summary>
    Private Sub ClacCRCTable(p As Short)
        Poly = Me.Polynom
        Dim bTmp1 As Short = 0
        Do Until bTmp1 > 255
            Dim tmp As Short
            If (bTmp1 And &H80%) <> 0 Then
                tmp = CShort((bTmp1 And &H7F%) * 256) Or &H8000S
            Else
                tmp = CShort((bTmp1 And &H7F%) * 256)
            End If
            For bTmp2 As Byte = 1 To 8
                If (tmp And &H8000%) <> 0 Then
                    If (tmp And &H4000%) <> 0 Then
                        tmp = (tmp And &H3FFF%) * 2 Or &H8000S
                    Else
                        tmp = (tmp And &H3FFF%) * 2
                    End If
                    tmp = tmp Xor Me.Polynom
                ElseIf (tmp And &H4000%) <> 0 Then
                    tmp = (tmp And &H3FFF%) * 2 Or &H8000S
                Else
                    tmp = (tmp And &H3FFF%) * 2
                End If
            Next
            CRCTbl(bTmp1) = tmp
            ' The counter is Short so it can reach 256 and end the loop; a Byte counter would wrap
            ' to 0.
            bTmp1 += 1S
        Loop
    End Sub

    ''' <summary>
    ''' bLsb walks down from the top bit of the bReflect-bit field while bMsb walks up from bit 0,
    ''' copying each set bit to its mirrored position. For example, Reflect(&amp;H01, 8) gives
    ''' &amp;H80, and bits above the field are dropped.
    ''' </summary>
    Private Function Reflect(rIn As Short, Optional bReflect As Short = 16) As Short
        Dim rOut As Short
        Dim bMsb As Short = 1
        Dim bIdx, bLsb, tmp As Short
        Dim bTop As Short
        If bReflect >= 16 Then
            ' For 16 bits the top bit is the sign bit, so Short.MinValue (&H8000) stands in for
            ' 2^15, which does not fit in Short.
            bTop = Short.MinValue
        Else
            bTop = CShort(Math.Pow(2, bReflect - 1))
        End If
        bLsb = bTop
        For bIdx = 0 To bReflect - 1S
            If (rIn And bLsb) <> 0 Then
                rOut = rOut Or bMsb
            End If
            ' Halving and then clearing bTop stops the sign bit from spreading; for example,
            ' &H8000 halves to &HC000 and the mask leaves &H4000.
            bLsb = CShort(CLng(bLsb / 2) And Not bTop)
            tmp = (bMsb And &H3FFF%) * 2
            If (bMsb And &H4000%) <> 0 Then
                bMsb = tmp Or &H8000S
            Else
                bMsb = tmp
            End If
        Next
        Return rOut
    End Function
End Class
End Namespace
