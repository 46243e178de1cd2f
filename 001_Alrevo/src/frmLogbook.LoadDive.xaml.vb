' Fills the logbook window's controls from one row of the Logbook table, or from a blank new row
' when DiveID is -1. The row is read into Common.LogDB.DBTable, then each column is formatted into
' its control, with depth, tank size, pressure, weight and temperature converted when the matching
' Common.Unit flag is set. Location and buddy combos are matched against their item lists, and SAC
' is computed either per tank or for the single tank. The profile strings then go into ProfileB,
' which builds tank and SAC profiles before the gauges are reset and DataChanged is cleared. All
' of this sits between LayoutCtrl.BeginInit and EndInit, and the early exit for a missing dive
' also calls EndInit.
Imports Alrevo.Controls
Imports Alrevo.Converter
Imports Alrevo.Calculations

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    Private Sub LoadDive(ByVal DiveID As Long)
        ' This is read before the row is loaded and picks the SAC path further down. tanks starts
        ' empty and is only filled when btk is True, so an empty dictionary later means the
        ' single-tank path was taken.
        Dim btk As Boolean = Logbook.Dive.HasMultipleTanks(CInt(DiveID))
        Dim f As Logbook.Location
        Dim blds As Logbook.BuddyGroup
        Dim tanks As New Dictionary(Of Integer, Logbook.Tank)

        'Beginn der Aktion
        Try
            ' benötigt laden bei einer Sortierung
            LayoutCtrl.BeginInit()
        Catch ex As System.Exception
            LayoutCtrl.EndInit()
        End Try

        'Daten auselesen
        Dim strsql As String = String.Format("SELECT * FROM Logbook WHERE ID={0}", DiveID)
        ' The query fills Common.LogDB.DBTable, which the rest of the method reads. For DiveID -1
        ' no row matches, but NewRow below still takes its columns from this table.
        Common.LogDB.LoadData(strsql, "Logbook")

        Dim row As DataRow
        If DiveID = -1 Then
            ' The new row is never added to the table and only serves as a value source. Its other
            ' columns stay DBNull, so every Format helper below sees nulls; for example, a last
            ' dive of 41 gives Number 42.
            row = Common.LogDB.DBTable.NewRow()
            row("Divedate") = Now.ToShortDateString
            row("Number") = Logbook.Info.LastDive + 1
        Else
            If Common.LogDB.DBTable.Rows.Count = 0 Then
                ' No such dive, for example a deleted one: the action begun above is ended
                Try
                    LayoutCtrl.EndInit()
                Catch ex As System.Exception
                End Try
                Exit Sub
            End If
            ' Only the first matching row is used.
            row = Common.LogDB.DBTable.Rows(0)
        End If

        'Daten laden
        txtNumber.Text = Format.ToNumericString(row("Number"))
        Me.cmbDivedate.EditValue = Format.ToNothingOrDate(row("Divedate"))
        txtEntrytime.Text = Format.ToTimeString(row("Entrytime"))
        txtDivetime.Text = Format.ToDiveTimeString(row("Divetime"), Common.DiveTimeSeconds)
        cmbSupplyType.SelectedIndex = Format.ToListIndex(row("SupplyType"))
        cmbTanktype.SelectedIndex = Format.ToListIndex(row("Tanktype"))
        cmbWeather.Text = Format.ToNormalString(row("Weather"))
        cmbDivesuit.Text = Format.ToNormalString(row("Divesuit"))
        cmbAltitude.Text = Format.ToNormalString(row("Altitude"))
        cmbComputer.Text = Format.ToNormalString(row("Computer"))
        cmbEntry.SelectedIndex = Format.ToListIndex(row("Entry"))
        cmbVisibility.SelectedIndex = Format.ToListIndex(row("Visibility"))
        cmbWater.SelectedIndex = Format.ToListIndex(row("Water"))
        txtSurfint.Text = Format.ToNormalString(row("Surfint"))
        txtDecoDetails.Text = Format.ToNormalString(row("Decostops"))
        txtGasDetails.Text = Format.ToNormalString(row("Gas"))
        cmbSurface.Text = Format.ToNormalString(row("Surface"))
        cmbUWCurrent.Text = Format.ToNormalString(row("UWCurrent"))
        ' Both tank flags are set before cmbTanksize.Text is assigned further down.
        cmbTanksize.IsDoubleTank = Format.ToBoolean(row("DblTank"))
        cmbTanksize.IsRebreather = Logbook.Tank.IsRebreather(Format.ToNumericInt(row("SupplyType")))
        cmbO2.Text = Format.ToNumericString(row("O2"), 1)
        cmbHe.Text = Format.ToNumericString(row("He"), 1)
        cmbMinPPO2.Text = Format.ToNumericString(row("MinPPO2"), 2)
        cmbMaxPPO2.Text = Format.ToNumericString(row("MaxPPO2"), 2)
        cmbVisHor.Text = Format.ToNormalString(row("VisHor"))
        cmbVisVer.Text = Format.ToNormalString(row("VisVer"))
        cmbBoat.Text = Format.ToNormalString(row("Boat"))
        cmbDivemaster.Text = Format.ToNormalString(row("Divemaster"))
        txtRepNumber.Text = Format.ToNumericString(row("RepNumber"), 0)
        txtCNS.Text = Format.ToNormalString(row("CNS"))
        cmbPGStart.Text = Format.ToNormalString(row("PGStart"))
        cmbPGEnd.Text = Format.ToNormalString(row("PGEnd"))
        ' CInt rounds half to even, so a stored 2.5 shows 2 stars and 3.5 shows 4.
        ratRating.Value = CInt(Format.ToNumericSng(row("Rating")))
        ' These three columns hold minutes and are turned into a TimeSpan before being formatted
        ' as intervals.
        txtDesaturationTime.Text = Format.ToSurfaceInterval(TimeSpan.FromMinutes(Format.ToNumericDbl(row("DesaturationTime"))))
        txtNoFlyTime.Text = Format.ToSurfaceInterval(TimeSpan.FromMinutes(Format.ToNumericDbl(row("NoFlyTime"))))
        txtScrubberTime.Text = Format.ToSurfaceInterval(TimeSpan.FromMinutes(Format.ToNumericDbl(row("ScrubberTime"))))

        ' Cumulative dive time, looked up by this dive's number rather than its ID.
        Dim oa As TimeSpan = clsStats.GetDiveTimeOverall(Format.ToNumericInt(row("Number")))
        ' Tag "1" selects days:hours:minutes. For example, 27 h 5 min shows as "1:03:05", while
        ' the other branch shows "27:05".
        If txtCumDivetime.Tag = "1" Then
            txtCumDivetime.Text = Math.Floor(oa.TotalDays).ToString & ":" & Math.Floor(CDec(oa.Hours)).ToString("00") & ":" & oa.Minutes.ToString("00")
        Else
            txtCumDivetime.Text = Math.Floor(oa.TotalHours).ToString & ":" & oa.Minutes.ToString("00")
        End If

        'Endzeit
        If Not Format.IsNull(row("Entrytime")) AndAlso Not Format.IsNull(row("Divetime")) Then
            ' Exit time is entry time plus Divetime taken as minutes, so 10:15 with 47 gives
            ' 11:02. Both columns must be non-null, otherwise the box is emptied.
            txtExittime.Text = Format.ToTimeString(CDate(row("Entrytime")).AddMinutes(CDbl(row("Divetime"))))
        Else
            txtExittime.Text = ""
        End If

        'Locations in ComboBox auswählen
        If Format.IsNull(row("CountryID")) Then
            ' Without an ID the country is only a free-text name; with one, an ID-bearing object
            ' is built so that it can match a list item.
            f = New Logbook.Country(Format.ToNormalString(row("Country")))
        Else
            f = New Logbook.Country(CInt(row("CountryID")), Format.ToNormalString(row("Country")), True)
        End If
        ' Contains uses the items' equality. On no match the selection is cleared and the name is
        ' shown as typed text, so unknown locations still display.
        If cmbCountry.Items.Contains(f) Then
            cmbCountry.SelectedItem = f
        Else
            cmbCountry.SelectedItem = Nothing
            cmbCountry.Text = f.LocationName
        End If
        ' Cleared after the value is placed, so the loaded location starts out as not edited. City
        ' and place below follow the same pattern.
        cmbCountry.WasEdited = False

        If Format.IsNull(row("CityID")) Then
            f = New Logbook.City(Format.ToNormalString(row("City")))
        Else
            f = New Logbook.City(CInt(row("CityID")), Format.ToNormalString(row("City")), True)
        End If
        If cmbCity.Items.Contains(f) Then
            cmbCity.SelectedItem = f
        Else
            cmbCity.SelectedItem = Nothing
            cmbCity.Text = f.LocationName
        End If
        cmbCity.WasEdited = False

        If Format.IsNull(row("PlaceID")) Then
            f = New Logbook.Place(Format.ToNormalString(row("Place")))
        Else
            f = New Logbook.Place(CInt(row("PlaceID")), Format.ToNormalString(row("Place")), True)
        End If
        If cmbPlace.Items.Contains(f) Then
            cmbPlace.SelectedItem = f
        Else
            cmbPlace.SelectedItem = Nothing
            cmbPlace.Text = f.LocationName
        End If
        cmbPlace.WasEdited = False

        If Format.IsNull(row("BuddyIDs")) Then
            blds = New Logbook.BuddyGroup(Format.ToNormalString(row("Buddy")))
        Else
            ' A buddy group is built from names alone or from names plus the stored ID string,
            ' then matched or shown as text just like the locations.
            blds = New Logbook.BuddyGroup(Format.ToNormalString(row("Buddy")), Format.ToNormalString(row("BuddyIDs")))
        End If
        If cmbBuddy.Items.Contains(blds) Then
            cmbBuddy.SelectedItem = blds
        Else
            cmbBuddy.SelectedItem = Nothing
            cmbBuddy.Text = blds.ToString()
        End If
        cmbBuddy.WasEdited = False

        ' Null values skip conversion and go straight to the formatter. Note that feet are shown
        ' with 0 decimals and metres with 1.
        If Common.UnitFeet AndAlso Format.IsNull(row("Depth")) = False Then
            txtDepth.Text = Format.ToNumericString(Units.ToFeet(CSng(row("Depth"))), 0)
        Else
            txtDepth.Text = Format.ToNumericString(row("Depth"), 1)
        End If

        Dim sac As Double
        ' In cubic feet the tank size needs the working pressure PresW when it is present. The
        ' multi-tank SAC call gets False here and True in the metric branch.
        If Common.UnitCuft AndAlso Not Format.IsNull(row("Tanksize")) Then
            If Format.IsNull(row("PresW")) Then
                cmbTanksize.Text = Format.ToNumericString(Units.ToCuFt(CSng(row("Tanksize"))), 1)
            Else
                cmbTanksize.Text = Format.ToNumericString(Units.ToCuFt(CSng(row("Tanksize")), CSng(row("PresW"))), 1)
            End If

            If btk Then
                ' Per-tank SAC values keyed by tank ID, kept for assigning to ProfileB's tanks
                ' further down. The overall SAC is then computed from this dictionary.
                tanks = Calculations.SAC.GetMultipleTankSAC(CInt(DiveID), False)
                sac = Calculations.SAC.GetMultipleTankSAC(tanks)
                Me.txtSAC.Text = Format.ToNumericString(sac, 2)
            Else
                sac = Calculations.SAC.GetImperialSAC(row)
                Me.txtSAC.Text = Format.ToNumericString(sac, 2)
            End If
        Else
            cmbTanksize.Text = Format.ToNumericString(row("Tanksize"), 1)

            If btk Then
                tanks = Calculations.SAC.GetMultipleTankSAC(CInt(DiveID), True)
                sac = Calculations.SAC.GetMultipleTankSAC(tanks)
                Me.txtSAC.Text = Format.ToNumericString(sac, 2)
            Else
                sac = Calculations.SAC.GetMetricSAC(row)
                Me.txtSAC.Text = Format.ToNumericString(sac, 2)
            End If
        End If

        If Common.UnitPsi AndAlso Not Format.IsNull(row("PresS")) Then
            cmbPresS.Text = Format.ToNumericString(Units.ToPSI(CSng(row("PresS"))))
        Else
            cmbPresS.Text = Format.ToNumericString(row("PresS"))
        End If
        If Common.UnitPsi AndAlso Not Format.IsNull(row("PresE")) Then
            cmbPresE.Text = Format.ToNumericString(Units.ToPSI(CSng(row("PresE"))))
        Else
            cmbPresE.Text = Format.ToNumericString(row("PresE"))
        End If
        ' Consumption is taken from the displayed texts, so it is in the chosen pressure unit, for
        ' example 200 - 50 = 150. If either box is not numeric, the box is left empty.
        If IsNumeric(cmbPresS.Text) AndAlso IsNumeric(cmbPresE.Text) Then
            txtConsumption.Text = CStr(CSng(cmbPresS.Text) - CSng(cmbPresE.Text))
        Else
            txtConsumption.Text = ""
        End If

        If Common.UnitPsi AndAlso Not Format.IsNull(row("PresW")) Then
            cmbPresW.Text = Format.ToNumericString(Units.ToPSI(CSng(row("PresW"))))
        Else
            cmbPresW.Text = Format.ToNumericString(row("PresW"))
        End If

        If Common.UnitLbs AndAlso Format.IsNull(row("Weight")) = False Then
            cmbWeight.Text = Format.ToNumericString(Units.ToLbs(CSng(row("Weight"))), 2)
        Else
            cmbWeight.Text = Format.ToNumericString(row("Weight"), 2)
        End If

        If Common.UnitFahrenh AndAlso Format.IsNull(row("Airtemp")) = False Then
            txtAirtemp.Text = Format.ToNumericString(Units.ToFahrenheit(CSng(row("Airtemp"))), 1)
        Else
            txtAirtemp.Text = Format.ToNumericString(row("Airtemp"), 1)
        End If

        If Common.UnitFahrenh AndAlso Format.IsNull(row("Watertemp")) = False Then
            txtWatertemp.Text = Format.ToNumericString(Units.ToFahrenheit(CSng(row("Watertemp"))), 1)
        Else
            txtWatertemp.Text = Format.ToNumericString(row("Watertemp"), 1)
        End If

        ' Deco index 1 means yes, but Rep is reversed: index 0 means True.
        If Format.ToBoolean(row("Deco")) Then cmbDeco.SelectedIndex = 1 Else cmbDeco.SelectedIndex = 0
        If Format.ToBoolean(row("Rep")) Then cmbRep.SelectedIndex = 0 Else cmbRep.SelectedIndex = 1
        ' Index 0 is used when no shop is stored.
        If Format.IsNull(row("ShopID")) Then
            Me.cmbShop.SelectedIndex = 0
        Else
            ' The shop is found by ID with blank names, relying on the item equality; IndexOf
            ' yields -1 when the ID is not in the list.
            Me.cmbShop.SelectedIndex = cmbShop.Items.IndexOf(New Logbook.Shop(CInt(row("ShopID")), "", ""))
        End If
        If Format.IsNull(row("TripID")) Then
            Me.cmbTrip.SelectedIndex = 0
        Else
            Me.cmbTrip.SelectedIndex = cmbTrip.Items.IndexOf(New Logbook.Trip(CInt(row("TripID")), ""))
        End If

        Dim comments As String = Format.ToNormalString(row("Comments"))
        ' Comments are loaded as RTF or as plain text depending on what RTF.IsRTF detects in the
        ' stored string.
        LoadCommentsFromString(comments, RTF.IsRTF(comments))
        Signature1.ClearSignature()
        Signature1.SignatureString = Format.ToNormalString(row("Signature"))
        ' The high-resolution signature comes from the separate Signature table, taking the first
        ' row for this LogID and "" when none exists.
        Signature1.SignatureStringHighRes = Format.ToNormalString(Common.LogDB.SQLScalar("SELECT First(Signature) AS Signature FROM Signature WHERE LogID=" & CStr(DiveID), ""))
        ' The sign-here hint shows only when both signature strings are empty.
        Signature1.ShowSignHere = (Signature1.SignatureString = "" AndAlso Signature1.SignatureStringHighRes = "")
        Signature1.Refresh()
        Signature2.ClearSignature()
        ' Signature2 and Signature3 mirror Signature1 in every property.
        Signature2.SignatureString = Signature1.SignatureString
        Signature2.SignatureStringHighRes = Signature1.SignatureStringHighRes
        Signature2.ShowSignHere = (Signature2.SignatureString = "" AndAlso Signature2.SignatureStringHighRes = "")
        Signature2.Refresh()
        Signature3.ClearSignature()
        Signature3.SignatureString = Signature1.SignatureString
        Signature3.SignatureStringHighRes = Signature1.SignatureStringHighRes
        Signature3.ShowSignHere = (Signature3.SignatureString = "" AndAlso Signature3.SignatureStringHighRes = "")
        Signature3.Refresh()

        'Stamp
        imgStamp.Source = Tools.Database.ImageFromBlob(Common.LogDB.SQLScalar("SELECT First(Stamp) AS Stamp FROM Signature WHERE LogID=" & CStr(DiveID), Nothing))

        ' Stored type and equipment strings tick the matching list entries. The user-defined and
        ' fish lists load by dive ID themselves.
        lstDivetype.CheckItems(Format.ToNormalString(row("Divetype")))
        lstEquipment.CheckItems(Format.ToNormalString(row("UsedEquip")), True)
        lstUserdefined.LoadData(CInt(DiveID))
        lstFish.LoadData(CInt(DiveID))

        'Profilerstellung
        ProfileB.Clear()
        ' Up to five profile strings go into slots 1 to 5 after Clear, along with the sample
        ' interval. CalcValues runs before RefreshTankList, and tank SAC values must be set before
        ' CalcTankProfile and CalcSACProfile.
        ProfileB(1) = Format.ToNormalString(row("Profile"))
        ProfileB(2) = Format.ToNormalString(row("Profile2"))
        ProfileB(3) = Format.ToNormalString(row("Profile3"))
        ProfileB(4) = Format.ToNormalString(row("Profile4"))
        ProfileB(5) = Format.ToNormalString(row("Profile5"))
        ProfileB.Interval = Format.ToNumericInt(row("ProfileInt"))
        ProfileB.CalcValues()
        RefreshTankList()

        If tanks.Count > 0 Then
            'MultiTank SAC
            For Each tank As Logbook.Tank In ProfileB.TankList
                ' Tanks whose ID is not in the dictionary keep their current SAC.
                If tanks.ContainsKey(tank.ID) Then
                    tank.SAC = tanks(tank.ID).SAC
                End If
            Next
        Else
            'Single Tank
            If ProfileB.TankList.Count = 1 Then
                ' The single SAC is applied only when ProfileB has exactly one tank; with several
                ' tanks and no per-tank data, nothing is assigned.
                ProfileB.TankList(0).SAC = sac
            End If
        End If
        ProfileB.CalcTankProfile()
        ProfileB.CalcSACProfile(30)

        ApplyProfileBuilder()
        LoadBookmarks()

        'Depth1 = leer
        If ProfileB(1) = "" Then
            ' With no first profile, average depth comes from the stored column and stays
            ' editable, and deco calculation is disabled.
            If Common.UnitFeet AndAlso Format.IsNull(row("DepthAvg")) = False Then
                txtDepthAvg.Text = Format.ToNumericString(Units.ToFeet(CType(row("DepthAvg"), Single)), 1)
            Else
                txtDepthAvg.Text = Format.ToNumericString(row("DepthAvg"), 1)
            End If
            txtDepthAvg.IsReadOnly = False
            tbbDecoCalc.IsEnabled = False
        Else
            ' With a profile, average depth comes from ProfileB, is read-only, and deco
            ' calculation is enabled.
            txtDepthAvg.Text = ProfileB.AvgDepth.ToString("0.00")
            txtDepthAvg.IsReadOnly = True
            tbbDecoCalc.IsEnabled = True
            SetAverageInfo()
        End If

        ' The label joins a localized text from lngDLL, the SAC box text and the unit string
        ' chosen by UnitCuft.
        panProfileInfo.lblSAC.Text = String.Concat(Common.lngDLL.LoadText(18160), ": ", txtSAC.Text, " ", Units.GetSACString(Common.UnitCuft))

        ' Live gauges start at zero, and their scales are taken from the profile maxima.
        PressureGauge.Pressure = 0
        PressureGauge.MaxPresScale = ProfileB.MaxPress1

        DepthGauge.Depth = 0
        DepthGauge.MaxDepth = 0
        DepthGauge.MaxDepthScale = ProfileB.MaxDepth
        CompassGauge.Bearing = 0
        DiveComputer.Clear()

        'Bilder
        ClearPhotos()

        ' Set only after every control has been filled, so the freshly loaded dive starts
        ' unchanged.
        DataChanged = False

        'Ende der Aktion
        Try
            ' benötigt laden bei einer Sortierung
            LayoutCtrl.EndInit()
        Catch ex As System.Exception
        End Try
    End Sub
End Class
End Namespace
