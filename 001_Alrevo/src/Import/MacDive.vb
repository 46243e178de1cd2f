' Reads a dive logbook stored as an SQLite database and turns its ZDIVE rows into Dive records.
' CreatePreview fills m_PreviewList with one entry per dive, and Import walks the same
' date-ordered rows, taking either every row or only the ones whose positions are in
' m_PreviewListSel. Import first guesses the schema version from which columns exist, and that
' version then decides the query, which fields are read, where tank and gas data come from, and
' whether the depth profile is parsed from a binary blob or read from sample rows. Each finished
' dive goes to m_DiveList and/or m_DiveTable, and progress and errors are reported through events.
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.Windows
Imports Alrevo.Logbook
Imports Alrevo.Converter
Imports Alrevo.Calculations

Namespace Alrevo.Import

Public Class MacDive
    Inherits ImportBase

    ''' <summary>
    ''' Raised once per imported dive with the logbook's own number, the number actually assigned,
    ''' the count so far and the expected total.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Public Event ImportError(ErrorMessage As String)

    ''' <summary>
    ''' Rebuilds the preview list from scratch. Each entry is the dive number, a dash, and the
    ''' dive's short date in the current culture.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        Dim DBCon As New DBConn, DivePoint As DataRow
        Dim strSQL As String

        ClearPreview()

        With DBCon
            .DBType = DBConn.DBTypes.SQLiteDB
            .DBFile = m_ImportFile
        End With
        If Not DBCon.OpenDB Then
            RaiseEvent ImportError("Error opening import database!")
            Return
        End If
        Try
            ' Databases with ZDATE are sorted and dated by it, and the others by ZRAWDATE. Import
            ' orders its rows the same way, so preview positions match Import's row counter.
            If DBCon.ColumnExists("ZDATE", "ZDIVE") Then
                strSQL = "SELECT ZDIVENUMBER, trim(ZDATE) AS Divedate FROM ZDIVE ORDER BY ZDATE"
            Else
                strSQL = "SELECT ZDIVENUMBER, trim(ZRAWDATE) AS Divedate FROM ZDIVE ORDER BY ZRAWDATE"
            End If
            DBCon.LoadData(strSQL, "Logbook")
            For Each DivePoint In DBCon.DBTable.Rows
                m_PreviewList.Add(DivePoint("ZDIVENUMBER") & " - " & ConvertFromCoreDataTimestamp(DivePoint("Divedate").ToString).ToShortDateString)
            Next
        Catch Ex As Exception
            ' Any failure while loading or converting is reported once, and entries added before
            ' the failure stay in the list.
            RaiseEvent ImportError("Error opening MacDive file.")
        End Try
        ' Runs on both the success path and the caught-error path, so the connection is closed
        ' either way.
        DBCon.CloseDB()
    End Sub

    Public Overrides Sub Import()
        Dim DBCon As New DBConn, Row As DataRow
        Dim dbTable As DataTable, Row2 As DataRow, strSQL As String
        Dim DiveDate As DateTime, DiveNr As Integer
        Dim DiveNrAs As Integer, counter As Integer, co As Integer, i As Integer
        Dim Dive As Dive, ProfileBuilder As New ProfileBuilder
        Dim str As String, sng As Single, ver As Version
        Dim EndPadding As Integer, Depth As Single, P1 As Single, P2 As Single
        Dim Reader As System.IO.BinaryReader
        Dim iTotalDuration As Integer
        Dim Samples() As Byte

        With DBCon
            .DBType = DBConn.DBTypes.SQLiteDB
            .DBFile = m_ImportFile
        End With
        If Not DBCon.OpenDB Then
            ' Unlike CreatePreview, an open failure here is shown directly in a message box rather
            ' than raised as ImportError.
            MessageBox.Show("Error opening SQLite database!", "Converting...",
                            MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The checks run in order, so the first matching column wins. A table with ZDATE but no
        ' ZTANKWORKINGPRESSURE is 2.0, one without ZDATE but with ZSAMPLES is 2.5, and anything
        ' else falls through to 2.2.
        If DBCon.ColumnExists("ZTANKWORKINGPRESSURE", "ZDIVE") Then
            ver = New Version(1, 0)
        ElseIf DBCon.ColumnExists("ZDATE", "ZDIVE") Then
            ver = New Version(2, 0)
        ElseIf DBCon.ColumnExists("ZSAMPLES", "ZDIVE") Then
            ver = New Version(2, 5)
        Else
            ver = New Version(2, 2)
        End If
        ' Each query selects only the columns its version has. From 2.0 on, the site data comes
        ' from ZDIVESITE through a LEFT JOIN, so dives with no linked site still appear, with null
        ' location, country and name.
        If ver.Major = 1 Then
            strSQL = "SELECT ZSAMPLEINTERVAL, ZTANKWORKINGPRESSURE, ZNITROXENRICHMENT, Z_PK, ZTANKSIZE, ZDIVENUMBER, ZAIRTEMP, ZTOTALDURATION, "
            strSQL += " ZSURFACEINTERVAL, ZAVERAGEDEPTH, ZAIREND, ZTEMPHIGH, ZMAXDEPTH, ZAIRSTART, ZTEMPLOW, ZLOCATION, ZCOMPUTER, "
            strSQL += " ZCOUNTRY, ZBUDDY, ZALTITUDEMODE, ZSITE, ZWEATHER, "
            strSQL += " trim(ZDATE) AS Divedate FROM ZDIVE ORDER BY ZDATE"
        ElseIf ver.Major = 2 AndAlso ver.Minor = 0 Then
            strSQL = "SELECT ZSAMPLEINTERVAL, ZNITROXENRICHMENT, ZDIVE.Z_PK, ZDIVENUMBER, ZAIRTEMP, ZTOTALDURATION, "
            strSQL += " ZSURFACEINTERVAL, ZAVERAGEDEPTH, ZAIREND, ZTEMPHIGH, ZMAXDEPTH, ZAIRSTART, ZTEMPLOW, ZDIVESITE.ZLOCATION, ZCOMPUTER, "
            strSQL += " ZDIVESITE.ZCOUNTRY, ZALTITUDEMODE, ZDIVESITE.ZNAME, ZWEATHER, trim(ZDATE) AS Divedate "
            strSQL += " FROM ZDIVE LEFT JOIN ZDIVESITE ON ZDIVE.ZRELATIONSHIPDIVESITE = ZDIVESITE.Z_PK ORDER BY ZDATE"
        ElseIf ver.Major = 2 AndAlso ver.Minor = 2 Then
            strSQL = "SELECT ZSAMPLEINTERVAL, ZDIVE.Z_PK, ZDIVENUMBER, ZAIRTEMP, ZTOTALDURATION, ZCNS, ZWEIGHT, ZDIVE.ZNOTES, ZCURRENT, ZSIGNATURE, ZSURFACECONDITIONS, ZDIVEMASTER, ZBOATNAME, "
            strSQL += " ZSURFACEINTERVAL, ZAVERAGEDEPTH, ZTEMPHIGH, ZMAXDEPTH, ZTEMPLOW, ZDIVESITE.ZLOCATION, ZCOMPUTER, "
            strSQL += " ZDIVESITE.ZCOUNTRY, ZALTITUDEMODE, ZDIVESITE.ZNAME, ZWEATHER, trim(ZRAWDATE) AS Divedate "
            strSQL += " FROM ZDIVE LEFT JOIN ZDIVESITE ON ZDIVE.ZRELATIONSHIPDIVESITE = ZDIVESITE.Z_PK ORDER BY ZRAWDATE"
        ElseIf ver.Major = 2 AndAlso ver.Minor = 5 Then
            strSQL = "SELECT ZSAMPLEINTERVAL, ZDIVE.Z_PK, ZDIVENUMBER, ZAIRTEMP, ZTOTALDURATION, ZCNS, ZWEIGHT, ZDIVE.ZNOTES, ZCURRENT, ZSIGNATURE, ZSURFACECONDITIONS, ZDIVEMASTER, ZBOATNAME, "
            strSQL += " ZSURFACEINTERVAL, ZAVERAGEDEPTH, ZTEMPHIGH, ZMAXDEPTH, ZTEMPLOW, ZDIVESITE.ZLOCATION, ZCOMPUTER, "
            strSQL += " ZDIVESITE.ZCOUNTRY, ZALTITUDEMODE, ZDIVESITE.ZNAME, ZWEATHER, trim(ZRAWDATE) AS Divedate, ZSAMPLES "
            strSQL += " FROM ZDIVE LEFT JOIN ZDIVESITE ON ZDIVE.ZRELATIONSHIPDIVESITE = ZDIVESITE.Z_PK ORDER BY ZRAWDATE"
        Else
            RaiseEvent ImportError("Unknown logbook format")
            Exit Sub
        End If

        Try
        DBCon.LoadData(strSQL, "Logbook")
        ' Later LoadData calls for tanks, gases and profile points replace DBCon.DBTable, so the
        ' outer loop must iterate this saved reference.
        dbTable = DBCon.DBTable

        counter = 0
        co = 0

        ' i is only the total passed to ImportProgress: all rows, or the number of selected
        ' preview entries.
        If m_ImportAll Then
            i = DBCon.DBTable.Rows.Count
        Else
            i = m_PreviewListSel.Count
        End If

        For Each Row In dbTable.Rows
            ' counter is the row's zero-based position in the ordered result and is checked
            ' against the selected preview indices.
            If (m_PreviewListSel.Contains(counter)) Or (m_ImportAll = True) Then
                Dive = New Dive
                DiveNrAs = Format.ToNumericInt(Row("ZDIVENUMBER"))
                If m_KeepDiveNumbers Then
                    DiveNr = DiveNrAs
                Else
                    ' Without kept numbers, each dive is numbered one above whatever
                    ' GetLastDiveNumber reports at that moment.
                    DiveNr = GetLastDiveNumber() + 1
                End If
                Dive.Number = DiveNr
                ' Divedate keeps only the date part, through a round trip via the current
                ' culture's short date string. Entrytime is taken from the full local timestamp.
                Dive.Divedate = CDate(ConvertFromCoreDataTimestamp(Row("Divedate").ToString()).ToShortDateString)
                Dive.Entrytime = Format.ToEntrytime(ConvertFromCoreDataTimestamp(Row("Divedate").ToString()))

                If ver.Major = 1 AndAlso Not Format.IsNull(Row("ZTANKWORKINGPRESSURE")) Then
                    Dive.PresW = CType(Row("ZTANKWORKINGPRESSURE"), Double?)
                End If
                ' Versions 1.0 and 2.0 keep nitrox in ZDIVE. A value of "0" or non-numeric text
                ' leaves O2 unset.
                If ver < New Version(2, 2) Then
                    str = Format.ToNormalString(Row("ZNITROXENRICHMENT"))
                    If (str <> "0") And IsNumeric(str) Then
                        Dive.O2 = CType(str, Double?)
                    End If
                End If
                If (ver.Major = 1 AndAlso Not Format.IsNull(Row("ZTANKSIZE"))) Then
                    Dive.Tanksize = CType(Row("ZTANKSIZE"), Double?)
                End If
                If Not Format.IsNull(Row("ZAIRTEMP")) Then
                    Dive.Airtemp = CType(Row("ZAIRTEMP"), Double?)
                End If
                iTotalDuration = Format.ToNumericInt(Row("ZTOTALDURATION"))
                ' For example, 3600 becomes 60.0 minutes, while 45 is kept as 45.
                If iTotalDuration > 180 Then
                    ' When duration is > 180 assume that it has been imported wrong (duration in seconds)
                    Dive.Divetime = iTotalDuration / 60.0  ' Convert Seconds to minutes
                Else
                    Dive.Divetime = iTotalDuration
                End If
                Dive.Surfint = Format.ToNormalString(Row("ZSURFACEINTERVAL"))
                If Not Format.IsNull(Row("ZAVERAGEDEPTH")) Then
                    Dive.DepthAvg = CType(Row("ZAVERAGEDEPTH"), Double?)
                End If
                If ver < New Version(2, 2) Then
                    If Not Format.IsNull(Row("ZAIRSTART")) Then
                        Dive.PresS = CType(Units.ToBar(CType(Row("ZAIRSTART"), Double)), Double?)
                    End If
                    If Not Format.IsNull(Row("ZAIREND")) Then
                        Dive.PresE = CType(Units.ToBar(CType(Row("ZAIREND"), Double)), Double?)
                    End If
                Else
                    ' From 2.2 on, pressures and gas live in separate tables linked by Z_PK. Only
                    ' the first tank by ZORDER is used, and SqlId keeps the key numeric inside the
                    ' SQL text.
                    strSQL = "SELECT * FROM ZTANKANDGAS WHERE ZRELATIONSHIPDIVE = " + SqlId(Row("Z_PK")) + " ORDER BY ZORDER"
                    DBCon.LoadData(strSQL, "Tank")
                    If DBCon.DBTable.Rows.Count > 0 Then
                        Row2 = DBCon.DBTable.Rows(0)  ' Only one tank / bottle
                        If Not Format.IsNull(Row2("ZAIRSTART")) Then
                            Dive.PresS = CType(Units.ToBar(CType(Row2("ZAIRSTART"), Double)), Double?)
                        End If
                        If Not Format.IsNull(Row2("ZAIREND")) Then
                            Dive.PresE = CType(Units.ToBar(CType(Row2("ZAIREND"), Double)), Double?)
                        End If
                        strSQL = "SELECT * FROM ZGAS WHERE Z_PK = " + SqlId(Row2("ZRELATIONSHIPGAS"))
                        DBCon.LoadData(strSQL, "Gas")
                        If DBCon.LoadData(strSQL, "Gas") AndAlso DBCon.DBTable.Rows.Count > 0 Then
                            Row2 = DBCon.DBTable.Rows(0)  ' Only one Gas per Tank / Bottle
                            ' The gas values go through ToNumericDbl directly, with no null check
                            ' like the one used for the tank pressures.
                            Dive.O2 = Format.ToNumericDbl(Row2("ZOXYGEN"))
                            Dive.He = Format.ToNumericDbl(Row2("ZHELIUM"))
                            Dive.MinPPO2 = Format.ToNumericDbl(Row2("ZMINPPO2"))
                            Dive.MaxPPO2 = Format.ToNumericDbl(Row2("ZMAXPPO2"))
                        End If
                    End If
                End If
                Dive.Depth = Format.ToNumericDbl(Row("ZMAXDEPTH"))
                If Not Format.IsNull(Row("ZTEMPLOW")) Then
                    Dive.Watertemp = CType(Row("ZTEMPLOW"), Double?)
                End If
                Dive.City = Format.ToNormalString(Row("ZLOCATION"))
                Dive.Computer = Format.ToNormalString(Row("ZCOMPUTER"))
                Dive.Country = Format.ToNormalString(Row("ZCOUNTRY"))
                Dive.Altitude = Format.ToNormalString(Row("ZALTITUDEMODE"))
                Dive.Weather = Format.ToNormalString(Row("ZWEATHER"))

                ' These columns exist only in the 2.2 and 2.5 queries. Reading them from an older
                ' row would throw, because the DataRow has no such column.
                If ver >= New Version(2, 2) Then
                    Dive.CNS = Format.ToNormalString(Row("ZCNS"))
                    Dive.Comments = Format.ToNormalString(Row("ZNOTES"))
                    Dive.UWCurrent = Format.ToNormalString(Row("ZCURRENT"))
                    Dive.Signature = Format.ToNormalString(Row("ZSIGNATURE"))
                    Dive.Surface = Format.ToNormalString(Row("ZSURFACECONDITIONS"))
                    Dive.Divemaster = Format.ToNormalString(Row("ZDIVEMASTER"))
                    Dive.Boat = Format.ToNormalString(Row("ZBOATNAME"))
                End If

                ' Version 1 stores buddy and site name on ZDIVE itself. Later versions take the
                ' site name from the joined ZDIVESITE row.
                If ver.Major = 1 Then
                    Dive.Buddy = Format.ToNormalString(Row("ZBUDDY"))
                    Dive.Place = Format.ToNormalString(Row("ZSITE"))
                Else
                    Dive.Place = Format.ToNormalString(Row("ZNAME"))
                End If

                ' One builder is reused for every dive, so it is cleared before each profile. The
                ' sample interval is copied to the dive as well.
                ProfileBuilder.Clear()
                ProfileBuilder.Interval = Format.ToNumericInt(Row("ZSAMPLEINTERVAL"))
                Dive.ProfileInt = ProfileBuilder.Interval
                If ver >= New Version(2, 5) Then

                    If Format.IsNull(Row("ZSAMPLES")) Then
                        ' A null blob becomes a one-byte array, so the length test below skips
                        ' parsing and the dive gets no profile.
                        Samples = New Byte(0) {}
                    Else
                        Samples = CType(Row("ZSAMPLES"), Byte())
                    End If
                    If Samples.Length > 1 Then
                        Reader = New System.IO.BinaryReader(New System.IO.MemoryStream(Samples))
                        If New Version(CInt(Reader.ReadByte), CInt(Reader.ReadByte), CInt(Reader.ReadByte), CInt(Reader.ReadByte)) = New Version(1, 0, 0, 0) Then

                            EndPadding = 24
                            Depth = 0
                            P1 = 0
                            P2 = 0
                            ' Each record is six singles, or 24 bytes, and the loop stops once the
                            ' position reaches Length - EndPadding - 1. For a 76-byte blob the
                            ' limit is 51, so records start at 4 and 28, and the one that would
                            ' start at 52 is not read.
                            While Reader.BaseStream.Position < Reader.BaseStream.Length - EndPadding - 1

                                Reader.ReadSingle()     ' Null skip
                                Depth = Reader.ReadSingle
                                sng = Reader.ReadSingle
                                ' P1 and P2 carry over between records, so a zero or negative
                                ' reading repeats the last positive value. P1 is converted with
                                ' ToBar and P2 is stored as read.
                                If sng > 0 Then P1 = Units.ToBar(sng)
                                Reader.ReadSingle()     ' Time sample (in seconds)
                                Reader.ReadSingle()
                                sng = Reader.ReadSingle
                                If sng > 0 Then P2 = sng
                                ProfileBuilder.Append1(Depth)
                                ProfileBuilder.Append2(P2, P1, 0, 0)
                            End While

                            Reader.Close()
                            Reader.Dispose()
                            ' The blob branch finishes the profile with EnsureZeroDepthEnd before
                            ' both series are taken from the builder's indexer.
                            ProfileBuilder.EnsureZeroDepthEnd()
                            Dive.Profile = ProfileBuilder(1)
                            Dive.Profile2 = ProfileBuilder(2)

                        End If
                    End If

                Else
                    ' Versions before 2.5 store samples as ZDIVEPOINT rows in sample-time order.
                    ' Dives with no rows keep no profile.
                    strSQL = "SELECT * FROM ZDIVEPOINT WHERE ZRELATIONSHIPDIVE = " + SqlId(Row("Z_PK")) + " ORDER BY ZSAMPLETIME"
                    DBCon.LoadData(strSQL, "Profile")
                    If DBCon.DBTable.Rows.Count > 0 Then
                        For Each DivePoint As DataRow In DBCon.DBTable.Rows
                            ProfileBuilder.Append1(Format.ToNumericSng(DivePoint("ZDEPTH")))
                            ProfileBuilder.Append2(Format.ToNumericSng(DivePoint("ZTEMPERATURE")), Units.ToBar(Format.ToNumericSng(DivePoint("ZAIR"))), 0, 0)
                        Next
                        ' Here the series is ended with an argument-less Append1 instead of
                        ' EnsureZeroDepthEnd.
                        ProfileBuilder.Append1()
                        Dive.Profile = ProfileBuilder(1)
                        Dive.Profile2 = ProfileBuilder(2)
                    End If
                End If

                ' The list and table targets are independent, so a dive can go to both, one or
                ' neither.
                If m_AddToList Then
                    m_DiveList.Add(Dive)
                End If
                If m_AddToTable Then
                    ' Update IDs are used first in, first out, one per imported dive. Once they
                    ' run out, further dives are added as new rows. DiveNr then becomes whatever
                    ' AddDiveToTable returns.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        DiveNr = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        DiveNr = AddDiveToTable(Dive, m_DiveTable)
                    End If
                End If

                co += 1
                RaiseEvent ImportProgress(DiveNrAs, DiveNr, co, i)

            End If
            counter += 1
        Next

        Finally
            ' Closes the database even when an exception escapes the loop. Import has no Catch, so
            ' the exception still reaches the caller.
            DBCon.CloseDB()
        End Try

    End Sub

    ' Only whole numbers are put into the SQL text
    Private Function SqlId(Value As Object) As String
        Dim Id As Long
        ' Parses with the invariant culture and integer style only, so "42" gives "42". Anything
        ' else gives "NULL", and an equality against NULL matches no row in SQLite.
        If Long.TryParse(Value.ToString, NumberStyles.Integer, CultureInfo.InvariantCulture, Id) Then
            Return Id.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    ' Convert Core Data timestamp (seconds since 2001-01-01 UTC) to local time
    Private Function ConvertFromCoreDataTimestamp(Timestamp As String) As DateTime
        Dim Culture As New CultureInfo("en-US")
        Dim ToReturn As DateTime
        Dim zeroPoint As DateTime = New DateTime(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim Sec As Double

        ' Parsing with en-US expects a period as the decimal separator. Non-numeric text throws,
        ' which in Import escapes to the caller.
        Sec = Double.Parse(Timestamp, Culture)
        ' For example, 86400 lands one day after the zero point and is then shifted to local time.
        ' Zero or a negative value gives the current time instead of a logged one.
        If Sec > 0 Then
            ToReturn = zeroPoint.AddSeconds(Sec)
            Return ToReturn.ToLocalTime
        Else
            Return DateTime.Now
        End If

    End Function

End Class

End Namespace
