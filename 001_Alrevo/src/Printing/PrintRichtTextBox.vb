' Prints the text of a RichTextBoxEx page by page through the inherited PD print document.
' BeginPrint resets the character position and page counter. Each PrintPage call can draw a header
' line with a page number above the margin bounds, then renders text with FormatRange starting at
' FirstCharOnPage. EndPrint calls FormatRangeDone and clears initPrint. While initPrint is True,
' pages are counted into iPages and the header shows "?" as the total.
Imports System.Drawing.Printing
Imports Alrevo.Controls

Namespace Alrevo.Printing

    Public Class PrintRichtTextBox
        Inherits PrintObjectBase

        ''' <summary>
        ''' Index of the first character not yet printed, carried from one PrintPage call to the
        ''' next.
        ''' </summary>
        Private FirstCharOnPage As Integer
        Private iPage As Short
        Private iPages As Short
        Private initPrint As Boolean = False
        Private RichTextBoxEx1 As RichTextBoxEx
        Private m_HeaderLine As Boolean

        'Returns or sets whether the document to be printed should represent a letterhead immediately above the actual document body or not.
        Public Property HeaderLine() As Boolean
            Get
                Return m_HeaderLine
            End Get
            Set(ByVal value As Boolean)
                m_HeaderLine = value
            End Set
        End Property
        Public Sub New(ByVal RichTextBoxToPrint As RichTextBoxEx)
            'Übergabe der Kommentaranlagesrtukturen
            RichTextBoxEx1 = RichTextBoxToPrint
            'Angabe, ob eine Linie als Überschrift gedruckt wird oder nicht
            m_HeaderLine = False
            ' PageSettings margins are in hundredths of an inch, so 50 gives half an inch on each
            ' side.
            PD.DefaultPageSettings.Margins.Left = 50
            PD.DefaultPageSettings.Margins.Right = 50
            PD.DefaultPageSettings.Margins.Top = 50
            PD.DefaultPageSettings.Margins.Bottom = 50
        End Sub

        Private Sub PD_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PD.BeginPrint

            ' Reset here so a second print run starts again at character 0 and page 1.
            FirstCharOnPage = 0
            iPage = 0

        End Sub

        Private Sub PD_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PD.PrintPage

            Const HeaderLineDist As Integer = 15

            If initPrint = True Then iPages += 1
            iPage += 1

            Dim ttFontHeader As System.Drawing.Font
            Dim PenHeaderLine As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Color.Black, 1.2F)
            ttFontHeader = New System.Drawing.Font(System.Drawing.SystemFonts.MessageBoxFont.FontFamily, 10, System.Drawing.FontStyle.Bold)

            If m_HeaderLine = True Then
                'Printing Lines on Header and create Page String
                Dim newRect As System.Drawing.Rectangle = e.MarginBounds
                ' The line sits 15 units above the top margin and the text 35 units above it, so a
                ' top margin of 50 puts the line at y 35 and the text at y 15.
                e.Graphics.DrawLine(PenHeaderLine, newRect.X, newRect.Y - HeaderLineDist, newRect.Right, newRect.Y - HeaderLineDist)

                If initPrint = True Then
                    e.Graphics.DrawString("Page: " & iPage & "/?", ttFontHeader, System.Drawing.Brushes.Black, newRect.X, newRect.Y - (HeaderLineDist * 2 + 5))
                Else
                    e.Graphics.DrawString("Page: " & iPage & "/" & iPages, ttFontHeader, System.Drawing.Brushes.Black, newRect.X, newRect.Y - (HeaderLineDist * 2 + 5))
                End If
            End If
            PenHeaderLine.Dispose()
            ttFontHeader.Dispose()

            'Nun kann der Inhalt des Comments einfach über FormatRange ausgegeben werden
            With RichTextBoxEx1
                ' FormatRange returns the index where the next page should start, which is stored
                ' for the following call.
                FirstCharOnPage = .FormatRange(False, e, FirstCharOnPage, .TextLength)

                ' Printing stops once the returned index reaches TextLength; an empty box (length
                ' 0) gives exactly one page.
                e.HasMorePages = FirstCharOnPage < .TextLength
            End With

        End Sub

        Private Sub PD_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PD.EndPrint
            ' Runs once after the last page, after every FormatRange call for this print job.
            RichTextBoxEx1.FormatRangeDone()

            initPrint = False

        End Sub

    End Class
End Namespace
