' Program settings live as values under one fixed registry key. RegistryClass reads or writes that
' key on every property access, and the backing fields only keep the last value seen. RegCode
' turns a name and a code into a Demo or Full state. LanguageRes takes its starting language from
' RegistryClass, writes later changes back there, and loads its texts from embedded resources for
' that language. ImperialConvert copies the unit flags from RegistryClass when it is built and
' whenever RefreshSettings is called, then uses impConv to convert and round values between units.
Namespace Alrevo
    Public Class RegistryClass

        ''' <summary>
        ''' Every setting property except RapiEnabled reads and writes named values under this key
        ''' through ReadRegistry and WriteRegistry.
        ''' </summary>
        Dim m_MainKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Alrevo40"

        Dim m_RegCode As String
        Dim m_RegName As String
        Public Property RegCode As String
            Get
                ' Each Get goes back to the registry, so a value changed elsewhere is seen on the
                ' next read. The result of ReadRegistry is an Object that is converted to String
                ' implicitly.
                m_RegCode = ReadRegistry("Code")
                Return m_RegCode
            End Get
            Set(ByVal value As String)
                m_RegCode = value
                WriteRegistry("Code", m_RegCode)
            End Set
        End Property
        Public Property RegName As String
            Get
                m_RegName = ReadRegistry("Name")
                Return m_RegName
            End Get
            Set(ByVal value As String)
                m_RegName = value
                WriteRegistry("Name", m_RegName)
            End Set
        End Property


        Dim m_LogFile As String
        Public Property LogFile As String
            Get
                m_LogFile = ReadRegistry("LogFileSql")
                Return m_LogFile
            End Get
            Set(ByVal value As String)
                m_LogFile = value
                WriteRegistry("LogFileSql", m_LogFile)
            End Set
        End Property

        Dim m_Language As String
        Public Property Language As String
            Get
                m_Language = ReadRegistry("Language")
                Return m_Language
            End Get
            Set(ByVal value As String)
                m_Language = value
                WriteRegistry("Language", m_Language)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other settings, this one uses a different key and a numeric DWord value, and
        ''' it does not go through ReadRegistry or WriteRegistry.
        ''' </summary>
        Public Property RapiEnabled() As Integer
            Get
                Try
                    Dim strKey As String
                    ' GetValue returns Nothing when the key itself is missing, and then .ToString
                    ' throws, so a missing key and an unparsable value both end as -1. A missing
                    ' value name gives the default "-1", which also parses to -1.
                    strKey = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Security\Policies\Policies", "00001001", "-1").ToString

                    Return Integer.Parse(strKey)
                Catch ex As Exception
                    Return -1
                End Try

            End Get
            Set(ByVal value As Integer)
                Try
                    ' The value is written as a DWord through UInteger. A negative value makes
                    ' UInteger.Parse throw, so nothing is written and the error is swallowed.
                    Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Security\Policies\Policies", "00001001", UInteger.Parse(value.ToString), Microsoft.Win32.RegistryValueKind.DWord)
                Catch ex As Exception

                End Try

            End Set
        End Property

        Dim m_Version As String
        Public Property Version As String
            Get
                m_Version = ReadRegistry("Version")
                Return m_Version
            End Get
            Set(ByVal value As String)
                m_Version = value
                WriteRegistry("Version", m_Version)
            End Set
        End Property

        Dim m_CFVersion As String
        Public Property CFVersion As String
            Get
                m_CFVersion = ReadRegistry("CFVersion")
                Return m_CFVersion
            End Get
            Set(ByVal value As String)
                m_CFVersion = value
                WriteRegistry("CFVersion", m_CFVersion)
            End Set
        End Property

        Dim m_UnitFeet As String
        Public Property UnitFeet As String
            Get
                m_UnitFeet = ReadRegistry("UnitFeet")
                Return m_UnitFeet
            End Get
            Set(ByVal value As String)
                m_UnitFeet = value
                WriteRegistry("UnitFeet", m_UnitFeet)
            End Set
        End Property

        Dim m_UnitPsi As String
        Public Property UnitPsi As String
            Get
                m_UnitPsi = ReadRegistry("UnitPsi")
                Return m_UnitPsi
            End Get
            Set(ByVal value As String)
                m_UnitPsi = value
                WriteRegistry("UnitPsi", m_UnitPsi)
            End Set
        End Property

        Dim m_UnitLbs As String
        Public Property UnitLbs As String
            Get
                m_UnitLbs = ReadRegistry("UnitLbs")
                Return m_UnitLbs
            End Get
            Set(ByVal value As String)
                m_UnitLbs = value
                WriteRegistry("UnitLbs", m_UnitLbs)
            End Set
        End Property

        Dim m_UnitFahrenh As String
        Public Property UnitFahrenh As String
            Get
                m_UnitFahrenh = ReadRegistry("UnitFahrenh")
                Return m_UnitFahrenh
            End Get
            Set(ByVal value As String)
                m_UnitFahrenh = value
                WriteRegistry("UnitFahrenh", m_UnitFahrenh)
            End Set
        End Property

        Dim m_UnitCuft As String
        Public Property UnitCuft As String
            Get
                m_UnitCuft = ReadRegistry("UnitCuft")
                Return m_UnitCuft
            End Get
            Set(ByVal value As String)
                m_UnitCuft = value
                WriteRegistry("UnitCuft", m_UnitCuft)
            End Set
        End Property

        Dim m_ShowNav As String
        Public Property ShowNav As String
            Get
                m_ShowNav = ReadRegistry("ShowNav")
                Return m_ShowNav
            End Get
            Set(ByVal value As String)
                m_ShowNav = value
                WriteRegistry("ShowNav", m_ShowNav)
            End Set
        End Property

        Dim m_ShowNavSIP As String
        Public Property ShowNavSIP As String
            Get
                m_ShowNavSIP = ReadRegistry("ShowNavSIP")
                Return m_ShowNavSIP
            End Get
            Set(ByVal value As String)
                m_ShowNavSIP = value
                WriteRegistry("ShowNavSIP", m_ShowNavSIP)
            End Set
        End Property

        Private Function ReadRegistry(ByVal KeyName As String) As Object

            Try
                ' A missing value name gives the default "". A missing key gives Nothing, which
                ' compares equal to "" in Visual Basic string comparisons, so callers that test
                ' for "" handle both cases.
                Return Microsoft.Win32.Registry.GetValue(m_MainKey, KeyName, "")
            Catch ex As Exception
                Return ""
            End Try

        End Function

        Private Sub WriteRegistry(ByVal KeyName As String, ByVal KeyValue As Object)

            Try
                ' Registry.SetValue creates the key if it does not exist. The value kind is
                ' inferred from the runtime type of KeyValue, so the String settings here are
                ' stored as strings. Any failure, such as lacking rights to write to
                ' HKEY_LOCAL_MACHINE, is silently ignored.
                Microsoft.Win32.Registry.SetValue(m_MainKey, KeyName, KeyValue)

            Catch ex As Exception

            End Try

        End Sub

        Private Sub CreateAlrevoKey()

            Try

            Catch ex As Exception

            End Try

        End Sub

        Public Sub New()

            CreateAlrevoKey()

        End Sub

    End Class


    Public Class RegCode

        Public Enum SoftState
            Demo = 1
            Full = 2
        End Enum

        Private m_RegName As String
        Public Property RegName() As String
            Get
                Return m_RegName
            End Get
            Set(ByVal value As String)
                m_RegName = value
            End Set
        End Property
        Private m_RegCode As String
        Public Property RegCode() As String
            Get
                Return m_RegCode
            End Get
            Set(ByVal value As String)
                m_RegCode = value
            End Set
        End Property

        Private m_Status As SoftState
        Public ReadOnly Property Status() As SoftState
            Get
                Return m_Status
            End Get
        End Property


        ''' <summary>
        ''' The outcome depends only on RegName and RegCode as set beforehand. It is stored in
        ''' Status as well as returned, so Status is only meaningful after this has been called.
        ''' </summary>
        Public Function CheckCode() As SoftState

            Dim Name As String = m_RegName
            Dim Code As String = m_RegCode
            ' Empty inputs are replaced by fixed placeholders, so the arithmetic below always has
            ' at least one character to work on.
            If Name = "" Then Name = "Unregistered"
            If Code = "" Then Code = "Nocode"

            Dim i&, s&, ss#, sc1&, sc2$, sc$
            Dim NameLen As Long = Len(Name)
            ' The array has NameLen + 1 slots, and slots 1..NameLen are used, matching the 1-based
            ' loop.
            Dim Padcode(NameLen) As String

            ' Each pass takes the current first character, stores its character code plus 3 as
            ' text, and then drops that character from Name. For example, "A" has code 65, so "68"
            ' is stored.
            For i = 1 To NameLen
                Padcode(i) = Mid$(Name, 1, 1)
                Padcode(i) = CStr(Asc(Padcode(i)) + 3)
                Name = Right$(Name, NameLen - i)
            Next i

            ' s is the name length capped at 18. It is used both as the multiplier and as the
            ' exponent of 5 below.
            If NameLen <= 18 Then
                s = NameLen
            Else
                s = 18
            End If
            ss = 0
            ' Only the first 18 characters go through the power formula, ((code + 3 + i) ^ 5) * s
            ' + 5 ^ s + 2. Characters after the 18th add their plain code + 3. All results are
            ' summed as a Double, with implicit conversions between the string slots and numbers.
            For i = 1 To NameLen
                If i <= 18 Then
                    Padcode(i) = CDbl(Padcode(i)) + i
                    Padcode(i) = CStr(CDbl(Padcode(i)) ^ 5)
                    Padcode(i) = CDbl(Padcode(i)) * s + (5 ^ s + 2)
                    ss = ss + Padcode(i)
                Else
                    ss = ss + Padcode(i)
                End If
            Next i

            ' The expected code is built from the decimal text of the sum: its first three
            ' characters, then the last six characters of the rest. This assumes that text is at
            ' least four characters long.
            sc1 = Len(ss.ToString)
            sc2 = Mid$(ss.ToString, 1, 3)
            sc = Right$(ss.ToString, sc1 - 3)
            Dim SoftSerial As String = "DL4.0-PPC-" & sc2 & "-" & Right$(sc, 6)

            ' Two prefixes are accepted for the same derived digits, and any mismatch gives Demo.
            If Code = SoftSerial Then
                m_Status = SoftState.Full
            Else

                SoftSerial = "DL3.0-PPC-" & sc2 & "-" & Right$(sc, 6)

                If Code = SoftSerial Then
                    m_Status = SoftState.Full
                Else
                    m_Status = SoftState.Demo
                End If

            End If


            Return m_Status

        End Function

    End Class

    Public Class LanguageRes

        Public Enum Lang
            English = 1
            German = 2
        End Enum

        Private m_Lang As String

        ''' <summary>
        ''' Every LanguageRes instance creates its own RegistryClass. It is used to read the
        ''' starting language and to persist later changes.
        ''' </summary>
        Dim Reg As New RegistryClass

        Public ReadOnly Property ProgTitle() As String
            Get
                Return "Diving Log 4.0"
            End Get
        End Property
        Public ReadOnly Property ProgLanguage() As String
            Get
                Return LoadText(0)
            End Get
        End Property
        Public ReadOnly Property ProgLangDate() As String
            Get
                Return LoadText(1)
            End Get
        End Property
        Public ReadOnly Property FehlerNrStr() As String
            Get
                Return LoadText(1009)
            End Get
        End Property

        ''' <summary>
        ''' Only the two strings written by the setter or read from the registry are recognised
        ''' here.
        ''' </summary>
        Public Property Language() As Lang
            Get
                If m_Lang = "English" Then
                    Return Lang.English
                ElseIf m_Lang = "German" Then
                    Return Lang.German
                End If
            End Get
            Set(ByVal value As Lang)
                If value = Lang.English Then
                    m_Lang = "English"
                ElseIf value = Lang.German Then
                    m_Lang = "German"
                End If
                ' Setting the language both switches the resources used by later LoadText calls
                ' and persists the name to the registry.
                Reg.Language = m_Lang
            End Set

        End Property

        Public Function LoadText(ByVal ResID As Long) As String

            Try

                Dim myAssembly As System.Reflection.Assembly = Me.GetType.Assembly
                ' The resource base name is "Alrevo." followed by the language name, and the text
                ' key is "str" followed by the ID, so ID 1009 looks up "str1009". A failure to
                ' find or load the resource set ends in the Catch and returns a marker text
                ' instead of throwing.
                Dim rResMan As New System.Resources.ResourceManager("Alrevo." & m_Lang, myAssembly)
                Return rResMan.GetString("str" & ResID.ToString)

            Catch
                Return "### error loading text " & ResID.ToString & " ###"
            End Try

        End Function


        Public Sub New()

            ' Reg.Language returns Nothing when the key is missing. Nothing equals "" here, so
            ' both cases fall back to English.
            m_Lang = Reg.Language

            If m_Lang = "" Then m_Lang = "English"

        End Sub

    End Class


    Public Class ImperialConvert


        Dim m_UnitFeet As Boolean
        Public Property UnitFeet As Boolean
            Get
                Return m_UnitFeet
            End Get
            Set(ByVal value As Boolean)
                m_UnitFeet = value
            End Set
        End Property

        Dim m_UnitPsi As Boolean
        Public Property UnitPsi As Boolean
            Get
                Return m_UnitPsi
            End Get
            Set(ByVal value As Boolean)
                m_UnitPsi = value
            End Set
        End Property

        Dim m_UnitLbs As Boolean
        Public Property UnitLbs As Boolean
            Get
                Return m_UnitLbs
            End Get
            Set(ByVal value As Boolean)
                m_UnitLbs = value
            End Set
        End Property

        Dim m_UnitFahrenh As Boolean
        Public Property UnitFahrenh As Boolean
            Get
                Return m_UnitFahrenh
            End Get
            Set(ByVal value As Boolean)
                m_UnitFahrenh = value
            End Set
        End Property

        Dim m_UnitCuft As Boolean
        Public Property UnitCuft As Boolean
            Get
                Return m_UnitCuft
            End Get
            Set(ByVal value As Boolean)
                m_UnitCuft = value
            End Set
        End Property

        Public Enum impConvert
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
        End Enum

        ''' <summary>
        ''' Returns a Double on success and otherwise "" or Nothing, so callers must handle both.
        ''' Empty text and DBNull give "", even with GetNothing, or DBNull with GetDBNull (for a
        ''' data row's field). Non-numeric text leaves impDouble at
        ''' 0, which is then converted. An impStellen outside 0..15 makes Math.Round throw, which
        ''' ends in the Catch.
        ''' </summary>
        Public Function impConv(ByVal impWert As Object, ByVal impType As impConvert, ByVal impStellen As Integer, Optional ByVal GetNothing As Boolean = False, Optional ByVal GetDBNull As Boolean = False) As Object

            Dim impDouble As Double

            Try
                ' Nothing is tested before ToString is called on impWert, since calling ToString
                ' on Nothing would throw.
                If IsNothing(impWert) Then
                    If GetNothing Then
                        Return Nothing
                    Else
                        Return ""
                    End If

                End If

                ' DBNull.Value.ToString is the empty string, so DBNull is caught by this check
                ' together with empty text.
                If impWert.ToString = "" Then
                    If GetDBNull Then Return DBNull.Value
                    Return ""
                End If
                If IsNumeric(impWert) Then
                    ' Both IsNumeric and Double.Parse follow the current culture's number format,
                    ' so the decimal separator depends on the machine's settings.
                    impDouble = Double.Parse(CStr(impWert))
                End If

                Select Case impType

                    Case impConvert.MeterToFeet
                        ' For example, impWert 10 with MeterToFeet and impStellen 1 gives
                        ' Math.Round(32.808399, 1), which is 32.8.
                        Return Math.Round(impDouble * 3.2808399, impStellen)

                    Case impConvert.FeetToMeter
                        Return Math.Round(impDouble * 0.3048, impStellen)

                    Case impConvert.BarToPsi
                        Return Math.Round(impDouble * 14.503774, impStellen)

                    Case impConvert.PsiToBar
                        Return Math.Round(impDouble * 0.068947573, impStellen)

                    Case impConvert.KgToLbs
                        Return Math.Round(impDouble * 2.2046226, impStellen)

                    Case impConvert.LbsToKg
                        Return Math.Round(impDouble * 0.45359237, impStellen)

                    Case impConvert.CelsiusToFahrenh
                        ' For example, 20 °C gives 20 * 1.8 + 32, which is 68. FahrenhToCelsius
                        ' maps 212 back to 100.
                        Return Math.Round(impDouble * 1.8 + 32, impStellen)

                    Case impConvert.FahrenhToCelsius
                        Return Math.Round((impDouble - 32) * (5 / 9), impStellen)

                    Case impConvert.LiterToCuft
                        Return Math.Round(impDouble * 7, impStellen)
                    Case impConvert.CuftToLiter
                        Return Math.Round(impDouble / 7, impStellen)
                    Case Else
                        ' This branch is only reached with an impType outside the declared
                        ' members, and the input is then returned unchanged.
                        Return impWert
                End Select

            Catch
                If GetNothing Then
                    Return Nothing
                Else
                    Return ""
                End If

            End Try

        End Function

        ''' <summary>
        ''' Each flag becomes True only when its registry value is exactly "1". A missing key, an
        ''' empty value or any other text turns the flag off. Call this again after changing the
        ''' unit settings, because the flags are only copied, not kept in sync.
        ''' </summary>
        Public Sub RefreshSettings()

            Dim Reg As New RegistryClass

            If Reg.UnitCuft = "1" Then
                m_UnitCuft = True
            Else
                m_UnitCuft = False
            End If
            If Reg.UnitFahrenh = "1" Then
                m_UnitFahrenh = True
            Else
                m_UnitFahrenh = False
            End If
            If Reg.UnitFeet = "1" Then
                m_UnitFeet = True
            Else
                m_UnitFeet = False
            End If
            If Reg.UnitLbs = "1" Then
                m_UnitLbs = True
            Else
                m_UnitLbs = False
            End If
            If Reg.UnitPsi = "1" Then
                m_UnitPsi = True
            Else
                m_UnitPsi = False
            End If

        End Sub

        Public Sub New()

            RefreshSettings()

        End Sub

    End Class
End Namespace
