' Reads dive logs stored as one XML file per dive (root element "dive") and turns them into
' logbook dives. CreatePreview loads each path in m_ImportFiles and adds one label per file to
' m_PreviewList, so preview index N always refers to file N. Import walks the same array and keeps
' a file when its index is in m_PreviewListSel or when m_ImportAll is set. For each kept file it
' reads location, comments, start time, preference values, gas mix and the waypoint depth profile,
' then hands the dive to the shared list or table helpers. Events report progress per file and
' failures.
Imports System.Xml
Imports Alrevo.Logbook

Namespace Alrevo.Import
    Public Class Workbench
        Inherits ImportBase


        Sub New()
            MyBase.New()

            ' Default folder for picking files: the per-user local application data folder plus a
            ' fixed subfolder, with a trailing backslash so file names can be appended directly.
            m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\DiveRite\db\"
        End Sub

        ''' <summary>
        ''' ImportNr is the 1-based file position, AsNr the dive number given to the dive (-1 when
        ''' that file failed), CurCount how many selected files have been handled so far and Count
        ''' the total expected.
        ''' </summary>
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)

        ''' <summary>
        ''' Builds one preview entry per file in order; a file that fails still gets an entry so the
        ''' preview stays aligned with m_ImportFiles.
        ''' </summary>
        Public Overrides Sub CreatePreview()

            Dim xDoc As XmlDocument = New XmlDocument()
            Dim xNode As XmlNode
            Dim xDate As Date
            Dim iErrors As Integer = 0
            Dim ID As Integer

            Call ClearPreview()


            For ID = 0 To UBound(m_ImportFiles)

                Try
                    m_ImportFile = m_ImportFiles(ID)
                    ' Clearing the resolver stops the loader from fetching external DTDs or
                    ' entities referenced by the file.
                    xDoc.XmlResolver = Nothing
                    xDoc.Load(m_ImportFile)

                    xNode = xDoc.SelectSingleNode("dive/date")

                    ' Any missing date node, missing attribute or out-of-range part throws here
                    ' and sends the file to the catch branch.
                    xDate = New Date(Converter.XML.GetXMLValue(xNode.Attributes("year"), Converter.XML.NodeType.TypeInteger),
                                     Converter.XML.GetXMLValue(xNode.Attributes("month"), Converter.XML.NodeType.TypeInteger),
                                     Converter.XML.GetXMLValue(xNode.Attributes("day"), Converter.XML.NodeType.TypeInteger),
                                     Converter.XML.GetXMLValue(xNode.Attributes("hour"), Converter.XML.NodeType.TypeInteger),
                                     Converter.XML.GetXMLValue(xNode.Attributes("min"), Converter.XML.NodeType.TypeInteger),
                                     Converter.XML.GetXMLValue(xNode.Attributes("sec"), Converter.XML.NodeType.TypeInteger))

                    m_PreviewList.Add(xDate.ToShortDateString & " " & Converter.Format.ToShortTimeString(xDate))

                Catch ex As Exception
                    ' Falls back to the bare file name as the label, so the entry shows which file
                    ' failed while keeping the index position.
                    m_PreviewList.Add(Tools.File.FileOnly(m_ImportFile))
                    iErrors += 1
                End Try
            Next
            ' Errors are counted across all files and reported once, e.g. three unreadable files
            ' give "3 dives could not be read."
            If iErrors > 0 Then
                RaiseEvent ImportError(iErrors & " dives could not be read.")
            End If
        End Sub

        ''' <summary>
        ''' Converts the selected files into Dive objects; each file is handled inside its own Try,
        ''' so one bad file only reports -1 and the loop continues.
        ''' </summary>
        Public Overrides Sub Import()

            Dim xDoc As New XmlDocument
            Dim xSubNode, xMainNode As XmlNode
            Dim xList As XmlNodeList
            Dim DiveNr, AsNr, I, CurCount, Count As Integer
            Dim Dive As Dive
            Dim xDate As Date
            Dim bIsFeet As Boolean
            Dim strComment As String
            Dim dblValue As Double
            Dim Profile As New ProfileBuilder

            Call ClearDives()

            CurCount = 0
            AsNr = 1
            ' With 5 files and selection {1, 3}, Count is 2 unless m_ImportAll is set, in which
            ' case it is 5.
            Count = If(m_ImportAll, UBound(m_ImportFiles) + 1, m_PreviewListSel.Count)

            For I = 0 To UBound(m_ImportFiles)
                If m_PreviewListSel.Contains(AsNr - 1) Or m_ImportAll Then

                    Try
                        m_ImportFile = m_ImportFiles(I)
                        xDoc.XmlResolver = Nothing
                        xDoc.Load(m_ImportFile)

                        xMainNode = xDoc.SelectSingleNode("dive")
                        Dive = New Dive
                        ' Each dive takes the next number after the highest known one; the value
                        ' is replaced below when the table assigns its own number.
                        DiveNr = GetLastDiveNumber() + 1

                        Dive.Number = DiveNr
                        Dive.Computer = "NiTek Q"

                        ' Location:
                        xList = xMainNode.SelectNodes("logging/attribute")
                        ' Only the "logging/attribute" entry whose key is "name" is used; if
                        ' several exist the last one wins.
                        For Each xSubNode In xList
                            If xSubNode.Attributes.GetNamedItem("key").Value = "name" Then
                                Dive.Place = xSubNode.Attributes.GetNamedItem("value").Value
                            End If
                        Next

                        xList = xMainNode.SelectNodes("logging/description/attribute")
                        strComment = ""
                        ' Every description attribute becomes one line; for values "a" and "b" the
                        ' text is "a\r\nb\r\n" before trimming.
                        For Each xSubNode In xList
                            strComment &= xSubNode.Attributes.GetNamedItem("value").Value & Chr(13) & Chr(10)
                        Next
                        ' TrimEnd removes every trailing CR and LF character, so "a\r\nb\r\n"
                        ' becomes "a\r\nb".
                        Dive.Comments = strComment.TrimEnd(vbCrLf.ToCharArray())

                        xSubNode = xMainNode.SelectSingleNode("date")

                        xDate = New Date(Converter.XML.GetXMLValue(xSubNode.Attributes("year"), Converter.XML.NodeType.TypeInteger),
                                         Converter.XML.GetXMLValue(xSubNode.Attributes("month"), Converter.XML.NodeType.TypeInteger),
                                         Converter.XML.GetXMLValue(xSubNode.Attributes("day"), Converter.XML.NodeType.TypeInteger),
                                         Converter.XML.GetXMLValue(xSubNode.Attributes("hour"), Converter.XML.NodeType.TypeInteger),
                                         Converter.XML.GetXMLValue(xSubNode.Attributes("min"), Converter.XML.NodeType.TypeInteger),
                                         Converter.XML.GetXMLValue(xSubNode.Attributes("sec"), Converter.XML.NodeType.TypeInteger))

                        ' Round-tripping through the short date string drops the time of day; the
                        ' time is kept separately in Entrytime.
                        Dive.Divedate = CDate(xDate.ToShortDateString)
                        Dive.Entrytime = Converter.Format.ToEntrytime(xDate)

                        '  Units:
                        '	 "feet" or "m"(=default)
                        '	 "fresh" or "salt"(=default)
                        xList = xMainNode.SelectNodes("preferences/attribute")
                        ' Reset per file so the unit choice of one file cannot leak into the next;
                        ' without a "units" entry values are taken as metres.
                        bIsFeet = False
                        For Each xSubNode In xList
                            If xSubNode.Attributes.GetNamedItem("key").Value = "maxdepth" Then
                                Dive.Depth = Converter.XML.GetXMLValue(xSubNode.Attributes("value"), Converter.XML.NodeType.TypeDouble)
                            End If
                            If xSubNode.Attributes.GetNamedItem("key").Value = "divetime" Then
                                Dive.Divetime = CDbl(Converter.XML.GetXMLValue(xSubNode.Attributes("value"), Converter.XML.NodeType.TypeInteger))
                            End If
                            If xSubNode.Attributes.GetNamedItem("key").Value = "profsamp" Then
                                Dive.ProfileInt = Converter.XML.GetXMLValue(xSubNode.Attributes("value"), Converter.XML.NodeType.TypeInteger)
                            End If
                            If xSubNode.Attributes.GetNamedItem("key").Value = "decodive" Then
                                Dive.Deco = Converter.Format.ToBoolean(xSubNode.Attributes.GetNamedItem("value").Value)
                            End If
                            If xSubNode.Attributes.GetNamedItem("key").Value = "units" Then
                                If xSubNode.Attributes.GetNamedItem("value").Value = "feet" Then
                                    bIsFeet = True
                                    ' Depth is converted here only if "maxdepth" appeared earlier
                                    ' in the attribute list than "units".
                                    Dive.Depth = Calculations.Units.ToMeter(Dive.Depth)
                                Else
                                    bIsFeet = False
                                End If
                            End If
                            If xSubNode.Attributes.GetNamedItem("key").Value = "freshsalt" Then
                                If xSubNode.Attributes.GetNamedItem("value").Value = "fresh" Then
                                    ' "fresh" stores 2, any other value stores 1; if the key is
                                    ' absent Water is left as the new Dive has it.
                                    Dive.Water = 2
                                Else
                                    Dive.Water = 1
                                End If
                            End If
                        Next

                        ' Gas
                        xSubNode = xMainNode.SelectSingleNode("gas")
                        ' "oc" selects open circuit; every other spmode value is treated as closed
                        ' circuit.
                        If xSubNode.Attributes.GetNamedItem("spmode").Value = "oc" Then
                            Dive.SupplyType = eSupplyType.OC
                        Else
                            Dive.SupplyType = eSupplyType.CCR
                        End If

                        Dive.O2 = Converter.XML.GetXMLValue(xSubNode.Attributes("fo2"), Converter.XML.NodeType.TypeDouble)
                        Dive.He = Converter.XML.GetXMLValue(xSubNode.Attributes("fhe"), Converter.XML.NodeType.TypeDouble)

                        ' Waypoint
                        Profile.Clear()
                        ' The profile sample spacing comes from the "profsamp" preference read
                        ' above.
                        Profile.Interval = Dive.ProfileInt
                        xList = xMainNode.SelectNodes("waypoint")
                        For Each xSubNode In xList
                            dblValue = Converter.XML.GetXMLValue(xSubNode.Attributes("depth"), Converter.XML.NodeType.TypeDouble)
                            ' bIsFeet is settled by the preference loop before waypoints are read,
                            ' so every depth sample is stored in metres.
                            If bIsFeet Then
                                dblValue = Calculations.Units.ToMeter(dblValue)
                            End If
                            Profile.Append1(dblValue)

                            ' The second profile series is filled only from waypoints that carry
                            ' extPPO2, so it may hold fewer points than the depth series.
                            If Converter.XML.AttributeExists(xSubNode, "extPPO2") Then
                                dblValue = Converter.XML.GetXMLValue(xSubNode.Attributes("extPPO2"), Converter.XML.NodeType.TypeDouble)
                                Profile.Append5(dblValue)
                            End If

                        Next
                        Profile.EnsureZeroDepthEnd()

                        Dive.Profile = Profile(1)
                        ' The second series is attached only when the builder reports it has data,
                        ' leaving Profile5 unset for files without extPPO2.
                        If Profile.ProfileAvailable(5) Then Dive.Profile5 = Profile(5)

                        If m_AddToList Then m_DiveList.Add(Dive)
                        If m_AddToTable Then
                            ' When updating, queued IDs are consumed front to back, one per dive;
                            ' once the queue is empty further dives are added as new rows.
                            If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                DiveNr = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                                UpdateIDs.RemoveAt(0)
                            Else
                                DiveNr = AddDiveToTable(Dive, m_DiveTable)
                            End If
                        End If

                        CurCount += 1 : RaiseEvent ImportProgress(AsNr, DiveNr, CurCount, Count)

                    Catch ex As Exception
                        ' Progress is still raised for a failed file, with -1 as dive number, so
                        ' CurCount always reaches Count.
                        CurCount += 1 : RaiseEvent ImportProgress(AsNr, -1, CurCount, Count)
                    End Try

                End If
                ' Advances for every file, selected or not, to keep AsNr one ahead of I.
                AsNr += 1
            Next
        End Sub
    End Class
End Namespace
