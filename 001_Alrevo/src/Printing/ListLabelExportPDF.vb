' Holds the settings for exporting a report to PDF: the target file and folder, quiet mode,
' whether to open the file afterwards, document title and subject, and optional encryption with a
' level and password. Each property only stores its value in a backing field. CompatibilityDL40 is
' the only property that raises PropertyChanged.
Imports System.ComponentModel

Namespace Alrevo.Printing
	Public Class ListLabelExportPDF
		Implements INotifyPropertyChanged

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		''' <summary>
		''' Uses the file-dialog filter format, a display text and a wildcard pattern separated by a
		''' pipe.
		''' </summary>
		Public Const SaveFileFilter As String = "Adobe PDF (*.pdf)|*.pdf"

		Private m_ExportName As String = "PDF"
		''' <summary>
		''' Browsable(False) hides this and the next three properties from a property grid.
		''' ExportName has no setter, so it always returns "PDF".
		''' </summary>
		<Browsable(False)>
		Public ReadOnly Property ExportName As String
			Get
				Return m_ExportName
			End Get
		End Property

		Private m_ExportFile As String = ""
		<Browsable(False)>
		Public Property ExportFile As String
			Get
				Return m_ExportFile
			End Get
			Set(ByVal value As String)
				m_ExportFile = value
			End Set
		End Property

		Private m_ExportPath As String = ""
		<Browsable(False)>
		Public Property ExportPath As String
			Get
				Return m_ExportPath
			End Get
			Set(ByVal value As String)
				m_ExportPath = value
			End Set
		End Property

		''' <summary>
		''' Quiet starts as True unless a caller changes it.
		''' </summary>
		Private m_Quiet As Boolean = True
		<Browsable(False)>
		Public Property Quiet As Boolean
			Get
				Return m_Quiet
			End Get
			Set(ByVal value As Boolean)
				m_Quiet = value
			End Set
		End Property

		Private m_OpenFileAfterExport As Boolean = False
		Public Property OpenFileAfterExport As Boolean
			Get
				Return m_OpenFileAfterExport
			End Get
			Set(ByVal value As Boolean)
				m_OpenFileAfterExport = value
			End Set
		End Property

		Private m_Title As String = "Created with Diving Log (www.logbook-app.example)"
		Public Property Title As String
			Get
				Return m_Title
			End Get
			Set(ByVal value As String)
				m_Title = value
			End Set
		End Property

		Private m_Subject As String = ""
		Public Property Subject As String
			Get
				Return m_Subject
			End Get
			Set(ByVal value As String)
				m_Subject = value
			End Set
		End Property

		Private m_Encrypt As Boolean = False
		Public Property Encrypt As Boolean
			Get
				Return m_Encrypt
			End Get
			Set(ByVal value As Boolean)
				m_Encrypt = value
			End Set
		End Property

		''' <summary>
		''' Defaults to Encrypt40Bit (0). This class stores it separately from Encrypt, without
		''' checking whether encryption is on.
		''' </summary>
		Private m_EncryptionLevel As eEncryptionLevel = eEncryptionLevel.Encrypt40Bit
		Public Property EncryptionLevel As eEncryptionLevel
			Get
				Return m_EncryptionLevel
			End Get
			Set(ByVal value As eEncryptionLevel)
				m_EncryptionLevel = value
			End Set
		End Property

		Private m_Password As String = ""
		''' <summary>
		''' PasswordPropertyText(True) makes a property grid mask the value as it is typed.
		''' </summary>
		<PasswordPropertyText(True)>
		Public Property Password As String
			Get
				Return m_Password
			End Get
			Set(ByVal value As String)
				m_Password = value
			End Set
		End Property

		Private m_CompatibilityDL40 As Boolean = False
		Public Property CompatibilityDL40 As Boolean
			Get
				Return m_CompatibilityDL40
			End Get
			Set(ByVal value As Boolean)
				m_CompatibilityDL40 = value
				' Fires on every assignment, even when the value does not change, and passes
				' Nothing as the sender.
				RaiseEvent PropertyChanged(Nothing, New PropertyChangedEventArgs("CompatibilityDL40"))
			End Set
		End Property

		''' <summary>
		''' The explicit values 0 and 1 fix each member's underlying number.
		''' </summary>
		Public Enum eEncryptionLevel
			Encrypt40Bit = 0
			Encrypt128Bit = 1
		End Enum
	End Class
End Namespace
