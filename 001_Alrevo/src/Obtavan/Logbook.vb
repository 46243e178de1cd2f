Option Strict On
Option Explicit On

Imports LanguageDLL
Imports System.Math
Imports System.Data.SqlClient
Namespace Obtavan
''' <summary>
''' Holds one SQL Server Compact connection to LogFile. m_Conn is Nothing until the first OpenDB, so
''' LoadData, ExecuteSQL, ConnState and the count properties throw if they are used before it.
''' </summary>
Public Class Logbook
    Private lngDLL As New LanguageRes
    Private Units As New ImperialConvert

    Private m_Conn As SqlServerCe.SqlCeConnection
    Private m_LogFile As String
    Private m_LogReader As SqlServerCe.SqlCeDataReader
    Private m_LogTable As DataTable
    Private m_LogDataSet As DataSet
    Private m_RecordCount As Long
    Private m_DiveCount As Long
    Private m_FirstNumber As Long
    Private m_LastNumber As Long
    Private m_LogOpen As Boolean
    Private m_AlrevoDB As Boolean = True

    '
    ' Enthält den Pfadnamen des Logbuchs
    '
    Public Property LogFile() As String
        Get
            Return m_LogFile
        End Get
        Set(ByVal Value As String)
            m_LogFile = Value
        End Set
    End Property

    '
    ' Gibt den Reader des Logbuchs zurück
    '
    Public ReadOnly Property LogReader() As SqlServerCe.SqlCeDataReader
        Get
            Return m_LogReader
        End Get
    End Property

    '
    ' Gibt die Datentabelle zurück
    '
    Public ReadOnly Property LogTable() As DataTable
        Get
            Return m_LogTable
        End Get
    End Property

    '
    ' Gibt die Datentabelle zurück
    '
    Public ReadOnly Property LogDataSet() As DataSet
        Get
            Return m_LogDataSet
        End Get
    End Property

    '
    ' Gibt die Anzahl der Datensätze
    ' (Tauchgänge + Schichten)
    ' zurück
    '
    Public ReadOnly Property RecordCount() As Long
        Get
            Return m_RecordCount
        End Get
    End Property

    '
    ' Gibt die Anzahl der Tauchgänge zurück
    '
    Public ReadOnly Property DiveCount() As Long
        Get
            ' Each read rescans the whole Logbook table, as do LastNumber and FirstNumber. With a
            ' closed connection, the values from the last scan are returned.
            GetStats()
            Return m_DiveCount
        End Get
    End Property

    '
    ' Gibt die Nummer des letzten Tauchgangs zurück
    '
    Public ReadOnly Property LastNumber() As Long
        Get
            GetStats()
            Return m_LastNumber
        End Get
    End Property

    '
    ' Gibt die Nummer des ersten Tauchgangs zurück
    '
    Public ReadOnly Property FirstNumber() As Long
        Get
            GetStats()
            Return m_FirstNumber
        End Get
    End Property

    '
    ' Gibt zurück, ob das Logbuch
    ' geöffnet ist
    '
    Public ReadOnly Property LogOpen() As Boolean
        Get
            Return m_LogOpen
        End Get
    End Property

    Public ReadOnly Property ConnState() As ConnectionState
        Get
            Return m_Conn.State
        End Get
    End Property

    Public Property AlrevoDB() As Boolean
        Get
            Return m_AlrevoDB
        End Get
        Set(ByVal Value As Boolean)
            m_AlrevoDB = Value
        End Set
    End Property

    '
    ' Funktion zum Öffnen des Logbuchs
    '
    Public Function OpenDB() As Boolean

        OpenDB = False

        '
        ' Falls bereits geöffnet, schließen
        '
        CloseDB()

        ' The CloseDB call above closes any open connection before m_Conn is replaced. A failed
        ' open shows the error instead of throwing it, and returns False.
        Try
            '
            ' Verbindung öffnen
            '
            m_Conn = New SqlServerCe.SqlCeConnection("Data Source=" & m_LogFile)
            m_Conn.Open()
        Catch se As SqlServerCe.SqlCeException
            MsgBox(se.Message)
            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Function
        End Try

        ' The limit applies only when AlrevoDB is True and the copy is in demo state. More than
        ' ten dives closes the log again, so ten dives open and eleven are refused, and m_LogOpen
        ' is never set for a refused log.
        If m_AlrevoDB = True Then
            Dim myreg As New RegCode
            With myreg
                Dim keyreader As New RegistryClass
                .RegName = keyreader.RegName
                .b = keyreader.RegCode
                .CheckCode()
                If .Status = RegCode.SoftState.Demo Then
                    ' m_DiveCount is only current after this call; without it the check would use
                    ' a count left over from an earlier log.
                    Me.GetStats()
                    If m_DiveCount > 10 Then
                        CloseDB()
                        OpenDB = False
                        MsgBox(lngDLL.LoadText(1305), MsgBoxStyle.Exclamation, lngDLL.ProgTitle)
                        Exit Function
                    End If
                End If
            End With
        End If

        '
        ' Mitteilen, dass das Logbuch geöffnet wurde
        '
        m_LogOpen = True

        OpenDB = True

    End Function

    '
    ' Funktion zum Schließen des Logbuchs
    '
    Public Sub CloseDB()

        '
        ' Verbindung schließen
        '
        If Not m_Conn Is Nothing Then
            ' Only an open connection is closed, and only then is m_LogOpen cleared, so calling
            ' this with no connection or an already closed one does nothing.
            If m_Conn.State = ConnectionState.Open Then
                m_Conn.Close()
                '
                ' Mitteilen, dass das Logbuch geschlossen wurde
                '
                m_LogOpen = False
            End If
        End If

    End Sub

    '
    ' Funktion zum Laden der Datensätze
    ' in die Tabelle
    '
    Public Sub LoadData(ByVal SQLstr As String)

        ' With a closed connection nothing happens and LogReader keeps its previous reader. The
        ' query runs twice: once for the reader handed out, and once in GetRecordcount to count
        ' the rows, since a forward-only reader cannot be counted without using it up.
        If m_Conn.State = ConnectionState.Open Then

            Try

                '
                ' Datatable laden
                '
                Dim cmd As New SqlServerCe.SqlCeCommand(SQLstr, m_Conn)
                m_LogReader = cmd.ExecuteReader

                '
                ' und deren Anzahl ermitteln
                '
                GetRecordcount(SQLstr)

            Catch ex As Exception
                MsgBox("Error loading Data. " & ex.Message, MsgBoxStyle.Critical)
            End Try

        End If

    End Sub

    '
    ' Funktion zum Bestimmen der Anzahl
    ' der Datensätze
    '
    Private Sub GetRecordcount(ByVal SQLstr As String)

        ' RecordCount is -1 when the counting query fails and 0 when it returns no rows.
        Try
            '
            ' Anzahl der Datensätze ermitteln
            '
            Dim cmd As New SqlServerCe.SqlCeCommand(SQLstr, m_Conn)
            Dim Reader As SqlServerCe.SqlCeDataReader = cmd.ExecuteReader
            m_RecordCount = 0
            Do While Reader.Read
                m_RecordCount = m_RecordCount + 1
            Loop
            Reader.Close()

        Catch
            ' a.k. Fehler
            m_RecordCount = -1
        End Try

    End Sub

    '
    ' Bestimmt die Anzahl der Tauchgänge
    ' und die Nummer der ersten/letzten Aufzeichnung
    '
    Private Sub GetStats()

        If m_Conn.State = ConnectionState.Open Then

            '
            ' Abfrage vorbereiten
            '
            Dim cmd As New SqlServerCe.SqlCeCommand("SELECT * FROM Logbook ORDER BY Number", m_Conn)
            Dim Reader As SqlServerCe.SqlCeDataReader = cmd.ExecuteReader
            ' Rows come sorted by Number, so the first row gives FirstNumber and the last row
            ' gives LastNumber. An empty table leaves the count and both numbers at 0.
            m_DiveCount = 0
            m_FirstNumber = 0
            m_LastNumber = 0

            Do While Reader.Read

                '
                ' Die Nummer der ersten Aufzeichnung merken
                '
                If m_FirstNumber = 0 Then
                    ' A first row numbered 0 looks like "not yet set", so the next row's number is
                    ' taken as the first number.
                    m_FirstNumber = CLng(Reader.Item("Number").ToString)
                End If

                m_DiveCount = m_DiveCount + 1
                m_LastNumber = CLng(Reader.Item("Number").ToString)

            Loop
            Reader.Close()

        End If

    End Sub

    '
    ' Funktion zum Löschen von Datensätzen
    ' aus dem Logbuch
    '
    Public Function ExecuteSQL(ByVal SQLstr As String) As Integer

        '
        ' Datensatz löschen
        '
        If m_Conn.State = ConnectionState.Open Then
            ' Any non-query statement runs here, not only deletes. The affected row count is
            ' returned; a closed connection or a failed statement returns 0, after the error has
            ' been shown.
            Try
                Dim cmd As New SqlServerCe.SqlCeCommand(SQLstr, m_Conn)
                ExecuteSQL = cmd.ExecuteNonQuery

            Catch se As SqlServerCe.SqlCeException
                MsgBox("Error " + se.NativeError.ToString + ControlChars.NewLine + se.Message, MsgBoxStyle.Critical)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try
        End If
    End Function

    '
    ' Funktion zum Füllen eines DetailView-Controls
    ' aus der Datentabelle
    '
    ' Argumente:
    '   DetailView  -   DetailView-Control
    '   Table       -   Datentabelle
    '   rowIndex    -   Index des Rows
    '
    Public Sub FillDetailView(ByVal DetailView As Resco.Controls.DetailView.DetailView, ByVal Table As DataTable, ByVal rowIndex As Integer)

        ' Rows(rowIndex) must exist. Items whose DataMember names no column are left as they are,
        ' and DBNull becomes Nothing.
        Dim r As DataRow = Table.Rows(rowIndex)
        Dim i As Integer

        For i = 0 To DetailView.Items.Count - 1
            If r.Table.Columns.Contains(DetailView.Items(i).DataMember.ToString) Then
                If r(DetailView.Items(i).DataMember.ToString) Is DBNull.Value Then
                    DetailView.Items(i).Value = Nothing
                Else
                    DetailView.Items(i).Value = r(DetailView.Items(i).DataMember.ToString) 'Text, Numerictextbox...
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Columns are looked up by item Name, not by DataMember, and Reader must already be on a row.
    ''' Items that are not combo boxes fail the DirectCast and are filled as text in the outer
    ''' Catch.
    ''' </summary>
    Public Sub FillDetailView2(ByVal DetailView As Resco.Controls.DetailView.DetailView, ByVal Reader As SqlServerCe.SqlCeDataReader)

        Dim i As Integer
        For i = 0 To DetailView.Items.Count - 1
            Dim ItemName As String = DetailView.Items(i).Name
            Try
                Dim currentItem As Resco.Controls.DetailView.ItemComboBox = DirectCast(DetailView.Items(i), Resco.Controls.DetailView.ItemComboBox)
                If currentItem.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList Then
                    Try
                        ' A drop-down list combo takes the column value as its SelectedIndex, the
                        ' same number AddField writes for Dropdown fields.
                        currentItem.SelectedIndex = CType(Reader(ItemName), Integer)
                    Catch ex As Exception
                        currentItem.SelectedIndex = 0 ' Fehlerwert (dive =0 oder 255)
                    End Try
                Else
                    Try
                        DetailView.Items(ItemName).Value = Reader(ItemName).ToString
                    Catch ex As Exception
                        DetailView.Items(ItemName).Value = Nothing
                    End Try
                End If
            Catch
                Dim currentItem As Resco.Controls.DetailView.ItemComboBox = Nothing
                Try
                    DetailView.Items(ItemName).Value = Reader(ItemName).ToString
                Catch ex As Exception
                    DetailView.Items(ItemName).Value = Nothing
                End Try
            End Try
        Next

    End Sub

    '
    ' Funktion zum Speichern des DetailView-Controls
    ' in die Datentabelle
    '
    ' Argumente:
    '   DetailView  -   DetailView-Control
    '   Table       -   Datentabelle
    '   rowIndex    -   Index des Rows
    '
    Public Sub SaveDetailView(ByVal DetailView As Resco.Controls.DetailView.DetailView, ByVal Table As DataTable, ByVal rowIndex As Integer)

        ' Only the DataRow changes; no statement is sent to the database here. Nothing becomes
        ' DBNull, the reverse of FillDetailView.
        Dim r As DataRow = Table.Rows(rowIndex)
        Dim i As Integer

        For i = 0 To DetailView.Items.Count - 1
            If r.Table.Columns.Contains(DetailView.Items(i).DataMember.ToString) Then
                If DetailView.Items(i).Value Is Nothing Then
                    r(DetailView.Items(i).DataMember.ToString) = DBNull.Value
                Else
                    r(DetailView.Items(i).DataMember.ToString) = DetailView.Items(i).Value
                End If
            End If
        Next

    End Sub

End Class
End Namespace
