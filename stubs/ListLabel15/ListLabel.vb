' Stand-in for combit List & Label 15 (namespace combit.ListLabel15), a report engine that is not
' served here. It does not render: Print and Design check the project file, pass the print options,
' then run the program's data events record by record as the engine does, and keep what they define
' in Variables and Fields. Export writes those values as text to Export.Path/Export.File.
Imports System.Drawing

Namespace combit.ListLabel15

    Public Enum LlProject
        Label = 1
        List = 2
        Card = 3
    End Enum

    Public Enum LlPrintMode
        Normal
        Preview
        Export
    End Enum

    Public Enum LlBoxType
        None
        NormalMeter
    End Enum

    Public Enum LlFieldType
        Text = 1
        Numeric = 2
        [Date] = 3
        Drawing = 4
        RTF = 5
    End Enum

    Public Enum LlUnits
        Millimeter_1_10
        Millimeter_1_100
        Inch_1_100
    End Enum

    <Flags>
    Public Enum LlDebug
        Disabled = 0
        Enabled = 1
        LogToFile = 2
    End Enum

    Public Enum LlOption
        NoFileVersionUpgradeWarning = 252
        LL_OPTION_NOFILEVERSIONUPGRADEWARNING = 252
    End Enum

    Public Enum LlPrintOptionString
        Export
    End Enum

    Public Enum LlExtensionType
        Export
    End Enum

    Public Enum LlVersion
        Major
        Minor
    End Enum

    Public Class ListLabelException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LL_No_Printer_Exception
        Inherits ListLabelException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LL_CfgNotFound_Exception
        Inherits ListLabelException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LL_Expression_Exception
        Inherits ListLabelException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LL_User_Aborted_Exception
        Inherits ListLabelException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class DefineElementsEventArgs
        Inherits EventArgs
        Public Property IsDesignMode As Boolean
        Public Property IsLastRecord As Boolean
        Public Property ProgressPercent As Integer
    End Class

    Public Class DrawUserObjectEventArgs
        Inherits EventArgs
        Public Property Name As String
        Public Property Parameters As String
        Public Property Graphics As Graphics
        Public Property ClipRectangle As Rectangle
    End Class

    Public Class EditUserObjectEventArgs
        Inherits EventArgs
        Public Property Name As String
        Public Property Parameters As String
    End Class

    ''' <summary>One defined element: its value and type.</summary>
    Public Class LlElement
        Public Property Value As Object
        Public Property FieldType As LlFieldType
    End Class

    ''' <summary>Variables or fields of the current record, by name.</summary>
    Public Class LlElementCollection
        Inherits Dictionary(Of String, LlElement)

        Public Overloads Sub Add(name As String, value As Object)
            Add(name, value, If(TypeOf value Is Date, LlFieldType.Date, If(IsNumeric(value) AndAlso Not TypeOf value Is String, LlFieldType.Numeric, LlFieldType.Text)))
        End Sub

        Public Overloads Sub Add(name As String, value As Object, fieldType As LlFieldType)
            Me(name) = New LlElement With {.Value = value, .FieldType = fieldType}
        End Sub

        Public Sub AddUserObject(name As String, parameters As String)
            Me(name) = New LlElement With {.Value = parameters, .FieldType = LlFieldType.Drawing}
        End Sub

        Public Sub AddUserObject(name As String, parameters As String, resizable As Boolean)
            AddUserObject(name, parameters)
        End Sub
    End Class

    Public Class LlCore
        Friend ReadOnly ExportParameters As New Dictionary(Of String, String)
        Friend ExportName As String = ""

        ''' <summary>
        ''' Gives a fixed 15 for Major and 0 for any other part, unlike List &amp; Label, which
        ''' reports the version of the engine that is loaded.
        ''' </summary>
        Public Shared Function LlGetVersion(version As LlVersion) As Integer
            Return If(version = LlVersion.Major, 15, 0)
        End Function

        ' The options set here change only the engine's own dialogs, which do not exist here.
        Public Sub LlSetOption(opt As LlOption, value As Integer)
        End Sub

        Public Sub LlPrintSetOptionString(opt As LlPrintOptionString, value As String)
            ExportName = value
        End Sub

        Public Sub LlXSetParameter(type As LlExtensionType, exportName As String, key As String, value As String)
            ExportParameters(exportName & ":" & key) = value
        End Sub
    End Class

    Public Class ListLabel
        Implements IDisposable

        Public Property LicensingInfo As String = ""
        Public Property Unit As LlUnits = LlUnits.Millimeter_1_10
        Public Property Debug As LlDebug = LlDebug.Disabled
        Public Property DebugLogFilePath As String = ""
        Public ReadOnly Property Variables As New LlElementCollection
        Public ReadOnly Property Fields As New LlElementCollection
        Public ReadOnly Property Core As New LlCore
        ''' <summary>The variables of each record the last Print ran through.</summary>
        Public ReadOnly Property PrintedRecords As New List(Of Dictionary(Of String, Object))

        Public Event DefineVariables As EventHandler(Of DefineElementsEventArgs)
        Public Event DefineFields As EventHandler(Of DefineElementsEventArgs)
        Public Event DrawUserObject As EventHandler(Of DrawUserObjectEventArgs)
        Public Event EditUserObject As EventHandler(Of EditUserObjectEventArgs)
        Public Event DefinePrintOptions As EventHandler

        ''' <summary>
        ''' The arguments showFileSelect, boxType, title, showPrintOptions and tempPath are ignored
        ''' here, so no file dialog, progress box or print options dialog appears, as List &amp;
        ''' Label would show for them.
        ''' </summary>
        Public Sub Print(project As LlProject, file As String, showFileSelect As Boolean, printMode As LlPrintMode, boxType As LlBoxType, title As String, showPrintOptions As Boolean, tempPath As String)
            If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then Throw New LL_CfgNotFound_Exception("Project file not found: " & file)
            If printMode = LlPrintMode.Export Then RaiseEvent DefinePrintOptions(Me, EventArgs.Empty)
            PrintedRecords.Clear()
            Dim e As New DefineElementsEventArgs
            If project = LlProject.List Then
                ' A list: the variables once for the page, then one set of fields per line.
                Variables.Clear()
                RaiseEvent DefineVariables(Me, e)
                Do
                    Fields.Clear()
                    RaiseEvent DefineFields(Me, e)
                    PrintedRecords.Add(Snapshot(Fields))
                Loop Until e.IsLastRecord OrElse Fields.Count = 0
            Else
                ' A card or label: one set of variables per record.
                Do
                    Variables.Clear()
                    RaiseEvent DefineVariables(Me, e)
                    PrintedRecords.Add(Snapshot(Variables))
                Loop Until e.IsLastRecord OrElse Variables.Count = 0
            End If
            If printMode = LlPrintMode.Export Then WriteExport()
        End Sub

        ''' <summary>
        ''' Opens no designer and ignores title, file and showFileSelect, only raising the define
        ''' events once in design mode; List &amp; Label's Design shows its report designer for the
        ''' project file.
        ''' </summary>
        Public Sub Design(title As String, project As LlProject, file As String, showFileSelect As Boolean)
            Dim e As New DefineElementsEventArgs With {.IsDesignMode = True}
            Variables.Clear()
            Fields.Clear()
            RaiseEvent DefineVariables(Me, e)
            If project = LlProject.List Then RaiseEvent DefineFields(Me, e)
        End Sub

        Private Shared Function Snapshot(elements As LlElementCollection) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)
            For Each kv In elements
                d(kv.Key) = kv.Value.Value
            Next
            Return d
        End Function

        Private Sub WriteExport()
            Dim exportPath As String = Nothing, exportFile As String = Nothing
            Core.ExportParameters.TryGetValue(Core.ExportName & ":Export.Path", exportPath)
            Core.ExportParameters.TryGetValue(Core.ExportName & ":Export.File", exportFile)
            If String.IsNullOrEmpty(exportFile) Then Return
            Dim lines As New List(Of String)
            For Each record In PrintedRecords
                For Each kv In record
                    lines.Add(kv.Key & "=" & Convert.ToString(kv.Value))
                Next
                lines.Add("")
            Next
            IO.File.WriteAllLines(IO.Path.Combine(If(exportPath, ""), exportFile), lines)
        End Sub

        ''' <summary>
        ''' Frees nothing here; the real ListLabel component releases its engine job when disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
