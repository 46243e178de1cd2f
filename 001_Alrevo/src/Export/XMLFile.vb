' Exports the dive rows of m_DiveTable as one XML document, built on a BackgroundWorker, and can
' then pack the saved file into a gzip or zip archive. Export starts the worker. DoWork builds the
' whole XmlDocument in memory with one Dive element per non-deleted row, pulls place coordinates,
' shop and trip names, tanks and marine life from Common.LogDB, and reports progress after each
' row. ProgressChanged and RunWorkerCompleted pass this on as the class's own events, and a
' successful run ends with OpenFile. Set the option properties before calling Export, because
' DoWork reads their backing fields while it runs.
Imports System.ComponentModel
Imports System.IO
Imports Ionic.Zip
Imports System.Xml
Imports Alrevo.Logbook


Namespace Alrevo.Export
Public Class XMLFile
    Inherits ExportBase

    ''' <summary>
    ''' Raised from ProgressChanged, which BackgroundWorker delivers through the synchronization
    ''' context captured by RunWorkerAsync, so a handler created on a UI thread may update controls
    ''' directly.
    ''' </summary>
    Public Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
    ''' <summary>
    ''' Raised whenever DoWork ends without an exception, even when m_ExportFile was empty and
    ''' nothing was written, and always before OpenFile runs.
    ''' </summary>
    Public Event ExportComplete()
    ''' <summary>
    ''' Carries only the exception's message; no file is opened when this is raised.
    ''' </summary>
    Public Event ExportError(ByVal Message As String)

    ''' <summary>
    ''' One worker per instance, bound through WithEvents so the Handles clauses below attach; it is
    ''' what lets Export refuse to start a second run on the same object.
    ''' </summary>
    WithEvents BWorker As New BackgroundWorker

    ''' <summary>
    ''' Save-dialog filter: the description and the pattern are separated by the pipe character.
    ''' </summary>
    Public Const SaveFileFilter As String = "XML File (*.xml)|*.xml"



#Region "Eigenschaften"
    ''' <summary>
    ''' Consulted only when ExportComments is True; it then chooses between the RTF-to-text
    ''' conversion and the raw stored text for the Comments element.
    ''' </summary>
    Private m_RTF2Plaintext As Boolean = True
    Public Property RTF2Plaintext() As Boolean
        Set(ByVal value As Boolean)
            m_RTF2Plaintext = value
        End Set
        Get
            Return m_RTF2Plaintext
        End Get
    End Property

    ''' <summary>
    ''' When False, which is the default, the Comments element is still written but left empty.
    ''' </summary>
    Private m_ExportComments As Boolean = False
    Public Property ExportComments() As Boolean
        Set(ByVal value As Boolean)
            m_ExportComments = value
        End Set
        Get
            Return m_ExportComments
        End Get
    End Property

    ''' <summary>
    ''' Same rule as ExportComments, applied to the Signature column: when False an empty Signature
    ''' element is written.
    ''' </summary>
    Private m_ExportSignature As Boolean = False
    Public Property ExportSignature() As Boolean
        Set(ByVal value As Boolean)
            m_ExportSignature = value
        End Set
        Get
            Return m_ExportSignature
        End Get
    End Property

    ''' <summary>
    ''' False (the default) expands the Profile column into P child elements and drops the Profile2
    ''' to Profile5 elements afterwards; True writes the raw text of all five profile columns
    ''' unchanged.
    ''' </summary>
    Private m_ProfileAsString As Boolean = False
    Public Property ProfileAsString() As Boolean
        Set(ByVal value As Boolean)
            m_ProfileAsString = value
        End Set
        Get
            Return m_ProfileAsString
        End Get
    End Property

    ''' <summary>
    ''' After saving, DoWork reads these values: None keeps the .xml file, while GZip and Zip
    ''' replace it with an archive of the same base name.
    ''' </summary>
    Public Enum eCompression
        None = 0
        Zip = 1
        GZip = 2
    End Enum
    Private m_Compression As eCompression = eCompression.None
    Public Property Compression() As eCompression
        Set(ByVal value As eCompression)
            m_Compression = value
        End Set
        Get
            Return m_Compression
        End Get
    End Property

#End Region

    ''' <summary>
    ''' WorkerReportsProgress must be True before the run starts, because
    ''' BackgroundWorker.ReportProgress throws InvalidOperationException otherwise. A call while a
    ''' run is still busy is ignored and raises no event.
    ''' </summary>
    Public Overrides Sub Export()

        BWorker.WorkerReportsProgress = True

        If Not BWorker.IsBusy = True Then
            BWorker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so it must not touch UI objects. Any exception thrown here
    ''' ends the run and arrives in RunWorkerCompleted as e.Error. Each Common.LogDB.LoadData call
    ''' replaces the shared DBTable, so its rows must be read before the next load.
    ''' </summary>
    Private Sub BWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork

        Dim Current As Integer
        Dim i, i2, u, Count As Integer
        Dim dRow As DataRow
        Dim doc As XmlDocument
        Dim xmlDec As XmlDeclaration
        Dim xRoot, xHeader, xObtavan, xTank, xDetails, xProfile, xMarine As XmlElement
        Dim sTmp, strLat, strLon As String
        Dim dDicDType As Dictionary(Of Integer, DiveType), dDicEquip As Dictionary(Of Integer, Equipment)
        Dim tnk As Tank
        Dim tl As List(Of Tank)

        ' One builder is reused for every dive; it is cleared before each profile is loaded.
        Dim profile As New ProfileBuilder

        ' Includes rows in the Deleted state, so the progress percentage is based on the full row
        ' count.
        Count = m_DiveTable.Rows.Count

        ' With an empty path nothing is built or written, yet RunWorkerCompleted still raises
        ' ExportComplete and calls OpenFile.
        If m_ExportFile <> "" Then
            'delete file if exists
            DeleteFile()

            ' Loaded once per run and used to turn the stored Divetype and UsedEquip values into
            ' text for every dive.
            dDicDType = Collections.GetDiveTypeDict
            dDicEquip = Collections.GetEquipmentDict

            'XmlDocument erzeugen
            doc = New XmlDocument()

            'XmlRootElement erzeugen 
            xRoot = doc.CreateElement("Alrevo")
            xRoot.SetAttribute("DBVersion", Alrevo.Logbook.Info.DBVersion.ToString)
            doc.AppendChild(xRoot)

            'XmlDeklaration
            xmlDec = doc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
            ' The declaration must precede the root element; XmlDocument.Save then writes it as
            ' the first line with UTF-8 encoding.
            doc.InsertBefore(xmlDec, xRoot)

            xHeader = doc.CreateElement("Header")
            xRoot.AppendChild(xHeader)

            xDetails = doc.CreateElement("AppName")
            xDetails.InnerText = "Diving Log 6.0"
            xHeader.AppendChild(xDetails)

            xDetails = doc.CreateElement("AppVersion")
            xDetails.InnerText = My.Application.Info.Version.ToString()
            xHeader.AppendChild(xDetails)

            xDetails = doc.CreateElement("ExportDate")
            ' The colons are escaped so the current culture's time separator cannot replace them;
            ' no zone suffix is written even though the value is UTC.
            xDetails.InnerText = DateTime.UtcNow.ToString("yyyy-MM-ddTHH\:mm\:ss")
            xHeader.AppendChild(xDetails)

            ' From here on xHeader points at Logbook, the parent of every Dive element, and no
            ' longer at Header.
            xHeader = doc.CreateElement("Logbook")
            xRoot.AppendChild(xHeader)
            For i = 0 To m_DiveTable.Rows.Count - 1
                dRow = m_DiveTable.Rows(i)
                ' Deleted rows produce no element but still advance the progress count below.
                If Not dRow.RowState = DataRowState.Deleted Then
                    xObtavan = doc.CreateElement("Dive")
                    xObtavan.SetAttribute("ID", dRow("ID").ToString)

                    If IsDBNull(dRow("UUID")) Then
                        sTmp = ""
                    Else
                        Dim g As Guid
                        ' The stored value is parsed as a Guid and rewritten in the hyphenated
                        ' 36-character D format in upper case; a value that is not a GUID throws
                        ' and ends the whole export through e.Error.
                        g = New Guid(dRow("UUID").ToString)
                        sTmp = g.ToString("D").ToUpper
                    End If

                    xObtavan.SetAttribute("UUID", sTmp)

                    If IsDBNull(dRow("Updated")) Then
                        sTmp = ""
                    Else
                        ' The value is turned into a string, parsed back with the current culture,
                        ' and written without a zone suffix.
                        sTmp = DateTime.Parse(Converter.Format.ToNormalString(dRow("Updated"))).ToString("yyyy-MM-ddTHH\:mm\:ss")
                    End If

                    xObtavan.SetAttribute("Updated", sTmp)

                    'Add subnodes to the obtavan element
                    For u = 0 To dRow.Table.Columns.Count - 1
                        'skip IDs that won´t need to be stored
                        Select Case dRow.Table.Columns(u).ColumnName
                            ' These columns are written elsewhere: ID, UUID and Updated as
                            ' attributes of Dive, and the four ID columns as attributes of the
                            ' Country, City, Place and Buddy elements.
                            Case "ID", "UUID", "Updated", "CountryID", "CityID", "PlaceID", "BuddyIDs"
                                Continue For
                            Case Else
                        End Select

                        ' The element takes the column's name, so each remaining column yields an
                        ' element even when its value is DBNull, in which case it stays empty.
                        xDetails = doc.CreateElement(dRow.Table.Columns(u).ColumnName)
                        If Not IsDBNull(dRow(u)) Then
                            Select Case dRow.Table.Columns(u).ColumnName
                                Case "Divedate"
                                    ' Divedate keeps only the date part and Entrytime only hours
                                    ' and minutes, with the colon escaped for the same reason as
                                    ' the export date.
                                    xDetails.InnerText = DateTime.Parse(dRow(u).ToString).ToString("yyyy-MM-dd")
                                Case "Entrytime"
                                    xDetails.InnerText = DateTime.Parse(dRow(u).ToString).ToString("HH\:mm")
                                Case "Country"
                                    xDetails.SetAttribute("ID", Converter.Format.ToNormalString(dRow("CountryID")))
                                    xDetails.SetAttribute("Name", dRow(u).ToString)
                                Case "City"
                                    xDetails.SetAttribute("ID", Converter.Format.ToNormalString(dRow("CityID")))
                                    xDetails.SetAttribute("Name", dRow(u).ToString)
                                Case "Place"
                                    xDetails.SetAttribute("ID", Converter.Format.ToNormalString(dRow("PlaceID")))
                                    xDetails.SetAttribute("Name", dRow(u).ToString)

                                    ' Loads the place's coordinates into the shared DBTable.
                                    ' Exactly one returned row is required; zero or several rows
                                    ' leave both coordinates empty.
                                    Common.LogDB.LoadData("SELECT Lat, Lon FROM Place WHERE ID=" & Converter.Format.ToNumericInt(dRow("PlaceID")).ToString, "Details")

                                    If Common.LogDB.DBTable.Rows.Count = 1 Then
                                        'Add geo data
                                        strLon = Converter.Format.ToNormalString(Common.LogDB.DBTable.Rows(0)("Lon"))
                                        If Not strLon = "" Then
                                            ' The stored WG84 text is converted to a double and
                                            ' then to the XML number format; an empty value stays
                                            ' empty rather than being converted.
                                            strLon = Converter.XML.NumberToXMLString(Converter.Geo.WG84ToDouble(strLon))
                                        End If
                                        strLat = Converter.Format.ToNormalString(Common.LogDB.DBTable.Rows(0)("Lat"))
                                        If Not strLat = "" Then
                                            strLat = Converter.XML.NumberToXMLString(Converter.Geo.WG84ToDouble(strLat))
                                        End If
                                    Else
                                        strLat = ""
                                        strLon = ""
                                    End If

                                    ' Lat and Lon children are always added under Place, even when
                                    ' empty, so every Place element has the same shape.
                                    Dim xLat, xLon As System.Xml.XmlElement

                                    xLat = doc.CreateElement("Lat")
                                    xLat.InnerText = strLat
                                    xDetails.AppendChild(xLat)

                                    xLon = doc.CreateElement("Lon")
                                    xLon.InnerText = strLon
                                    xDetails.AppendChild(xLon)
                                Case "ShopID"
                                    ' The element created above with the column name is replaced,
                                    ' so a non-null ShopID is written as Shop carrying both ID and
                                    ' Name attributes; a null ShopID keeps the ShopID element
                                    ' name.
                                    xDetails = doc.CreateElement("Shop")
                                    xDetails.SetAttribute("ID", Converter.Format.ToNormalString(dRow("ShopID")))
                                    xDetails.SetAttribute("Name", CStr(Common.LogDB.SQLScalar("SELECT First(ShopName) FROM Shop WHERE ID=" & Converter.Format.ToNumericInt(dRow("ShopID")).ToString, "")))
                                Case "TripID"
                                    ' Same replacement as for ShopID: a non-null TripID becomes a
                                    ' Trip element holding the ID and the looked-up trip name.
                                    xDetails = doc.CreateElement("Trip")
                                    xDetails.SetAttribute("ID", Converter.Format.ToNormalString(dRow("TripID")))
                                    xDetails.SetAttribute("Name", CStr(Common.LogDB.SQLScalar("SELECT First(TripName) FROM Trip WHERE ID=" & Converter.Format.ToNumericInt(dRow("TripID")).ToString, "")))
                                Case "Buddy"
                                    ' The buddy IDs and names are copied as stored, without being
                                    ' split into separate elements.
                                    xDetails.SetAttribute("IDs", Converter.Format.ToNormalString(dRow("BuddyIDs")))
                                    xDetails.SetAttribute("Names", dRow(u).ToString)
                                Case "Comments"
                                    If m_ExportComments = True Then
                                        If m_RTF2Plaintext = True Then
                                            xDetails.InnerText = Converter.RTF.ToText(dRow(u).ToString)
                                        Else
                                            xDetails.InnerText = dRow(u).ToString
                                        End If
                                    End If
                                Case "Signature"
                                    If m_ExportSignature = True Then
                                        xDetails.InnerText = dRow(u).ToString
                                    End If
                                Case "Divetype"
                                    ' The dictionary loaded at the start converts the stored value
                                    ' into readable text; UsedEquip below works the same way with
                                    ' the equipment dictionary.
                                    xDetails.InnerText = DiveType.GetDiveTypeString(dDicDType, dRow(u).ToString)
                                Case "UsedEquip"
                                    xDetails.InnerText = Equipment.GetEquipmentString(dDicEquip, dRow(u).ToString)
                                Case "Visibility"
                                    ' The enum member's name is written instead of the stored
                                    ' number; Entry, Water and Tanktype follow the same pattern
                                    ' with their own enums.
                                    xDetails.InnerText = [Enum].GetName(GetType(eVisibility), dRow(u))
                                Case "Entry"
                                    xDetails.InnerText = [Enum].GetName(GetType(eEntryType), dRow(u))
                                Case "Water"
                                    xDetails.InnerText = [Enum].GetName(GetType(eWaterType), dRow(u))
                                Case "Tanktype"
                                    xDetails.InnerText = [Enum].GetName(GetType(eTankType), dRow(u))
                                Case "Profile", "Profile2", "Profile3", "Profile4", "Profile5"
                                    ' Only the Profile column starts the expansion. Profile2 to
                                    ' Profile5 also reach this case but write nothing when
                                    ' ProfileAsString is False, and their empty elements are
                                    ' removed after the dive is built. The interval and all five
                                    ' strings must be loaded before CalcValues.
                                    If m_ProfileAsString = False AndAlso dRow.Table.Columns(u).ColumnName = "Profile" Then
                                        profile.Clear()
                                        profile.Interval = Converter.Format.ToNumericInt(dRow("ProfileInt"))
                                        profile(1) = Converter.Format.ToNormalString(dRow("Profile"))
                                        profile(2) = Converter.Format.ToNormalString(dRow("Profile2"))
                                        profile(3) = Converter.Format.ToNormalString(dRow("Profile3"))
                                        profile(4) = Converter.Format.ToNormalString(dRow("Profile4"))
                                        profile(5) = Converter.Format.ToNormalString(dRow("Profile5"))
                                        profile.CalcValues()

                                        ' ProfilePoints(1) is the point count of the first
                                        ' profile; with 3 points i2 runs 0, 1, 2, and with 0
                                        ' points no P elements are written.
                                        For i2 = 0 To CInt(profile.ProfilePoints(1) - 1)
                                            xProfile = doc.CreateElement("P")
                                            xProfile.SetAttribute("Time", profile.GetSeconds(i2).ToString)

                                            xTank = doc.CreateElement("Depth")
                                            ' Depth uses 2 decimals, temperature and the three
                                            ' pressures use 1, and the remaining values use the
                                            ' converter's default formatting.
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetDepth(CLng(i2)), 2)
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("Temp")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetTemperature(CLng(i2)), 1)
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("Warning")
                                            xTank.InnerText = profile.GetWarningString(i2)
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("Press1")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetPress1(CLng(i2)), 1)
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("Press2")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetPress2(CLng(i2)), 1)
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("Press3")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetPress3(CLng(i2)), 1)
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("RBT")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetRBT(i2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("Heartrate")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetHeartrate(i2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("TankID")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetTankID(i2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("Compass")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetCompass(i2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("DecoTime")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetDecoTime(i2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("StopTime")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetStopTime(i2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("StopDepth")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetStopDepth(CLng(i2)))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("PPO21")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetPPO2(i2, 1))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("PPO22")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetPPO2(i2, 2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("PPO23")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetPPO2(i2, 3))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("OTU")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetOTU(i2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("CNS")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetCNS(i2))
                                            xProfile.AppendChild(xTank)

                                            xTank = doc.CreateElement("Setpoint")
                                            xTank.InnerText = Converter.XML.NumberToXMLString(profile.GetSetpoint(i2))
                                            xProfile.AppendChild(xTank)

                                            ' xTank is only a scratch variable for each value
                                            ' element here; each finished P element goes under the
                                            ' Profile element.
                                            xDetails.AppendChild(xProfile)
                                        Next
                                    ElseIf m_ProfileAsString = True Then
                                        xDetails.InnerText = dRow(u).ToString
                                    End If
                                Case Else
                                    ' Fallback by column type: Int32 uses default number
                                    ' formatting, Double and Single use 2 decimals, and any other
                                    ' type uses ToString, which depends on culture for values such
                                    ' as dates.
                                    Select Case Type.GetTypeCode(dRow.Table.Columns(u).DataType)
                                        Case TypeCode.Int32
                                            xDetails.InnerText = Converter.XML.NumberToXMLString(dRow(u))
                                        Case TypeCode.Double, TypeCode.Single
                                            xDetails.InnerText = Converter.XML.NumberToXMLString(dRow(u), 2)
                                        Case Else
                                            xDetails.InnerText = dRow(u).ToString
                                    End Select
                            End Select
                        End If

                        ' Appended in column order whether or not a value was written.
                        xObtavan.AppendChild(xDetails)
                    Next

                    'Insert tank data
                    tl = Collections.GetTankList(CInt(dRow("ID")))
                    ' The Tanks element is always appended, so a dive without tanks gets an empty
                    ' Tanks element.
                    xDetails = doc.CreateElement("Tanks")

                    For Each tnk In tl
                        xTank = doc.CreateElement("Tank")
                        xTank.SetAttribute("ID", CStr(tnk.ID))

                        Dim xTankO2, xTankHe, xTankSize, xTankType, xTankDouble, xTankRebreather, xTankPresS, xTankPresE, xTankPresW As XmlElement

                        xTankO2 = doc.CreateElement("O2")
                        xTankO2.InnerText = Converter.XML.NumberToXMLString(tnk.O2, 1)
                        xTank.AppendChild(xTankO2)

                        xTankHe = doc.CreateElement("He")
                        xTankHe.InnerText = Converter.XML.NumberToXMLString(tnk.He, 1)
                        xTank.AppendChild(xTankHe)

                        xTankSize = doc.CreateElement("Tanksize")
                        xTankSize.InnerText = Converter.XML.NumberToXMLString(tnk.Tanksize, 1)
                        xTank.AppendChild(xTankSize)

                        xTankType = doc.CreateElement("Tanktype")
                        ' The stored tank type is converted to an integer first so that
                        ' Enum.GetName receives a plain integer for eTankType.
                        Dim ttid As Integer = Converter.Format.ToNumericInt(tnk.Tanktype)
                        xTankType.InnerText = [Enum].GetName(GetType(eTankType), ttid)
                        xTank.AppendChild(xTankType)

                        xTankDouble = doc.CreateElement("DblTank")
                        xTankDouble.InnerText = tnk.DblTank.ToString
                        xTank.AppendChild(xTankDouble)
                        xTankRebreather = doc.CreateElement("Rebreather")
                        xTankRebreather.InnerText = tnk.Rebreather.ToString
                        xTank.AppendChild(xTankRebreather)

                        xTankPresS = doc.CreateElement("PresS")
                        xTankPresS.InnerText = Converter.XML.NumberToXMLString(tnk.PresS, 1)
                        xTank.AppendChild(xTankPresS)

                        xTankPresE = doc.CreateElement("PresE")
                        xTankPresE.InnerText = Converter.XML.NumberToXMLString(tnk.PresE, 1)
                        xTank.AppendChild(xTankPresE)

                        xTankPresW = doc.CreateElement("PresW")
                        xTankPresW.InnerText = Converter.XML.NumberToXMLString(tnk.PresW, 1)
                        xTank.AppendChild(xTankPresW)

                        xDetails.AppendChild(xTank)
                    Next
                    xObtavan.AppendChild(xDetails)

                    'Marine
                    xMarine = doc.CreateElement("MarineLife")
                    ' Reset for each dive so the marine-life list from the previous dive is not
                    ' carried over.
                    sTmp = ""

                    ' Loads this dive's marine life into the shared DBTable, sorted by CommonName,
                    ' so the list order is stable between exports.
                    Common.LogDB.LoadData(String.Format("SELECT Fish.* FROM Fish INNER JOIN FishRel ON Fish.ID = FishRel.FishID WHERE FishRel.LogID={0} ORDER BY Fish.CommonName", Converter.Format.ToNumericInt(dRow("ID"))), "Details")

                    For Each dR As DataRow In Common.LogDB.DBTable.Rows
                        ' Commas inside a name become spaces so the list can be split on commas
                        ' again: "Moray, green" and "Octopus" give "Moray  green,Octopus" once the
                        ' trailing comma is trimmed. With no rows the element is empty.
                        sTmp &= dR("CommonName").ToString.Replace(",", " ") & ","
                    Next
                    xMarine.InnerText = sTmp.TrimEnd(","c)
                    xObtavan.AppendChild(xMarine)

                    ' Removes the Profile2 to Profile5 elements because the P points under Profile
                    ' already contain their data.
                    If m_ProfileAsString = False Then
                        xObtavan.RemoveChild(xObtavan.SelectSingleNode("Profile2"))
                        xObtavan.RemoveChild(xObtavan.SelectSingleNode("Profile3"))
                        xObtavan.RemoveChild(xObtavan.SelectSingleNode("Profile4"))
                        xObtavan.RemoveChild(xObtavan.SelectSingleNode("Profile5"))
                    End If
                    ' The Dive element is attached to Logbook only after its columns, tanks and
                    ' marine life are complete.
                    xHeader.AppendChild(xObtavan)
                End If

                Current = i + 1
                ' Count and Current both include deleted rows, so the last report is 100 %.
                BWorker.ReportProgress(CInt(Current / Count * 100), Common.lngDLL.LoadText(12036) & " " & Current.ToString & "/" & Count.ToString)
            Next

            ' Nothing reaches disk until every row has been processed, because the whole document
            ' is built in memory first.
            doc.Save(m_ExportFile)
            If m_Compression = eCompression.GZip Then
                ' The archive name replaces the extension, so export.xml becomes export.gz. The
                ' .xml is then deleted, and a failed delete is ignored, which leaves both files in
                ' place.
                Tools.File.Compress(m_ExportFile, IO.Path.ChangeExtension(m_ExportFile, "gz"))
                Try
                    IO.File.Delete(m_ExportFile)
                Catch ex As Exception

                End Try
            ElseIf m_Compression = eCompression.Zip Then
                ' Creates export.zip beside the XML file; the empty directory argument puts the
                ' entry at the archive root, and the Using block disposes the ZipFile after Save.
                Using z As New Ionic.Zip.ZipFile(IO.Path.ChangeExtension(m_ExportFile, "zip"))
                    z.AddFile(m_ExportFile, "")
                    z.Save()
                End Using
                Try
                    IO.File.Delete(m_ExportFile)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    Private Sub BWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ' Percentages above 100 are dropped here.
        If e.ProgressPercentage <= 100 Then
            ' UserState is the message string built in DoWork, so ToString returns it as it is.
            RaiseEvent ExportProgress(e.ProgressPercentage, e.UserState.ToString)
        End If
    End Sub
    ''' <summary>
    ''' This is raised whether DoWork finished normally or threw; an error raises ExportError.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' On failure only the message is passed on, and the method returns before ExportComplete
        ' or OpenFile.
        If e.Error IsNot Nothing Then
            RaiseEvent ExportError(e.Error.Message)
            Return
        End If
        RaiseEvent ExportComplete()
        ' Runs after the ExportComplete handlers have returned.
        OpenFile()
    End Sub

End Class

End Namespace
