' Turns the contents of a PropertyGrid into a printed two-column table. The constructor walks the
' grid once from its root and stores each category and property as a row, tracking the widest text
' in each column. PrintPage then draws rows from that stored list rather than from the live grid,
' so later edits to the grid are not printed. TempRow carries the first unprinted row between
' pages and is reset after the last page. CopyToClipboard reuses the same row list as
' tab-separated text.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace Alrevo.Printing
''' <summary>
''' Prints the PropertyGrid control
''' </summary>
''' <remarks>
''' Create an instance of PrintPropertyGrid and call the Print Method
'''    VB Example:        Dim PG as new PrintPropertyGrid(MyProperty)
'''                       PG.Print
''' </remarks>
Public Class PrintPropertyGrid
    Inherits Printing.PrintObjectBase

    ''' <summary>
    ''' One table row: a category heading when NewSection is True, otherwise a property label with
    ''' its value already turned into text.
    ''' </summary>
    Private Structure PGItem
        Dim Label As String
        Dim Value As Object
        Dim NewSection As Boolean

        Sub New(ByVal pLabel As String)
            Label = pLabel
            NewSection = False
        End Sub

        Sub New(ByVal pLabel As String, ByVal pNewSection As Boolean)
            Label = pLabel
            NewSection = pNewSection
        End Sub

        Sub New(ByVal pLabel As String, ByVal pValue As Object)
            Label = pLabel
            Value = pValue
            NewSection = False
        End Sub

        Sub New(
                ByVal pLabel As String,
                ByVal pValue As Object,
                ByVal pNewSection As Boolean
              )
            Label = pLabel
            Value = pValue
            NewSection = pNewSection
        End Sub
    End Structure

    Private PG As PropertyGrid
    ''' <summary>
    ''' Holds two entries, index 0 for the label column and 1 for the value column, each set from
    ''' the widest measured text plus 20.
    ''' </summary>
    Private ColumnWidth As List(Of Integer)
    ''' <summary>
    ''' Fixed row height in the grid font: the measured height of a sample string plus 5. Every row
    ''' uses it regardless of its own text.
    ''' </summary>
    Private TextHeight As Integer
    ''' <summary>
    ''' Index into FieldList of the first row not yet printed; it keeps its value from one PrintPage
    ''' call to the next.
    ''' </summary>
    Private TempRow As Integer
    Private FieldList As List(Of PGItem)
    Private m_HeaderColor As Color = Color.LightGray

    Public Property HeaderColor() As Color
        Get
            Return m_HeaderColor
        End Get
        Set(ByVal value As Color)
            m_HeaderColor = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the PropertyGrid to print
    ''' </summary>
    Sub New(ByVal PropertyGridToPrint As PropertyGrid)
        MyBase.New()
        Dim MeasuringGraphics As Graphics

        PG = PropertyGridToPrint
        ColumnWidth = New List(Of Integer)
        FieldList = New List(Of PGItem)

        MeasuringGraphics = PG.CreateGraphics
        TextHeight = MeasuringGraphics.MeasureString("XyZ1!", PG.Font).Height + 5

        ReadGrid()

        MeasuringGraphics.Dispose()

        ' These 50-unit margins replace the printer defaults; PD_PrintPage takes the table's left
        ' edge from Margins.Left.
        PD.DefaultPageSettings.Margins.Left = 50
        PD.DefaultPageSettings.Margins.Right = 50
        PD.DefaultPageSettings.Margins.Top = 50
        PD.DefaultPageSettings.Margins.Bottom = 50

    End Sub

    ''' <summary>
    ''' Reads all the Items from the PropertyGrid and saves it in an internal List
    ''' </summary>
    Private Sub ReadGrid()
        Dim CI As GridItem
        Dim MeasuringGraphics As Graphics
        MeasuringGraphics = PG.CreateGraphics

        ' Both widths restart at zero so that the maxima are measured only from the items read
        ' now.
        ColumnWidth.Clear()
        ColumnWidth.Add(0)
        ColumnWidth.Add(0)

        'Finds the top Item of the PropertyGrid
        CI = PG.SelectedGridItem
        ' Climbs from the selected item to the one without a parent, so the whole grid is read
        ' whatever is selected; this requires the grid to have a selected item.
        While CI.Parent IsNot Nothing
            CI = CI.Parent
        End While

        FieldList.Clear()
        ReadGridItems(CI, MeasuringGraphics)
        MeasuringGraphics.Dispose()

    End Sub

    ''' <summary>
    ''' Depth-first walk: a category adds a heading row and then recurses, so its properties follow
    ''' it in FieldList. A property adds one row and is not descended into, and array values and
    ''' root items add nothing.
    ''' </summary>
    Private Sub ReadGridItems(ByVal Parent As GridItem, ByVal gr As Graphics)
        Dim MaxWidth As Integer
        For Each CI As GridItem In Parent.GridItems
            Select Case CI.GridItemType
                Case GridItemType.Category
                    MaxWidth = gr.MeasureString(CI.Label, PG.Font).Width + 20
                    'Save max. Width of column 1
                    If ColumnWidth(0) + 20 < MaxWidth Then
                        ColumnWidth(0) = MaxWidth
                    End If
                    FieldList.Add(New PGItem(CI.Label, True))
                    ReadGridItems(CI, gr)

                Case GridItemType.Property
                    'Get Text
                    MaxWidth = gr.MeasureString(CI.Label, PG.Font).Width + 20
                    'Save max. Width of column 1
                    If ColumnWidth(0) + 20 < MaxWidth Then
                        ColumnWidth(0) = MaxWidth
                    End If

                    ' A custom property collection is flattened into one string, so entries A=1
                    ' and B=2 give "A=1, B=2". TrimEnd removes every trailing comma and space,
                    ' including any at the end of the last value.
                    If TypeOf (CI.Value) Is PropertyGridEx.CustomPropertyCollection Then
                        Dim col As PropertyGridEx.CustomPropertyCollection = CI.Value
                        Dim s As String = ""
                        For i As Integer = 0 To col.Count - 1
                            s &= String.Format("{0}={1}, ", col(i).Name, Convert.ToString(col(i).Value))
                        Next
                        s = s.TrimEnd(", ".ToCharArray)
                        MaxWidth = gr.MeasureString(s, PG.Font).Width + 20
                        If ColumnWidth(1) + 20 < MaxWidth Then
                            ColumnWidth(1) = MaxWidth
                        End If
                        FieldList.Add(New PGItem(CI.Label, s))
                    Else
                        MaxWidth = gr.MeasureString(Convert.ToString(CI.Value), PG.Font).Width + 20
                        'Save max. Width of column 2
                        If ColumnWidth(1) + 20 < MaxWidth Then
                            ColumnWidth(1) = MaxWidth
                        End If
                        FieldList.Add(New PGItem(CI.Label, Convert.ToString(CI.Value)))
                    End If
                Case GridItemType.ArrayValue

                Case GridItemType.Root

            End Select
        Next
    End Sub

    ''' <summary>
    ''' Draws as many rows as fit on this page, starting at TempRow, then either ends the job or
    ''' records where the next page begins.
    ''' </summary>
    Private Sub PD_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PD.PrintPage
        Dim PrintHeight As Single
        Dim LastY As Single
        Dim Y As Single
        Dim X As Single
        Dim RowNo As Integer
        Dim TableWidth As Integer
        Dim R As RectangleF
        Dim PGI As PGItem
        Dim sf As StringFormat = New StringFormat()
        Dim f As Font = New Font(PG.Font, FontStyle.Bold)
        Dim y2 As Single
        Dim Fsb As SolidBrush = New SolidBrush(m_HeaderColor)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias

        X = PD.DefaultPageSettings.Margins.Left
        ' Y is the vertical centre of the current row, measured from the page's top edge rather
        ' than from the top margin; each row's top is Y minus half of TextHeight.
        Y = 60
        LastY = 60

        ' The loop stops once Y passes PrintHeight + 60. For an 1100-high page, PrintHeight is 980
        ' and drawing stops after Y exceeds 1040.
        PrintHeight = PD.DefaultPageSettings.Bounds.Height - (Y + LastY)

        ' The table is both columns plus 30 wide; values start at ColumnWidth(0) + 15 from its
        ' left edge.
        TableWidth = ColumnWidth(0) + ColumnWidth(1) + 30
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center

        If FieldList.Count > 0 Then
            X = PD.DefaultPageSettings.Margins.Left
            Y = 60
            Do
                PGI = FieldList(RowNo + TempRow)

                If PGI.NewSection Then
                    ' A heading that is not the first row on the page closes the block above it
                    ' with a line and leaves a 30-unit gap.
                    If RowNo > 0 Then
                        y2 = Y - TextHeight / 2
                        e.Graphics.DrawLine(Pens.Black, X, y2, X + TableWidth, y2)
                        Y += 30
                    End If
                    'Printe Section
                    y2 = Y - TextHeight / 2
                    R = New RectangleF(X, y2, TableWidth, TextHeight)
                    e.Graphics.FillRectangle(Fsb, R)
                    sf.Alignment = StringAlignment.Center
                    e.Graphics.DrawString(PGI.Label, f, Brushes.Black, R, sf)
                    sf.Alignment = StringAlignment.Near
                Else
                    e.Graphics.DrawString(PGI.Label, f, Brushes.Black, X + 15, Y, sf)
                    e.Graphics.DrawString(PGI.Value, PG.Font, Brushes.Black, X + ColumnWidth(0) + 15, Y, sf)
                    y2 = Y - TextHeight / 2
                End If

                ' Each row draws only its top and side edges, because the next row supplies the
                ' line below. The last row therefore needs its bottom line drawn after the loop.
                e.Graphics.DrawLine(Pens.Black, X, y2, X + TableWidth, y2) 'Top Line
                e.Graphics.DrawLine(Pens.Black, X, y2, X, y2 + TextHeight) 'Left Line
                e.Graphics.DrawLine(Pens.Black, X + TableWidth, y2, X + TableWidth, y2 + TextHeight) 'Right Line

                Y += TextHeight
                RowNo += 1
            Loop Until PrintHeight + 60 < Y Or (RowNo + TempRow >= FieldList.Count)
        End If

        ' All rows are printed, so the table is closed and TempRow is reset so that a later Print
        ' or Preview starts again at the first row. An empty FieldList also lands here and
        ' produces one page.
        If RowNo + TempRow = FieldList.Count Then
            e.Graphics.DrawLine(Pens.Black, X, y2 + TextHeight, X + TableWidth, y2 + TextHeight) 'Bottom Line
            e.HasMorePages = False
            TempRow = 0
            RowNo = 0
            Fsb.Dispose()
            f.Dispose()
        ElseIf RowNo + TempRow < FieldList.Count Then
            ' The next PrintPage call continues from the first row not drawn on this page.
            TempRow = RowNo + TempRow
            e.HasMorePages = True
            Fsb.Dispose()
            f.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Creates a printer object only to reuse its row list. Each row becomes label, tab and
    ''' formatted value, rows are joined with CRLF, and trailing CR and LF characters are trimmed
    ''' before the text goes to the clipboard.
    ''' </summary>
    Shared Sub CopyToClipboard(ByVal PropertyGridToPrint As PropertyGrid)
        Dim PD As PrintPropertyGrid = New PrintPropertyGrid(PropertyGridToPrint)
        Dim s As String = ""
        For Each pgi As PGItem In PD.FieldList
            s &= pgi.Label & vbTab & Converter.Format.ToNormalString(pgi.Value) & vbCrLf
        Next
        s = s.TrimEnd(vbCrLf.ToCharArray)
        My.Computer.Clipboard.SetText(s)
    End Sub

End Class
End Namespace
