Imports System.Drawing
Imports System.Drawing.Printing

Namespace Alrevo.Printing
''' <summary>
''' Prints the columns and rows of a Windows Forms ListView as a table over as many pages as
''' needed. Column widths keep their proportions and are scaled to the width inside the margins;
''' the header row is repeated on every page.
''' </summary>
Public Class PrintListView
    Inherits Printing.PrintObjectBase

    Private LV As System.Windows.Forms.ListView
    Private NextRow As Integer

    Sub New(ListViewToPrint As System.Windows.Forms.ListView)
        MyBase.New
        LV = ListViewToPrint
    End Sub

    Private Sub PD_BeginPrint(sender As Object, e As PrintEventArgs) Handles PD.BeginPrint
        NextRow = 0
    End Sub

    Private Sub PD_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PD.PrintPage
        Dim fnt As New Font("Calibri", 9)
        Dim fntHeader As New Font("Calibri", 9, FontStyle.Bold)
        Dim lineHeight As Single = fnt.GetHeight(e.Graphics) + 4
        Dim totalWidth As Integer = 0
        For Each col As System.Windows.Forms.ColumnHeader In LV.Columns
            totalWidth += col.Width
        Next
        Dim scale As Single = If(totalWidth > 0, CSng(e.MarginBounds.Width / totalWidth), 1.0F)
        Dim y As Single = e.MarginBounds.Top

        ' Header
        Dim x As Single = e.MarginBounds.Left
        For Each col As System.Windows.Forms.ColumnHeader In LV.Columns
            e.Graphics.DrawString(col.Text, fntHeader, Brushes.Black, New RectangleF(x, y, col.Width * scale, lineHeight))
            x += col.Width * scale
        Next
        y += lineHeight
        e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, y, e.MarginBounds.Right, y)
        y += 2

        ' Rows, until the page is full
        Do While NextRow < LV.Items.Count AndAlso y + lineHeight <= e.MarginBounds.Bottom
            x = e.MarginBounds.Left
            Dim item As System.Windows.Forms.ListViewItem = LV.Items(NextRow)
            For i As Integer = 0 To LV.Columns.Count - 1
                If i < item.SubItems.Count Then
                    e.Graphics.DrawString(item.SubItems(i).Text, fnt, Brushes.Black, New RectangleF(x, y, LV.Columns(i).Width * scale, lineHeight))
                End If
                x += LV.Columns(i).Width * scale
            Next
            y += lineHeight
            NextRow += 1
        Loop

        e.HasMorePages = NextRow < LV.Items.Count
        fnt.Dispose()
        fntHeader.Dispose()
    End Sub
End Class
End Namespace
