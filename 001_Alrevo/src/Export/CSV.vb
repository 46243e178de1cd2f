' Writes the rows of the base class's m_DiveTable to m_ExportFile as delimited text, one line per
' non-deleted row, with an optional header line of column names before them. The Seperator enum
' picks the separator, and SetSepChar resolves it into m_SeperatorOther. Export calls SetSepChar
' again before writing, so the enum overrides a directly set SeperatorOther unless Other is
' selected. Progress, errors and completion are reported through the class's own events, and
' OpenFile is called at the end.
Imports Alrevo.Converter


Namespace Alrevo.Export
Public Class CSV
    Inherits ExportBase

#Region " Properties "

    Public Sub New()
        MyBase.New()

        ' Export below iterates m_DiveTable.Columns and does not read this field.
        m_SelectedColumns = "Number,Divedate,Divetime,Depth,Country,City,Place"
    End Sub

    Private m_Seperator As eSeperator = eSeperator.Semicolon
    Public Property Seperator() As eSeperator
        Get
            Return m_Seperator
        End Get
        Set(value As eSeperator)
            m_Seperator = value
            ' Keeps m_SeperatorOther in step with the enum; when Other is chosen, the current
            ' custom string is left as is.
            SetSepChar()
        End Set
    End Property

    ''' <summary>
    ''' This is the text actually written between fields. Setting it only matters while Seperator is
    ''' Other, because SetSepChar overwrites it for the other four values: with Seperator = Comma
    ''' and SeperatorOther = "|", commas are still written.
    ''' </summary>
    Private m_SeperatorOther As String = ";"
    Public Property SeperatorOther() As String
        Get
            Return m_SeperatorOther
        End Get
        Set(value As String)
            m_SeperatorOther = value
        End Set
    End Property

    Private m_Header As Boolean = True
    Public Property Header() As Boolean
        Get
            Return m_Header
        End Get
        Set(value As Boolean)
            m_Header = value
        End Set
    End Property

    ''' <summary>
    ''' Wrapped around every header name and field value. The empty default writes fields bare,
    ''' while a double quote writes a value 12 as "12".
    ''' </summary>
    Private m_TextDelimiter As String = ""

    Public Property TextDelimiter() As String
        Get
            Return m_TextDelimiter
        End Get
        Set(value As String)
            m_TextDelimiter = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces line breaks in the Comments column so each row stays on one output line.
    ''' </summary>
    Private m_LineFeedChar As String = " "
    Public Property LineFeedChar As String
        Get
            Return m_LineFeedChar
        End Get
        Set(value As String)
            m_LineFeedChar = value
        End Set
    End Property
#End Region


#Region "Methods"
    ''' <summary>
    ''' Maps the four fixed choices to their separator strings; Other matches no Case, so a custom
    ''' m_SeperatorOther is kept.
    ''' </summary>
    Private Sub SetSepChar()
        Select Case m_Seperator
            Case eSeperator.Comma
                m_SeperatorOther = ","
            Case eSeperator.Semicolon
                m_SeperatorOther = ";"
            Case eSeperator.Tabulator
                m_SeperatorOther = vbTab
            Case eSeperator.Linebreak
                m_SeperatorOther = vbCrLf
        End Select
    End Sub

    Public Overrides Sub Export()
        Dim sw As IO.StreamWriter = Nothing
        Dim ColString As String
        Dim ColSep As String
        Dim SB As New System.Text.StringBuilder
        Dim RowCount As Integer

        ' Resolved again here because the field may have been set directly after Seperator was
        ' chosen.
        SetSepChar()

        Try


            ' False overwrites any existing file; with Encoding.UTF8, StreamWriter emits a byte
            ' order mark.
            sw = New IO.StreamWriter(m_ExportFile, False, System.Text.Encoding.UTF8)
            ColSep = ""

            RowCount = 0

            If m_Header = True Then
                For Each DColumn As DataColumn In m_DiveTable.Columns
                    SB.Append(ColSep).Append(m_TextDelimiter).Append(DColumn.ColumnName).Append(m_TextDelimiter)
                    ' ColSep is empty only before the first column, so no leading separator is
                    ' written and every later field is prefixed by it.
                    ColSep = m_SeperatorOther
                Next

                sw.WriteLine(SB.ToString)

            End If


            For Each DRow As DataRow In m_DiveTable.Rows
                ' Reading a deleted row's values would throw, since such a row has no current
                ' version.
                If DRow.RowState <> DataRowState.Deleted Then
                    ColSep = ""
                    ' A fresh builder per row keeps the header text from being repeated.
                    SB = New System.Text.StringBuilder

                    For Each DColumn As DataColumn In m_DiveTable.Columns
                        ColString = Converter.Format.ToNormalString(DRow(DColumn.ColumnName))

                        If (DColumn.ColumnName = "Comments") Then
                            ' Comments hold RTF; it is converted to plain text before its line
                            ' breaks are replaced.
                            ColString = Converter.RTF.ReplaceLineFeed(Converter.RTF.ToText(ColString), m_LineFeedChar)

                        End If
                        SB.Append(ColSep).Append(m_TextDelimiter).Append(ColString).Append(m_TextDelimiter)
                        ColSep = m_SeperatorOther
                    Next
                    sw.WriteLine(SB.ToString)

                End If
                ' Every row is counted, deleted or not, so progress reaches 100 even if the last
                ' row is deleted; row 3 of 4 reports CInt(75.0) = 75.
                RowCount += 1
                RaiseEvent ExportProgress(CInt(RowCount / m_DiveTable.Rows.Count * 100), Common.lngDLL.LoadText(12036) & " " & RowCount.ToString & "/" & m_DiveTable.Rows.Count.ToString)
            Next

            sw.Close()

        Catch ex As Exception
            ' After disposing the writer and raising the message, execution continues to
            ' ExportComplete and OpenFile below.
            If sw IsNot Nothing Then sw.Dispose()
            RaiseEvent ExportError(ex.Message)

        End Try

        RaiseEvent ExportComplete()

        OpenFile()

    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Shadows hides the base-class events of the same name, so only handlers attached through a
    ''' CSV-typed reference receive these.
    ''' </summary>
    Public Shadows Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
    Public Shadows Event ExportComplete()
    Public Shadows Event ExportError(ByVal Message As String)

#End Region

#Region " Enums "
    Public Enum eSeperator
        Comma
        Semicolon
        Tabulator
        Linebreak
        Other
    End Enum

#End Region

#Region "Public Constants"
    ''' <summary>
    ''' File dialog filter in description|pattern form.
    ''' </summary>
    Public Const SaveFileFilter As String = "Comma Separated (*.csv)|*.csv"
#End Region

End Class
End Namespace
