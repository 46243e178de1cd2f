' Holds the settings and table data that exporters share, plus the two file steps around an
' export: deleting an old target first and optionally opening the result afterwards. All tables to
' export live in the single list m_DiveTables, which the DiveTable and DiveTableSet setters both
' clear and refill, so whichever of them is set last decides what gets exported. Derived classes
' implement Export and read the protected fields directly. The column selection is kept as one
' comma-separated string.
Imports System.ComponentModel

Namespace Alrevo.Export

    Public MustInherit Class ExportBase
        Implements IExport

        Public MustOverride Sub Export() Implements IExport.Export

        <Browsable(False)>
        Public Property ExportFile() As String Implements IExport.ExportFile
            Get
                Return m_ExportFile
            End Get
            Set(ByVal value As String)
                m_ExportFile = value
            End Set
        End Property

        <Browsable(False)>
        Public Property DeleteExportFile() As Boolean Implements IExport.DeleteExportFile
            Get
                Return m_DeleteExportFile
            End Get
            Set(ByVal value As Boolean)
                m_DeleteExportFile = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnore()>
        <Browsable(False)>
        Public Property DiveTable() As System.Data.DataTable Implements IExport.DiveTable
            Get
                Return m_DiveTable
            End Get
            Set(ByVal Value As System.Data.DataTable)
                ' Setting a single table replaces the list with just that table, so a DataSet set
                ' earlier is no longer exported, although m_DiveTableSet keeps its old value.
                m_DiveTable = Value
                m_DiveTables.Clear()
                m_DiveTables.Add(Value)
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnore()>
        <Browsable(False)>
        Public Property DiveTableSet() As System.Data.DataSet Implements IExport.DiveTableSet
            Get
                Return m_DiveTableSet
            End Get
            Set(ByVal Value As System.Data.DataSet)
                m_DiveTableSet = Value
                m_DiveTables.Clear()
                ' Every table of the DataSet is added in collection order. A Nothing value throws
                ' here, after m_DiveTableSet has already been assigned and the list cleared.
                m_DiveTables.AddRange(Value.Tables.Cast(Of DataTable)())
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnore()>
        <Browsable(False)>
        Public Property DiveTables() As List(Of DataTable) Implements IExport.DiveTables
            Get
                Return m_DiveTables
            End Get
            Set(ByVal Value As List(Of DataTable))
                ' The caller's own list is stored, not a copy, so a later DiveTable or
                ' DiveTableSet set clears and refills that same list.
                m_DiveTables = Value
            End Set
        End Property

        Public Property OpenFileAfterExport() As Boolean Implements IExport.OpenFileAfterExport
            Get
                Return m_OpenFileAfterExport
            End Get
            Set(ByVal value As Boolean)
                m_OpenFileAfterExport = value
            End Set
        End Property

        Public Property LocSeperator() As String
            Get
                Return m_LocSeperator
            End Get
            Set(ByVal Value As String)
                m_LocSeperator = Value
            End Set
        End Property

        <Browsable(False)>
        Public Property SelectedColumns As String
            Get
                Return m_SelectedColumns
            End Get
            Set(ByVal value As String)
                m_SelectedColumns = value
            End Set
        End Property

        Protected m_ExportFile As String
        Protected m_DeleteExportFile As Boolean
        Protected m_DiveTable As System.Data.DataTable
        Protected m_DiveTableSet As System.Data.DataSet
        ''' <summary>
        ''' The list is created along with the object, so the setters can call Clear without a null
        ''' check.
        ''' </summary>
        Protected m_DiveTables As New System.Collections.Generic.List(Of System.Data.DataTable)
        Protected m_OpenFileAfterExport As Boolean
        Protected m_LocSeperator As String
        Protected m_SelectedColumns As String

        Public Sub New()
            m_ExportFile = ""
            m_DeleteExportFile = True
            m_OpenFileAfterExport = False
        End Sub

        Protected Function DeleteFile() As Boolean
            ' And does not short-circuit, so File.Exists runs even when deletion is off. The
            ' result is True when there is nothing to delete or the delete succeeds, and False
            ' only when File.Delete throws.
            If System.IO.File.Exists(m_ExportFile) And m_DeleteExportFile Then
                Try
                    System.IO.File.Delete(m_ExportFile)
                    Return True
                Catch E As Exception
                    Return False
                End Try
            Else
                Return True
            End If
        End Function

        Protected Sub OpenFile()
            ' Process.Start with a path opens it in the default program for its extension, and any
            ' failure to launch is swallowed.
            If System.IO.File.Exists(m_ExportFile) And m_OpenFileAfterExport Then
                Try
                    Diagnostics.Process.Start(m_ExportFile)
                Catch ex As Exception

                End Try
            End If
        End Sub

        Public Function GetSelectedColums() As String() Implements IExport.GetSelectedColums
            ' Splitting an empty string gives one empty element, not an empty array, while a
            ' Nothing string throws.
            Return m_SelectedColumns.Split(CChar(","))
        End Function

        Public Sub SetSelectedColumns(ByVal Columns As List(Of String)) Implements IExport.SetSelectedColumns
            ' Builds "A,B," and trims the trailing commas, so ["A","B"] gives "A,B" and an empty
            ' list gives "". A name must contain no comma to split back out the same way in
            ' GetSelectedColums.
            m_SelectedColumns = ""
            For Each Value As String In Columns
                m_SelectedColumns += Value + ","
            Next
            m_SelectedColumns = m_SelectedColumns.TrimEnd(",".ToCharArray)
        End Sub


    End Class


End Namespace
