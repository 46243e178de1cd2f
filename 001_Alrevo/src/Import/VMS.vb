' Reads dive log XML files and turns each into a Logbook.Dive for a closed-circuit rebreather.
' CreatePreview loads every file in m_ImportFiles and lists its start date and time. Import then
' loads either all files or only those whose array index is in m_PreviewListSel, so the selection
' indices must refer to the same m_ImportFiles array. For each file, Import fills the dive header
' and gas list, builds the sample profiles through a ProfileBuilder, and adds the dive to a list
' and/or a table. Each file is reported through ImportProgress, and a file that throws raises
' ImportError, after which the loop moves on to the next file.
Namespace Alrevo.Import
Public Class VMS
    Inherits ImportBase

    Public Overrides Sub CreatePreview()
        Dim XmlDoc As New Xml.XmlDocument
        Dim Element As Xml.XmlNode
        Dim DateTime As DateTime
        ClearPreview()
        ' Preview entries are added in file order, so preview position Fnr is the file index that
        ' Import later looks for in m_PreviewListSel.
        For Fnr As Integer = 0 To UBound(m_ImportFiles)
            m_ImportFile = m_ImportFiles(Fnr)
            ' With no resolver, Load does not fetch external DTDs or entities that the file refers
            ' to.
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(m_ImportFile)
            Element = XmlDoc.SelectSingleNode("dive/summary")
            DateTime = CDate(Converter.XML.GetXMLValue(Element.Attributes("time-datum"), Converter.XML.NodeType.TypeDate))
            ' The preview time is the time-datum date plus time-start seconds. For example, a
            ' midnight date with time-start 36000 shows 10:00.
            DateTime = DateTime.AddSeconds(Converter.XML.GetXMLValue(Element.Attributes("time-start"), Converter.XML.NodeType.TypeInteger))
            m_PreviewList.Add(DateTime.ToShortDateString & " " & DateTime.ToShortTimeString)
        Next
    End Sub

    Public Overrides Sub Import()
        Dim DiveNr As Integer
        Dim CurCount As Integer
        Dim TotalCount As Integer
        Dim Dive As Logbook.Dive
        Dim PB As New Logbook.ProfileBuilder
        Dim XmlDoc As New Xml.XmlDocument
        Dim Temp As Single
        Dim Depth As Single
        Dim HPInert As Single
        Dim HPO2 As Single
        Dim PpO2 As Single
        Dim Cell1 As Single
        Dim Cell2 As Single
        Dim Cell3 As Single
        Dim MixNr As Integer
        Dim ElementDive As Xml.XmlNode
        Dim Element As Xml.XmlNode
        Dim Elements As Xml.XmlNodeList
        Dim DateTime As DateTime
        Dim Tank As Alrevo.Logbook.Tank
        Dim TankArray As New Dictionary(Of Integer, Alrevo.Logbook.Tank)
        Dim UpdateID As Integer
        ClearDives()
        CurCount = 0
        DiveNr = 0
        ' TotalCount is the denominator passed with every progress event.
        If m_ImportAll Then
            TotalCount = m_ImportFiles.Length
        Else
            TotalCount = m_PreviewListSel.Count
        End If
        For Fnr As Integer = 0 To UBound(m_ImportFiles)
            If m_PreviewListSel.Contains(Fnr) Or m_ImportAll Then
                Try
                    m_ImportFile = m_ImportFiles(Fnr)
                    XmlDoc.XmlResolver = Nothing
                    XmlDoc.Load(m_ImportFile)

                    Dive = New Logbook.Dive
                    ' The provisional number follows the last existing dive number. DiveNr
                    ' separately counts the files attempted in this run, starting at 1.
                    UpdateID = GetLastDiveNumber() + 1
                    DiveNr = DiveNr + 1
                    Dive.Number = UpdateID
                    Dive.Computer = "VMS RedBare"

                    ElementDive = XmlDoc.SelectSingleNode("dive")
                    Element = ElementDive.SelectSingleNode("summary")
                    DateTime = CDate(Converter.XML.GetXMLValue(Element.SelectSingleNode("calculated").Attributes("start-date"), Converter.XML.NodeType.TypeDate))
                    Dive.Divedate = DateTime.ToShortDateString
                    Dive.Entrytime = Converter.Format.ToEntrytime(DateTime)
                    ' The duration is in seconds, and VB "/" gives a fractional result. For
                    ' example, 2730 gives 45.5.
                    Dive.Divetime = Converter.XML.GetXMLValue(Element.SelectSingleNode("calculated").Attributes("duration"), Converter.XML.NodeType.TypeInteger) / 60
                    Dive.Depth = Converter.XML.GetXMLValue(Element.Attributes("max-depth"), Converter.XML.NodeType.TypeDouble)
                    Dive.DepthAvg = Converter.XML.GetXMLValue(Element.SelectSingleNode("calculated").Attributes("average-depth"), Converter.XML.NodeType.TypeDouble)
                    Dive.CNS = Converter.XML.GetXMLValue(Element.SelectSingleNode("tissues").Attributes("cns"), Converter.XML.NodeType.TypeDouble)
                    Dive.SupplyType = Logbook.eSupplyType.CCR
                    ' The dictionary is reused across files, so it must be cleared for each dive.
                    TankArray.Clear()
                    Elements = Element.SelectNodes("gasses/gas")
                    For Each Element In Elements
                        If Converter.XML.GetXMLValue(Element.Attributes("active"), Converter.XML.NodeType.TypeInteger) = 1 Then
                            ' The tank ID is the count before adding, so active gases get IDs 0,
                            ' 1, 2… in file order, whatever their index attribute says.
                            Tank = New Alrevo.Logbook.Tank(TankArray.Count)
                            Tank.He = Converter.XML.GetXMLValue(Element.Attributes("he"), Converter.XML.NodeType.TypeDouble)
                            ' Oxygen is the remainder after helium and nitrogen. For example, he
                            ' 20 and n2 50 give O2 30.
                            Tank.O2 = 100 - Tank.He - Converter.XML.GetXMLValue(Element.Attributes("n2"), Converter.XML.NodeType.TypeDouble)
                            ' Keyed by the file's own gas index. A repeated index makes
                            ' Dictionary.Add throw, which the Catch below reports before skipping
                            ' that file.
                            TankArray.Add(Converter.XML.GetXMLValue(Element.Attributes("index"), Converter.XML.NodeType.TypeInteger), Tank)
                            ' The first active gas becomes the dive's main mix, and later active
                            ' gases go to TankList.
                            If TankArray.Count = 1 Then
                                Dive.O2 = Tank.O2
                                Dive.He = Tank.He
                            Else
                                Dive.TankList.Add(Tank)
                            End If
                        End If
                    Next

                    PB.Clear()
                    PB.Interval = Converter.XML.GetXMLValue(ElementDive.Attributes("record-interval"), Converter.XML.NodeType.TypeInteger)
                    Elements = ElementDive.SelectNodes("data/row")
                    For Each Element In Elements
                        PpO2 = Converter.XML.GetXMLValue(Element.Attributes("setpoint"), Converter.XML.NodeType.TypeDouble)
                        Cell1 = Converter.XML.GetXMLValue(Element.Attributes("po2-cell-1"), Converter.XML.NodeType.TypeDouble)
                        Cell2 = Converter.XML.GetXMLValue(Element.Attributes("po2-cell-2"), Converter.XML.NodeType.TypeDouble)
                        Cell3 = Converter.XML.GetXMLValue(Element.Attributes("po2-cell-3"), Converter.XML.NodeType.TypeDouble)
                        Temp = Converter.XML.GetXMLValue(Element.Attributes("temp"), Converter.XML.NodeType.TypeDouble)
                        Depth = Converter.XML.GetXMLValue(Element.Attributes("depth"), Converter.XML.NodeType.TypeDouble)
                        HPInert = Converter.XML.GetXMLValue(Element.Attributes("hp-dil"), Converter.XML.NodeType.TypeDouble)
                        HPO2 = Converter.XML.GetXMLValue(Element.Attributes("hp-02"), Converter.XML.NodeType.TypeDouble)
                        MixNr = Converter.XML.GetXMLValue(Element.Attributes("gas-no"), Converter.XML.NodeType.TypeInteger)
                        ' Converts the row's gas number from the file index to the tank ID.
                        ' Numbers not in the dictionary pass through unchanged.
                        If TankArray.ContainsKey(MixNr) Then MixNr = TankArray(MixNr).ID
                        ' Every row appends one sample to channels 1, 2, 3 and 5, which keeps the
                        ' channels aligned sample for sample.
                        PB.Append1(Depth)
                        PB.Append2(Temp, HPInert, MixNr, 0)
                        PB.Append3(HPO2, 0, 0, 0)
                        PB.Append5(Cell1, Cell2, Cell3, 0, 0, PpO2)
                    Next
                    ' The profile is closed off before CalcValues runs, and the pressure and
                    ' profile values are read only after both calls.
                    PB.EnsureZeroDepthEnd()
                    PB.CalcValues()

                    ' Start and end pressure come from the builder's maximum and minimum of its
                    ' first pressure channel.
                    Dive.PresS = PB.MaxPress1(True)
                    Dive.PresE = PB.MinPress1(True)
                    Dive.ProfileInt = PB.Interval
                    Dive.Profile = PB(1)
                    Dive.Profile2 = PB(2)
                    Dive.Profile3 = PB(3)
                    Dive.Profile5 = PB(5)

                    If m_AddToList Then
                        m_DiveList.Add(Dive)
                    End If

                    If m_AddToTable Then
                        ' When updating, each imported dive consumes the first pending ID in
                        ' order. Once that list is empty, the remaining dives are added as new
                        ' ones.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            ' The number AddDiveToTable returns replaces UpdateID and is what the
                            ' progress event reports.
                            UpdateID = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            UpdateID = AddDiveToTable(Dive, m_DiveTable)
                        End If
                    End If
                    CurCount = CurCount + 1
                    RaiseEvent ImportProgress(DiveNr, UpdateID, CurCount, TotalCount)
                Catch e As Exception
                    ' Any exception in one file is reported by message only, and the loop
                    ' continues with the next file.
                    RaiseEvent ImportError(e.Message)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' ImportNr receives DiveNr and AsNr receives the dive number that was assigned or returned by
    ''' the table.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Public Event ImportError(ErrorMessage As String)
End Class
End Namespace
