' Converts single values and whole DataTables between metric and imperial units, and turns
' pressures into heights. Each scalar converter is a Shared function on Single values, except the
' speed functions, which work on Double meters per second. DataTableToImperial and
' DataTableToMetric pass each known column through the matching scalar converter in place. The
' obsolete impConvert dispatches on eConvType to the same converters, adding rounding and null
' handling, and the Get*String functions return the unit symbol that matches a metric-or-imperial
' flag.
Imports Alrevo.Converter

Namespace Alrevo.Calculations
    Public Class Units
        ''' <summary>
        ''' Each pair of members names a conversion and its inverse; impConvert picks the converter
        ''' by this value.
        ''' </summary>
        Public Enum eConvType
            MeterToFeet = 0
            FeetToMeter = 1
            BarToPsi = 2
            PsiToBar = 3
            KgToLbs = 4
            LbsToKg = 5
            CelsiusToFahrenh = 6
            FahrenhToCelsius = 7
            LiterToCuft = 8
            CuftToLiter = 9
            KilometerToMiles = 10
            MilesToKilometer = 11
        End Enum

        Public Enum eSpeedUnit As Integer
            KilometerPerHour = 0
            MeterPerSecond = 1
            MilesPerHour = 2
            Knots = 3
            FeetPerSecond = 4
        End Enum

        ''' <summary>
        ''' The Single input is widened for the Double constant and narrowed back by CSng, so
        ''' results keep only Single precision and a round trip through ToMeter can differ in the
        ''' last digits.
        ''' </summary>
        Public Shared Function ToFeet(Meter As Single) As Single
            Return CSng(Meter * 3.2808399)
        End Function

        Public Shared Function ToMeter(Feet As Single) As Single
            Return CSng(Feet * 0.3048)
        End Function

        Public Shared Function ToPSI(Bar As Single) As Single
            Return CSng(Bar * 14.503774)
        End Function

        Public Shared Function ToBar(PSI As Single) As Single
            Return CSng(PSI * 0.068947573)
        End Function

        Public Shared Function ToLbs(Kg As Single) As Single
            Return CSng(Kg * 2.2046226)
        End Function

        Public Shared Function ToKg(Lbs As Single) As Single
            Return CSng(Lbs * 0.45359237)
        End Function

        ''' <summary>
        ''' In VB, / is floating-point division, so 9 / 5 is 1.8 and not 1: 20 °C gives 20 × 1.8 +
        ''' 32 = 68.
        ''' </summary>
        Public Shared Function ToFahrenheit(Celsius As Single) As Single
            Return CSng(Celsius * (9 / 5) + 32)
        End Function

        ''' <summary>
        ''' Inverse of ToFahrenheit: 68 gives (68 − 32) × 5/9 = 20.
        ''' </summary>
        Public Shared Function ToCelsius(Fahrenheit As Single) As Single
            Return CSng((Fahrenheit - 32) * (5 / 9))
        End Function

        ''' <summary>
        ''' Uses a fixed factor of 7 with no pressure; ToLiter(CuFt) divides by the same factor, so
        ''' 14 L goes to 98 and back to 14.
        ''' </summary>
        Public Shared Function ToCuFt(Liter As Single) As Single
            Return Liter * 7
        End Function

        ''' <summary>
        ''' A PresW of zero or less falls back to the fixed factor of 7; otherwise the result scales
        ''' with PresW, so 10 L at PresW 200 gives about 70.67.
        ''' </summary>
        Public Shared Function ToCuFt(Liter As Single, PresW As Single) As Single
            If PresW <= 0 Then
                ToCuFt = Liter * 7
            Else
                ' The constant is 1 / 28.3, so ToLiter with the same PresW undoes this step: 70.67
                ' × 28.3 / 200 ≈ 10.
                Return CSng(Liter * 0.035335689046 * PresW)
            End If
        End Function

        Public Shared Function ToLiter(CuFt As Single) As Single
            Return CuFt / 7
        End Function

        ''' <summary>
        ''' A PresW at or below zero uses the fixed factor, which avoids dividing by PresW.
        ''' </summary>
        Public Shared Function ToLiter(CuFt As Single, PresW As Single) As Single
            If PresW <= 0 Then
                ToLiter = CuFt / 7
            Else
                Return CSng(CuFt * 28.3 / PresW)
            End If
        End Function

        ''' <summary>
        ''' ToMiles and ToKilometer use reciprocal factors, so each undoes the other within Single
        ''' rounding.
        ''' </summary>
        Public Shared Function ToMiles(Kilometer As Single) As Single
            Return CSng(Kilometer * 0.621371192237)
        End Function

        Public Shared Function ToKilometer(Miles As Single) As Single
            Return CSng(Miles * 1.609344)
        End Function

        ''' <summary>
        ''' A plain offset of 273.15; CelsiusToKelvin is its inverse apart from Single rounding.
        ''' </summary>
        Public Shared Function KelvinToCelsius(Kelvin As Single) As Single
            Return CSng(Kelvin - 273.15)
        End Function

        Public Shared Function CelsiusToKelvin(Celsius As Single) As Single
            Return CSng(Celsius + 273.15)
        End Function

        ''' <summary>
        ''' The speed helpers stay in Double throughout and all start from meters per second; 10 m/s
        ''' gives 36 km/h in MpsToKilometerPerHour.
        ''' </summary>
        Public Shared Function MpsToKnots(MeterPerSecond As Double) As Double
            MpsToKnots = MeterPerSecond * 1.943844492
        End Function

        Public Shared Function MpsToKilometerPerHour(MeterPerSecond As Double) As Double
            MpsToKilometerPerHour = MeterPerSecond * 3.6
        End Function

        Public Shared Function MpsToMilesPerHour(MeterPerSecond As Double) As Double
            MpsToMilesPerHour = MeterPerSecond * 2.236936292
        End Function

        Public Shared Function MpsToFeetPerSecond(MeterPerSecond As Double) As Double
            MpsToFeetPerSecond = MeterPerSecond * 3.280839895
        End Function

        ''' <summary>
        ''' Computes the standard-atmosphere barometric height for a pressure in mbar, relative to
        ''' 1013.25 mbar: 1013.25 gives 0, and lower pressures give positive heights. Results
        ''' outside 0 to 11000 are replaced by 0 rather than clamped to the nearer bound, so 0
        ''' stands for both sea level and no valid height.
        ''' </summary>
        Public Shared Function mBarToMeter(mBar As Single) As Single
            Dim lngMeter As Single
            lngMeter = CSng(44330.76923076923# * (1.0# - (mBar / 1013.25) ^ 0.19029495718363465#))
            ' A zero reading would otherwise give about 44331 m, so it is reported as 0.
            If mBar = 0 Then lngMeter = 0
            If lngMeter < 0 Then lngMeter = 0
            If lngMeter > 11000 Then lngMeter = 0
            Return lngMeter
        End Function

        <Obsolete>
        Public Shared Function impConvert(Value As Object, ConvType As eConvType, rndDigits As Integer, Optional GetNothing As Boolean = False, Optional GetNull As Boolean = False) As Object
            Dim tmpResult As Single

            Try
                ' Null input returns Nothing if GetNothing is set, else DBNull.Value if GetNull is
                ' set, else an empty string; GetNothing takes priority.
                If Format.IsNull(Value) Then
                    If GetNothing Then Return Nothing
                    If GetNull Then Return DBNull.Value
                    Return ""
                Else
                    ' Non-numeric input skips conversion and returns tmpResult's initial 0 as a
                    ' Single.
                    If IsNumeric(Value) Then
                        tmpResult = CType(Value, Single)
                        Select Case ConvType
                            Case eConvType.MeterToFeet
                                ' Math.Round(Double, Integer) accepts only 0 to 15 digits; other
                                ' rndDigits values throw, and the Catch below handles them.
                                tmpResult = CSng(Math.Round(Units.ToFeet(tmpResult), rndDigits))
                            Case eConvType.FeetToMeter
                                tmpResult = CSng(Math.Round(Units.ToMeter(tmpResult), rndDigits))
                            Case eConvType.BarToPsi
                                tmpResult = CSng(Math.Round(Units.ToPSI(tmpResult), rndDigits))
                            Case eConvType.PsiToBar
                                tmpResult = CSng(Math.Round(Units.ToBar(tmpResult), rndDigits))
                            Case eConvType.KgToLbs
                                tmpResult = CSng(Math.Round(Units.ToLbs(tmpResult), rndDigits))
                            Case eConvType.LbsToKg
                                tmpResult = CSng(Math.Round(Units.ToKg(tmpResult), rndDigits))
                            Case eConvType.CelsiusToFahrenh
                                tmpResult = CSng(Math.Round(Units.ToFahrenheit(tmpResult), rndDigits))
                            Case eConvType.FahrenhToCelsius
                                tmpResult = CSng(Math.Round(Units.ToCelsius(tmpResult), rndDigits))
                            Case eConvType.LiterToCuft
                                ' Uses the one-argument ToCuFt, so the fixed factor of 7 applies.
                                tmpResult = CSng(Math.Round(Units.ToCuFt(tmpResult), rndDigits))
                            Case eConvType.CuftToLiter
                                tmpResult = CSng(Math.Round(Units.ToLiter(tmpResult), rndDigits))
                            Case eConvType.KilometerToMiles
                                tmpResult = CSng(Math.Round(Units.ToMiles(tmpResult), rndDigits))
                            Case eConvType.MilesToKilometer
                                tmpResult = CSng(Math.Round(Units.ToKilometer(tmpResult), rndDigits))
                            ' Integer values outside the enum pass through unconverted.
                            Case Else
                                tmpResult = CType(Value, Single)
                        End Select
                    End If
                End If
                impConvert = tmpResult
            Catch
                If GetNothing Then
                    Return Nothing
                Else
                    Return ""
                End If
            End Try
        End Function

        ''' <summary>
        ''' Each symbol helper returns the imperial symbol when its flag is True, matching the units
        ''' produced by the To* converters above.
        ''' </summary>
        Public Shared Function GetDepthString(Unitfeet As Boolean) As String
            If Unitfeet Then
                Return "ft"
            Else
                Return "m"
            End If
        End Function

        Public Shared Function GetPressureString(UnitPsi As Boolean) As String
            If UnitPsi Then
                Return "psi"
            Else
                Return "bar"
            End If
        End Function

        Public Shared Function GetWeightString(UnitLbs As Boolean) As String
            If UnitLbs Then
                Return "lbs"
            Else
                Return "kg"
            End If
        End Function

        Public Shared Function GetTemperatureString(UnitFahrenh As Boolean) As String
            If UnitFahrenh Then
                Return "°F"
            Else
                Return "°C"
            End If
        End Function

        Public Shared Function GetVolumeString(UnitCuft As Boolean) As String
            If UnitCuft Then
                Return "cuft"
            Else
                Return "L"
            End If
        End Function

        ''' <summary>
        ''' Rate symbols for the same volume flag that GetVolumeString uses.
        ''' </summary>
        Public Shared Function GetSACString(UnitCuft As Boolean) As String
            If UnitCuft Then
                Return "ft³/min"
            Else
                Return "l/min"
            End If
        End Function

        ''' <summary>
        ''' Converts matching columns in place and returns the same table instance, so the caller's
        ''' table changes too. Columns are matched by exact name, and unknown columns and null cells
        ''' are left alone. Nothing records which units a table holds, so converting twice applies
        ''' the factors twice.
        ''' </summary>
        Public Shared Function DataTableToImperial(ByVal SourceTable As DataTable, Optional OnlyRowS As DataRowState = Nothing) As DataTable
            For Each Row As DataRow In SourceTable.Rows
                ' Deleted rows are skipped because reading their current values throws
                ' DeletedRowInaccessibleException.
                If Not Row.RowState = DataRowState.Deleted Then
                    ' Nothing for DataRowState is 0, which no row state equals, so 0 means every
                    ' row; any other value converts only rows in exactly that state. Writing
                    ' values marks Unchanged rows as Modified.
                    If Row.RowState = OnlyRowS Or OnlyRowS = 0 Then
                        For Each Col As DataColumn In SourceTable.Columns
                            If Not Format.IsNull(Row(Col)) Then
                                Select Case Col.ColumnName
                                    Case "Depth"
                                        Row(Col) = ToFeet(CType(Row(Col), Single))
                                    Case "Tanksize"
                                        ' Tanksize uses the fixed-factor ToCuFt, not the
                                        ' pressure-weighted overload.
                                        Row(Col) = ToCuFt(CType(Row(Col), Single))
                                    Case "PresS", "PresE"
                                        Row(Col) = ToPSI(CType(Row(Col), Single))
                                    Case "Airtemp", "Watertemp"
                                        Row(Col) = ToFahrenheit(CType(Row(Col), Single))
                                    Case "Weight"
                                        Row(Col) = ToLbs(CType(Row(Col), Single))
                                End Select
                            End If
                        Next
                    End If
                End If
            Next
            Return SourceTable
        End Function

        ''' <summary>
        ''' Mirror of DataTableToImperial with the inverse converters; running both in turn restores
        ''' the values within Single rounding, and the same row filter and deleted-row rule apply.
        ''' </summary>
        Public Shared Function DataTableToMetric(ByVal SourceTable As DataTable, Optional OnlyRowS As DataRowState = Nothing) As DataTable
            For Each Row As DataRow In SourceTable.Rows
                If Not Row.RowState = DataRowState.Deleted Then
                    ' Each conversion turns Unchanged rows into Modified, so a filter of Unchanged
                    ' no longer matches rows converted by an earlier call.
                    If Row.RowState = OnlyRowS Or OnlyRowS = 0 Then
                        For Each Col As DataColumn In SourceTable.Columns
                            If Not Format.IsNull(Row(Col)) Then
                                Select Case Col.ColumnName
                                    Case "Depth"
                                        Row(Col) = ToMeter(CType(Row(Col), Single))
                                    Case "Tanksize"
                                        Row(Col) = ToLiter(CType(Row(Col), Single))
                                    Case "PresS", "PresE"
                                        Row(Col) = ToBar(CType(Row(Col), Single))
                                    Case "Airtemp", "Watertemp"
                                        Row(Col) = ToCelsius(CType(Row(Col), Single))
                                    Case "Weight"
                                        Row(Col) = ToKg(CType(Row(Col), Single))
                                End Select
                            End If
                        Next
                    End If
                End If
            Next
            Return SourceTable
        End Function

    End Class
End Namespace
