' Wraps List & Label printing behind the IListLabel interface so that derived classes only supply
' data loading and the print, preview, design and export actions. Callers set ReportFile or
' ReportType first. Their setters keep m_ReportType and the List & Label ProjectType in step, and
' the GetLayout and GetPage properties read page settings back out of that same report file.
' Derived code fills PrintTable and advances PrintCounter, and the GetName, GetValue and
' GetColumnType helpers then read field names, types and the current row's values from that shared
' table and position.
Imports combit.ListLabel15


Namespace Alrevo.Printing
	''' <summary>
	''' base class for plugins
	''' all public properties are used as arguments
	''' all public methods are methods of the plugin
	''' </summary>
    Public MustInherit Class ListLabelBase
		Implements IListLabel

#Region " Properties "

		Protected Const ListLabelLicense As String = "YOUR_LISTLABEL_LICENSE" ' ListLabel Software: license key

#End Region

#Region "Members"

		''' <summary>
		''' PrintTable is the shared source for every GetName, GetValue and GetColumnType helper, so
		''' it must be assigned before any of them run; PrintCounter is the zero-based index of the
		''' row GetValue reads.
		''' </summary>
		Protected PrintTable As DataTable
		Protected PrintCounter As Integer
		Protected ExcludedFields As New List(Of String)
		''' <summary>
		''' ProjectType is not set on its own here; the ReportFile and ReportType setters overwrite
		''' it so it matches m_ReportType.
		''' </summary>
		Protected ProjectType As LlProject = LlProject.Card ' List & Label: project type
		Protected Prefix As String
		Protected m_ReportFile As String = ""
		Protected m_ReportType As eReportType = eReportType.Detailed
		Protected m_Title As String = "Diving Log Designer"
		Protected m_CompatibilityDL40 As Boolean = False
		Protected m_NoFileUpgradeWarning As Boolean = True
		Protected m_ReverseOrder As Boolean = False
		Protected m_WhereSQL As String = ""
		''' <summary>
		''' The file name is appended directly to Common.AppDataPath with no separator added, so the
		''' log path is exactly that path followed by "Combit.log".
		''' </summary>
		Protected m_ErrorLog As String = Common.AppDataPath & "Combit.log"
        Protected m_Debugging As Boolean = False
#End Region

#Region " Functions "


		''' <summary>
		''' Setting a file also switches the report type and project type by its ending, compared in
		''' lower case: "Logbook.LST" gives List, "x.crd" gives Detailed and Card. Any other ending
		''' keeps the previous type. There is no dot in the test, so only the last three letters
		''' matter.
		''' </summary>
		Public Property ReportFile As String Implements IListLabel.ReportFile
			Get
				Return m_ReportFile
			End Get
			Set(value As String)
				m_ReportFile = value
				If value.ToLower.EndsWith("crd") Then
					m_ReportType = eReportType.Detailed
					ProjectType = LlProject.Card
				ElseIf value.ToLower.EndsWith("lst") Then
					m_ReportType = eReportType.List
					ProjectType = LlProject.List
				End If
			End Set
		End Property

		''' <summary>
		''' Only List maps to the List project type; every other enum value, Detailed included, maps
		''' to Card.
		''' </summary>
		Public Property ReportType As eReportType Implements IListLabel.ReportType
			Get
				Return m_ReportType
			End Get
			Set(value As eReportType)
				m_ReportType = value
				If value = eReportType.List Then
					ProjectType = LlProject.List
				Else
					ProjectType = LlProject.Card
				End If
			End Set
		End Property
		Public Property Title As String Implements IListLabel.Title
			Get
				Return m_Title
			End Get
			Set(value As String)
				m_Title = value
			End Set
		End Property
		Public Property CompatibilityDL40 As Boolean Implements IListLabel.CompatibilityDL40
			Get
				Return m_CompatibilityDL40
			End Get
			Set(value As Boolean)
				m_CompatibilityDL40 = value
			End Set
		End Property
		Public Property NoFileUpgradeWarning As Boolean Implements IListLabel.NoFileUpgradeWarning
			Get
				Return m_NoFileUpgradeWarning
			End Get
			Set(value As Boolean)
				m_NoFileUpgradeWarning = value
			End Set
		End Property
		Public Property ReverseOrder As Boolean Implements IListLabel.ReverseOrder
			Get
				Return m_ReverseOrder
			End Get
			Set(value As Boolean)
				m_ReverseOrder = value
			End Set
		End Property
		Public Property WhereSQL As String Implements IListLabel.WhereSQL
			Get
				Return m_WhereSQL
			End Get
			Set(value As String)
				m_WhereSQL = value
			End Set
		End Property
		Public Property ErrorLog As String Implements IListLabel.ErrorLog
			Get
				Return m_ErrorLog
			End Get
			Set(value As String)
				m_ErrorLog = value
			End Set
		End Property

        Public Property Debugging As Boolean Implements IListLabel.Debugging
            Get
                Return m_Debugging
            End Get
            Set(value As Boolean)
                m_Debugging = value
            End Set
        End Property

        ''' <summary>
        ''' Each call opens m_ReportFile as an INI file and reads the PageLayout section afresh, so
        ''' the value follows the current report file. A missing key falls back to "0" and yields 0.
        ''' The stored integer is divided by 1000 with floating-point division, so a stored 21500
        ''' returns 21.5.
        ''' </summary>
        Public ReadOnly Property GetLayoutSizeX As Double
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Layout.Size.cx", "0")) / 1000
			End Get
		End Property
		Public ReadOnly Property GetLayoutSizeY As Double
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Layout.Size.cy", "0")) / 1000
			End Get
		End Property
		''' <summary>
		''' The distance between labels is scaled by 1000 the same way as the size, so a stored 2500
		''' returns 2.5.
		''' </summary>
		Public ReadOnly Property GetLayoutDistanceX As Double
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Layout.Distance.cx", "0")) / 1000
			End Get
		End Property
		Public ReadOnly Property GetLayoutDistanceY As Double
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Layout.Distance.cy", "0")) / 1000
			End Get
		End Property
		''' <summary>
		''' Counts are returned as stored, with no scaling: a stored 3 means three across.
		''' </summary>
		Public ReadOnly Property GetLayoutCountX As Integer
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Layout.Count.x", "0"))
			End Get
		End Property
		Public ReadOnly Property GetLayoutCountY As Integer
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Layout.Count.y", "0"))
			End Get
		End Property
		''' <summary>
		''' The offset is scaled like size and distance, so a stored 500 returns 0.5.
		''' </summary>
		Public ReadOnly Property GetLayoutOffsetX As Double
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Layout.Offset.x", "0")) / 1000
			End Get
		End Property
		Public ReadOnly Property GetLayoutOffsetY As Double
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Layout.Offset.y", "0")) / 1000
			End Get
		End Property
		''' <summary>
		''' The print order, orientation and duplex values below are passed through as raw integers
		''' from the file, with 0 when the key is missing.
		''' </summary>
		Public ReadOnly Property GetLayoutPrintOrder As Integer
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "LayoutPrintOrder", "0"))
			End Get
		End Property
		Public ReadOnly Property GetPageOrientation As Integer
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "PaperFormat.Orientation", "0"))
			End Get
		End Property
		Public ReadOnly Property GetPageDuplex As Integer
			Get
				Dim ini As New Tools.IniFile(m_ReportFile)
				Return Converter.Format.ToNumericInt(ini.GetString("PageLayout", "Duplex", "0"))
			End Get
		End Property

		''' <summary>
		''' Field names are built from a prefix and a name. In DL40 compatibility mode they are
		''' joined directly, otherwise with a dot: prefix "Dive" and name "Depth" give "DiveDepth"
		''' or "Dive.Depth".
		''' </summary>
		Protected Function GetName(pPrefix As String, ByVal Name As String) As String
			'==============================================================================
			'  +++ Get the name prefix including the generic prefix
			'==============================================================================
			Dim ReturnName As String
			If m_CompatibilityDL40 Then
				ReturnName = pPrefix & Name
			Else
				ReturnName = pPrefix & "." & Name
			End If
			Return ReturnName
		End Function

		''' <summary>
		''' Resolves the column index to its name in PrintTable and then applies the same prefix
		''' rule, so index 0 of a table whose first column is "Depth" gives "Dive.Depth" outside
		''' compatibility mode.
		''' </summary>
		Protected Function GetName(pPrefix As String, ByVal ColumnIndex As Integer) As String
			'==============================================================================
			'  +++ Get the field name of the column with prefix
			'==============================================================================
			Return GetName(pPrefix, PrintTable.Columns.Item(ColumnIndex).ColumnName)
		End Function

		Protected Function GetName(ByVal ColumnIndex As Integer) As String
			'==============================================================================
			'  +++ Get the field name of the column
			'==============================================================================
			Return PrintTable.Columns.Item(ColumnIndex).ColumnName
		End Function

		''' <summary>
		''' The guard lets callers ask for values once PrintCounter has passed the last row: an
		''' empty string comes back instead of an index error. A null database field inside the
		''' range comes back as DBNull.Value, not as an empty string.
		''' </summary>
		Protected Function GetValue(ByVal ColumnIndex As Integer) As Object
			'==============================================================================
			'  +++ Get the record value of the column starting with 0
			'==============================================================================
			If (PrintCounter < PrintTable.Rows.Count) Then
				Return PrintTable.Rows(PrintCounter).Item(ColumnIndex)
			Else
				Return ("")
			End If
		End Function

		''' <summary>
		''' Same bounds rule as the index overload, but the column is looked up by name in the
		''' current row.
		''' </summary>
		Protected Function GetValue(ByVal ColumnName As String) As Object
			'==============================================================================
			'  +++ Get the record value of the column
			'==============================================================================
			If (PrintCounter < PrintTable.Rows.Count) Then
				Return PrintTable.Rows(PrintCounter).Item(ColumnName)
			Else
				Return ("")
			End If
		End Function

		''' <summary>
		''' Reduces the column's .NET type to a TypeCode so callers can branch on it: an Int32
		''' column gives TypeCode.Int32 and a DateTime column gives TypeCode.DateTime.
		''' </summary>
		Protected Function GetColumnTypeCode(ByVal ColumnIndex As Integer) As TypeCode
			'==============================================================================
			'  +++ Get the system type code of the column starting with 0
			'==============================================================================
			Return Type.GetTypeCode(PrintTable.Columns.Item(ColumnIndex).DataType)
		End Function

		Protected Function GetColumnTypeCode(ByVal ColumnName As String) As TypeCode
			'==============================================================================
			'  +++ Get the system type code of the column
			'==============================================================================
			Return Type.GetTypeCode(PrintTable.Columns.Item(ColumnName).DataType)
		End Function

		''' <summary>
		''' Unlike GetColumnTypeCode, this returns the full Type, which keeps types that have no
		''' TypeCode of their own distinct.
		''' </summary>
		Protected Function GetColumnType(ByVal ColumnIndex As Integer) As Type
			'==============================================================================
			'  +++ Get the .Net type of the column starting with 0
			'==============================================================================
			Return PrintTable.Columns.Item(ColumnIndex).DataType
		End Function

		Protected Function GetColumnType(ByVal ColumnName As String) As Type
			'==============================================================================
			'  +++ Get the .Net type of the column
			'==============================================================================
			Return PrintTable.Columns.Item(ColumnName).DataType
		End Function

		''' <summary>
		''' Only the major and minor parts come from the List &amp; Label core, so the returned
		''' Version's Build and Revision stay undefined (-1).
		''' </summary>
		Public Function GetVersion() As Version Implements IListLabel.GetVersion
			Return New Version(LlCore.LlGetVersion(LlVersion.Major), LlCore.LlGetVersion(LlVersion.Minor))
		End Function

#End Region

#Region " MustOverride "
		''' <summary>
		''' Derived classes must implement these five actions; the base class only supplies
		''' configuration and the row and field helpers they use.
		''' </summary>
		Public MustOverride Sub LoadData() Implements IListLabel.LoadData
		Public MustOverride Sub Print() Implements IListLabel.Print
		Public MustOverride Sub PrintPreview() Implements IListLabel.PrintPreview
		Public MustOverride Sub Design() Implements IListLabel.Design
		Public MustOverride Sub Export() Implements IListLabel.Export
#End Region

	End Class

	Public Class ListLabelConverter

	End Class

End Namespace
