' Writes the rows of the dive table to an XML file in UDCF form on a background worker, reporting
' through three events. Export starts the worker, whose DoWork builds the whole XmlDocument in
' memory (header, device and summary blocks, then one DIVE element per kept row under REPGROUP)
' and calls Save only at the end, so an exception part-way saves nothing. Progress flows from
' DoWork through ProgressChanged to ExportProgress. On completion, ExportError is raised if the
' worker threw; otherwise ExportComplete is raised and then OpenFile is called. PersonalInfo and
' ExportWithoutProfile are read by the worker, so set them before calling Export.
Imports Alrevo.Logbook
Imports System.Xml
Imports System.IO
Imports Alrevo.Converter

Namespace Alrevo.Export
Public Class UDCF : Inherits ExportBase

    ''' <summary>
    ''' Raised from ProgressChanged, which BackgroundWorker raises on the synchronization context of
    ''' the thread that called RunWorkerAsync. Progress stays within 0 to 100, and Message is the
    ''' text built in DoWork.
    ''' </summary>
    Public Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
    Public Event ExportComplete()
    ''' <summary>
    ''' Carries only the exception message. When it is raised, neither ExportComplete nor OpenFile
    ''' follows.
    ''' </summary>
    Public Event ExportError(ByVal Message As String)

    ' Background Worker to convert Obtavans
    Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Filter in the pipe-separated description|pattern form that file dialogs expect, with two
    ''' entries: .udcf and .xml.
    ''' </summary>
    Public Const SaveFileFilter As String = "UDCF (*.udcf)|*.udcf|XML File (*.xml)|*.xml"

    '-------------- Property Variables
    Private m_PersonalInfo As String = ""
    ''' <summary>
    ''' The constructor sets this to True, so rows without a profile are exported unless a caller
    ''' turns it off.
    ''' </summary>
    Private m_ExportWithoutProfile As Boolean

    '------------- Property
    Public Property PersonalInfo() As String
        Get
            Return m_PersonalInfo
        End Get
        Set(ByVal Value As String)
            m_PersonalInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, a row with an empty Profile still gets a DIVE with a one-depth sample. When
    ''' False, that row is skipped and does not count toward TOTALDIVES.
    ''' </summary>
    Public Property ExportWithoutProfile() As Boolean
        Get
            Return m_ExportWithoutProfile
        End Get
        Set(ByVal Value As Boolean)
            m_ExportWithoutProfile = Value
        End Set
    End Property

    Public Sub New()
        ' Joins country, city and place in PLACE. A row with Country "A", an empty City and Place
        ' "B" gives "A, , B".
        m_LocSeperator = ", "
        m_ExportWithoutProfile = True
    End Sub

    Public Overrides Sub Export()
        BWorker.WorkerReportsProgress = True
        ' A call made while the worker is still running is ignored rather than queued, and no
        ' event reports it.
        If Not (BWorker.IsBusy) Then BWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread and raises no events itself. Any exception thrown here ends the
    ''' run and reaches RunWorkerCompleted as e.Error.
    ''' </summary>
    Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Dim i As Integer
        Dim NumDives As Integer
        Dim Dive As DataRow
        Dim xmlDoc As XmlDocument
        Dim xmlcomment As XmlComment
        Dim xmlroot As XmlElement
        Dim xmlelement1 As XmlElement
        Dim xmlelement2 As XmlElement
        Dim xmlelement3 As XmlElement
        Dim xmlelement4 As XmlElement
        Dim xmlelement5 As XmlElement
        Dim xmlelement7 As XmlElement
        Dim xmlelement8 As XmlElement
        Dim profile As New ProfileBuilder
        Dim j As Integer
        Dim warnstr As String

        ' With zero rows the loop body never runs, so no division by zero occurs, and the saved
        ' file has an empty REPGROUP and TOTALDIVES 0.
        NumDives = m_DiveTable.Rows.Count

        '-------- XML File output
        If m_ExportFile <> "" Then
            '-------- Create XMLWriter
            xmlDoc = New XmlDocument

            'PROFILE Base Attribute
            xmlroot = xmlDoc.CreateElement("PROFILE")
            xmlroot.SetAttribute("UDCF", "1")
            xmlDoc.AppendChild(xmlroot)

            'UNITS
            xmlelement1 = xmlDoc.CreateElement("UNITS")
            xmlelement1.InnerText = "Metric"
            xmlroot.AppendChild(xmlelement1)
            ' Inserted before UNITS so the comment becomes the root's first child. The timestamp
            ' uses the current culture's format.
            xmlcomment = xmlDoc.CreateComment("UDCF file created by Diving Log 6.0 (www.logbook.example) at " & Now.ToString)
            xmlroot.InsertBefore(xmlcomment, xmlelement1)

            'DEVICE
            xmlelement1 = xmlDoc.CreateElement("DEVICE")
            xmlroot.AppendChild(xmlelement1)

            xmlelement2 = xmlDoc.CreateElement("VENDOR")
            xmlelement2.InnerText = "Example Vendor"
            xmlelement1.AppendChild(xmlelement2)

            xmlelement2 = xmlDoc.CreateElement("MODEL")
            xmlelement2.InnerText = "Diving Log"
            xmlelement1.AppendChild(xmlelement2)

            xmlelement2 = xmlDoc.CreateElement("VERSION")
            ' Taken from the running application's assembly version, so it changes with each build
            ' version.
            xmlelement2.InnerText = My.Application.Info.Version.ToString
            xmlelement1.AppendChild(xmlelement2)

            'ADDINFO
            xmlelement1 = xmlDoc.CreateElement("ADDINFO")
            xmlroot.AppendChild(xmlelement1)

            ' An empty PersonalInfo leaves PERSINFO out entirely rather than writing an empty
            ' element.
            If m_PersonalInfo <> "" Then
                xmlelement2 = xmlDoc.CreateElement("PERSINFO")
                xmlelement2.InnerText = m_PersonalInfo
                xmlelement1.AppendChild(xmlelement2)
            End If

            xmlelement2 = xmlDoc.CreateElement("TOTALDIVES")
            ' Set after the loop to the number of DIVE elements written.
            xmlelement2.InnerText = "0"
            xmlelement1.AppendChild(xmlelement2)


            'REPGROUP
            xmlelement7 = xmlDoc.CreateElement("REPGROUP")
            ' Holds nothing but DIVE elements. The TOTALDIVES update after the loop depends on
            ' this, because it counts this element's children.
            xmlroot.AppendChild(xmlelement7)

            '------ Process Dives - one XML Element per dive
            For i = 0 To m_DiveTable.Rows.Count - 1
                Dive = m_DiveTable.Rows(i)
                ' Deleted rows are skipped because reading their fields would throw. Rows that
                ' pass then face the profile check on the next line, which ExportWithoutProfile
                ' can override.
                If Dive.RowState <> DataRowState.Deleted Then

                    'Continue only if Profile exists or m_ExportWithoutProfile is set
                    If Not (Format.ToNormalString(Dive("Profile")) = "") Or m_ExportWithoutProfile = True Then
                        'DIVE
                        xmlelement8 = xmlDoc.CreateElement("DIVE")
                        xmlelement7.AppendChild(xmlelement8)

                        'PLACE
                        xmlelement1 = xmlDoc.CreateElement("PLACE")
                        ' Each of the three fields is converted to a string first, so a missing
                        ' city still yields both separators.
                        xmlelement1.InnerText = Format.ToNormalString(Dive("Country")) & m_LocSeperator & Format.ToNormalString(Dive("City")) & m_LocSeperator & Format.ToNormalString(Dive("Place"))
                        xmlelement8.AppendChild(xmlelement1)

                        'DATE
                        xmlelement1 = xmlDoc.CreateElement("DATE")
                        xmlelement8.AppendChild(xmlelement1)

                        xmlelement2 = xmlDoc.CreateElement("YEAR")
                        ' CDate throws when Divedate is null or not a date, which ends the export
                        ' through e.Error. The year is unpadded, while month and day are padded to
                        ' two digits, so 5 March gives "03" and "05".
                        xmlelement2.InnerText = CDate(Dive("Divedate")).Year.ToString
                        xmlelement1.AppendChild(xmlelement2)

                        xmlelement2 = xmlDoc.CreateElement("MONTH")
                        xmlelement2.InnerText = CDate(Dive("Divedate")).Month.ToString("00")
                        xmlelement1.AppendChild(xmlelement2)

                        xmlelement2 = xmlDoc.CreateElement("DAY")
                        xmlelement2.InnerText = CDate(Dive("Divedate")).Day.ToString("00")
                        xmlelement1.AppendChild(xmlelement2)

                        'TIME
                        If IsDate(Dive("Entrytime")) Then
                            ' TIME is written only when Entrytime parses as a date. Otherwise the
                            ' element is omitted rather than written as zero.
                            xmlelement1 = xmlDoc.CreateElement("TIME")
                            xmlelement8.AppendChild(xmlelement1)

                            xmlelement2 = xmlDoc.CreateElement("HOUR")
                            xmlelement2.InnerText = CDate(Dive("Entrytime")).Hour.ToString("00")
                            xmlelement1.AppendChild(xmlelement2)

                            xmlelement2 = xmlDoc.CreateElement("MINUTE")
                            xmlelement2.InnerText = CDate(Dive("Entrytime")).Minute.ToString("00")
                            xmlelement1.AppendChild(xmlelement2)
                        End If


                        'SURFACEINTERVAL
                        xmlelement1 = xmlDoc.CreateElement("SURFACEINTERVAL")
                        ' The same literal is written for every dive; no interval is computed from
                        ' the previous dive.
                        xmlelement1.InnerText = "infinity"
                        xmlelement8.AppendChild(xmlelement1)

                        'TEMPERATURE
                        xmlelement1 = xmlDoc.CreateElement("TEMPERATURE")
                        xmlelement1.InnerText = XML.NumberToXMLString(Dive("Watertemp"), 1)
                        xmlelement8.AppendChild(xmlelement1)

                        'DENSITY
                        If Format.ToNumericInt(Dive("Water")) = 1 Then
                            ' Water code 1 writes 1030.0 and code 2 writes 1000.0. Any other
                            ' value, including 0, omits DENSITY.
                            xmlelement1 = xmlDoc.CreateElement("DENSITY")
                            xmlelement1.InnerText = "1030.0"
                            xmlelement8.AppendChild(xmlelement1)
                        ElseIf Format.ToNumericInt(Dive("Water")) = 2 Then
                            xmlelement1 = xmlDoc.CreateElement("DENSITY")
                            xmlelement1.InnerText = "1000.0"
                            xmlelement8.AppendChild(xmlelement1)
                        End If

                        'ALTITUDE
                        xmlelement1 = xmlDoc.CreateElement("ALTITUDE")
                        ' Exact text match against the stored range label, mapped to its lower
                        ' bound, so "900 m - 1750 m" writes "900.0". Empty or unrecognised text
                        ' falls to "0.0", the same value the first range gives.
                        Select Case Format.ToNormalString(Dive("Altitude"))
                            Case "0 m - 900 m"
                                xmlelement1.InnerText = "0.0"
                            Case "900 m - 1750 m"
                                xmlelement1.InnerText = "900.0"
                            Case "1750 m - 2700 m"
                                xmlelement1.InnerText = "1750.0"
                            Case "2700 m - 4000 m"
                                xmlelement1.InnerText = "2700.0"
                            Case Else
                                xmlelement1.InnerText = "0.0"
                        End Select
                        xmlelement8.AppendChild(xmlelement1)

                        'GASES
                        xmlelement1 = xmlDoc.CreateElement("GASES")
                        xmlelement8.AppendChild(xmlelement1)

                        'MIX
                        xmlelement2 = xmlDoc.CreateElement("MIX")
                        xmlelement1.AppendChild(xmlelement2)

                        xmlelement3 = xmlDoc.CreateElement("MIXNAME")
                        ' The same literal is written to SWITCH in both SAMPLES branches, which is
                        ' how the samples name this mix. Changing one without the others breaks
                        ' that pairing.
                        xmlelement3.InnerText = "RealAir"
                        xmlelement2.AppendChild(xmlelement3)

                        'TANK
                        xmlelement3 = xmlDoc.CreateElement("TANK")
                        xmlelement2.AppendChild(xmlelement3)

                        xmlelement4 = xmlDoc.CreateElement("TANKVOLUME")
                        ' The volume comes from Tank.GetTanksize, which is given both Tanksize and
                        ' DblTank, rather than from Tanksize alone.
                        xmlelement4.InnerText = XML.NumberToXMLString((Tank.GetTanksize(Dive("Tanksize"), Dive("DblTank"))), 1)
                        xmlelement3.AppendChild(xmlelement4)

                        xmlelement4 = xmlDoc.CreateElement("PSTART")
                        xmlelement4.InnerText = XML.NumberToXMLString(Dive("PresS"), 1)
                        xmlelement3.AppendChild(xmlelement4)


                        xmlelement4 = xmlDoc.CreateElement("PEND")
                        xmlelement4.InnerText = XML.NumberToXMLString(Dive("PresE"), 1)
                        xmlelement3.AppendChild(xmlelement4)

                        'O2
                        xmlelement3 = xmlDoc.CreateElement("O2")
                        ' The fractions are fixed for every dive regardless of row data, and
                        ' together they sum to 1.00.
                        xmlelement3.InnerText = "0.21"
                        xmlelement2.AppendChild(xmlelement3)

                        'N2
                        xmlelement3 = xmlDoc.CreateElement("N2")
                        xmlelement3.InnerText = "0.79"
                        xmlelement2.AppendChild(xmlelement3)

                        'HE
                        xmlelement3 = xmlDoc.CreateElement("HE")
                        xmlelement3.InnerText = "0.00"
                        xmlelement2.AppendChild(xmlelement3)

                        'DELTAMODE
                        xmlelement1 = xmlDoc.CreateElement("DELTAMODE")
                        ' Written as an empty element.
                        xmlelement8.AppendChild(xmlelement1)

                        'SAMPLES
                        xmlelement5 = xmlDoc.CreateElement("SAMPLES")
                        xmlelement8.AppendChild(xmlelement5)

                        ' Repeats the profile test so that rows let through only by
                        ' ExportWithoutProfile take the single-sample branch.
                        If Not Format.ToNormalString(Dive("Profile")) = "" Then
                            'DELTA (sample interval)
                            xmlelement1 = xmlDoc.CreateElement("DELTA")
                            ' In this branch, DELTA is the profile's sample interval. The other
                            ' branch writes the dive time instead.
                            xmlelement1.InnerText = XML.NumberToXMLString(Dive("ProfileInt"), 1)
                            xmlelement5.AppendChild(xmlelement1)

                            'SWITCH
                            xmlelement1 = xmlDoc.CreateElement("SWITCH")
                            xmlelement1.InnerText = "RealAir"
                            xmlelement5.AppendChild(xmlelement1)

                            'Parse Profile
                            With profile
                                ' One builder is shared by all dives. This dive's interval and
                                ' profile text are assigned before CalcValues so the calculation
                                ' and the sample loop below read the current dive.
                                .Interval = Format.ToNumericInt(Dive("ProfileInt"))
                                .Profile(1) = Format.ToNormalString(Dive("Profile"))
                                .CalcValues()

                                'Get dive samples and alarms
                                For j = 0 To CInt(.ProfilePoints(1) - 1)
                                    'D
                                    xmlelement1 = xmlDoc.CreateElement("D")
                                    ' One D per profile point, in point order, with any ALARM
                                    ' elements for that point following its depth.
                                    xmlelement1.InnerText = XML.NumberToXMLString(.GetDepth(j, True), 2)
                                    xmlelement5.AppendChild(xmlelement1)

                                    'check for alarms
                                    warnstr = .GetWarningString(j)
                                    ' warnstr is read one character per flag: positions 1 to 5
                                    ' give DECO, RBT, ASCENT, ERROR and BREATH, always in that
                                    ' order. For example, "10001" adds DECO and BREATH after that
                                    ' D. A missing or non-numeric character makes CDbl throw,
                                    ' ending the export through e.Error.
                                    If CDbl(Mid(warnstr, 1, 1)) <> 0 Then 'Deco stop
                                        xmlelement1 = xmlDoc.CreateElement("ALARM")
                                        xmlelement1.InnerText = "DECO"
                                        xmlelement5.AppendChild(xmlelement1)
                                    End If
                                    If CDbl(Mid(warnstr, 2, 1)) <> 0 Then 'RBT
                                        xmlelement1 = xmlDoc.CreateElement("ALARM")
                                        xmlelement1.InnerText = "RBT"
                                        xmlelement5.AppendChild(xmlelement1)
                                    End If
                                    If CDbl(Mid(warnstr, 3, 1)) <> 0 Then 'FastAscent
                                        xmlelement1 = xmlDoc.CreateElement("ALARM")
                                        xmlelement1.InnerText = "ASCENT"
                                        xmlelement5.AppendChild(xmlelement1)
                                    End If
                                    If CDbl(Mid(warnstr, 4, 1)) <> 0 Then 'Missed deco
                                        xmlelement1 = xmlDoc.CreateElement("ALARM")
                                        xmlelement1.InnerText = "ERROR"
                                        xmlelement5.AppendChild(xmlelement1)
                                    End If
                                    If CDbl(Mid(warnstr, 5, 1)) <> 0 Then 'Air supply low
                                        xmlelement1 = xmlDoc.CreateElement("ALARM")
                                        xmlelement1.InnerText = "BREATH"
                                        xmlelement5.AppendChild(xmlelement1)
                                    End If
                                Next
                            End With
                        Else
                            'DELTA (dive time)
                            xmlelement1 = xmlDoc.CreateElement("DELTA")
                            ' Without a profile, SAMPLES holds a single step: DELTA taken from
                            ' Divetime and one D taken from Depth.
                            xmlelement1.InnerText = XML.NumberToXMLString(Dive("Divetime"), 1)
                            xmlelement5.AppendChild(xmlelement1)

                            'SWITCH
                            xmlelement1 = xmlDoc.CreateElement("SWITCH")
                            xmlelement1.InnerText = "RealAir"
                            xmlelement5.AppendChild(xmlelement1)

                            'D
                            xmlelement1 = xmlDoc.CreateElement("D")
                            xmlelement1.InnerText = XML.NumberToXMLString(Dive("Depth"), 1)
                            xmlelement5.AppendChild(xmlelement1)
                        End If

                    End If
                End If
                ' NumDives counts every row, deleted ones included, just as i walks every row,
                ' so the percentage ends at 100. CInt rounds halves to even, so 1/8*100 = 12.5
                ' reports 12.
                BWorker.ReportProgress(CInt((i + 1) / NumDives * 100), Common.lngDLL.LoadText(12036) & " " & (i + 1).ToString & "/" & NumDives.ToString)
            Next i
            ' Item returns the first child element of that name, and REPGROUP's child count equals
            ' the number of DIVE elements written. For example, 10 rows with 2 deleted and 3
            ' without a profile (flag False) give 5.
            xmlroot.Item("ADDINFO").Item("TOTALDIVES").InnerText = xmlelement7.ChildNodes.Count.ToString
            ' XmlDocument.Save overwrites an existing file at this path. Until this call, nothing
            ' has been written to disk.
            xmlDoc.Save(m_ExportFile)

        End If

    End Sub

    ''' <summary>
    ''' UserState is always the message string passed to ReportProgress in DoWork, so ToString
    ''' yields that text.
    ''' </summary>
    Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ' Drops any report above 100.
        If e.ProgressPercentage <= 100 Then
            RaiseEvent ExportProgress(e.ProgressPercentage, e.UserState.ToString)
        End If
    End Sub

    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' e.Error is set when DoWork threw. Returning here keeps OpenFile from running after a
        ' failed export.
        If e.Error IsNot Nothing Then
            RaiseEvent ExportError(e.Error.Message)
            Return
        End If
        ' Also reached when the export path was empty and DoWork saved no file, so OpenFile still
        ' runs in that case.
        RaiseEvent ExportComplete()
        OpenFile()
    End Sub
End Class
End Namespace
