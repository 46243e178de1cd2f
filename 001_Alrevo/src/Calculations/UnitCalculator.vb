' Loads unit categories and their unit definitions from a database file through DBConn, and
' converts values between two units of the same category. The constructor opens the file, picks
' the label language and fills UnitList with one entry per data table. LoadUnitEntries(category)
' then fills UnitEntries with Unit objects for one table. Calculate maps a value from one Unit to
' another through a shared base value. UnitLng, the name of a label column in the Language table,
' ties these steps together, so each list carries the labels of the language selected when it was
' last loaded.
Imports Alrevo.Converter
Imports Alrevo.Language
Imports Alrevo.Handler

Namespace Alrevo.Calculations
    Public Class UnitCalculator
        Private UnitDB As New DBConn
        ''' <summary>
        ''' Name of the Language table column that supplies labels; it stays "English" when the
        ''' database fails to open, because SelectLanguage then never runs.
        ''' </summary>
        Private UnitLng As String = "English"
        ''' <summary>
        ''' Maps each table's DBName to its label in the UnitLng column; every LoadUnits call
        ''' rebuilds it.
        ''' </summary>
        Private TableNames As New Dictionary(Of String, String)

        Private m_Language As Language.eLanguages
        Private m_UnitFile As String
        ''' <summary>
        ''' Keys are table names that LoadUnitEntries accepts; values are their localized labels.
        ''' </summary>
        Private m_UnitList As New Dictionary(Of String, String)
        ''' <summary>
        ''' LoadUnitEntries clears and refills this one list instead of replacing it, so a reference
        ''' taken from UnitEntries sees every reload.
        ''' </summary>
        Private m_UnitEntries As New List(Of Unit)

#Region "Properties"

        ''' <summary>
        ''' Setting the language only updates UnitLng; UnitList and UnitEntries keep their old
        ''' labels until LoadUnits and LoadUnitEntries run again.
        ''' </summary>
        Public Property Language As Language.eLanguages
            Get
                Return m_Language
            End Get
            Set(value As Language.eLanguages)
                m_Language = value
                SelectLanguage()
            End Set
        End Property

        Public ReadOnly Property UnitFile As String
            Get
                Return m_UnitFile
            End Get
        End Property

        Public ReadOnly Property UnitList As Dictionary(Of String, String)
            Get
                Return m_UnitList
            End Get
        End Property

        Public ReadOnly Property UnitEntries As List(Of Unit)
            Get
                Return m_UnitEntries
            End Get
        End Property

#End Region 'Properties

#Region ""

        ''' <summary>
        ''' Instanziates a new Unitcalculator and loads the specified units
        ''' </summary>
        Public Sub New(pUnitFile As String)
            Me.New(pUnitFile, eLanguages.English)
        End Sub

        ''' <summary>
        ''' Instanziates a new Unitcalculator and loads the specified units
        ''' </summary>
        Public Sub New(pUnitFile As String, pLanguage As Language.eLanguages)
            ' The file must be set before OpenDB; if OpenDB returns False, neither list is filled
            ' and UnitList stays empty, so LoadUnitEntries clears and exits for any argument.
            m_UnitFile = pUnitFile
            m_Language = pLanguage
            UnitDB.DBFile = m_UnitFile
            If UnitDB.OpenDB Then
                SelectLanguage()
                LoadUnits()
            End If
        End Sub
#End Region 'New

#Region "Private Subs"

        ''' <summary>
        ''' Maps the enum to a Language column name; any value without its own case, English
        ''' included, falls back to "English".
        ''' </summary>
        Private Sub SelectLanguage()
            Select Case m_Language
                Case eLanguages.German
                    UnitLng = "German"
                Case eLanguages.Italian
                    UnitLng = "Italian"
                Case eLanguages.Danish
                    UnitLng = "Danish"
                Case eLanguages.Czech
                    UnitLng = "Czech"
                Case eLanguages.Russian
                    UnitLng = "Russian"
                Case eLanguages.Norwegian
                    UnitLng = "Norwegian"
                Case eLanguages.Swedish
                    UnitLng = "Swedish"
                Case eLanguages.Turkish
                    UnitLng = "Turkish"
                Case eLanguages.Spanish
                    UnitLng = "Spanish"
                Case Else
                    UnitLng = "English"
            End Select
        End Sub

        ''' <summary>
        ''' Rebuilds the name maps in two passes. The first reads every Language row with Texttype
        ''' 'Tablename' into TableNames, and a repeated DBName makes Dictionary.Add throw. The
        ''' second walks the schema rows from GetTableNames, keeps only those of type TABLE and
        ''' skips Language itself.
        ''' </summary>
        Public Sub LoadUnits()
            Dim dt As DataTable
            Dim dataRow As DataRow
            Dim sTable As String

            TableNames.Clear()
            UnitDB.LoadData("SELECT * FROM [Language] WHERE Texttype = 'Tablename'", "Language")
            For Each dataRow In UnitDB.DBTable.Rows
                TableNames.Add(dataRow("DBName").ToString, dataRow(UnitLng).ToString)
            Next

            m_UnitList.Clear()
            dt = UnitDB.GetTableNames()
            For Each dataRow In dt.Rows
                sTable = dataRow("TABLE_NAME").ToString()
                If dataRow("TABLE_TYPE").ToString.ToUpper = "TABLE" Then
                    If Not sTable = "Language" Then
                        ' Each data table needs a matching 'Tablename' row in Language; otherwise
                        ' the indexer throws KeyNotFoundException and UnitList is left partly
                        ' filled.
                        m_UnitList.Add(sTable, TableNames(sTable))
                    End If
                End If
            Next
        End Sub

#End Region 'Private Subs

#Region "Public Subs"

        Public Sub LoadUnitEntries(pUnit As String)
            Dim SQL As String
            Dim uDataRow As DataRow
            Dim unit As Unit

            ' A Nothing or unknown name clears the list and stops, so only keys of m_UnitList are
            ' ever spliced into the SQL text below.
            If IsNothing(pUnit) OrElse Not m_UnitList.ContainsKey(pUnit) Then
                m_UnitEntries.Clear()
                Exit Sub
            End If
            ' The INNER JOIN takes the current language's label from Language by matching
            ' Language.DBName to the unit's Name; unit rows without such a Language row drop out
            ' of the result.
            SQL = "SELECT " & pUnit & ".*, [Language]." & UnitLng & " FROM [Language] " &
                    "INNER JOIN " & pUnit & " ON [Language].DBName = " & pUnit & ".Name"
            UnitDB.LoadData(SQL, "Units")
            m_UnitEntries.Clear()
            For Each uDataRow In UnitDB.DBTable.Rows
                ' Each row needs ID, Name, Unit, BaseFactor and BaseOffset columns, plus the label
                ' column named by UnitLng.
                unit = New Unit(CInt(uDataRow("ID")), uDataRow("Name").ToString, uDataRow(UnitLng).ToString, uDataRow("Unit").ToString, Format.ToNumericDbl(uDataRow("BaseFactor")), Format.ToNumericDbl(uDataRow("BaseOffset")))
                m_UnitEntries.Add(unit)
            Next
        End Sub

        ''' <summary>
        ''' Converts in two stages: the From branch maps Value into the category's base, then the To
        ''' branch applies the target unit's inverse. Symbols °F and K, and "m" with offset 1.0, use
        ''' offset formulas; all other units only scale by BaseFactor. For example, going from
        ''' factor 2 to factor 4 takes 10 to 20 and then to 5. If either unit is Nothing, the
        ''' function returns 0.
        ''' </summary>
        Public Function Calculate(FromUnit As Unit, ToUnit As Unit, Value As Double) As Double
            Dim Result As Double
            If IsNothing(FromUnit) Or IsNothing(ToUnit) Then Exit Function
            Result = Value
            ' With factor 2 and offset 10, 30 °F becomes (30 − 10) × 2 = 40 in the base, and the
            ' matching To branch inverts it: 40 / 2 + 10 = 30.
            If FromUnit.Unit = "°F" Then
                Result = (Result - FromUnit.BaseOffset) * FromUnit.BaseFactor
            ElseIf FromUnit.Unit = "K" Then
                Result = Result - FromUnit.BaseOffset
            ElseIf (FromUnit.Unit = "m") And (FromUnit.BaseOffset = 1.0) Then
                Result = Result * FromUnit.BaseFactor + FromUnit.BaseOffset
            Else
                Result = FromUnit.BaseFactor * Result
            End If
            'Convert to terget unit
            If ToUnit.Unit = "°F" Then
                Result = Result / ToUnit.BaseFactor + ToUnit.BaseOffset
            ElseIf ToUnit.Unit = "K" Then
                Result = ToUnit.BaseOffset + Result
            ElseIf (ToUnit.Unit = "m") And (ToUnit.BaseOffset = 1.0) Then
                Result = (Result - ToUnit.BaseOffset) / ToUnit.BaseFactor
            Else
                ' The target BaseFactor must be non-zero; a zero gives an infinite or NaN Double
                ' rather than an exception.
                Result = (1.0 / ToUnit.BaseFactor) * Result
            End If
            Calculate = Result
        End Function

#End Region 'Public Subs

#Region "Unit"
        ''' <summary>
        ''' One row of a unit table. BaseFactor and BaseOffset default to 1 and 0, so the
        ''' five-argument constructor yields a unit that only scales.
        ''' </summary>
        Public Class Unit
            Private m_ID As Integer = 0
            Private m_Name As String = ""
            Private m_Label As String = ""
            Private m_Unit As String = ""
            Private m_BaseFactor As Double = 1.0#
            Private m_BaseOffset As Double = 0.0#

#Region "Properties"
            Public Property ID As Integer
                Get
                    Return m_ID
                End Get
                Set(value As Integer)
                    m_ID = value
                End Set
            End Property

            Public Property Name As String
                Get
                    Return m_Name
                End Get
                Set(value As String)
                    m_Name = value
                End Set
            End Property

            Public Property Label As String
                Get
                    Return m_Label
                End Get
                Set(value As String)
                    m_Label = value
                End Set
            End Property

            Public Property Unit As String
                Get
                    Return m_Unit
                End Get
                Set(value As String)
                    m_Unit = value
                End Set
            End Property

            Public Property BaseFactor As Double
                Get
                    Return m_BaseFactor
                End Get
                Set(value As Double)
                    m_BaseFactor = value
                End Set
            End Property

            Public Property BaseOffset As Double
                Get
                    Return m_BaseOffset
                End Get
                Set(value As Double)
                    m_BaseOffset = value
                End Set
            End Property
#End Region 'Properties

#Region "New"
            Public Sub New()

            End Sub

            Public Sub New(pID As Integer, pName As String, pLabel As String, pUnit As String, pBaseFactor As Double)
                m_ID = pID
                m_Name = pName
                m_Label = pLabel
                m_Unit = pUnit
                m_BaseFactor = pBaseFactor
            End Sub

            Public Sub New(pID As Integer, pName As String, pLabel As String, pUnit As String, pBaseFactor As Double, pBaseOffset As Double)
                m_ID = pID
                m_Name = pName
                m_Label = pLabel
                m_Unit = pUnit
                m_BaseFactor = pBaseFactor
                m_BaseOffset = pBaseOffset
            End Sub
#End Region 'New

            ''' <summary>
            ''' Returning Label makes any control that calls ToString show the localized name.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return m_Label
            End Function
        End Class
#End Region 'Unit

    End Class
End Namespace
