' Writes the non-deleted rows of m_DiveTable to m_ExportFile on a BackgroundWorker, as
' pipe-delimited segments that each end with a carriage return. Export only starts the worker.
' DoWork writes the FSH, ZRH and ZAR file segments once, then for each dive a ZDH header, a ZDP
' profile block and a ZDT trailer. That order matters because CreateZDH stores StartDate and
' CreateZDT derives EndDate from it, while DiveZ numbers the dives for both. Worker progress and
' completion become ExportProgress, ExportError and ExportComplete, and OpenFile runs only after a
' run without error.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Data
Imports Alrevo.Converter


Namespace Alrevo.Export
Public Class DAN
    Inherits ExportBase

#Region "DAN Properties"
    ''' <summary>
    ''' First component of the FSH sending-application field, followed by the last six characters of
    ''' MyUniversalID.
    ''' </summary>
    Private MyNamespaceID As String = "DLGw01"
    ''' <summary>
    ''' Stays empty until CreateMyUniversalID fills it with 32 uppercase hex characters; DoWork
    ''' computes it on first use and later runs reuse it.
    ''' </summary>
    Private MyUniversalID As String = ""
    ''' <summary>
    ''' Zero-based index of the dive being written. It is reset to -1 each run and written as DiveZ
    ''' + 1, so the first exported dive is 1 even when earlier rows are deleted.
    ''' </summary>
    Private DiveZ As Integer
    ''' <summary>
    ''' Set by CreateZDH for the current row and read by CreateZDT, so the two must run in that
    ''' order for the same row.
    ''' </summary>
    Private StartDate As Date
    Private EndDate As Date

    Private m_DanFormat As FileFormat
    <Browsable(False)>
    Public Property DanFormat As FileFormat
        Get
            Return m_DanFormat
        End Get
        Set(value As FileFormat)
            m_DanFormat = value
        End Set
    End Property

    Private m_FSH_R_FileSendingApp As String
    <Browsable(False)>
    Public ReadOnly Property FSH_R_FileSendingApp As String
        Get
            Return m_FSH_R_FileSendingApp
        End Get
    End Property

    Private m_DanComputer As String
    <Browsable(False)>
    Public Property DanComputer As String
        Get
            Return m_DanComputer
        End Get
        Set(value As String)
            m_DanComputer = value
        End Set
    End Property

    Private m_DanComputerSerial As String
    <Browsable(False)>
    Public Property DanComputerSerial As String
        Get
            Return m_DanComputerSerial
        End Get
        Set(value As String)
            m_DanComputerSerial = value
        End Set
    End Property

    Private m_DanAppReserved As String
    <Browsable(False)>
    Public Property DanAppReserved As String
        Get
            Return m_DanAppReserved
        End Get
        Set(value As String)
            m_DanAppReserved = value
        End Set
    End Property


    Private m_ZPD_O_ExternalID As String
    <Browsable(False)>
    Public Property ZPD_O_ExternalID As String
        Get
            Return m_ZPD_O_ExternalID
        End Get
        Set(value As String)
            m_ZPD_O_ExternalID = value
        End Set
    End Property

    Private m_ZPD_R_InternalID As String
    <Browsable(False)>
    Public Property ZPD_R_InternalID As String
        Get
            Return m_ZPD_R_InternalID
        End Get
        Set(value As String)
            m_ZPD_R_InternalID = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' CreateFSH distinguishes only Level3, writing ZXL for it and ZXU for Level1 and Level2.
    ''' </summary>
    Public Enum FileFormat
        Level1
        Level2
        Level3
    End Enum

#End Region

#Region " --------------------------------- Background Worker --------------------------------- "
    Private WithEvents BWorker As New BackgroundWorker
#End Region

#Region "Methods"

    Public Overrides Sub Export()
        BWorker.WorkerReportsProgress = True
        ' While a previous run is busy the call does nothing, instead of letting RunWorkerAsync
        ' throw.
        If Not BWorker.IsBusy = True Then BWorker.RunWorkerAsync()
    End Sub

    Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BWorker.DoWork
        Dim sw As StreamWriter
        Dim DRow As DataRow
        Dim DiveCount As Integer
        Dim CurrDive As Integer
        Dim CountTotal As Integer

        ' Select() with no arguments returns only current rows, so deleted rows are left out and
        ' CountTotal matches the dives written: 10 rows with 2 deleted give 8.
        CountTotal = m_DiveTable.Select().Length
        CurrDive = 0

        ' Created before the Try, so if this fails, Finally is not reached and the exception
        ' arrives in RunWorkerCompleted as e.Error.
        sw = New IO.StreamWriter(m_ExportFile, False, System.Text.Encoding.Default)
        Try

        DiveZ = -1

        If MyUniversalID = "" Then CreateMyUniversalID()

        sw.Write(CreateFSH())
        sw.Write(CreateZRH())
        sw.Write(CreateZAR())

        For DiveCount = 0 To m_DiveTable.Rows.Count - 1
            DRow = m_DiveTable.Rows(DiveCount)
            ' Deleted rows advance neither DiveZ nor CurrDive.
            If DRow.RowState <> DataRowState.Deleted Then
                DiveZ += 1
                CurrDive += 1
                sw.Write(CreateZDH(DRow))
                sw.Write(CreateZDP(DRow))
                sw.Write(CreateZDT(DRow))

                ' With 8 dives, dive 3 gives CInt(37.5) = 38, because CInt rounds halves to even.
                BWorker.ReportProgress(CInt(CurrDive / CountTotal * 100), Common.lngDLL.LoadText(12036) & " " & CurrDive.ToString & "/" & CountTotal.ToString)

            End If
        Next

        Finally
            ' Closes the file even when a segment builder throws; that exception then reaches
            ' RunWorkerCompleted through e.Error.
            sw.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Raised on the thread that started the worker when that thread has a synchronization context,
    ''' such as a UI thread; UserState carries the progress text.
    ''' </summary>
    Private Sub BWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        If e.ProgressPercentage <= 100 Then
            RaiseEvent ExportProgress(e.ProgressPercentage, e.UserState.ToString)
        End If
    End Sub

    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' On error neither ExportComplete nor OpenFile runs.
        If e.Error IsNot Nothing Then
            RaiseEvent ExportError(e.Error.Message)
            Return
        End If
        RaiseEvent ExportComplete()
        OpenFile()
    End Sub

    ''' <summary>
    ''' Hashes the ASCII bytes of UserID, or of the machine name when none is given, and stores the
    ''' digest as two uppercase hex digits per byte, so byte 10 becomes 0A. ASCII encoding turns any
    ''' non-ASCII character into '?' before hashing.
    ''' </summary>
    Public Sub CreateMyUniversalID(Optional UserID As String = "")
        Dim MD5 As New Security.Cryptography.MD5CryptoServiceProvider
        Dim XCompName As String
        Dim ComputerNameBytes As Byte()
        Dim ComputerNameHash As Byte()

        If UserID = "" Then
            XCompName = My.Computer.Name
        Else
            XCompName = UserID
        End If

        ComputerNameBytes = System.Text.Encoding.ASCII.GetBytes(XCompName)
        ComputerNameHash = MD5.ComputeHash(ComputerNameBytes)
        MyUniversalID = ""
        For Each BB As Byte In ComputerNameHash
            MyUniversalID += BB.ToString("X2")
        Next

    End Sub
    Private Function CreateFSH() As String
        Dim SB As New System.Text.StringBuilder

        ' Every segment starts with its three-letter tag; FSH and ZRH carry the same literal
        ' second field.
        SB.Append("FSH|^~\&{}|")
        SB.Append(MyNamespaceID & "^" & Right(MyUniversalID, 6) & "^C").Append("|")
        If m_DanFormat = FileFormat.Level3 Then
            SB.Append("ZXL").Append("|")
        Else
            SB.Append("ZXU").Append("|")
        End If
        ' The zzz specifier appends the local UTC offset with a colon, such as +01:00, after the
        ' 14 local time digits.
        SB.Append(Now.ToString("yyyyMMddHHmmsszzz")).Append("|")
        ' Segments end with a bare carriage return, not CR LF.
        SB.Append(vbCr)

        Return SB.ToString
    End Function

    Private Function CreateZRH() As String
        Dim SB As New System.Text.StringBuilder

        SB.Append("ZRH|^~\&{}|")
        ' Computer name and serial are written as set; the remaining fields are fixed literals.
        SB.Append(m_DanComputer).Append("|")
        SB.Append(m_DanComputerSerial).Append("|")
        SB.Append("MFWG").Append("|")
        SB.Append("ThM").Append("|")
        SB.Append("C").Append("|")
        SB.Append("bar").Append("|")
        SB.Append("L").Append("|")
        SB.Append(vbCr)

        Return SB.ToString

    End Function

    Private Function CreateZAR() As String
        Dim SB As New System.Text.StringBuilder

        ' DanAppReserved is written unchanged between the braces.
        SB.Append("ZAR{")
        SB.Append(m_DanAppReserved)
        SB.Append("}")
        SB.Append(vbCr)

        Return SB.ToString

    End Function

    Private Function CreateZDH(DRow As DataRow) As String
        Dim SB As New System.Text.StringBuilder
        Dim DivedateDB As Date
        Dim EntrytimeDB As Date

        SB.Append("ZDH|")
        ' 1-based dive sequence number, repeated in the matching ZDT.
        SB.Append(DiveZ + 1).Append("|")
        SB.Append(DRow("Number").ToString).Append("|")
        SB.Append("I|")
        ' CreateZDP multiplies the same value by the sample index and divides by 60.
        SB.Append("Q").Append(Format.ToNormalString(DRow("ProfileInt"))).Append("S|")
        ' Date must be formatted YYYYMMDDhhmmss
        If IsDate(Format.ToNothingOrDate(DRow("Entrytime"))) Then
            ' Date part comes from Divedate and time part from Entrytime, so an Entrytime of
            ' 10:15:30 ends the stamp in 101530.
            DivedateDB = CDate(DRow("Divedate"))
            EntrytimeDB = CDate(DRow("Entrytime"))
            StartDate = New Date(DivedateDB.Year,
                                 DivedateDB.Month,
                                 DivedateDB.Day,
                                 EntrytimeDB.Hour,
                                 EntrytimeDB.Minute,
                                 EntrytimeDB.Second)

        Else
            DivedateDB = CDate(DRow("Divedate"))
            ' Without an entry time the dive starts at midnight of Divedate, and ZDT's end time is
            ' counted from 00:00.
            StartDate = New Date(DivedateDB.Year,
                                 DivedateDB.Month,
                                 DivedateDB.Day)
        End If
        SB.Append(StartDate.ToString("yyyyMMddHHmmss")).Append("|")
        ' CommaToPeriod keeps a period as the decimal mark whatever the current culture.
        SB.Append(Format.CommaToPeriod(Format.ToNumericString(DRow("Airtemp")))).Append("|")
        ' Tank size comes from Tanksize and DblTank combined by Logbook.Tank.GetTanksize.
        SB.Append(Format.CommaToPeriod(Format.ToNumericString(Logbook.Tank.GetTanksize(DRow("Tanksize"), DRow("DblTank"))))).Append("|")
        SB.Append("FO2||")
        SB.Append("").Append("|")
        SB.Append(vbCr)

        Return SB.ToString

    End Function

    Private Function CreateZDP(DRow As DataRow) As String
        Dim RC As String
        Dim SB As New System.Text.StringBuilder
        Dim MyProfileInt As Integer
        Dim TimeStamp As Long = 1
        Dim MyProfile As String
        Dim MyProfile2 As String
        Dim BlockLen As Integer = 12
        Dim BlockLen2 As Integer = 11
        Dim GrabCount As Long
        Dim GrabCount2 As Long
        Dim GrabStr() As String
        Dim GrabStr2() As String
        Dim GrabCounter As Long
        Dim GrabTemp As Single
        Dim nfi As System.Globalization.NumberFormatInfo
        ' en-US format with an explicit period, so ToString(nfi) never writes a comma decimal.
        nfi = New System.Globalization.CultureInfo("en-US", False).NumberFormat
        nfi.NumberDecimalSeparator = "."

        MyProfileInt = Format.ToNumericInt(DRow("ProfileInt"))
        MyProfile = Format.ToNormalString(DRow("Profile"))
        MyProfile2 = Format.ToNormalString(DRow("Profile2"))


        ' Without an interval or profile text, no ZDP block is written at all.
        If MyProfileInt = 0 Or MyProfile = "" Then
            RC = ""
        Else
            ' Profile is cut into 12-character samples, so 36 characters give 3 samples. The
            ' Double-to-Long conversion rounds halves to even.
            GrabCount = CType(Len(MyProfile) / BlockLen, Long)
            GrabCount2 = CType(Len(MyProfile2) / BlockLen2, Long)
            ReDim GrabStr(GrabCount - 1)
            ReDim GrabStr2(GrabCount2 - 1)

            SB.Append("ZDP{").Append(vbCr)

            For GrabCounter = 0 To GrabCount - 1
                GrabStr(GrabCounter) = Mid(MyProfile, TimeStamp, BlockLen)
                ' The sample's first five characters divided by 100, so "01250" gives 12.5.
                GrabTemp = CSng(Math.Round(CType(Mid(GrabStr(GrabCounter), 1, 5), Double) / 100, 2))

                SB.Append("|")
                ' Sample index times the interval over 60, rounded to 2 places: index 2 with 20
                ' gives 0.67.
                SB.Append((Math.Round((GrabCounter * MyProfileInt) / 60, 2)).ToString(nfi)).Append("|")
                SB.Append(GrabTemp.ToString(nfi)).Append("|")
                ' Only the first sample row carries 1 in this field.
                If GrabCounter = 0 Then
                    SB.Append("1|")
                Else
                    SB.Append("|")
                End If
                SB.Append("|")

                ' Characters 8 and 9 of a sample are flags; a "1" in either writes T in its field.
                If (Mid(GrabStr(GrabCounter), 8, 1) = "1") Then _
                    SB.Append("T|") Else SB.Append("|")
                If (Mid(GrabStr(GrabCounter), 9, 1) = "1") Then _
                    SB.Append("T|") Else SB.Append("|")

                SB.Append(vbCr)

                ' 1-based start of the next sample for Mid, so after sample 0 it is 13.
                TimeStamp = (GrabCounter + 1) * BlockLen + 1
            Next

            SB.Append("ZDP}").Append(vbCr)

            RC = SB.ToString

        End If

        Return RC
    End Function

    Private Function CreateZDT(DRow As DataRow) As String
        Dim SB As New System.Text.StringBuilder

        SB.Append("ZDT|")
        SB.Append(DiveZ + 1).Append("|")
        SB.Append(DRow("Number").ToString).Append("|")
        SB.Append(Format.CommaToPeriod(Format.ToNumericDbl(DRow("Depth")))).Append("|")
        ' StartDate from the preceding CreateZDH plus Divetime in minutes: 10:15:00 plus 45.5
        ' gives 11:00:30.
        EndDate = StartDate.AddMinutes(Format.ToNumericDbl(DRow("Divetime")))
        SB.Append(EndDate.ToString("yyyyMMddHHmmss")).Append("|")
        SB.Append(Format.CommaToPeriod(Format.ToNumericString(DRow("Watertemp")))).Append("|")
        SB.Append("|")
        SB.Append(vbCr)

        Return SB.ToString

    End Function

#End Region

#Region "Events"
    ''' <summary>
    ''' Shadows hides the base-class events, so only handlers attached through a DAN-typed reference
    ''' receive these.
    ''' </summary>
    Public Shadows Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
    Public Shadows Event ExportComplete()
    Public Shadows Event ExportError(ByVal Message As String)

#End Region

#Region "Public Constants"
    ''' <summary>
    ''' The filter lists only .zxu, though Level3 files carry the ZXL tag.
    ''' </summary>
    Public Const SaveFileFilter As String = "DAN DL7 Level 1 (*.zxu)|*.zxu"

#End Region



End Class
End Namespace
