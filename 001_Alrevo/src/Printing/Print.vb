' Provides static print helpers for ListView, RichTextBox, dive profile, image, text and
' PropertyGrid content. Most helpers show a WinForms PrintDialog, and on OK wrap the content in a
' print object, pass it the chosen PrinterSettings and the title as document name, and open its
' preview. The RichTextBox helper instead copies the document and writes it to an XPS document
' writer. The printer is chosen through the dialog that PrintQueue.CreateXpsDocumentWriter shows.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows
Imports System.Windows.Documents
Imports Alrevo.Converter

Namespace Alrevo.Printing
    Public Class Print

        ''' <summary>
        ''' Copies a WPF ListView into a temporary WinForms ListView so PrintListView can print it.
        ''' Column headers and actual widths are copied.
        ''' </summary>
        Public Shared Sub ListView(ListViewControl As System.Windows.Controls.ListView, Title As String)
            Dim PD As New System.Windows.Forms.PrintDialog
            If PD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim LV As New System.Windows.Forms.ListView

                ' Throws if the control's View is not a GridView.
                Dim GridView As System.Windows.Controls.GridView = CType(ListViewControl.View, System.Windows.Controls.GridView)
                Dim col As System.Windows.Controls.GridViewColumn
                For Each col In GridView.Columns
                    LV.Columns.Add(col.Header, CInt(col.ActualWidth))
                Next

                ' Every item must be a CheckedListViewItem; its SubItems array becomes the cells
                ' of one WinForms row.
                For Each item As Controls.CheckedListViewItem In ListViewControl.Items
                    Dim lvi As New System.Windows.Forms.ListViewItem(item.SubItems.ToArray)
                    LV.Items.Add(lvi)
                Next

                Dim prn As New PrintListView(LV)
                prn.Printer = PD.PrinterSettings
                prn.DocumentName = Title
                prn.Preview()
            End If
        End Sub

        Public Shared Sub ListView(ListViewItems As List(Of String()), Columns As System.Windows.Controls.GridViewColumnCollection, Title As String)
            ' Returns before any dialog opens when either input is Nothing.
            If ListViewItems Is Nothing OrElse Columns Is Nothing Then Return

            Dim PD As New System.Windows.Forms.PrintDialog
            If PD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim LV As New System.Windows.Forms.ListView

                Dim col As System.Windows.Controls.GridViewColumn
                For Each col In Columns
                    LV.Columns.Add(col.Header, CInt(col.ActualWidth))
                Next

                For Each item As String() In ListViewItems
                    Dim lvi As New System.Windows.Forms.ListViewItem(item)
                    LV.Items.Add(lvi)
                Next

                Dim prn As New PrintListView(LV)
                prn.Printer = PD.PrinterSettings
                prn.DocumentName = Title
                prn.Preview()
            End If
        End Sub


        ''' <summary>
        ''' Prints a copy of the document, so the padding and column width changed below never
        ''' affect the control on screen.
        ''' </summary>
        Public Shared Sub RichTextBox(ByVal RichtTextBoxControl As System.Windows.Controls.RichTextBox, ByVal Title As String)


            Dim Sourcerange As New TextRange(RichtTextBoxControl.Document.ContentStart, RichtTextBoxControl.Document.ContentEnd)
            Dim MStream As New MemoryStream()
            ' A XamlPackage round trip through the stream carries text, formatting and embedded
            ' images into the new FlowDocument.
            Sourcerange.Save(MStream, System.Windows.DataFormats.XamlPackage)
            Dim DirRange As FlowDocument = New FlowDocument()
            Dim Destrange As New TextRange(DirRange.ContentStart, DirRange.ContentEnd)

            Destrange.Load(MStream, System.Windows.DataFormats.XamlPackage)


            ' Find out the usable size of the output device
            ' Ein PrintQueue enthält alle Infos für ein Druckerobjekt
            Dim imageableArea As System.Printing.PrintDocumentImageableArea = Nothing

            ' Create the print dialog output
            Dim XDW As System.Windows.Xps.XpsDocumentWriter = System.Printing.PrintQueue.CreateXpsDocumentWriter(imageableArea)
            ' CreateXpsDocumentWriter shows a print dialog and returns Nothing when it is
            ' cancelled, in which case nothing is printed.
            If Not (XDW Is Nothing OrElse imageableArea Is Nothing) Then


                ' We need an interface to the print paginator to specify the page size.
                ' This can only be done by an indirect assignment.
                Dim PG As DocumentPaginator = CType(DirRange, IDocumentPaginatorSource).DocumentPaginator
                ' Set the page size to the imageable area of the PrintQueue
                PG.PageSize = New System.Windows.Size(imageableArea.MediaSizeWidth, imageableArea.MediaSizeHeight)
                ' Set the margins (nothing printed outside the margins!)
                Dim pagePadding As Thickness = DirRange.PagePadding
                ' If the Thickness contains NaN Values, set it to reasonable values. 
                ' The user may have set some of the values in the PageSetup dialog.
                If Double.IsNaN(pagePadding.Left) Then
                    ' Units are device-independent pixels (1/96 inch). The NaN defaults are 50 at
                    ' the sides and 40 at top and bottom.
                    pagePadding.Left = 50
                End If

                If Double.IsNaN(pagePadding.Top) Then
                    pagePadding.Top = 40
                End If

                If Double.IsNaN(pagePadding.Right) Then
                    pagePadding.Right = 50
                End If

                If Double.IsNaN(pagePadding.Bottom) Then
                    pagePadding.Bottom = 40
                End If


                ' Each margin is the larger of the padding and the printer's unprintable edge.
                ' With MediaSizeWidth 816, OriginWidth 48 and ExtentWidth 720, the right edge is
                ' 816 - (48 + 720) = 48, so a right padding of 50 wins.
                DirRange.PagePadding = New Thickness(Math.Max(imageableArea.OriginWidth, pagePadding.Left), Math.Max(imageableArea.OriginHeight, pagePadding.Top), Math.Max(imageableArea.MediaSizeWidth - (imageableArea.OriginWidth + imageableArea.ExtentWidth), pagePadding.Right), Math.Max(imageableArea.MediaSizeHeight - (imageableArea.OriginHeight + imageableArea.ExtentHeight), pagePadding.Bottom))
                ' Change the available width of the document so it fits on a page if landscape printing is selected.
                ' I found no way to detect landscape printing from the printticket. 
                DirRange.ColumnWidth = Double.PositiveInfinity
                ' Now the paginator properties are set, print the document
                XDW.Write(PG)
            End If

            ' The stream is closed only after Load has read it and the document has been written.
            MStream.Close()
            MStream.Dispose()

        End Sub


        Public Shared Sub Profile(ProfileDraw As Controls.Profile, Title As String)
            Dim PD As New System.Windows.Forms.PrintDialog
            If PD.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                ' A separate Profile is filled from the on-screen control, so the printout gets
                ' white backgrounds and no cursor line without altering the display.
                Dim Profile1 As New Logbook.Profile
                ' The enum is converted by its numeric value, so both profile type enums must keep
                ' matching values.
                Profile1.ProfileType = CType(ProfileDraw.ProfileType, Logbook.Profile.eProfileType)
                Profile1.ProfileB = ProfileDraw.ProfileB
                Profile1.TankList = ProfileDraw.TankList
                Profile1.BackColor1 = System.Drawing.Color.White
                Profile1.BackColor2 = System.Drawing.Color.White
                Profile1.ShowCursorLine = False
                Profile1.ShowGridY = ProfileDraw.ShowGridY
                Profile1.ShowGridX = ProfileDraw.ShowGridX
                Profile1.ShowDecoCeiling = ProfileDraw.ShowDecoCeiling
                Profile1.ShowLine34 = ProfileDraw.ShowLine34
                Profile1.ProfileTitleText = ProfileDraw.ProfileTitleText
                Profile1.ShowAverage = ProfileDraw.ShowAverage
                Profile1.ShowAllGasLabels = ProfileDraw.ShowAllGasLabels


                Dim prn As New PrintProfile(Profile1)
                prn.Printer = PD.PrinterSettings
                prn.DocumentName = Title
                prn.Preview()
            End If
        End Sub

        ''' <summary>
        ''' The image passed in is handed to PrintImage, whose Dispose also disposes it.
        ''' </summary>
        Public Shared Sub Image(Img As System.Drawing.Image, Title As String)
            Dim PD As New System.Windows.Forms.PrintDialog
            If PD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim PrntImg As New PrintImage(Img)
                PrntImg.Printer = PD.PrinterSettings
                PrntImg.DocumentName = Title
                PrntImg.Preview()
                ' After this call the caller's image is disposed and must not be drawn again.
                PrntImg.Dispose()
            End If
        End Sub

        Public Shared Sub Text(Txt As String, Title As String)
            Dim PD As New System.Windows.Forms.PrintDialog
            If PD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim prn As New PrintText(Txt)
                prn.Printer = PD.PrinterSettings
                prn.DocumentName = Title
                prn.Preview()
            End If
        End Sub

        ''' <summary>
        ''' Uses the same dialog, printer settings and preview pattern as the other helpers, with
        ''' PrintPropertyGrid as the print object.
        ''' </summary>
        Public Shared Sub PropertyGrid(GridControl As System.Windows.Forms.PropertyGrid, Title As String)

            Dim PD As New System.Windows.Forms.PrintDialog
            If PD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim prn As New PrintPropertyGrid(GridControl)
                prn.Printer = PD.PrinterSettings
                prn.DocumentName = Title
                prn.Preview()
            End If
        End Sub


    End Class
End Namespace
