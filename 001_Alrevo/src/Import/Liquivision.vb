' Reads dive logs from Liquivision binary .lvd files and from .csv exports and turns them into
' Logbook dives. It first lists the dives for a preview, then imports either the whole list or the
' selected entries. CreatePreview and Import pick the path by file extension: the .lvd path parses
' one file record by record, and the .csv path treats each file as one dive. The binary preview
' and the binary import walk the same record layout and skip the same byte counts, and the import
' reads the log version the preview stored, so the preview runs first. Each dive's samples pass
' through a ProfileBuilder, results go to the dive list, the dive table or both, and progress and
' errors are reported through the two events.
Imports System.IO
Imports Alrevo.Converter

Namespace Alrevo.Import

    ''' <summary>
    ''' CreatePreview fills m_PreviewList with one entry per record or file, in order. Import
    ''' matches that entry index against m_PreviewListSel to decide what to import.
    ''' </summary>
    Public Class Liquivision
        Inherits ImportBase

        ''' <summary>
        ''' One tank-pressure note (event code 15 in a v3.0 record). It keeps the gas mix and tank
        ''' number that were current when it was read, so ImportLVD can sort notes into per-tank
        ''' lists and sample them against the temperature series.
        ''' </summary>
        Private Class TankPoint
            Private m_Time As Integer
            Private m_TankID As Integer
            Private m_Pressure As Single
            Private m_PSR As Integer
            Private m_ST As Integer

            ''' <summary>
            ''' Note time. ImportLVD compares it with the sample index times Interval to choose the
            ''' note used for each profile point.
            ''' </summary>
            Public Property Time As Integer
                Get
                    Return m_Time
                End Get
                Set(value As Integer)
                    m_Time = value
                End Set
            End Property

            ''' <summary>
            ''' Tank number written in the note itself. A tank list accepts a note only when it is
            ''' empty or its last note has this same TankID.
            ''' </summary>
            Public Property TankID As Integer
                Get
                    Return m_TankID
                End Get
                Set(value As Integer)
                    m_TankID = value
                End Set
            End Property

            ''' <summary>
            ''' Pressure read as a 16-bit value and divided by 100, so a stored 20750 becomes 207.5.
            ''' </summary>
            Public Property Pressure As Single
                Get
                    Return m_Pressure
                End Get
                Set(value As Single)
                    m_Pressure = value
                End Set
            End Property

            Public Property PSR As Integer
                Get
                    Return m_PSR
                End Get
                Set(value As Integer)
                    m_PSR = value
                End Set
            End Property

            Public Property ST As Integer
                Get
                    Return m_ST
                End Get
                Set(value As Integer)
                    m_ST = value
                End Set
            End Property

            ''' <summary>
            ''' O2, He and TankID2 are assigned after construction from the last gas-switch event
            ''' read before this note. They stay 0 when no switch came first.
            ''' </summary>
            Public Property O2 As Single
            Public Property He As Single
            Public Property TankID2 As Integer

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Sets only the five values read from the note. O2, He and TankID2 keep their default
            ''' 0 until ImportLVD assigns them.
            ''' </summary>
            Public Sub New(pTime As Integer, pTankID As Integer, pPressure As Single, pPSR As Integer, pST As Integer)
                m_Time = pTime
                m_TankID = pTankID
                m_Pressure = pPressure
                m_PSR = pPSR
                m_ST = pST
            End Sub
        End Class

#Region "Enums"

        Public Enum eComputer As Integer
            Xen = 0
            Xeo = 1
            Lynx = 2
            Kaon = 3
        End Enum

        Private Enum eDiveMode As Integer
            DIVE_MODE_DECO = 0
            DIVE_MODE_GAUGE = 1
            DIVE_MODE_COUNT = 2
        End Enum

        Private Enum eLogDataPointType As Integer
            LOG_DATA_POINT_TYPE_NORMAL = 0
            LOG_DATA_POINT_TYPE_BOOKMARK = 1
            LOG_DATA_POINT_TYPE_DEPTH_ALARM = 2
            LOG_DATA_POINT_TYPE_TIME_ALARM = 3
            LOG_DATA_POINT_TYPE_VELOCITY_ALARM = 4
            LOG_DATA_POINT_TYPE_NEW_DECO_CEILING = 5
            LOG_DATA_POINT_TYPE_DECO_CEILING_BREACHED = 6
            LOG_DATA_POINT_TYPE_SWITCH_GAS = 7
            LOG_DATA_POINT_TYPE_SWITCH_SETPOINT = 8
            LOG_DATA_POINT_TYPE_BAILOUT_ON = 9
            LOG_DATA_POINT_TYPE_BAILOUT_OFF = 10
            LOG_DATA_POINT_TYPE_EMERGENCY_ON = 11
            LOG_DATA_POINT_TYPE_EMERGENCY_OFF = 12
            LOG_DATA_POINT_TYPE_LOST_GAS = 13
            LOG_DATA_POINT_TYPE_SAFETY_STOP = 14
            LOG_DATA_POINT_TYPE_COUNT = 15
        End Enum

        ''' <summary>
        ''' Ver30 when the header's second field is -1, otherwise Ver20. It decides whether the
        ''' event block is skipped as 6-byte entries or decoded entry by entry, and whether type-4
        ''' records carry a trailing mark block.
        ''' </summary>
        Private Enum eLogVersion As Integer
            Ver20
            Ver30
        End Enum

        Private Enum eWhichAlgo As Integer
            WHICH_ALGO_ZHL16GF = 0
            WHICH_ALGO_COUNT = 1
        End Enum

#End Region

#Region "events"

        ''' <summary>
        ''' ImportNr is the 1-based record index for .lvd files, or the running count of selected
        ''' .csv files. AsNr is the dive ID, or -1 for a .csv file that failed. CurCount is the
        ''' number of dives handled so far and Count the number expected.
        ''' </summary>
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        ''' <summary>
        ''' Raised only when an .lvd file fails on both parsing passes. A failing .csv file is
        ''' reported through ImportProgress with AsNr -1 instead.
        ''' </summary>
        Public Event ImportError(ErrorMessage As String)

#End Region

        ''' <summary>
        ''' User name from the .lvd header, set on every pass of either binary method. The .csv path
        ''' leaves it unchanged.
        ''' </summary>
        Private m_User As String

        ''' <summary>
        ''' Assigned only by CreatePreviewLVD. ImportLVD reads it without setting it, so the import
        ''' uses whatever the last preview found, or Ver20 if no preview has run.
        ''' </summary>
        Private LogVersion As eLogVersion

        Public ReadOnly Property User As String
            Get
                Return m_User
            End Get
        End Property

#Region "import"

        ''' <summary>
        ''' Only the extension of the current m_ImportFile is tested. For .lvd the preview then
        ''' switches to the first entry of m_ImportFiles, so a multi-file .lvd selection is
        ''' previewed, and later imported, from that one file. Any other extension leaves the
        ''' preview untouched.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            If m_ImportFile.ToLower.EndsWith(".lvd") = True Then
                m_ImportFile = m_ImportFiles(0)
                CreatePreviewLVD()
            ElseIf m_ImportFile.ToLower.EndsWith(".csv") = True Then
                CreatePreviewCSV()
            End If
        End Sub

        ''' <summary>
        ''' Applies the same extension test to the m_ImportFile the preview left behind. A name
        ''' ending in neither .lvd nor .csv imports nothing.
        ''' </summary>
        Public Overrides Sub Import()
            If m_ImportFile.ToLower.EndsWith(".lvd") = True Then
                ImportLVD()
            ElseIf m_ImportFile.ToLower.EndsWith(".csv") = True Then
                ImportCSV()
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Lists the start time of every record in one .lvd file. The header is a length-prefixed
        ''' user name followed by an Int32 that is -1 for v3.0 files. Each record is then skipped
        ''' field by field with the same sizes ImportLVD reads. The first pass expects the depth
        ''' count at a fixed spot; if anything throws, the file is rewound and a second pass finds
        ''' that count by scanning byte by byte.
        ''' </summary>
        Private Sub CreatePreviewLVD()
            Dim fs As FileStream = New FileStream(m_ImportFile, FileMode.Open, IO.FileAccess.Read)
            Dim br As BinaryReader = New BinaryReader(fs, System.Text.Encoding.Default)
            Dim iLen As Integer
            Dim iTimestamp As Integer
            Dim iSamples As Integer
            Dim l As Integer = 0
            ' Runs at most two passes: l is 0 on the first and 1 on the retry. ClearPreview at the
            ' top drops the entries a failed pass had added.
            Do
                ClearPreview()
                Try
                    ' Lengths are read as UInt32 and stored in an Integer. Under VB's default
                    ' overflow checking, a value above Integer.MaxValue throws and sends the pass
                    ' into the Catch.
                    iLen = br.ReadUInt32()
                    m_User = System.Text.Encoding.Default.GetString(br.ReadBytes(iLen))

                    ' check for v3.0 log file
                    If br.ReadInt32() = -1 Then
                        ' In a v3.0 header, a 2-byte and a 4-byte field follow the -1 marker and
                        ' are discarded. In a v2.0 file the four bytes just tested are consumed as
                        ' well, and records start right after them.
                        iLen = br.ReadInt16()
                        iLen = br.ReadUInt32()
                        LogVersion = eLogVersion.Ver30
                    Else
                        LogVersion = eLogVersion.Ver20
                    End If

                    ' One iteration per dive record. The loop ends on a short tail (tested at the
                    ' bottom) or when a read runs past the end and throws.
                    Do While fs.Position < fs.Length
                        ' Record type byte. Type 4 is the one that carries a trailing profile-mark
                        ' block in v3.0 files.
                        Dim lType As Integer = br.ReadByte

                        ' location
                        iLen = br.ReadUInt32()
                        ' Location, country and comment are length-prefixed strings. Here only
                        ' their lengths matter, for skipping.
                        br.ReadBytes(iLen)

                        ' country
                        iLen = br.ReadUInt32()
                        br.ReadBytes(iLen)

                        ' comments
                        iLen = br.ReadUInt32()
                        br.ReadBytes(iLen)

                        ' These 14 bytes are read by ImportLVD as an Int32, a UInt16, the dive
                        ' time UInt32, the max depth UInt16 and another UInt16 (4+2+4+2+2). The
                        ' start timestamp follows them.
                        br.ReadBytes(14)

                        iTimestamp = br.ReadUInt32()
                        Dim ts As DateTime = GetDiveDate(iTimestamp)
                        ' One entry per record, in file order: the record start time formatted by
                        ' DateTime.ToString.
                        m_PreviewList.Add(ts.ToString())

                        ' These 17 bytes are read by ImportLVD as a UInt32, the surface interval
                        ' Int32, two UInt16, the water temperature Int16, an Int16 and a byte
                        ' (4+4+2+2+2+2+1).
                        br.ReadBytes(17)

                        ' number of samples
                        iSamples = br.ReadUInt32()

                        ' profile interval
                        br.ReadByte()

                        ' First pass: if the next UInt32 equals the sample count, it is the depth
                        ' count and is consumed. Otherwise those four bytes begin a 14-byte block
                        ' (ImportLVD reads it as three Singles and two bytes), the remaining 10
                        ' are skipped, and the real depth count follows.
                        If l = 0 Then
                            iLen = br.ReadUInt32()
                            If iLen <> iSamples Then
                                br.ReadBytes(10)
                                iSamples = br.ReadUInt32
                            End If
                        Else
                            ' Retry pass: slides forward one byte at a time until an Int32 equals
                            ' the sample count. Each miss reads 4 bytes and steps back 3, so a
                            ' read starting at position 100 puts the next try at 101. Without a
                            ' match the reads run off the end and throw.
                            Do
                                iLen = br.ReadInt32()
                                If iLen = iSamples Then Exit Do
                                br.BaseStream.Position = br.BaseStream.Position - 3
                            Loop
                        End If

                        ' Depth samples take 2 bytes each. The temperature series has its own
                        ' UInt32 count, and the event count comes after it.
                        If iSamples > 0 Then
                            ' depth
                            br.ReadBytes(2 * iSamples)

                            ' temperature
                            br.ReadBytes(2 * br.ReadUInt32)

                            iSamples = br.ReadUInt32()
                            If iSamples > 0 Then
                                ' other charts
                                If LogVersion = eLogVersion.Ver20 Then
                                    ' v2.0 events are fixed 6-byte entries.
                                    br.ReadBytes(6 * iSamples)
                                Else
                                    ' Each v3.0 event is a UInt16 code plus a payload whose size
                                    ' depends on the code. These sizes equal what ImportLVD reads
                                    ' per code: code 15 is 4+2+2+1+1 = 10 bytes and code 7 is
                                    ' 4+1+1 = 6.
                                    For i As Integer = 1 To iSamples
                                        Dim ch As Integer = br.ReadUInt16()

                                        Select Case ch
                                            Case 2, 4
                                                br.ReadBytes(4)
                                            Case 5, 7, 8
                                                br.ReadBytes(6)
                                            Case 15
                                                br.ReadBytes(10)
                                            Case 16
                                                br.ReadBytes(26)
                                            Case 3, 6
                                                br.ReadBytes(4)
                                            Case Else
                                                br.ReadBytes(4)
                                        End Select
                                    Next
                                End If
                            End If
                        Else
                            ' A record with no depth samples still holds two 4-byte fields where
                            ' the temperature and event sections would be.
                            br.ReadUInt32()
                            br.ReadUInt32()
                        End If

                        ' profile marks
                        If LogVersion = eLogVersion.Ver30 AndAlso lType = 4 Then
                            ' Type-4 records in v3.0 files end with a mark block whose 16-bit lead
                            ' value selects a fixed length. For an unknown lead value, the reader
                            ' scans to the next byte equal to 4 and steps back onto it, so that
                            ' byte is read as the next record's type.
                            iLen = br.ReadInt16()
                            Select Case iLen
                                Case 0
                                    br.ReadBytes(3)
                                Case &H100
                                    br.ReadBytes(5)
                                Case &H200
                                    br.ReadBytes(7)
                                Case &H303
                                    br.ReadBytes(9)
                                Case &HB0B
                                    br.ReadBytes(25)
                                Case Else
                                    Do
                                        iLen = br.ReadByte
                                    Loop Until br.BaseStream.Position >= br.BaseStream.Length OrElse iLen = 4
                                    br.BaseStream.Position -= 1
                            End Select
                        End If

                        ' Fewer than five bytes left ends the file. With Length 1000, Position 996
                        ' exits because 996 > 995.
                        If br.BaseStream.Position > br.BaseStream.Length - 5 Then Exit Do
                    Loop
                    Exit Do
                Catch ex As Exception
                    ' First failure: rewind to the start and retry using the byte scan for the
                    ' depth count. Second failure: report the message and stop, keeping whatever
                    ' entries that second pass had added.
                    If l = 0 Then
                        ' try other format
                        br.BaseStream.Position = 0
                        l += 1
                    Else
                        RaiseEvent ImportError(ex.Message)
                        Exit Do
                    End If
                End Try
            Loop

            ' Reached after both the normal exit and the failure exit of the loop. The reader is
            ' closed before the stream it wraps.
            br.Close()
            fs.Close()

            br.Dispose()
            fs.Dispose()
        End Sub

        ''' <summary>
        ''' Builds one preview entry per file in m_ImportFiles, in file order, so entry l
        ''' corresponds to file l in ImportCSV. Each entry is the first parsable Start Time value,
        ''' reformatted, or the file path when no Start Time line exists.
        ''' </summary>
        Private Sub CreatePreviewCSV()
            Dim l As Integer
            Dim sTemp As String
            Dim sDate As String

            ClearPreview()

            ' Leaves m_ImportFile set to the last file.
            For l = 0 To UBound(m_ImportFiles)
                m_ImportFile = m_ImportFiles(l)

                Dim aLines As String() = File.ReadAllLines(m_ImportFile, System.Text.Encoding.Default)

                sDate = m_ImportFile

                For Each sTemp In aLines
                    If sTemp.StartsWith("Start Time:, ") = True Then
                        ' Takes the text after the first ':, '. If it does not parse, sDate keeps
                        ' that raw text and the scan continues, so a later Start Time line can
                        ' still replace it.
                        sDate = sTemp.Substring(sTemp.IndexOf(":, ") + 3)

                        Dim dt As DateTime
                        If DateTime.TryParse(sDate, dt) = True Then
                            sDate = dt.ToString
                            Exit For
                        End If
                    End If
                Next

                m_PreviewList.Add(sDate)
            Next
        End Sub

        ''' <summary>
        ''' Imports the selected records, or all of them, from one .lvd file as Logbook dives.
        ''' Selected records are decoded field by field into a Dive and a ProfileBuilder. Unselected
        ''' ones are skipped with the preview's byte counts, and record index l must equal the
        ''' preview's entry index for the selection to line up. Like the preview, it makes at most
        ''' two passes, and it undoes the first pass's table rows before the retry.
        ''' </summary>
        Private Sub ImportLVD()
            Dim l As Integer = 0
            Dim iLen As Integer
            Dim iImport As Integer
            Dim j As Integer
            Dim iSamples As Integer
            Dim iTankID As Integer
            Dim iDiveID As Integer
            Dim oDive As Alrevo.Logbook.Dive
            Dim iVal As Integer
            Dim lType As Integer
            Dim iCompCount As Integer
            Dim oProfileBuilder As New Logbook.ProfileBuilder
            Dim tpCur As Integer
            Dim ul As Integer
            Dim oInterval As TimeSpan
            Dim iSurfintTime As Integer
            Dim oStartTime As DateTime
            Dim dAscent As Single
            Dim iLastDecoStop As Integer
            Dim oFileStream As FileStream = New FileStream(m_ImportFile, FileMode.Open, IO.FileAccess.Read)
            Dim oBinaryReader As BinaryReader = New BinaryReader(oFileStream, System.Text.Encoding.Default)
            Dim l2 As Integer = 0
            Dim pr As Single
            Dim iTime As Integer
            Dim iID As Integer
            Dim iPSR As Integer
            Dim iST As Integer
            Dim listTPperT As New List(Of Single)
            Dim listTPtank1 As New List(Of TankPoint)
            Dim listTPtank2 As New List(Of TankPoint)
            Dim listTPtank3 As New List(Of TankPoint)
            Dim tp As TankPoint
            Dim tank As Alrevo.Logbook.Tank
            Dim o2 As Single
            Dim he As Single
            Dim seliter As Integer
            ' Table row count before anything is added. On a retry, only rows past this count are
            ' deleted.
            Dim iRowCount As Integer = If(m_AddToTable, m_DiveTable.Rows.Count, 0)
            ' Copy of UpdateIDs taken before the first pass, so the retry can restore the IDs the
            ' failed pass consumed.
            Dim listUpdateIDs As New List(Of Integer)(UpdateIDs)

            ' l2 counts passes (0, then 1 on the retry). l is the record index within a pass, and
            ' j is the number of dives imported in the current pass.
            Do
                ClearDives()
                j = 0
                If m_ImportAll = True Then
                    ' Progress total: all preview entries, or only the selected ones.
                    iImport = m_PreviewList.Count
                Else
                    iImport = m_PreviewListSel.Count
                End If
                l = 0
                Try
                    iLen = oBinaryReader.ReadUInt32()
                    m_User = System.Text.Encoding.Default.GetString(oBinaryReader.ReadBytes(iLen))

                    ' check for v3.0 log file
                    If oBinaryReader.ReadInt32() = -1 Then
                        ' The v3.0 header fields are discarded. The version itself comes from the
                        ' LogVersion the preview stored.
                        iLen = oBinaryReader.ReadInt16()
                        iLen = oBinaryReader.ReadUInt32()
                    End If

                    Do While oFileStream.Position < oFileStream.Length
                        ' l is the record's position in the file, the same index the preview gave
                        ' its entry, so m_PreviewListSel holds preview indexes.
                        If m_PreviewListSel.Contains(l) = True Or m_ImportAll = True Then
                            oDive = New Alrevo.Logbook.Dive()
                            ' Each dive is numbered GetLastDiveNumber() + 1 at the moment it is
                            ' built.
                            iDiveID = Me.GetLastDiveNumber() + 1
                            oDive.Number = iDiveID
                            seliter = l + 1
                            oProfileBuilder.Clear()
                            ' Gas and tank state reset per dive. Event code 7 updates them as
                            ' events are read, and each later tank note takes the values current
                            ' at its position.
                            o2 = 0
                            he = 0
                            iTankID = 0

                            'computer
                            lType = oBinaryReader.ReadByte
                            ' Codes 1 and 2 both map to Xeo. Type 3 and any other value get the
                            ' plain brand name.
                            Select Case lType
                                Case 0
                                    oDive.Computer = "Liquivision Xen"
                                Case 1, 2
                                    oDive.Computer = "Liquivision Xeo"
                                Case 4
                                    oDive.Computer = "Liquivision Lynx"
                                Case Else
                                    oDive.Computer = "Liquivision"
                            End Select

                            'location
                            iLen = oBinaryReader.ReadUInt32()
                            Me.AssignLocation(oDive, System.Text.Encoding.Default.GetString(oBinaryReader.ReadBytes(iLen)))

                            'country
                            iLen = oBinaryReader.ReadUInt32()
                            oDive.Place = System.Text.Encoding.Default.GetString(oBinaryReader.ReadBytes(iLen))

                            'comments
                            iLen = oBinaryReader.ReadUInt32()
                            oDive.Comments = System.Text.Encoding.Default.GetString(oBinaryReader.ReadBytes(iLen))

                            'divetime
                            oBinaryReader.ReadInt32()
                            ' These 6 bytes start the 14 the preview skips. Max depth below is
                            ' stored in hundredths, so 3250 gives 32.5.
                            oBinaryReader.ReadUInt16()
                            ' Dive time is stored in seconds. TotalMinutes keeps the fraction, so
                            ' 2730 seconds gives 45.5 minutes.
                            oInterval = New TimeSpan(0, 0, oBinaryReader.ReadUInt32)
                            oDive.Divetime = oInterval.TotalMinutes

                            'maxdepth
                            oDive.Depth = oBinaryReader.ReadUInt16() / 100

                            'divedate
                            oBinaryReader.ReadUInt16()
                            ' This UInt16 ends the 14-byte group. The timestamp is converted by
                            ' GetDiveDate.
                            oStartTime = GetDiveDate(oBinaryReader.ReadUInt32())
                            oDive.Divedate = oStartTime
                            oDive.Entrytime = Format.ToEntrytime(oStartTime)

                            'surfint time
                            iVal = oBinaryReader.ReadUInt32
                            iSurfintTime = oBinaryReader.ReadInt32()
                            ' A surface interval below 0 (for instance -1) leaves Surfint unset.
                            If iSurfintTime > -1 Then
                                oInterval = New TimeSpan(0, 0, iSurfintTime)
                                oDive.Surfint = Format.ToSurfaceInterval(oInterval)
                            End If

                            oBinaryReader.ReadUInt16()
                            ' Water temperature follows in tenths, so 185 gives 18.5. With the
                            ' UInt32 above and the reads through the byte below, these fields make
                            ' up the 17 bytes the preview skips.
                            oBinaryReader.ReadUInt16()

                            'watertemp
                            oDive.Watertemp = oBinaryReader.ReadInt16() / 10

                            iVal = oBinaryReader.ReadInt16()
                            iVal = oBinaryReader.ReadByte

                            ' number of samples
                            iSamples = oBinaryReader.ReadUInt32

                            ' get profile interval
                            oProfileBuilder.Interval = Me.GetInterval(oBinaryReader.ReadByte)

                            ' The interval byte was just mapped through GetInterval (flag 3 gives
                            ' 10). As in the preview, the first pass checks whether the next
                            ' UInt32 is the depth count. If not, it steps back four bytes and
                            ' reads the 14-byte block as three Singles and two alert bytes before
                            ' the real count.
                            If l2 = 0 Then
                                iLen = oBinaryReader.ReadUInt32()
                                If iLen <> iSamples Then
                                    oBinaryReader.BaseStream.Position -= 4
                                    dAscent = oBinaryReader.ReadSingle
                                    ' The CNS text joins the first two Singles with one decimal
                                    ' each, so 12.34 and 15 give '12.3% - 15.0%'.
                                    oDive.CNS = dAscent.ToString("0.0") & "% - " & oBinaryReader.ReadSingle.ToString("0.0") & "%"
                                    dAscent = oBinaryReader.ReadSingle
                                    'alert type
                                    iVal = oBinaryReader.ReadByte
                                    iVal = oBinaryReader.ReadByte
                                    iSamples = oBinaryReader.ReadUInt32
                                End If
                            Else
                                ' Retry pass: the same one-byte sliding search as the preview.
                                Do
                                    iLen = oBinaryReader.ReadInt32()
                                    If iLen = iSamples Then Exit Do
                                    oBinaryReader.BaseStream.Position = oBinaryReader.BaseStream.Position - 3
                                Loop
                            End If

                            ' When depth samples exist, depths go straight into the builder.
                            ' Temperatures are buffered in listTPperT so tank pressures can be
                            ' matched to them, and the event count follows.
                            If iSamples > 0 Then
                                For ul = 1 To iSamples
                                    'depth
                                    oProfileBuilder.Append1(oBinaryReader.ReadUInt16() / 100)
                                Next
                                ' The length of the temperature series, not the depth count,
                                ' decides how many Append2 points are written below.
                                listTPperT.Clear()
                                iSamples = oBinaryReader.ReadUInt32()
                                For ul = 1 To iSamples
                                    'temp
                                    listTPperT.Add(oBinaryReader.ReadInt16() / 10)
                                Next
                                ' The tank lists are refilled per dive. Each holds the notes for
                                ' one tank ID, in read order.
                                listTPtank1.Clear()
                                listTPtank2.Clear()
                                listTPtank3.Clear()
                                iSamples = oBinaryReader.ReadUInt32()
                                If iSamples > 0 Then
                                    If LogVersion = eLogVersion.Ver20 Then
                                        ' v2.0 events are skipped without decoding, so those dives
                                        ' get no tank notes and only the temperature-only Append2
                                        ' path.
                                        oBinaryReader.ReadBytes(6 * iSamples)
                                    Else
                                        For ul = 1 To iSamples
                                            ' Payload sizes per code equal those CreatePreviewLVD
                                            ' and the skip branch use. Changing one without the
                                            ' others misaligns every following record.
                                            Select Case oBinaryReader.ReadUInt16()
                                                Case 2, 4
                                                    iVal = oBinaryReader.ReadUInt32()
                                                Case 5
                                                    iVal = oBinaryReader.ReadUInt32()
                                                    iVal = oBinaryReader.ReadUInt16()
                                                Case 7
                                                    iVal = oBinaryReader.ReadUInt32()
                                                    ' Gas switch: the O2 and He bytes update the running
                                                    ' mix, and GetTankID gives the tank number stored
                                                    ' with the notes that follow.
                                                    o2 = oBinaryReader.ReadByte
                                                    he = oBinaryReader.ReadByte
                                                    iTankID = GetTankID(oDive, o2, he)
                                                Case 8
                                                    iVal = oBinaryReader.ReadUInt32
                                                    iVal = oBinaryReader.ReadUInt16
                                                Case 15
                                                    'note
                                                    iTime = oBinaryReader.ReadUInt32
                                                    iID = oBinaryReader.ReadUInt16
                                                    ' Pressure in hundredths, so 20750 gives 207.5.
                                                    pr = oBinaryReader.ReadUInt16() / 100
                                                    iPSR = oBinaryReader.ReadByte
                                                    iST = oBinaryReader.ReadByte
                                                    tp = New TankPoint(iTime, iID, pr, iPSR, iST)
                                                    tp.O2 = o2
                                                    tp.He = he
                                                    tp.TankID2 = iTankID
                                                    ' A note goes to the first list that is empty or
                                                    ' whose last note has the same TankID, so the first
                                                    ' three distinct IDs each get one list. IDs 1, 2, 1,
                                                    ' 3 put two notes in the first list and one in each
                                                    ' of the others. A fourth distinct ID matches no
                                                    ' list, and its note is dropped.
                                                    If listTPtank1.Count = 0 OrElse listTPtank1(listTPtank1.Count - 1).TankID = iID Then
                                                        listTPtank1.Add(tp)
                                                    ElseIf listTPtank2.Count = 0 OrElse listTPtank2(listTPtank2.Count - 1).TankID = iID Then
                                                        listTPtank2.Add(tp)
                                                    ElseIf listTPtank3.Count = 0 OrElse listTPtank3(listTPtank3.Count - 1).TankID = iID Then
                                                        listTPtank3.Add(tp)
                                                    End If
                                                Case 16
                                                    'hr
                                                    oBinaryReader.ReadBytes(26)
                                                Case 3, 6
                                                    'temp change
                                                    oBinaryReader.ReadBytes(4)
                                                Case Else
                                                    oBinaryReader.ReadBytes(4)
                                            End Select
                                        Next
                                    End If
                                End If
                            Else
                                ' With no depth samples, the two 4-byte fields are consumed as in
                                ' the preview, and all per-dive buffers are emptied so nothing
                                ' from the previous dive is written.
                                listTPperT.Clear()
                                listTPtank1.Clear()
                                listTPtank2.Clear()
                                listTPtank3.Clear()
                                oBinaryReader.ReadUInt32()
                                oBinaryReader.ReadUInt32()
                            End If

                            ' profile marks
                            If LogVersion = eLogVersion.Ver30 AndAlso lType = 4 Then
                                ' The same mark-block handling as the preview, needed to stay
                                ' aligned on the next record.
                                iLen = oBinaryReader.ReadInt16()
                                Select Case iLen
                                    Case 0
                                        oBinaryReader.ReadBytes(3)
                                    Case &H100
                                        oBinaryReader.ReadBytes(5)
                                    Case &H200
                                        oBinaryReader.ReadBytes(7)
                                    Case &H303
                                        oBinaryReader.ReadBytes(9)
                                    Case &HB0B
                                        oBinaryReader.ReadBytes(25)
                                    Case Else
                                        Do
                                            iLen = oBinaryReader.ReadByte
                                        Loop Until oBinaryReader.BaseStream.Position >= oBinaryReader.BaseStream.Length OrElse iLen = 4
                                        oBinaryReader.BaseStream.Position -= 1
                                End Select
                            End If

                            ' Add tanks pressures and volumes to Profile
                            If listTPtank1.Count > 0 Then
                                ' Tank 1 pressure is appended beside each temperature sample, one
                                ' point per sample. tpCur indexes the note in use.
                                tpCur = 0
                                ' With at least as many notes as samples, each sample time ul *
                                ' Interval moves tpCur to the first note whose Time is not
                                ' earlier, or leaves it on the last note. With Interval 10 and
                                ' notes at 0, 8 and 12, sample 1 (time 10) passes 0 and 8 and uses
                                ' the note at 12.
                                If listTPtank1.Count >= listTPperT.Count Then
                                    For ul = 0 To listTPperT.Count - 1
                                        Do While listTPtank1(tpCur).Time < (ul * oProfileBuilder.Interval) AndAlso tpCur <= listTPtank1.Count - 2
                                            tpCur += 1
                                        Loop

                                        oProfileBuilder.Append2(listTPperT(ul), listTPtank1(tpCur).Pressure, listTPtank1(tpCur).TankID2, 0)
                                    Next
                                Else
                                    ' With fewer notes than samples, the current note is written,
                                    ' then tpCur moves at most one note ahead once the sample time
                                    ' has passed that note's Time. With notes at 0 and 25 and
                                    ' Interval 10, samples 0 and 1 use the first note and samples
                                    ' 2 onward use the second.
                                    For ul = 0 To listTPperT.Count - 1
                                        oProfileBuilder.Append2(listTPperT(ul), listTPtank1(tpCur).Pressure, listTPtank1(tpCur).TankID2, 0)
                                        If tpCur < listTPtank1.Count - 1 AndAlso ul * oProfileBuilder.Interval > listTPtank1(tpCur).Time Then
                                            tpCur += 1
                                        End If
                                    Next
                                End If

                                ' The summary values are read after CalcValues. Start and end
                                ' pressure are MaxPress1 and MinPress1.
                                oProfileBuilder.CalcValues()
                                oDive.PresS = oProfileBuilder.MaxPress1(True)
                                oDive.PresE = oProfileBuilder.MinPress1(True)

                                ' The dive's gas is the mix that was current when tank 1's first
                                ' note was read.
                                oDive.O2 = listTPtank1(0).O2
                                oDive.He = listTPtank1(0).He
                            Else
                                For ul = 0 To listTPperT.Count - 1
                                    oProfileBuilder.Append2(listTPperT(ul))
                                Next
                                ' o2 and he hold the last gas-switch values read in this record, or
                                ' 0 when it has none.
                                oDive.O2 = o2
                                oDive.He = he
                            End If
                            ' Tanks 2 and 3 go through Append3, one point per temperature sample,
                            ' using the same walk as the dense tank-1 case. iLastDecoStop is the
                            ' index into tank 3's notes.
                            If listTPtank2.Count > 0 OrElse listTPtank3.Count > 0 Then
                                tpCur = 0
                                iLastDecoStop = 0
                                ' A zero placeholder keeps index 0 valid for the walk below when
                                ' only one of tanks 2 and 3 has notes. The tank-3 block below runs
                                ' only when tank 3 had notes of its own.
                                Dim bTank3 As Boolean = listTPtank3.Count > 0
                                If listTPtank2.Count = 0 Then listTPtank2.Add(New TankPoint(0, 0, 0, 0, 0))
                                If listTPtank3.Count = 0 Then listTPtank3.Add(New TankPoint(0, 0, 0, 0, 0))
                                For ul = 0 To listTPperT.Count - 1
                                    Do While listTPtank2(tpCur).Time < (ul * oProfileBuilder.Interval) AndAlso tpCur <= listTPtank2.Count - 2
                                        tpCur += 1
                                    Loop
                                    Do While listTPtank3(iLastDecoStop).Time < (ul * oProfileBuilder.Interval) AndAlso iLastDecoStop <= listTPtank3.Count - 2
                                        iLastDecoStop += 1
                                    Loop
                                    oProfileBuilder.Append3(listTPtank2(tpCur).Pressure, listTPtank3(iLastDecoStop).Pressure, 0, 0)
                                Next
                                ' CalcValues runs again so the tank-2 and tank-3 extremes include
                                ' the points just appended.
                                oProfileBuilder.CalcValues()
                                If listTPtank2.Count > 0 Then
                                    ' An existing first TankList entry receives the tank-2
                                    ' pressures. Otherwise a tank numbered TankList.Count + 1 is
                                    ' created with the gas of tank 2's first note.
                                    If oDive.TankList.Count >= 1 Then
                                        oDive.TankList(0).PresS = oProfileBuilder.MaxPress2(True)
                                        oDive.TankList(0).PresE = oProfileBuilder.MinPress2(True)
                                    Else
                                        tank = New Alrevo.Logbook.Tank(oDive.TankList.Count + 1)
                                        tank.PresS = oProfileBuilder.MaxPress2(True)
                                        tank.PresE = oProfileBuilder.MinPress2(True)
                                        tank.O2 = listTPtank2(0).O2
                                        tank.He = listTPtank2(0).He
                                        oDive.TankList.Add(tank)
                                    End If
                                End If
                                If bTank3 Then
                                    ' Tank 3 works the same way, using the second TankList entry.
                                    If oDive.TankList.Count >= 2 Then
                                        oDive.TankList(1).PresS = oProfileBuilder.MaxPress3(True)
                                        oDive.TankList(1).PresE = oProfileBuilder.MinPress3(True)
                                    Else
                                        tank = New Alrevo.Logbook.Tank(oDive.TankList.Count + 1)
                                        tank.PresS = oProfileBuilder.MaxPress3(True)
                                        tank.PresE = oProfileBuilder.MinPress3(True)
                                        tank.O2 = listTPtank3(0).O2
                                        tank.He = listTPtank3(0).He
                                        oDive.TankList.Add(tank)
                                    End If
                                End If
                            End If
                            ' A zero-depth end point is ensured before the interval and the
                            ' builder's series 1 and 2 are stored. Series 3 is stored only when it
                            ' has data.
                            oProfileBuilder.EnsureZeroDepthEnd()
                            oDive.ProfileInt = oProfileBuilder.Interval
                            oDive.Profile = oProfileBuilder(1)
                            oDive.Profile2 = oProfileBuilder(2)
                            If oProfileBuilder.ProfileAvailable(3) = True Then oDive.Profile3 = oProfileBuilder(3)
                            If m_AddToList = True Then m_DiveList.Add(oDive)
                            If m_AddToTable = True Then
                                'add dive to table
                                If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                                    iDiveID = AddDiveToTable(oDive, m_DiveTable, UpdateIDs(0))
                                    UpdateIDs.RemoveAt(0)
                                Else
                                    iDiveID = AddDiveToTable(oDive, m_DiveTable)
                                End If
                            End If
                            j += 1
                            ' seliter is the 1-based record index. iDiveID is the table's ID when
                            ' the dive went to the table, otherwise the number given above.
                            RaiseEvent ImportProgress(seliter, iDiveID, j, iImport)
                        Else
                            'skip dive
                            lType = oBinaryReader.ReadByte
                            oBinaryReader.ReadBytes(oBinaryReader.ReadUInt32())
                            oBinaryReader.ReadBytes(oBinaryReader.ReadUInt32())
                            oBinaryReader.ReadBytes(oBinaryReader.ReadUInt32())
                            oBinaryReader.ReadBytes(14)
                            oStartTime = GetDiveDate(oBinaryReader.ReadUInt32())
                            oBinaryReader.ReadBytes(17)

                            ' number of samples
                            iSamples = oBinaryReader.ReadUInt32()

                            ' profile interval
                            oBinaryReader.ReadByte()

                            If l2 = 0 Then
                                iLen = oBinaryReader.ReadUInt32()
                                If iLen <> iSamples Then
                                    oBinaryReader.ReadBytes(10)
                                    iSamples = oBinaryReader.ReadUInt32
                                End If
                            Else
                                Do
                                    iLen = oBinaryReader.ReadInt32()
                                    If iLen = iSamples Then Exit Do
                                    oBinaryReader.BaseStream.Position = oBinaryReader.BaseStream.Position - 3
                                Loop
                            End If

                            If iSamples > 0 Then
                                ' depth
                                oBinaryReader.ReadBytes(2 * iSamples)

                                ' temperature
                                oBinaryReader.ReadBytes(2 * oBinaryReader.ReadUInt32)

                                iSamples = oBinaryReader.ReadUInt32()
                                If iSamples > 0 Then
                                    ' other charts
                                    If LogVersion = eLogVersion.Ver20 Then
                                        oBinaryReader.ReadBytes(6 * iSamples)
                                    Else
                                        For iCompCount = 1 To iSamples
                                            Dim ch As Integer = oBinaryReader.ReadUInt16()

                                            Select Case ch
                                                Case 2, 4
                                                    oBinaryReader.ReadBytes(4)
                                                Case 5, 7, 8
                                                    oBinaryReader.ReadBytes(6)
                                                Case 15
                                                    oBinaryReader.ReadBytes(10)
                                                Case 16
                                                    oBinaryReader.ReadBytes(26)
                                                Case 3, 6
                                                    oBinaryReader.ReadBytes(4)
                                                Case Else
                                                    oBinaryReader.ReadBytes(4)
                                            End Select
                                        Next
                                    End If
                                End If
                            Else
                                oBinaryReader.ReadUInt32()
                                oBinaryReader.ReadUInt32()
                            End If

                            ' profile marks
                            If LogVersion = eLogVersion.Ver30 AndAlso lType = 4 Then
                                iLen = oBinaryReader.ReadInt16()
                                Select Case iLen
                                    Case 0
                                        oBinaryReader.ReadBytes(3)
                                    Case &H100
                                        oBinaryReader.ReadBytes(5)
                                    Case &H200
                                        oBinaryReader.ReadBytes(7)
                                    Case &H303
                                        oBinaryReader.ReadBytes(9)
                                    Case &HB0B
                                        oBinaryReader.ReadBytes(25)
                                    Case Else
                                        Do
                                            iLen = oBinaryReader.ReadByte
                                        Loop Until oBinaryReader.BaseStream.Position >= oBinaryReader.BaseStream.Length OrElse iLen = 4
                                        oBinaryReader.BaseStream.Position -= 1
                                End Select
                            End If
                        End If
                        ' The same five-byte tail test as the preview.
                        If oBinaryReader.BaseStream.Position > oBinaryReader.BaseStream.Length - 5 Then Exit Do
                        ' l also advances for skipped records, keeping it equal to the preview
                        ' index.
                        l += 1
                    Loop
                    Exit Do
                Catch ex As Exception
                    ' Same two-pass scheme as the preview. ClearDives at the top of the loop drops
                    ' the list entries from the failed pass before the rescan; the rows and tanks
                    ' it added to the table go here, and its update IDs are given back.
                    If l2 = 0 Then
                        'try other format
                        oBinaryReader.BaseStream.Position = 0
                        l2 += 1
                        If m_AddToTable = True Then
                            Do While m_DiveTable.Rows.Count > iRowCount
                                ' The Tank rows for each added log row are deleted from the
                                ' database before the row leaves the table. Removal stays at index
                                ' iRowCount, so the loop stops when the table is back to its
                                ' starting size.
                                Common.LogDB.SQLQuery("DELETE FROM Tank WHERE LogID=?", m_DiveTable.Rows(iRowCount)("ID"))
                                m_DiveTable.Rows.RemoveAt(iRowCount)
                            Loop
                        End If
                        UpdateIDs.Clear()
                        UpdateIDs.AddRange(listUpdateIDs)
                    Else
                        ' Second failure: the message is reported, and whatever the second pass
                        ' added stays in the list and the table.
                        RaiseEvent ImportError(ex.Message)
                        Exit Do
                    End If
                End Try
            Loop

            ' Reached after success or after either failure exit. The reader is closed before its
            ' stream.
            oBinaryReader.Close()
            oFileStream.Close()

            oBinaryReader.Dispose()
            oFileStream.Dispose()
        End Sub

        ''' <summary>
        ''' Imports one dive per selected .csv file. Header lines of the form 'Key:, value' fill in
        ''' the dive until the 'Time, Depth(' column line, and every later row is a profile sample.
        ''' A file that throws anywhere is reported through ImportProgress with ID -1, and the loop
        ''' moves on to the next file.
        ''' </summary>
        Private Sub ImportCSV()
            Dim l As Integer
            Dim sTemp As String
            Dim aData As String()
            Dim iImport As Integer
            Dim iDiveID As Integer
            Dim oDive As Alrevo.Logbook.Dive
            Dim dDepth As Single
            Dim dTemp As Single
            Dim dTime As Single
            Dim dO2 As Single
            Dim dHe As Single
            Dim dValue As Single
            Dim bStartData As Boolean
            Dim bProfile As Boolean
            Dim oProfileBuilder As New Logbook.ProfileBuilder
            Dim oTime As TimeSpan
            Dim iTankID As Integer
            Dim oStartTime As TimeSpan
            Dim iCount As Integer
            Dim iFile As Integer

            ClearDives()
            iCount = 0
            ' Expected count: every file, or only the selected ones. File index l matches the
            ' preview entry index.
            iImport = If(m_ImportAll, UBound(m_ImportFiles) + 1, m_PreviewListSel.Count)
            iFile = 0
            For l = 0 To UBound(m_ImportFiles)
                If m_PreviewListSel.Contains(l) = True Or m_ImportAll = True Then
                    Try
                        m_ImportFile = m_ImportFiles(l)
                        Dim aLines As String() = File.ReadAllLines(m_ImportFile, System.Text.Encoding.Default)

                        oDive = New Alrevo.Logbook.Dive()
                        ' iFile counts the selected files that were read, and is passed as
                        ' ImportNr.
                        iFile += 1
                        iDiveID = Me.GetLastDiveNumber() + 1
                        oDive.Number = iDiveID
                        oDive.Computer = "Liquivision"

                        ' Per-file state: start in header mode. The gas defaults to 21 O2 and 0 He
                        ' until a row supplies numbers.
                        bStartData = True
                        bProfile = False
                        oProfileBuilder.Clear()

                        oStartTime = Nothing
                        oTime = Nothing
                        dDepth = 0
                        dTime = 0
                        dTemp = 0
                        dO2 = 21
                        dHe = 0
                        iTankID = 0

                        For Each sTemp In aLines
                            If bStartData = True Then
                                If sTemp.StartsWith("Start Time:, ") = True Then
                                    Dim dt As Date
                                    If DateTime.TryParse(sTemp.Substring(sTemp.IndexOf(":, ") + 3), dt) = True Then
                                        ' Date and entry time are set only when the value parses;
                                        ' otherwise both stay unset.
                                        oDive.Divedate = dt.ToShortDateString
                                        oDive.Entrytime = Format.ToEntrytime(dt)
                                    End If
                                End If
                                If sTemp.StartsWith("Site:, ") = True Then
                                    oDive.Place = sTemp.Substring(sTemp.IndexOf(":, ") + 3)
                                End If
                                If sTemp.StartsWith("Location:, ") = True Then
                                    Me.AssignLocation(oDive, sTemp.Substring(sTemp.IndexOf(":, ") + 3))
                                End If
                                If sTemp.StartsWith("Comment:, ") = True Then
                                    oDive.Comments = sTemp.Substring(sTemp.IndexOf(":, ") + 3)
                                End If

                                If sTemp.StartsWith("Time, Depth(") = True Then
                                    ' The column line switches to profile mode, and header keys
                                    ' after it are no longer looked for.
                                    bStartData = False
                                    bProfile = True
                                End If
                            ElseIf bProfile = True Then
                                ' Rows are split on bare commas, so fields keep spaces that Trim
                                ' removes below. A row with fewer than seven fields throws an
                                ' index error and abandons the whole file.
                                aData = sTemp.Split(",")

                                ' The interval is the time from the first sample to the second.
                                If oStartTime = Nothing Then
                                    ' A TimeSpan compares equal to Nothing when it is zero, so a
                                    ' row at 0:00:00 leaves this branch open. With rows at
                                    ' 0:00:00, 0:00:10 and 0:00:20, the start is retaken from the
                                    ' second row and the third sets the interval to 10.
                                    oStartTime = TimeSpan.Parse(aData(0))
                                ElseIf oTime = Nothing Then
                                    oTime = TimeSpan.Parse(aData(0))
                                    oProfileBuilder.Interval = oTime.Subtract(oStartTime).TotalSeconds
                                End If

                                ' A column keeps its previous value when its cell is not numeric,
                                ' because these variables are reset only per file. Column 3 is
                                ' divided by 100.
                                If IsNumeric(aData(2).Trim) = True Then dTime = Format.ToComma(aData(2).Trim)
                                If IsNumeric(aData(3).Trim) = True Then dTemp = Format.ToComma(aData(3).Trim) / 100
                                If IsNumeric(aData(4).Trim) = True Then dO2 = Format.ToComma(aData(4).Trim)
                                If IsNumeric(aData(5).Trim) = True Then dHe = Format.ToComma(aData(5).Trim)
                                If IsNumeric(aData(6).Trim) = True Then dValue = Format.ToComma(aData(6).Trim) / 10

                                ' The tank is looked up on every row from the current O2/He pair,
                                ' including rows without a depth.
                                iTankID = GetTankID(oDive, dO2, dHe)

                                ' Only rows with a numeric depth add a sample, and each such row
                                ' calls Append1, Append2 and Append4 together.
                                If IsNumeric(aData(1).Trim) = True Then
                                    dDepth = Format.ToComma(aData(1).Trim)
                                    oProfileBuilder.Append1(dDepth)
                                    oProfileBuilder.Append2(dTime, 0, iTankID, 0)
                                    oProfileBuilder.Append4(0, 0, dTemp)
                                End If
                            End If
                        Next

                        ' Leading zero values are filled and a zero-depth end is added before
                        ' CalcValues. The MaxDepth, DiveTime and MinTemp reads below depend on
                        ' CalcValues having run.
                        oProfileBuilder.FixZeroValuesAtStart()
                        oProfileBuilder.EnsureZeroDepthEnd()
                        oProfileBuilder.CalcValues()

                        oDive.Depth = oProfileBuilder.MaxDepth(True)
                        ' Math.Round rounds half to even, so 44.5 gives 44 and 45.5 gives 46.
                        oDive.Divetime = Math.Round(oProfileBuilder.DiveTime)
                        oDive.Watertemp = oProfileBuilder.MinTemp(True)
                        oDive.ProfileInt = oProfileBuilder.Interval

                        ' Series 1 is stored unconditionally; series 2 to 5 only when they are not
                        ' empty.
                        oDive.Profile = oProfileBuilder(1)
                        If oProfileBuilder.IsEmptyProfile(2) = False Then oDive.Profile2 = oProfileBuilder(2)
                        If oProfileBuilder.IsEmptyProfile(3) = False Then oDive.Profile3 = oProfileBuilder(3)
                        If oProfileBuilder.IsEmptyProfile(4) = False Then oDive.Profile4 = oProfileBuilder(4)
                        If oProfileBuilder.IsEmptyProfile(5) = False Then oDive.Profile5 = oProfileBuilder(5)

                        If m_AddToList = True Then m_DiveList.Add(oDive)
                        If m_AddToTable = True Then
                            'add dive to table
                            If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                                iDiveID = AddDiveToTable(oDive, m_DiveTable, UpdateIDs(0))
                                UpdateIDs.RemoveAt(0)
                            Else
                                iDiveID = AddDiveToTable(oDive, m_DiveTable)
                            End If
                        End If
                        iCount += 1
                        RaiseEvent ImportProgress(iFile, iDiveID, iCount, iImport)
                    Catch ex As Exception
                        ' A failed file still advances CurCount, with -1 as its dive ID.
                        iCount += 1
                        RaiseEvent ImportProgress(iFile, -1, iCount, iImport)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds the given seconds to the fixed base date built below, with no time-zone conversion
        ''' and an unspecified Kind, so 86400 lands exactly one day after the base. Callers pass
        ''' ReadUInt32 results, whose conversion to Integer throws above Integer.MaxValue.
        ''' </summary>
        Private Function GetDiveDate(Timestamp As Integer) As DateTime
            Dim ts As New DateTime(1970, 1, 1)

            ts = ts.AddSeconds(Timestamp)
            Return ts
        End Function

        ''' <summary>
        ''' Maps the interval flag byte to the value stored as ProfileBuilder.Interval and
        ''' ProfileInt. Flags 0 to 5 give 1, 2, 5, 10, 30 and 60, and any other flag falls back to
        ''' 1.
        ''' </summary>
        Private Function GetInterval(Flag As Byte) As Integer
            Select Case Flag
                Case 0
                    Return 1
                Case 1
                    Return 2
                Case 2
                    Return 5
                Case 3
                    Return 10
                Case 4
                    Return 30
                Case 5
                    Return 60
                Case Else
                    Return 1
            End Select
        End Function

        Private Function GetDiveMode(Flag As Byte) As String
            Select Case Flag
                Case 0
                    Return "Deco"
                Case 1
                    Return "Gauge"
                Case 2
                    Return "None"
                Case Else
                    Return ""
            End Select
        End Function

        Private Function GetAlgorithm(Flag As Byte) As String
            Select Case Flag
                Case 0
                    Return "ZH-L16C+GF"
                Case 1
                    Return "None"
                Case Else
                    Return ""
            End Select
        End Function

    End Class

End Namespace
