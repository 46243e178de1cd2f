' Fills the logbook window's visible text from numeric text IDs through lngDLL.LoadText, and
' decides what happens to unsaved dive edits. Translate assigns captions, headers and labels
' across the ribbon, tab sheets, layout items and context menus. It appends unit names chosen by
' the Unit* flags, then hands the embedded lists their own Translate calls. SetDataChanged raises
' the shared DataChanged flag. PromptToSave reads that flag with the auto-save toggle to save, ask
' or discard the current dive, then removes a placeholder row tagged -1 from lstDives, also
' resetting NewDiveAdded.
#Region "Imports"
Imports System.Data.SQLite
Imports System.Windows.Forms.PropertyGridInternal
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Printing
Imports System.Globalization.CultureInfo
Imports System.Runtime.InteropServices
Imports Alrevo.Converter.Format
#End Region

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    ' Translate Window
    Private Sub Translate()
        ' Every .LoadText call below resolves against lngDLL. The same ID is deliberately reused
        ' wherever two controls should show identical wording, so changing one ID's text changes
        ' all of them.
        With lngDLL

            ' Windowtitle
            Me.Title = .LoadText(18000)

            ' Ribbon Tabs
            RibbonCommentsTab.Caption = .LoadText(18001)
            ' 18344 also captions RibbonPhotoGroup1, tabPhotos and, with a colon, liPhotoDropdown,
            ' so the media ribbon tab and tab sheet always match.
            RibbonPhotoTab.Caption = .LoadText(18344)
            RibbonProfileTab.Caption = .LoadText(18004)
            RibbonLayoutTab.Caption = .LoadText(18239)


            ' Ribbon Tab Home
            RibbonHomeGroup2.Caption = .LoadText(2002)
            ' RibbonHomeGroup2, RibbonProfileGroup4 and RibbonLayoutGroup2 all use 2002, so these
            ' three groups share one caption.
            RibbonHomeGroup4.Caption = .LoadText(2072)

            ' Ribbon Tab comments
            RibbonCommentsGroup1.Caption = .LoadText(18001)
            ' 18235 is shared with RibbonProfileGroup2 and both profile clipboard buttons, so the
            ' group title and its buttons read alike.
            RibbonCommentsGroup2.Caption = .LoadText(18235)
            RibbonCommentsGroup3.Caption = .LoadText(18120)
            RibbonCommentsGroup4.Caption = .LoadText(18240)
            RibbonCommentsGroup5.Caption = .LoadText(2056)

            ' Ribbon Tab Media
            RibbonPhotoGroup1.Caption = .LoadText(18344)
            ' Shares 18243 with RibbonProfileGroup3.
            RibbonPhotoGroup3.Caption = .LoadText(18243)

            ' Ribbon Tab profile
            RibbonProfileGroup1.Caption = .LoadText(2018)
            RibbonProfileGroup2.Caption = .LoadText(18235)
            RibbonProfileGroup3.Caption = .LoadText(18243)
            RibbonProfileGroup4.Caption = .LoadText(2002)

            ' Ribbon Tab Print Layout
            RibbonLayoutGroup2.Caption = .LoadText(2002)

            ' Ribbonbutton Home
            CType(tbbOpen, BarItem).Content = .LoadText(2119)
            ' Ribbon buttons are cast to BarItem so one Content property covers every button kind.
            ' A control that is not a BarItem would raise InvalidCastException here.
            CType(tbbPrint, BarItem).Content = .LoadText(2008)
            CType(tbbDetails, BarItem).Content = .LoadText(2121)
            CType(tbbMap, BarItem).Content = .LoadText(21112)
            CType(tbbStatistics, BarItem).Content = .LoadText(2004)
            CType(tbbDownload, BarItem).Content = .LoadText(20013)
            CType(tbbImport, BarItem).Content = .LoadText(2012)
            CType(tbbSettings, BarItem).Content = .LoadText(2025)
            CType(tbbClose, BarItem).Content = .LoadText(20020)
            ' lblHistory is a plain label, so its Content is set without a cast.
            lblHistory.Content = .LoadText(2138)
            CType(tbbDiveFirst, BarItem).Content = .LoadText(18197)
            CType(tbbDivePrevious, BarItem).Content = .LoadText(18198)
            CType(tbbDiveNext, BarItem).Content = .LoadText(18199)
            CType(tbbDiveLast, BarItem).Content = .LoadText(18200)
            CType(tbbDiveJump, BarItem).Content = .LoadText(18007)
            ' NullText is the hint the jump box shows while it is empty.
            txtJump.NullText = .LoadText(14006)
            CType(tbbDiveRefresh, BarItem).Content = .LoadText(5203)
            CType(tbbShareDive, BarItem).Content = .LoadText(18312)
            CType(tbbDiveNew, BarItem).Content = .LoadText(18230)
            CType(tbbDiveSave, BarItem).Content = .LoadText(4555)
            CType(tbbDiveAutoSave, BarItem).Content = .LoadText(18211)
            CType(tbbDiveCopy, BarItem).Content = .LoadText(18099)
            CType(tbbDiveDelete, BarItem).Content = .LoadText(18102)
            CType(tbbTemplateSave, BarItem).Content = .LoadText(18202)
            CType(tbbTemplateApply, BarItem).Content = .LoadText(18203)
            CType(tbbDiveSort, BarItem).Content = .LoadText(14009)
            ' Built from the same IDs as the liDivedate and liEntrytime labels, so the button
            ' names both fields it affects.
            CType(tbbDiveTimezone, BarItem).Content = .LoadText(18008, True) & " & " & .LoadText(18009, True)
            CType(tbbFilter, BarItem).Content = .LoadText(21121, True)

            ' Ribbonbutton comments
            CType(tbbCommentsOpen, BarItem).Content = .LoadText(4557)
            CType(tbbCommentsSave, BarItem).Content = .LoadText(4555)
            CType(tbbCommentsPrint, BarItem).Content = .LoadText(15003)
            CType(tbbCommentsSpellCheck, BarItem).Content = .LoadText(18278)
            CType(tbbCommentsUndo, BarItem).Content = .LoadText(18233)
            CType(tbbCommentsRedo, BarItem).Content = .LoadText(18234)
            CType(tbbCommentsPaste, BarItem).Content = .LoadText(18232)
            CType(tbbCommentsCut, BarItem).Content = .LoadText(18231)
            CType(tbbCommentsCopy, BarItem).Content = .LoadText(18096)
            CType(tbbCommentsSelectAll, BarItem).Content = .LoadText(20026)
            CType(tbbFontBold, BarItem).Content = .LoadText(18114)
            CType(tbbFontItalic, BarItem).Content = .LoadText(18115)
            CType(tbbFontUnderline, BarItem).Content = .LoadText(18116)
            CType(tbbFontAlignLeft, BarItem).Content = .LoadText(18117)
            CType(tbbFontAlignCenter, BarItem).Content = .LoadText(18118)
            CType(tbbFontAlignRight, BarItem).Content = .LoadText(18119)
            CType(tbbFontColor, BarItem).Content = .LoadText(18121)
            CType(tbbCommentsInsertDate, BarItem).Content = .LoadText(18185)
            CType(tbbCommentsInsertImage, BarItem).Content = .LoadText(18244)
            CType(tbbCommentsInsertLink, BarItem).Content = .LoadText(18347)
            CType(tbbCommentsInsertEmail, BarItem).Content = .LoadText(4539, True)
            CType(tbbCommentsInsertFile, BarItem).Content = .LoadText(2001)

            ' Ribbonbutton media
            CType(tbbPhotoAdd, BarItem).Content = .LoadText(18345)
            ' Each context-menu entry reuses its ribbon button's ID, so the ribbon and the
            ' right-click menu offer the same wording.
            cmnuPhotoAdd.Header = .LoadText(18345)
            CType(tbbPhotoAddURL, BarItem).Content = .LoadText(21021)
            cmnuPhotoAddURL.Header = .LoadText(21021)
            CType(tbbPhotoRemove, BarItem).Content = .LoadText(18346)
            cmnuPhotoRemove.Header = .LoadText(18346)
            CType(tbbPhotoRemoveAll, BarItem).Content = .LoadText(18241)
            CType(tbbPhotoPrint, BarItem).Content = .LoadText(15003)
            CType(tbbPhotoFirst, BarItem).Content = .LoadText(18161)
            CType(tbbPhotoPrevious, BarItem).Content = .LoadText(18162)
            CType(tbbPhotoNext, BarItem).Content = .LoadText(18163)
            CType(tbbPhotoLast, BarItem).Content = .LoadText(18164)

            ' 4557 is the shared "open" text, also used for the comments and layout open buttons.
            CType(tbbPhotoOpen, BarItem).Content = .LoadText(4557)
            cmnuPhotoOpen.Header = .LoadText(4557)
            ' These three context-menu entries have no ribbon counterpart set in this method.
            cmnuPhotoDateTime.Header = .LoadText(18731)
            cmnuPhotoSubAdd.Header = .LoadText(18732)
            cmnuPhotoSubRemove.Header = .LoadText(18733)

            CType(tbbPhotoOpenDefault, BarItem).Content = .LoadText(21004)
            CType(tbbPhotoOpenFolder, BarItem).Content = .LoadText(21005)
            CType(tbbPhotoOpenImageViewer, BarItem).Content = .LoadText(21012)
            CType(tbbPhotoSlideshow, BarItem).Content = .LoadText(18165)

            ' Ribbonbutton profile
            CType(tbbProfileDataExport, BarItem).Content = .LoadText(3009)
            CType(tbbProfileToPrint, BarItem).Content = .LoadText(15003)
            CType(tbbProfileToClipboard, BarItem).Content = .LoadText(18235)
            CType(tbbProfileCopy, BarItem).Content = .LoadText(18189)
            CType(tbbProfileGraphicExport, BarItem).Content = .LoadText(1419)
            CType(tbbProfileGToPrint, BarItem).Content = .LoadText(15003)
            CType(tbbProfileGToClipboard, BarItem).Content = .LoadText(18235)
            CType(tbbProfileGToImage, BarItem).Content = .LoadText(18244)
            CType(tbbProfileDataImport, BarItem).Content = .LoadText(2012)
            CType(tbbProfilePaste, BarItem).Content = .LoadText(18190)

            ' Chr(160) is a non-breaking space, which keeps the "2" attached to the word if the
            ' caption wraps.
            CType(tbbProfile2, BarItem).Content = .LoadText(18004) & Chr(160) & "2"
            CType(tbbProfileStatus, BarItem).Content = .LoadText(20015)
            CType(tbbProfileDepth, BarItem).Content = .LoadText(18052)
            CType(tbbProfileAscentRate, BarItem).Content = .LoadText(18214)
            CType(tbbProfileTemperature, BarItem).Content = .LoadText(18215)

            ' Pressure is divided into 4 parts, tbbProfileTank1|2|3 and the combined one tbbProfileTankComb because we want to alternate colours
            CType(tbbProfileTank1, BarItem).Content = .LoadText(18216) & " 1"
            CType(tbbProfileTank2, BarItem).Content = .LoadText(18216) & " 2"
            CType(tbbProfileTank3, BarItem).Content = .LoadText(18216) & " 3"
            ' These suffixes are rebuilt identically for the Pressure1, Pressure2, Pressure3 and
            ' PressureComb entries of the profile context menu, and the calculated-pressure
            ' caption for PressureCalc. Change both places together so the ribbon and the menu
            ' stay in step.
            CType(tbbProfileTankComb, BarItem).Content = .LoadText(18216) & " 1-3"

            CType(tbbProfileSAC, BarItem).Content = .LoadText(18160)

            ' Tank Pressure calculated (optional)
            CType(tbbProfileTankCalc, BarItem).Content = .LoadText(18216) & " (" & .LoadText(18318) & ")"

            CType(tbbProfileRBT, BarItem).Content = .LoadText(18217)
            CType(tbbProfileHeartRate, BarItem).Content = .LoadText(18218)
            CType(tbbProfileDecoTime, BarItem).Content = .LoadText(18264)

            CType(tbbProfileCrosshair, BarItem).Content = .LoadText(18126)
            CType(tbbProfileAverage, BarItem).Content = .LoadText(18128)
            CType(tbbProfileGrid, BarItem).Content = .LoadText(18129)
            CType(tbbProfileCursor, BarItem).Content = .LoadText(18127)
            CType(tbbProfileCursorAuto, BarItem).Content = .LoadText(18156)

            CType(tbbProfileDeco, BarItem).Content = .LoadText(18265)
            CType(tbbProfileMerge, BarItem).Content = .LoadText(18142)
            CType(tbbProfileSplit, BarItem).Content = .LoadText(18141)
            CType(tbbProfileDelete, BarItem).Content = .LoadText(18238)
            CType(tbbProfileInterval, BarItem).Content = .LoadText(18539)
            CType(tbbProfileWarning, BarItem).Content = .LoadText(18266)
            CType(tbbProfileGas, BarItem).Content = .LoadText(18267)
            CType(tbbDecoCalc, BarItem).Content = .LoadText(18298)
            CType(tbbProfileTank, BarItem).Content = .LoadText(18270)
            CType(tbbProfileEditor, BarItem).Content = .LoadText(18291)
            CType(tbbProfileGasReset, BarItem).Content = .LoadText(18268)
            CType(tbbProfileGasSwitch, BarItem).Content = .LoadText(18269)
            CType(tbbProfileLabels, BarItem).Content = .LoadText(18284)
            CType(tbbProfileMeasure, BarItem).Content = .LoadText(18285)
            ' Uses the same ID as tbbProfileGas, so both buttons show one caption.
            CType(tbbProfileGasColors, BarItem).Content = .LoadText(18267)
            CType(tbbProfilePhotos, BarItem).Content = .LoadText(18242, True)
            CType(tbbProfileFill, BarItem).Content = .LoadText(18735)
            CType(tbbProfileCompare, BarItem).Content = .LoadText(18302)
            CType(tbbProfileBookmark, BarItem).Content = .LoadText(18334)

            ' Ribbonbutton print layout
            CType(tbbLayoutOpen, BarItem).Content = .LoadText(4557)
            CType(tbbLayoutSave, BarItem).Content = .LoadText(4555)
            CType(tbbLayoutCustomize, BarItem).Content = .LoadText(18237)
            CType(tbbLayoutRestore, BarItem).Content = .LoadText(18236)
            CType(tbbLayoutSpace, BarItem).Content = .LoadText(18279)
            CType(tbbLayoutListColums, BarItem).Content = .LoadText(18280)
            ' These sizing checkboxes are editors rather than bar items. Their caption lives in
            ' EditSettings, which must be a CheckEditSettings for the cast to succeed.
            CType(chkLayoutSizingHor.EditSettings, DevExpress.Xpf.Editors.Settings.CheckEditSettings).Content = .LoadText(18281)
            CType(chkLayoutSizingVer.EditSettings, DevExpress.Xpf.Editors.Settings.CheckEditSettings).Content = .LoadText(18282)
            CType(tbbLayoutLabel, BarItem).Content = .LoadText(18283)
            CType(tbbLayoutLabelTop, BarItem).Content = .LoadText(18287)
            CType(tbbLayoutLabelLeft, BarItem).Content = .LoadText(18288)
            CType(tbbLayoutRefresh, BarItem).Content = .LoadText(5203)
            CType(tbbLayoutFolder, BarItem).Content = .LoadText(21005)

            ' Contextmenu computerlist
            cmnuComputerOpen.Header = .LoadText(2142)
            cmnuComputerRestore.Header = .LoadText(18236)
            ' A literal, not a LoadText lookup, so this entry reads the same in every language.
            cmnuComputerDownload.Header = "Download Skins"

            ' Tabsheets
            tabLogbook.Header = .LoadText(18000)
            ' Tab headers share IDs with the matching ribbon tabs (18001, 18344, 18004), so tab
            ' and ribbon names line up.
            tabComments.Header = .LoadText(18001)
            tabPhotos.Header = .LoadText(18344)
            tabAdditional.Header = .LoadText(18003)
            tabProfile.Header = .LoadText(18004)
            tabProfileData.Header = .LoadText(18005)

            ' liDiveItems
            liDivedate.Label = .LoadText(18008)
            liEntrytime.Label = .LoadText(18009)
            liDivetime.Label = .LoadText(18010)
            liCumDivetime.Label = .LoadText(11018)
            ' AddUnitString joins the translated label with a unit name chosen by UnitFeet. The
            ' unit is fixed when Translate runs, so a later unit switch shows up only after
            ' Translate runs again.
            liDepth.Label = AddUnitString(.LoadText(18011), Calculations.Units.GetDepthString(UnitFeet))
            liCountry.Label = .LoadText(18012)
            liCity.Label = .LoadText(18013)
            liPlace.Label = .LoadText(18014)
            liBuddy.Label = .LoadText(18015)
            ' The colon is appended in code for this ID, while neighbouring labels use their text
            ' unchanged.
            liSupplyType.Label = .LoadText(11113) & ":"
            liTanktype.Label = .LoadText(18016)
            liTanksize.Label = AddUnitString(.LoadText(18017), Calculations.Units.GetVolumeString(UnitCuft))
            liWeather.Label = .LoadText(18018)
            liWeight.Label = AddUnitString(.LoadText(18019), Calculations.Units.GetWeightString(UnitLbs))
            ' Start, end and the third pressure label all take their unit from UnitPsi.
            liPresS.Label = AddUnitString(.LoadText(18020), Calculations.Units.GetPressureString(UnitPsi))
            liPresE.Label = AddUnitString(.LoadText(18021), Calculations.Units.GetPressureString(UnitPsi))
            liPresW.Label = AddUnitString(.LoadText(18210), Calculations.Units.GetPressureString(UnitPsi))
            liDivesuit.Label = .LoadText(18022)
            liAirtemp.Label = AddUnitString(.LoadText(18023), Calculations.Units.GetTemperatureString(UnitFahrenh))
            liDeco.Label = .LoadText(18024)
            liVisibility.Label = .LoadText(18025)
            liAltitude.Label = .LoadText(18026)
            liWatertemp.Label = AddUnitString(.LoadText(18027), Calculations.Units.GetTemperatureString(UnitFahrenh))
            liRep.Label = .LoadText(18028)
            liWater.Label = .LoadText(18029)
            liComputer.Label = .LoadText(18030)
            liEntry.Label = .LoadText(18031)

            ' liPhotoItems
            liPhotoDropdown.Label = .LoadText(18344) & ":"
            liPhotoDesc.Label = .LoadText(13254)

            ' liProfileItems
            liSurfint.Label = .LoadText(18170)
            ' Reuses 18128 from tbbProfileAverage, with a colon added before the depth unit.
            liDepthAvg.Label = AddUnitString(.LoadText(18128) & ":", Calculations.Units.GetDepthString(UnitFeet))
            liSurface.Label = .LoadText(18171)
            liUWCurrent.Label = .LoadText(18172)
            liDecoDetails.Label = .LoadText(18173)
            liGasDetails.Label = .LoadText(18174)
            ' The SAC unit string is chosen by UnitCuft, like tank size.
            liSAC.Label = AddUnitString(.LoadText(18160) & ":", Calculations.Units.GetSACString(UnitCuft))
            liExittime.Label = .LoadText(18273)
            ' Consumption is labelled in pressure units, chosen by UnitPsi.
            liConsumption.Label = AddUnitString(.LoadText(11075) & ":", Calculations.Units.GetPressureString(UnitPsi))
            ' A fixed, untranslated label with a percent unit.
            liCNS.Label = AddUnitString("CNS:", "%")
            liDivemaster.Label = .LoadText(15414) & ":"
            liBoat.Label = .LoadText(15415) & ":"
            ' IIf picks "atm" when UnitPsi is True and "bar" otherwise. For example, with UnitPsi
            ' True, both ppO2 labels end with the atm unit.
            liMinPPO2.Label = AddUnitString("min ppO2:", IIf(UnitPsi, "atm", "bar"))
            liMaxPPO2.Label = AddUnitString("max ppO2:", IIf(UnitPsi, "atm", "bar"))
            liVisHor.Label = .LoadText(18256)
            liVisVer.Label = .LoadText(18255)


            ' liAdditionalItems
            liShop.Label = .LoadText(18257)
            liTrip.Label = .LoadText(18258)
            liRating.Label = .LoadText(4579)

            ' pg
            liPGStart.Label = .LoadText(18259)
            liPGEnd.Label = .LoadText(18260)

            ' Decostop Buehlmann settings
            liDesaturationTime.Label = .LoadText(18326) & ":"
            liNoFlyTime.Label = .LoadText(18327) & ":"
            liScrubberTime.Label = .LoadText(18328) & ":"

            ' Eqipment lists
            tabEquipment.Header = .LoadText(2066)
            tabTank.Header = .LoadText(18270)
            tabDivetype.Header = .LoadText(18175, True)
            tabUserdefined.Header = .LoadText(18166)
            tabSignature.Header = .LoadText(18276)
            tabMap.Header = .LoadText(21112)
            tabFish.Header = .LoadText(4594)

            ' Content Menus
            cmnuInsertDive.Header = .LoadText(18230)
            ' These dive context-menu entries reuse the ribbon IDs for new, delete and copy dive,
            ' so both routes read the same.
            cmnuDeleteDive.Header = .LoadText(18102)
            cmnuCopyDive.Header = .LoadText(18099)
            cmnuMergeDive.Header = .LoadText(18329)
            cmnuRefresh.Header = .LoadText(5203)
            cmnuListColumns.Header = .LoadText(7102, True)
            cmnuMapAdd.Header = .LoadText(5301)

            ' The profile context menu is a window resource, not a named field, so its items are
            ' matched by their Tag string. The dictionary maps each Tag to its caption, and
            ' Dictionary.Add throws on a repeated key, so each tag may be added only once.
            Dim cmnuProfiles As ContextMenu = Me.Resources("cmnuProfile")
            Dim ProfileMenu As New Dictionary(Of String, String)
            ProfileMenu.Add("AddBookmark", .LoadText(18334))
            ProfileMenu.Add("EditBookmark", .LoadText(18336))
            ProfileMenu.Add("DeleteBookmark", .LoadText(18335))
            ProfileMenu.Add("AddGasSwitch", .LoadText(18263))
            ProfileMenu.Add("EditGasSwitch", .LoadText(18339))
            ProfileMenu.Add("DeleteGasSwitch", .LoadText(18337))
            ProfileMenu.Add("ShowProfile34", .LoadText(18275))
            ProfileMenu.Add("Depth", .LoadText(18052))
            ProfileMenu.Add("AscentRate", .LoadText(18214))
            ProfileMenu.Add("Temperature", .LoadText(18215))
            ProfileMenu.Add("Pressure1", .LoadText(18216) & " 1")
            ProfileMenu.Add("Pressure2", .LoadText(18216) & " 2")
            ProfileMenu.Add("Pressure3", .LoadText(18216) & " 3")
            ProfileMenu.Add("PressureComb", .LoadText(18216) & " 1-3")
            ProfileMenu.Add("PressureCalc", .LoadText(18216) & " (" & .LoadText(18318) & ")")
            ProfileMenu.Add("SAC", .LoadText(18160))
            ProfileMenu.Add("RBT", .LoadText(18217))
            ProfileMenu.Add("HeartRate", .LoadText(18218))
            ProfileMenu.Add("DecoTime", .LoadText(18264))
            ProfileMenu.Add("Warning", .LoadText(18266))
            ProfileMenu.Add("Gas", .LoadText(18267))
            ' Entries that are not MenuItem, and MenuItems whose Tag has no dictionary entry, are
            ' left with the header they already have.
            For Each Item In cmnuProfiles.Items
                If TypeOf Item Is MenuItem Then
                    If ProfileMenu.ContainsKey(CType(Item, MenuItem).Tag) Then
                        CType(Item, MenuItem).Header = ProfileMenu(CType(Item, MenuItem).Tag)
                    End If
                End If
            Next

            ' Signature
            Signature1.SignHereText = .LoadText(18276)
            ' All three signature pads show the same prompt, the same ID as the tabSignature
            ' header.
            Signature2.SignHereText = .LoadText(18276)
            Signature3.SignHereText = .LoadText(18276)

            ' update meter
            lblEquipmentSetNew.Text = .LoadText(18724)
            ' Both equipment-set labels are TextBlock-style elements, so the text goes into Text
            ' rather than Content.
            lblEquipmentSet.Text = .LoadText(18728)

            ' Translate Dive lists
            lstEquipment.Translate()
            ' Each list control has its own Translate method, called here after the window's own
            ' captions are set.
            lstDivetype.Translate()
            lstProfileData.Translate()
            lstTank.Translate()
            lstFish.Translate()

            ' Stamp
            imgStamp.Translate(.LoadText(18330) & vbCrLf & "(" & .LoadText(2142) & ")")

            ' Linked Dives
            mnuLinkedSelect.Content = .LoadText(2142)
            ' The linked-dive menu items share 2142 with cmnuComputerOpen and the stamp's second
            ' line.
            mnuLinkedConvert.Content = .LoadText(18303)
            mnuLinkedConvertAll.Content = .LoadText(18304)

        End With
    End Sub

    ' Add Changed-Event to controls last, to prevent getting triggered while loading dives
    Private Sub SetDataChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Any control wired to this handler marks the current dive as edited. PromptToSave later
        ' reads and clears this flag.
        DataChanged = True
    End Sub
    ''' <summary>
    ''' Runs before the current dive is left. With pending edits it saves automatically when
    ''' auto-save is on, otherwise it asks, and a No discards the edits. Afterwards it drops an
    ''' unsaved placeholder row, tagged -1, from the dive list.
    ''' </summary>
    Private Sub PromptToSave()
        ' Saving or prompting happens only when edits are pending and the list has at least one
        ' row. Otherwise only the flag is cleared.
        If DataChanged AndAlso lstDives.Items.Count > 0 Then

            ' IsChecked is a nullable Boolean. Comparing with True treats an unset state as
            ' auto-save off.
            If tbbDiveAutoSave.IsChecked = True Then
                SaveDive(CInt(LogID))
            ElseIf MessageBox.Show(lngDLL.LoadText(18109), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                ' Yes is the dialog's default button, and choosing it saves exactly as auto-save
                ' would.
                SaveDive(CInt(LogID))
            Else
                ' Declining drops the edits by clearing both flags without a save.
                DataChanged = False
                NewDiveAdded = False
            End If
            ' The placeholder's position follows the sort order. With ListDesc it is the first
            ' row, otherwise the last. Removal goes through the bound ObservableCollection so the
            ' grid updates; ItemsSource must be that collection type for the cast. Example: a
            ' descending list of 5 rows whose first Tag is -1 becomes 4 rows after RemoveAt(0).
            If ListDesc Then
                If lstDives.Items(0).Tag = -1 Then CType(lstDives.ItemsSource, ObjectModel.ObservableCollection(Of Controls.CheckedListViewItem)).RemoveAt(0)
                ' Anscheinend komische Sortieralogik von DevExpress Grid. Wenn in der Form ein neuer Tg angelegt wird, kommt immer der Vortag auch angehängt
            ElseIf lstDives.Items(lstDives.Items.Count - 1).Tag = -1 Then
                ' In ascending order the placeholder is the last row. With 6 rows and the last
                ' tagged -1, RemoveAt(5) leaves 5.
                CType(lstDives.ItemsSource, ObjectModel.ObservableCollection(Of Controls.CheckedListViewItem)).RemoveAt(lstDives.Items.Count - 1)
                ' NewDiveAdded is reset only in this ascending branch, after the placeholder is
                ' removed.
                NewDiveAdded = False
            End If
        Else
            ' With no pending edits, or an empty list, nothing is saved. The flag is cleared so a
            ' stale value cannot trigger a prompt later.
            DataChanged = False
        End If
    End Sub

End Class

End Namespace
