' Stand-in for DevExpress, namespace DevExpress.Pdf: rendering a PDF page is a renderer's work, so
' CreateBitmap gives a blank white page in A4 proportions for a document that could be opened.
Namespace DevExpress.Pdf
    Public Class PdfDocumentProcessor
        Implements IDisposable

        Private m_Path As String

        ''' <summary>Throws when the file is missing, as loading a document does.</summary>
        Public Sub LoadDocument(Path As String)
            If Not IO.File.Exists(Path) Then Throw New IO.FileNotFoundException(Path)
            m_Path = Path
        End Sub

        ''' <summary>A blank page whose longer edge is LargestEdgeLength pixels.</summary>
        Public Function CreateBitmap(PageNumber As Integer, LargestEdgeLength As Integer) As System.Drawing.Bitmap
            If m_Path Is Nothing Then Throw New InvalidOperationException("No document loaded.")
            Dim Page As New System.Drawing.Bitmap(CInt(LargestEdgeLength / Math.Sqrt(2)), LargestEdgeLength)
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Page)
                g.Clear(System.Drawing.Color.White)
            End Using
            Return Page
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
