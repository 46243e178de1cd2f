Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Alrevo.Printing
	Partial Public Class ListLabelLogbook
		''' <summary>
		''' Drawing options for the profile user object. They are edited in a property grid and
		''' stored in the template as one ";"-separated string. Properties whose defaults differ
		''' between Simple and Detailed carry no DefaultValue.
		''' </summary>
		Private Class ProfileParameters
			''' <summary>
			''' The single delimiter shared by GetParameters, the Title clean-up and the Split in
			''' SetParameters. Changing it makes strings stored earlier unreadable.
			''' </summary>
			Private Const Sep As String = ";"

			''' <summary>
			''' Only the constructor sets this, from the report type. GetParameters does not write
			''' it and SetParameters does not read it, so it never travels in the stored string.
			''' Being a private field, the property grid does not show it.
			''' </summary>
			Private NoProfileText As String

			Public Property ProfileType As Logbook.Profile.eProfileType
			Public Property Monochrome As Boolean
			''' <summary>
			''' Each DefaultValue must match what the constructor assigns. The property grid
			''' compares against it to decide whether a value shows as changed and what Reset
			''' restores.
			''' </summary>
			<DefaultValue(False)>
			Public Property ShowGrid As Boolean
			Public Property ShowScaleX As Boolean
			Public Property ShowScaleY As Boolean
			Public Property ShowFrame As Boolean
			<DefaultValue("")>
			Public Property Title As String
			<DefaultValue(4)>
			Public Property FrameThickness As Integer
			<DefaultValue(2)>
			Public Property GridThickness As Integer
			<DefaultValue(3)>
			Public Property ProfileThickness As Integer
			<DefaultValue(25)>
			Public Property FontSizeScale As Integer
			<DefaultValue(56)>
			Public Property FontSizeNoProfile As Integer
			<DefaultValue(25)>
			Public Property FontSizeTitle As Integer
			Public Property Border As Padding
			<DefaultValue(False)>
			Public Property ShowAllGasLabels As Boolean
			<DefaultValue(True)>
			Public Property ShowBookmarks As Boolean
			<DefaultValue(False)>
			Public Property FillProfile As Boolean
			<DefaultValue(GetType(Color), "RoyalBlue")>
			Public Property ProfileColor As Color
			<DefaultValue(GetType(Color), "Goldenrod")>
			Public Property ProfileColor2 As Color
			<DefaultValue(GetType(Color), "Green")>
			Public Property ProfileColor3 As Color
			<DefaultValue(GetType(Color), "MediumTurquoise")>
			Public Property ProfileColor4 As Color
			''' <summary>
			''' Color's type converter reads this as alpha, red, green and blue. These are the same
			''' four numbers the constructor passes to Color.FromArgb.
			''' </summary>
			<DefaultValue(GetType(Color), "20,110,178,248")>
			Public Property ProfileFillColor1 As Color
			<DefaultValue(GetType(Color), "100,110,178,248")>
			Public Property ProfileFillColor2 As Color
			<DefaultValue(GetType(Color), "0xFFFF4500")>
			Public Property WarningColor As Color
			<DefaultValue(GetType(Color), "Transparent")>
			Public Property BackColor1 As Color
			<DefaultValue(GetType(Color), "Transparent")>
			Public Property BackColor2 As Color
			<DefaultValue(GetType(Color), "Black")>
			Public Property BorderColor As Color
			<DefaultValue(GetType(Color), "255,204,204,204")>
			Public Property GridColor As Color
			<DefaultValue(GetType(Color), "Black")>
			Public Property FontColor As Color
			<DefaultValue(GetType(Color), "Silver")>
			Public Property NoProfileColor As Color
			<DefaultValue(GetType(Color), "Gray")>
			Public Property ProfileTitleColor As Color
			<DefaultValue(GetType(Color), "DarkGray")>
			Public Property GasSwitchColor As Color

			Public Sub New()
				Me.New(eReportType.Detailed)
			End Sub

			''' <summary>
			''' Simple reports default to a bare monochrome profile with no scales, frame, margin or
			''' no-profile text.
			''' </summary>
			Public Sub New(ReportType As eReportType)
				' Defaults shared by both report types are set first. The branch below then sets
				' only the fields that differ.
				ProfileType = Logbook.Profile.eProfileType.Depth

				ShowGrid = False
				Title = ""
				FrameThickness = 4
				GridThickness = 2
				ProfileThickness = 3
				FontSizeScale = 25
				FontSizeTitle = 25
				FontSizeNoProfile = 56
				ShowAllGasLabels = False
				ShowBookmarks = True
				FillProfile = False

				ProfileColor = Color.RoyalBlue
				ProfileColor2 = Color.Goldenrod
				ProfileColor3 = Color.Green
				ProfileColor4 = Color.MediumTurquoise
				ProfileFillColor1 = Color.FromArgb(20, 110, 178, 248)
				ProfileFillColor2 = Color.FromArgb(100, 110, 178, 248)
				WarningColor = Color.OrangeRed
				BackColor1 = Color.Transparent
				BackColor2 = Color.Transparent
				BorderColor = Color.Black
				GridColor = Color.FromArgb(255, 204, 204, 204)
				FontColor = Color.Black
				NoProfileColor = Color.Silver
				ProfileTitleColor = Color.Gray
				GasSwitchColor = Color.DarkGray

				' Only List takes the bare settings. Every other eReportType value falls to the
				' else branch, including the Detailed one chosen by the parameterless constructor.
				If ReportType = eReportType.List Then
					Monochrome = True
					ShowScaleX = False
					ShowScaleY = False
					ShowFrame = False
					Border = New Padding(0)
					NoProfileText = ""
				Else
					Monochrome = False
					ShowScaleX = True
					ShowScaleY = True
					ShowFrame = True
					' Padding takes left, top, right, bottom, the same order in which
					' GetParameters writes fields 13 to 16. This default is therefore stored as
					' "90;35;35;70".
					Border = New Padding(90, 35, 35, 70)
					NoProfileText = lngDLL.LoadText(18092)
				End If
			End Sub

			''' <summary>
			''' Writes 35 fields in a fixed order that SetParameters reads by index, so new fields
			''' must go at the end. Colours are signed ARGB integers, e.g. Black → -16777216. ";" is
			''' removed from Title so it cannot shift the later fields.
			''' </summary>
			Public Function GetParameters() As String
				Dim sb As New System.Text.StringBuilder

				' Enum ToString writes the member name, which Enum.Parse in SetParameters turns
				' back into the value.
				sb.Append(ProfileType.ToString).Append(Sep)
				sb.Append(Monochrome.ToString).Append(Sep)
				sb.Append(ShowGrid.ToString).Append(Sep)
				sb.Append(ShowScaleX.ToString).Append(Sep)
				sb.Append(ShowScaleY.ToString).Append(Sep)
				sb.Append(ShowFrame.ToString).Append(Sep)
				' Removing the separator keeps the output at exactly 35 parts. For example, a
				' title "A;B" is saved as "AB" and cannot be restored with its semicolon.
				sb.Append(Title.Replace(Sep, "")).Append(Sep)
				sb.Append(FrameThickness.ToString).Append(Sep)
				sb.Append(GridThickness.ToString).Append(Sep)
				sb.Append(ProfileThickness.ToString).Append(Sep)
				sb.Append(FontSizeScale.ToString).Append(Sep)
				sb.Append(FontSizeNoProfile.ToString).Append(Sep)
				sb.Append(FontSizeTitle.ToString).Append(Sep)
				sb.Append(Border.Left.ToString).Append(Sep)
				sb.Append(Border.Top.ToString).Append(Sep)
				sb.Append(Border.Right.ToString).Append(Sep)
				sb.Append(Border.Bottom.ToString).Append(Sep)
				sb.Append(ShowAllGasLabels.ToString).Append(Sep)
				sb.Append(ShowBookmarks.ToString).Append(Sep)
				sb.Append(FillProfile.ToString).Append(Sep)
				' ToArgb keeps the alpha channel, so translucent colours survive the round trip.
				' Alpha below 128 gives a positive number, e.g. ProfileFillColor1 (20,110,178,248)
				' → 342799096.
				sb.Append(ProfileColor.ToArgb).Append(Sep)
				sb.Append(ProfileColor2.ToArgb).Append(Sep)
				sb.Append(ProfileColor3.ToArgb).Append(Sep)
				sb.Append(ProfileColor4.ToArgb).Append(Sep)
				sb.Append(ProfileFillColor1.ToArgb).Append(Sep)
				sb.Append(ProfileFillColor2.ToArgb).Append(Sep)
				sb.Append(WarningColor.ToArgb).Append(Sep)
				sb.Append(BackColor1.ToArgb).Append(Sep)
				sb.Append(BackColor2.ToArgb).Append(Sep)
				sb.Append(BorderColor.ToArgb).Append(Sep)
				sb.Append(GridColor.ToArgb).Append(Sep)
				sb.Append(FontColor.ToArgb).Append(Sep)
				sb.Append(NoProfileColor.ToArgb).Append(Sep)
				sb.Append(ProfileTitleColor.ToArgb).Append(Sep)
				' There is no trailing separator, so the Split in SetParameters yields 35 parts
				' rather than 36.
				sb.Append(GasSwitchColor.ToArgb)

				Return sb.ToString
			End Function

			''' <summary>
			''' Reads fields by position, so shorter strings fill only the leading blocks. At least
			''' 17 parts set the basics, 18 adds gas labels, 19 adds bookmarks and 35 adds fill and
			''' colours. Fields missing from the string keep their current values. An empty string
			''' changes nothing, and a malformed value throws from Parse.
			''' </summary>
			Public Sub SetParameters(Parameters As String)
				If Parameters.Length > 0 Then
					Dim arr() As String = Parameters.Split(Sep)

					' The thresholds build on each other. A 10-part string sets nothing at all,
					' and a 19-part string sets everything up to ShowBookmarks. A string of 20 to
					' 34 parts still leaves FillProfile and every colour untouched, because index
					' 19 is read only with the colour block.
					If arr.Length >= 17 Then
						ProfileType = [Enum].Parse(GetType(Logbook.Profile.eProfileType), arr(0))
						Monochrome = Boolean.Parse(arr(1))
						ShowGrid = Boolean.Parse(arr(2))
						ShowScaleX = Boolean.Parse(arr(3))
						ShowScaleY = Boolean.Parse(arr(4))
						ShowFrame = Boolean.Parse(arr(5))
						' Taken as-is. A title written by GetParameters cannot contain the
						' separator, because that method strips it.
						Title = arr(6)
						FrameThickness = Integer.Parse(arr(7))
						GridThickness = Integer.Parse(arr(8))
						ProfileThickness = Integer.Parse(arr(9))
						FontSizeScale = Integer.Parse(arr(10))
						FontSizeNoProfile = Integer.Parse(arr(11))
						FontSizeTitle = Integer.Parse(arr(12))
						' Fields 13 to 16 are rebuilt into one Padding in left, top, right, bottom
						' order, mirroring GetParameters.
						Border = New Padding(Integer.Parse(arr(13)), Integer.Parse(arr(14)), Integer.Parse(arr(15)), Integer.Parse(arr(16)))
					End If
					If arr.Length >= 18 Then ShowAllGasLabels = Boolean.Parse(arr(17))
					If arr.Length >= 19 Then ShowBookmarks = Boolean.Parse(arr(18))
					If arr.Length >= 35 Then
						FillProfile = Boolean.Parse(arr(19))
						' Color.FromArgb with a single Integer restores all four channels, the
						' inverse of ToArgb, e.g. -16777216 → opaque black.
						ProfileColor = Color.FromArgb(Integer.Parse(arr(20)))
						ProfileColor2 = Color.FromArgb(Integer.Parse(arr(21)))
						ProfileColor3 = Color.FromArgb(Integer.Parse(arr(22)))
						ProfileColor4 = Color.FromArgb(Integer.Parse(arr(23)))
						ProfileFillColor1 = Color.FromArgb(Integer.Parse(arr(24)))
						ProfileFillColor2 = Color.FromArgb(Integer.Parse(arr(25)))
						WarningColor = Color.FromArgb(Integer.Parse(arr(26)))
						BackColor1 = Color.FromArgb(Integer.Parse(arr(27)))
						BackColor2 = Color.FromArgb(Integer.Parse(arr(28)))
						BorderColor = Color.FromArgb(Integer.Parse(arr(29)))
						GridColor = Color.FromArgb(Integer.Parse(arr(30)))
						FontColor = Color.FromArgb(Integer.Parse(arr(31)))
						NoProfileColor = Color.FromArgb(Integer.Parse(arr(32)))
						ProfileTitleColor = Color.FromArgb(Integer.Parse(arr(33)))
						GasSwitchColor = Color.FromArgb(Integer.Parse(arr(34)))
					End If
				End If
			End Sub

			''' <summary>
			''' Monochrome sets only the profile, warning and gas-switch colours (to black) and
			''' turns fill off. The other colours on the profile object keep whatever they held.
			''' Fonts use the message box font family with the stored sizes.
			''' </summary>
			Public Sub ApplySettings(ProfileClass As Logbook.Profile)
				With ProfileClass
					.ProfileType = ProfileType
					If Monochrome Then
						.ProfileColor = Color.Black
						.WarningColor = Color.Black
						.GasSwitchColor = Color.Black
						' Fill is forced off on the profile object only. This object's own
						' FillProfile keeps its stored value, so it still applies if Monochrome is
						' later cleared.
						.FillProfile = False
					Else
						.ProfileColor = ProfileColor
						.ProfileColor2 = ProfileColor2
						.ProfileColor3 = ProfileColor3
						.ProfileColor4 = ProfileColor4
						.WarningColor = WarningColor
						.GasSwitchColor = GasSwitchColor
						.FillProfile = FillProfile
						.ProfileFillColor1 = ProfileFillColor1
						.ProfileFillColor2 = ProfileFillColor2
						.BackColor1 = BackColor1
						.BackColor2 = BackColor2
						.BorderColor = BorderColor
						.GridColor = GridColor
						.FontColor = FontColor
						.NoProfileColor = NoProfileColor
						.ProfileTitleColor = ProfileTitleColor
					End If
					' One ShowGrid option drives both grid axes, whereas the scales have separate
					' X and Y switches.
					.ShowGridX = ShowGrid
					.ShowGridY = ShowGrid
					.ShowScaleX = ShowScaleX
					.ShowScaleY = ShowScaleY
					' ShowFrame and FrameThickness go to the profile's border settings. Border,
					' despite its name, goes to InnerMargin below.
					.ShowBorder = ShowFrame
					.ProfileTitleText = Title
					.BorderThickness = FrameThickness
					.GridThickness = GridThickness
					.ProfileThickness = ProfileThickness
					' Each call creates fresh Font objects sized in points from the stored
					' integers, e.g. FontSizeScale 25 gives a 25-point font. They are assigned to
					' the profile object and not disposed here.
					.FontType = New Font(SystemFonts.MessageBoxFont.FontFamily, FontSizeScale)
					.NoProfileFont = New Font(SystemFonts.MessageBoxFont.FontFamily, FontSizeNoProfile)
					.ProfileTitleFont = New Font(SystemFonts.MessageBoxFont.FontFamily, FontSizeTitle)
					.InnerMargin = Border
					' For List reports this passes the empty text set by the constructor.
					' Otherwise it passes the text loaded at construction.
					.NoProfileText = NoProfileText
					.ShowAllGasLabels = ShowAllGasLabels
					' ShowBookmarks is a Boolean option, but the profile takes a marker type. True
					' maps to Dot and False maps to None.
					If ShowBookmarks Then .MarkerType = Logbook.Profile.eMarkerType.Dot Else .MarkerType = Logbook.Profile.eMarkerType.None
				End With
			End Sub

		End Class
	End Class
End Namespace
