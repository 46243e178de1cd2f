' Reads a text log made of double-quoted fields, groups every 34 fields into one dive record,
' offers a name-and-date preview line per record, and builds Dive objects from the chosen records.
' CreatePreview must run before Import, because Import reads only the records CreatePreview stored
' in LineList. Each record is inserted at the front of both LineList and the preview list, so a
' preview selection index points at the same record in LineList. Import reads fields by fixed
' position, converts units when ImperialUnits is set, and passes the embedded profile text to
' ParseProfile. Each dive then goes to the list and/or the table, and ImportProgress reports it.
Imports System.Text
Imports Alrevo.Converter
Imports Alrevo.Calculations
Imports Alrevo.Logbook
Imports Alrevo.Tools

Namespace Alrevo.Import
    Public Class Diviac
        Inherits ImportBase

        ''' <summary>
        ''' Occurs if the Import process changes the progress
        ''' </summary>
        ''' <param name="ImportNr">In file Number</param>
        ''' <param name="AsNr">Number the dive was imported as</param>
        ''' <param name="CurCount">Number of dives actually imported</param>
        ''' <param name="Count">Dives to be imported</param>
        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)

        Public Event ImportError(ByVal ErrorMessage As String)

        ''' <summary>
        ''' Parsed records, one array of 34 field strings per dive, newest-inserted first; filled by
        ''' CreatePreview and read by Import.
        ''' </summary>
        Private LineList As New List(Of String())

        Public Overrides Sub CreatePreview()
            Dim LogFile As String
            Dim Pointer As Integer
            Dim Values As New List(Of String)
            Dim Value As New StringBuilder
            Dim txt As Char = """"c
            Dim Quote As Boolean
            ' Number of quoted fields that make up one record; AppendPos counts up to it and then
            ' starts over.
            Dim Append As Integer = 34
            Dim AppendPos As Integer = 0
            ' The first complete group of fields is skipped and never becomes a record.
            Dim First As Boolean = True
            Dim CompField As Boolean = False

            ClearPreview()
            LogFile = IO.File.ReadAllText(m_ImportFile)
            LineList.Clear()
            Values.Clear()
            Value.Clear()
            Quote = False
            Try
                For Pointer = 0 To LogFile.Length - 1
                    ' An unquoted double quote opens a field and drops anything gathered since the
                    ' last field closed.
                    If LogFile(Pointer) = txt AndAlso Quote = False Then
                        Quote = True
                        Value.Clear()
                    ElseIf Pointer < LogFile.Length - 3 AndAlso LogFile.Substring(Pointer, 3) = "[""""" Then
                        CompField = True
                        Pointer += 2
                    ElseIf Pointer < LogFile.Length - 3 AndAlso LogFile.Substring(Pointer, 3) = """""]" Then
                        CompField = False
                        Pointer += 2
                    ElseIf Pointer < LogFile.Length - 2 AndAlso LogFile.Substring(Pointer, 2) = """""" AndAlso CompField Then
                        Pointer += 1
                    ElseIf Pointer < LogFile.Length - 2 AndAlso LogFile.Substring(Pointer, 2) = """""" AndAlso Quote Then
                        Pointer += 1
                    ElseIf LogFile(Pointer) = txt AndAlso Quote Then
                        Quote = False
                        AppendPos += 1
                        Values.Add(Value.ToString)
                        If AppendPos = Append Then
                            If First Then
                                First = False
                            Else
                                ' Inserting at index 0 reverses the file order, and the preview
                                ' line below is inserted at the same index so both lists stay
                                ' aligned.
                                LineList.Insert(0, Values.ToArray)

                                'Get first data, and assume its the name followed by the dive date

                                Dim Data() As String = Values.ToArray
                                Dim DivingDate As DateTime

                                If DateTime.TryParse(Data(1), DivingDate) Then
                                    m_PreviewList.Insert(0, Data(0) & " - " & DivingDate.ToShortDateString)
                                Else
                                    m_PreviewList.Insert(0, Data(0) & " - " & Data(1))
                                End If
                            End If
                            Values.Clear()
                            AppendPos = 0
                        End If
                    Else
                        ' Characters outside quotes, such as separators and line breaks, are also
                        ' added here, but the next opening quote clears them.
                        Value.Append(LogFile(Pointer))
                    End If
                Next
            Catch ex As Exception
                ' A failure stops the scan; records and preview lines added before it remain in
                ' the lists.
                RaiseEvent ImportError(ex.Message)
            End Try
        End Sub

        Public Overrides Sub Import()
            Dim LogNr, ImportNr As Integer
            Dim ListNr As Integer
            Dim Field As String()
            Dim NewDive As Dive
            Dim Count, TotalCount As Integer
            Dim tempDate As Date

            ClearDives()
            Count = 0
            ' TotalCount is only the expected total passed to ImportProgress; the loop still
            ' checks each index itself.
            If m_ImportAll Then TotalCount = LineList.Count Else TotalCount = m_PreviewListSel.Count

            For ListNr = 0 To LineList.Count - 1
                'Entries to import
                If m_PreviewListSel.Contains(ListNr) Or m_ImportAll Then
                    Field = LineList(ListNr)

                    NewDive = New Dive
                    ' The number from the file's first field is only reported through
                    ' ImportProgress; the dive gets the next free logbook number.
                    LogNr = ToNumericInt(Field(0))
                    ImportNr = GetLastDiveNumber() + 1
                    NewDive.Number = ImportNr
                    ' Date and entry time come from two separate fields and are joined into one
                    ' value before being split again for the Dive.
                    tempDate = CombineDateTime(Field(1), Field(21))  'Set divedate & entrytime
                    NewDive.Divedate = tempDate.ToShortDateString
                    NewDive.Entrytime = Format.ToEntrytime(tempDate)
                    AssignLocation(NewDive, Field(3))
                    NewDive.Place = Field(4)
                    ParseLatLon(NewDive, ToComma(Field(5)), ToComma(Field(6)), True)
                    NewDive.Buddy = Field(8)
                    NewDive.Weather = Field(10)
                    NewDive.Surface = Field(13)
                    NewDive.UWCurrent = Field(14)
                    NewDive.VisHor = Field(15)
                    NewDive.Divetime = ToNumericDbl(Field(22))
                    NewDive.O2 = ToNumericDbl(Field(25).Replace("%", ""))
                    NewDive.Comments = GetPlainText(Field(31))

                    If ImperialUnits Then
                        NewDive.Airtemp = ToCelsius(RemoveUnit(Field(16)))
                        NewDive.Watertemp = ToCelsius(RemoveUnit(Field(18)))
                        NewDive.Weight = ToKg(RemoveUnit(Field(19)))
                        NewDive.Depth = ToMeter(ToNumericDbl(RemoveUnit(Field(23))))
                        NewDive.PresS = ToBar(RemoveUnit(Field(26)))
                        NewDive.PresE = ToBar(RemoveUnit(Field(27)))
                        NewDive.PresW = ToBar(RemoveUnit(Field(28)))
                        ' The tank size conversion uses the working pressure, so PresW must be set
                        ' before this line.
                        NewDive.Tanksize = ToLiter(RemoveUnit(Field(29)), NewDive.PresW)
                    Else
                        ' Values are taken as exported.
                        NewDive.Airtemp = RemoveUnit(Field(16))
                        NewDive.Watertemp = RemoveUnit(Field(18))
                        NewDive.Weight = RemoveUnit(Field(19))
                        NewDive.Depth = ToNumericDbl(RemoveUnit(Field(23)))
                        NewDive.PresS = RemoveUnit(Field(26))
                        NewDive.PresE = RemoveUnit(Field(27))
                        NewDive.PresW = RemoveUnit(Field(28))
                        NewDive.Tanksize = RemoveUnit(Field(29))
                    End If

                    ' The profile is parsed after the scalar fields and writes only the profile
                    ' properties of NewDive.
                    ParseProfile(NewDive, Field(33))

                    'Convert Entry
                    Select Case Field(11)
                        ' Text other than the listed values leaves the property as a new Dive
                        ' holds it; the water and tank mappings below behave the same way.
                        Case "Ufer"
                            NewDive.Entry = 1
                        Case "Boot"
                            NewDive.Entry = 2
                    End Select

                    'Convert Watertype
                    Select Case Field(12)
                        Case "See"
                            NewDive.Water = 2
                        Case "Meer"
                            NewDive.Water = 1
                    End Select

                    'Convert TankMaterial
                    Select Case Field(30)
                        Case "Stehlen"
                            NewDive.Tanktype = 2
                        Case "Aluminium"
                            NewDive.Tanktype = 1
                    End Select

                    If m_AddToList Then m_DiveList.Add(NewDive)
                    If m_AddToTable Then
                        ' Update IDs are used in order, so the first imported dive replaces the
                        ' first ID, the second the next, and so on until the list is empty.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            ImportNr = AddDiveToTable(NewDive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            ImportNr = AddDiveToTable(NewDive, m_DiveTable)
                        End If
                    End If
                    Count += 1
                    ' ImportNr now holds the number returned by AddDiveToTable when the dive went
                    ' to the table, otherwise the number assigned above.
                    RaiseEvent ImportProgress(LogNr, ImportNr, Count, TotalCount)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Takes the text before the first space as the number. For example, "12.5 m" splits into
        ''' two parts and yields 12.5. Text with three or more parts yields Nothing, and so does an
        ''' empty string.
        ''' </summary>
        Private Function RemoveUnit(ByVal Value As String) As Double?
            Dim Split() As String = Value.Split(" "c)
            If Split.Length <= 2 Then Return ToComma(Split(0))
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads a bracketed list of samples, for example [[a, b, c],[...]], into a ProfileBuilder.
        ''' Depth goes to channel 1, and temperature and an optional second value go to channel 2. A
        ''' value of two characters or fewer, such as "[]", leaves the dive's profile untouched.
        ''' </summary>
        Private Sub ParseProfile(ByRef NewDive As Dive, ByVal Value As String)
            Dim Profile As New ProfileBuilder
            Dim Package As String
            Dim Pos As Integer
            Dim Buffer As New StringBuilder
            Dim Split() As String
            Dim Quote As Boolean = False
            Dim AppendPos As Integer = 0
            Dim curDepth As Single = 0
            Dim lastDepth As Single = 0
            Dim DepthStr As String = "null"

            If Value.Length > 2 Then

                ' Strips the outer brackets so that each remaining bracket pair holds one sample.
                Package = Value.Substring(1, Value.Length - 2)

                For Pos = 0 To Package.Length - 1
                    ' An opening bracket starts a new sample buffer; commas between samples that
                    ' were gathered in the meantime are discarded here.
                    If Package(Pos) = "[" AndAlso Quote = False Then
                        Quote = True
                        Buffer.Clear()
                    ElseIf Package(Pos) = "[" AndAlso Quote Then
                        Pos += 1
                    ElseIf Package(Pos) = "]" AndAlso Quote Then
                        Quote = False
                        AppendPos += 1
                        'Tiefe,Zeit,-,Zone,Temperatur,Tickcount,-,[VendorData],Gradient,Alarm,Batterypercent,Tanksensor1,Tanksensor2,Tanksensor3,Tanksensor4,Tanksensor5,Tanksensor6,Tanksensor7
                        Split = Buffer.ToString.Split(", ".ToCharArray)

                        ' The interval comes from the first value of the second sample only.
                        If AppendPos = 2 Then Profile.Interval = CInt(ToComma(Split(0)))
                        If Split.Length >= 3 Then
                            Profile.Append1(CSng(ToComma(Split(2))))
                        End If
                        If Split.Length >= 5 Then
                            If Split.Length >= 9 Then  'Temp & gradfactor
                                ' A "null" value keeps the last value read, so gaps in the samples
                                ' repeat the previous reading instead of dropping to zero.
                                If Split(4) <> DepthStr Then curDepth = ToComma(Split(4))
                                If Split(8) <> DepthStr Then lastDepth = ToComma(Split(8))
                                Profile.Append2(curDepth, lastDepth, 0, 0)
                            Else
                                If Split(4) <> DepthStr Then curDepth = ToComma(Split(4))
                                Profile.Append2(curDepth)
                            End If
                        End If
                        If Split.Length >= 7 Then
                            If Split(6) = "bookmark" Then
                                Split(6) = ""
                            End If
                        End If
                    Else
                        Buffer.Append(Package(Pos))
                    End If
                Next

                ' Channel 2 is stored only if it received data, and leading zero values are fixed
                ' before it is stored.
                Profile.EnsureZeroDepthEnd()
                NewDive.ProfileInt = Profile.Interval
                NewDive.Profile = Profile(1)
                If Profile.IsEmptyProfile(2) = False Then
                    Profile.FixZeroValuesAtStart()
                    NewDive.Profile2 = Profile(2)
                End If
            End If
        End Sub
    End Class
End Namespace
