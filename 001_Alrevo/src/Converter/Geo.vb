Imports System.Globalization

Namespace Alrevo.Converter
'''    <summary>
'''    Klasse zum Konvertieren von geografischen Angaben
'''    </summary>
Public Class Geo

    ''' <summary>
    ''' Latitude makes DoubleToWG84 and FormatWG84 append N or S. Any other value makes them append
    ''' E or W.
    ''' </summary>
    Public Enum eCoordinateType
        Latitude = 0
        Longitude = 1
    End Enum
    Public Enum eMapStyle
        Map
        Satellite
        Hybrid
    End Enum

    ''' <summary>
    ''' Konvertiert einen WG84-String '45°G'10'"N' in einen Double
    ''' </summary>
    ''' <param name="Coordinate">Koordinate, die konvertiert werden soll</param>
    ''' <returns>Zahl als Double oder "0" als Double bei Fehler</returns>
    Public Shared Function WG84ToDouble(ByVal Coordinate As String) As Double
        Dim numInfo As NumberFormatInfo = NumberFormatInfo.CurrentInfo
        Try
            ' Any parse failure lands in the Catch and returns 0, and a real 0° also returns 0.
            ' That includes a missing °, ' or " mark, because InStr returns 0 and Mid then gets a
            ' negative length.
            WG84ToDouble = 0
            'Umwandeln von Kommas oder Punkten
            Coordinate = Replace(Coordinate, ".", numInfo.NumberDecimalSeparator)
            ' Both separators become the current culture's decimal separator. Double.Parse below
            ' then reads "10.5" and "10,5" alike in any locale.
            Coordinate = Replace(Coordinate, ",", numInfo.NumberDecimalSeparator)

            '1. Das ° Zeichen ermitteln
            Dim lngPosition1 As Long = InStr(1, Coordinate, "°")
            '2. Das ' Zeichen ermitteln
            Dim lngPosition2 As Long = InStr(1, Coordinate, "'")
            '3. Das " Zeichen ermitteln
            Dim lngPosition3 As Long = InStr(1, Coordinate, Chr(34))

            '4. Vor dem ° die Grad ermitteln
            Dim dGrad As Double = Double.Parse(Mid(Coordinate, 1, lngPosition1 - 1))
            '5. Zwischen ° und ' Minuten ermitteln
            Dim dMinute As Double = Double.Parse(Mid(Coordinate, lngPosition1 + 1, lngPosition2 - lngPosition1 - 1))
            '6. Zwischen ' und " Sekunden ermitteln
            Dim dSekunde As Double = Double.Parse(Mid(Coordinate, lngPosition2 + 1, lngPosition3 - lngPosition2 - 1))
            'letztes Zeichen holen
            Dim sLastChar As String = Microsoft.VisualBasic.Right(Coordinate, 1)

            '1 Grad = 60 Minuten
            '1 Minute = 60 Sekunden
            WG84ToDouble = dGrad + (dMinute / 60) + (dSekunde / 3600)

            ' Only a trailing S or W makes the result negative. N, E or any other last character
            ' leaves it positive. Example: 45°10'30"S gives 45 + 10/60 + 30/3600 = 45.175, then
            ' -45.175.
            Select Case sLastChar
                Case "N"
                    WG84ToDouble = WG84ToDouble
                Case "S"
                    WG84ToDouble = 0 - WG84ToDouble
                Case "E"
                    WG84ToDouble = WG84ToDouble
                Case "W"
                    WG84ToDouble = 0 - WG84ToDouble
                Case Else
                    WG84ToDouble = WG84ToDouble
            End Select

        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Konvertiert einen Double in einen WG84-String
    ''' </summary>
    ''' <param name="Coordinate">Koordinate, die Konvertiert werden soll</param>
    ''' <param name="CoordType">Text-Art</param>
    ''' <returns>Text im Format 45°10'34.73"S</returns>
    Public Shared Function DoubleToWG84(ByVal Coordinate As Double, ByVal CoordType As eCoordinateType) As String
        Dim Grad, Minuten, Sekunden As Double

        ' The parts are taken from the absolute value, and the sign becomes the letter afterwards.
        ' Example: -45.175 gives 45 degrees, trunc(0.175 × 60 = 10.5) = 10 minutes and (10.5 − 10)
        ' × 60 = 30 seconds, so 45°10'30"S.
        Grad = System.Math.Truncate(System.Math.Abs(Coordinate))
        Minuten = System.Math.Truncate((System.Math.Abs(Coordinate) - Grad) * 60)
        Sekunden = ((((System.Math.Abs(Coordinate) - Grad) * 60) - Minuten) * 60)
        Sekunden = System.Math.Round(Sekunden, 2)
        If Sekunden >= 60 Then Sekunden -= 60 : Minuten += 1
        If Minuten >= 60 Then Minuten -= 60 : Grad += 1

        ' Degrees and minutes are whole numbers, so only the seconds can carry a decimal
        ' separator. The seconds are rounded to two places and passed through
        ' Format.CommaToPeriod.
        DoubleToWG84 = Grad.ToString + "°" + Minuten.ToString + "'" + _
                       Format.CommaToPeriod(System.Math.Round(Sekunden, 2)) + """"

        Select Case CoordType
            Case eCoordinateType.Latitude
                ' Zero has sign 0, so 0 comes out as N or E.
                If System.Math.Sign(Coordinate) = -1 Then
                    DoubleToWG84 += "S"
                Else
                    DoubleToWG84 += "N"
                End If
            Case Else
                If System.Math.Sign(Coordinate) = -1 Then
                    DoubleToWG84 += "W"
                Else
                    DoubleToWG84 += "E"
                End If
        End Select
    End Function

    ''' <summary>
    ''' Bereinigt eine Positionsangabe
    ''' </summary>
    ''' <param name="Coordinate">Koordinate, die Formatiert werden soll</param>
    ''' <returns>bereinigter Text</returns>
    Public Shared Function FormatWG84(ByVal Coordinate As String, ByVal CoordType As eCoordinateType) As String
        ' Returns "" on any exception. It also returns "" when degrees, minutes and seconds are
        ' all zero, so 0°0'0" is cleared too.
        Try
            Dim Result As String
            Dim GradValue, MinuteValue, SekundeValue As Double
            FormatWG84 = ""
            'Umwandeln von Kommas
            Coordinate = Replace(Coordinate, ",", ".")

            ' A plain number with no marks is kept as the degree value, and minutes and seconds
            ' stay 0.
            If IsNumeric(Coordinate) Then
                GradValue = Val(Coordinate)
            End If

            '1. Das ° Zeichen ermitteln
            Dim lngPosition1 As Long = InStr(1, Coordinate, "°")
            '2. Das ' Zeichen ermitteln
            Dim lngPosition2 As Long = InStr(1, Coordinate, "'")
            '3. Das " Zeichen ermitteln
            Dim lngPosition3 As Long = InStr(1, Coordinate, """")
            'Alles vor der 1. zu Grad machen
            If lngPosition1 > 0 Then
                ' Val stops at the first character it cannot read and gives 0 for text with no
                ' leading number, so stray text does not throw here.
                GradValue = Val(Mid(Coordinate, 1, lngPosition1 - 1))
            End If
            'Zwischen 1. und 2. Zeichen die Minuten ermitteln
            If lngPosition2 > 0 Then
                MinuteValue = Val(Mid(Coordinate, lngPosition1 + 1, lngPosition2 - lngPosition1 - 1))
            End If
            'Zwischen 2. und 3. Zeichen die Sekunden ermitteln
            If lngPosition3 > 0 Then
                SekundeValue = Val(Mid(Coordinate, lngPosition2 + 1, lngPosition3 - lngPosition2 - 1))
            End If

            'letztes Zeichen holen
            Result = UCase(Microsoft.VisualBasic.Right(Coordinate, 1))
            'prüfen, ob das letzte Zeichen bei einem Breitengrad
            If CoordType = eCoordinateType.Latitude Then
                ' A missing or unexpected hemisphere letter defaults to N for a latitude.
                If Result <> "N" AndAlso Result <> "S" Then
                    Result = "N"
                End If
            End If

            'prüfen, ob das letzte Zeichen bei einer Längengrad
            If CoordType = eCoordinateType.Longitude Then
                ' A missing or unexpected hemisphere letter defaults to E for a longitude.
                If Result <> "E" AndAlso Result <> "W" Then
                    Result = "E"
                End If
            End If

            'zusammensetzen
            If GradValue = 0 And MinuteValue = 0 And SekundeValue = 0 Then
                FormatWG84 = ""
            Else
                FormatWG84 = CStr(GradValue) + "°" + CStr(MinuteValue) + "'" + CStr(SekundeValue) + """" + Result
                ' CStr formats with the current culture, so a comma decimal separator is turned
                ' back into a period. Example: "45,5°10'0"s" becomes 45.5°10'0"S.
                FormatWG84 = Replace(FormatWG84, ",", ".")
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' konvertiert Semicircles (Garmin) in Degree
    ''' </summary>
    ''' <returns>Grad als Double</returns>
    Public Shared Function SemicirclesToDegree(ByVal Semicircles As Double) As Double
        ' The factor is 180 / 2^31, so 2^31 semicircles span 180 degrees. Example: 536870912
        ' (2^29) semicircles give 45°.
        Return Semicircles * 0.0000000838190317153931
    End Function

#Region "Maps"
    ''' <summary>
    ''' Liefert die URL einer Google Map für eine bestimmte Position
    ''' </summary>
    ''' <param name="Lat">Breitengrad</param>
    ''' <param name="Lon">Längengrad</param>
    ''' <param name="ZoomLevel">Zoom (0-19, Standard)</param>
    ''' <param name="LocationName">Ort</param>
    ''' <param name="LangCode">Sprache (ISO 639-1-Code, z.B. "de", "en", ...)</param>
    Public Shared Function GetGoogleMapsURL(ByVal Lat As Double, ByVal Lon As Double) As String
        ' The defaults are zoom 15, no place name and language "en".
        Return GetGoogleMapsURL(Lat, Lon, 15, "", "en")
    End Function
    Public Shared Function GetGoogleMapsURL(ByVal Lat As Double, ByVal Lon As Double, _
        ByVal ZoomLevel As Integer) As String
        Return GetGoogleMapsURL(Lat, Lon, ZoomLevel, "", "en")
    End Function
    Public Shared Function GetGoogleMapsURL(ByVal Lat As Double, ByVal Lon As Double, _
        ByVal ZoomLevel As Integer, ByVal LocationName As String) As String
        Return GetGoogleMapsURL(Lat, Lon, ZoomLevel, LocationName, "en")
    End Function
    Public Shared Function GetGoogleMapsURL(ByVal Lat As Double, ByVal Lon As Double, _
        ByVal ZoomLevel As Integer, ByVal LocationName As String, ByVal LangCode As String) As String

        Dim URL As String = "http://maps.google.com/maps?f=q&hl=%Lang%&q=%Lat%,%Lon%+(%Place%)&ie=UTF8&t=k&om=1&z=%Zoom%"

        ' Angle brackets are dropped before URL encoding. LocationName and LangCode must not be
        ' Nothing, because instance methods are called on them.
        LocationName = LocationName.Replace("<", "")
        LocationName = LocationName.Replace(">", "")

        Return Replace(Replace(Replace(Replace(Replace(URL, "%Lang%", LangCode.ToLower), "%Lat%", Format.CommaToPeriod(Lat)), "%Lon%", Format.CommaToPeriod(Lon)), "%Place%", System.Web.HttpUtility.UrlEncode(LocationName)), "%Zoom%", ZoomLevel)
    End Function

    Public Shared Function GetGoogleMapsURL(ByVal Search As String) As String
        ' The search text is URL-encoded, and each space becomes +.
        Search = System.Web.HttpUtility.UrlEncode(Search)
        Return "http://maps.google.com/?q=" & Search
    End Function
    ''' <summary>
    ''' Liefert die URL einer Bing Map für eine bestimmte Position
    ''' </summary>
    ''' <param name="Lat">Breitengrad</param>
    ''' <param name="Lon">Längengrad</param>
    ''' <param name="ZoomLevel">Zoom (0-21)</param>
    ''' <param name="LangCode">Sprache ("En-US", ...)</param>
    Public Shared Function GetBingMapsURL(ByVal Lat As Double, ByVal Lon As Double) As String
        ' The defaults are zoom 15, market "en-us" and the road map style.
        Return GetBingMapsURL(Lat, Lon, 15, "en-us", eMapStyle.Map)
    End Function
    Public Shared Function GetBingMapsURL(ByVal Lat As Double, ByVal Lon As Double, _
        ByVal ZoomLevel As Integer) As String
        Return GetBingMapsURL(Lat, Lon, ZoomLevel, "en-us", eMapStyle.Map)
    End Function
    Public Shared Function GetBingMapsURL(ByVal Lat As Double, ByVal Lon As Double, _
        ByVal ZoomLevel As Integer, ByVal LangCode As String)
        Return GetBingMapsURL(Lat, Lon, ZoomLevel, LangCode, eMapStyle.Map)
    End Function
    Public Shared Function GetBingMapsURL(ByVal Lat As Double, ByVal Lon As Double, _
        ByVal ZoomLevel As Integer, ByVal LangCode As String, ByVal Style As eMapStyle) As String

        Dim URL As String = "http://bing.com/maps/default.aspx?mkt=%Lang%&cp=%Lat%~%Lon%&lvl=%Zoom%&style=%Style%"

        ' LangCode is lower-cased, so "En-US" and "en-us" give the same link.
        URL = Replace(URL, "%Lang%", LangCode.ToLower)
        URL = Replace(URL, "%Lat%", Format.CommaToPeriod(Lat))
        URL = Replace(URL, "%Lon%", Format.CommaToPeriod(Lon))
        URL = Replace(URL, "%Zoom%", ZoomLevel)

        ' Map, Satellite and Hybrid become the style codes r, a and h.
        Select Case Style
            Case eMapStyle.Map
                URL = Replace(URL, "%Style%", "r")
            Case eMapStyle.Satellite
                URL = Replace(URL, "%Style%", "a")
            Case eMapStyle.Hybrid
                URL = Replace(URL, "%Style%", "h")
        End Select

        Return URL
    End Function
#End Region

    ''' <summary>
    ''' Bands: 910 and above gives level 1, 820 to 909 level 2, 730 to 819 level 3, 620 to 729 level
    ''' 4, and anything below 620 level 0.
    ''' </summary>
    Public Shared Function AirPressureToAltitude(ByVal AirPressure As Integer) As String
        Dim Text As String

        Dim Level As Integer
        If AirPressure >= 910 Then
            Level = 1
        ElseIf AirPressure < 910 And AirPressure >= 820 Then
            Level = 2
        ElseIf AirPressure < 820 And AirPressure >= 730 Then
            Level = 3
        ElseIf AirPressure < 730 And AirPressure >= 620 Then
            Level = 4
        Else
            Level = 0
        End If

        ' The level is passed to the metric or the imperial text table, chosen by Common.UnitFeet.
        If Not Alrevo.Common.UnitFeet Then
            Text = Import.AladinShared.AltitudeMetric(Level)
        Else
            Text = Import.AladinShared.AltitudeImperial(Level)
        End If

        Return Text
    End Function
End Class
End Namespace
